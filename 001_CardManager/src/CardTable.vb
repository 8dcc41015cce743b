' Defines the card table as a typed DataTable. The constructor builds the key and column
' definitions, marks Id as auto-increment and passes them to InitializeSchema. SetupConstraints
' then gives the three grade columns a default of 0. The shared Load functions build a named
' table, fill it from an XML file, an Mdb file or a SQL connection, and mark it unchanged. Lookups
' by Id use a row filter on the Id column. The row-factory overrides make the table produce
' CardTableRow rows and CardTableRow arrays, which the casts in Select depend on.
Namespace CardManager
Public Class CardTable
  Inherits TableBasedOnDataTable

#Region "定数"
  ''' <summary>
  ''' デフォルトテーブル名
  ''' </summary>
  Public Const DefaultTableName As String = "CardTable"
  ''' <summary>
  ''' 列ID(Id)
  ''' </summary>
  Public Const cidId As String = "Id"
  ''' <summary>
  ''' 列ID(取り巻き名)
  ''' </summary>
  Public Const cidName As String = "Name"
  ''' <summary>
  ''' 列ID(取り巻き読み)
  ''' </summary>
  Public Const cidPhonetic As String = "Phonetic"
  ''' <summary>
  ''' 列ID(属性ID)
  ''' </summary>
  Public Const cidAttributeId As String = "AttributeId"
  ''' <summary>
  ''' 列ID(区分)
  ''' </summary>
  Public Const cidCategory As String = "Category"
  ''' <summary>
  ''' 列ID(見積)
  ''' </summary>
  Public Const cidEstimation As String = "Estimation"
  ''' <summary>
  ''' 列ID(現グレ)
  ''' </summary>
  Public Const cidCurrentGrade As String = "CurrentGrade"
  ''' <summary>
  ''' 列ID(Cost)
  ''' </summary>
  Public Const cidCost As String = "Cost"
  ''' <summary>
  ''' 列ID(Level)
  ''' </summary>
  Public Const cidLevel As String = "Level"
  ''' <summary>
  ''' 列ID(HP)
  ''' </summary>
  Public Const cidHP As String = "HP"
  ''' <summary>
  ''' 列ID(ATK)
  ''' </summary>
  Public Const cidATK As String = "ATK"
  ''' <summary>
  ''' 列ID(最終)
  ''' </summary>
  Public Const cidFinalGrade As String = "FinalGrade"
  ''' <summary>
  ''' 列ID(目標)
  ''' </summary>
  Public Const cidTargetGrade As String = "TargetGrade"
  ''' <summary>
  ''' 列ID(Remarks)
  ''' </summary>
  Public Const cidRemarks As String = "Remarks"
  ''' <summary>
  ''' 列ID(非表示)
  ''' </summary>
  Public Const cidHidden As String = "Hidden"
  ''' <summary>
  ''' 列ID(Skill1)
  ''' </summary>
  Public Const cidSkill1 As String = "Skill1"
  ''' <summary>
  ''' 列ID(Skill2)
  ''' </summary>
  Public Const cidSkill2 As String = "Skill2"
  ''' <summary>
  ''' 列ID(Skill3)
  ''' </summary>
  Public Const cidSkill3 As String = "Skill3"
  ''' <summary>
  ''' 列ID(Skill4)
  ''' </summary>
  Public Const cidSkill4 As String = "Skill4"
  ''' <summary>
  ''' 列ID(Skill5)
  ''' </summary>
  Public Const cidSkill5 As String = "Skill5"
  ''' <summary>
  ''' 列ID(Skill6)
  ''' </summary>
  Public Const cidSkill6 As String = "Skill6"
  ''' <summary>
  ''' 列ID(Skill7)
  ''' </summary>
  Public Const cidSkill7 As String = "Skill7"
  ''' <summary>
  ''' 列ID(Skill8)
  ''' </summary>
  Public Const cidSkill8 As String = "Skill8"
  ''' <summary>
  ''' 列ID(Skill9)
  ''' </summary>
  Public Const cidSkill9 As String = "Skill9"
  ''' <summary>
  ''' 列ID(Skill10)
  ''' </summary>
  Public Const cidSkill10 As String = "Skill10"
  ''' <summary>
  ''' 列ID(Skill11)
  ''' </summary>
  Public Const cidSkill11 As String = "Skill11"
  ''' <summary>
  ''' 列ID(Skill12)
  ''' </summary>
  Public Const cidSkill12 As String = "Skill12"
  ''' <summary>
  ''' 列ID(Skill13)
  ''' </summary>
  Public Const cidSkill13 As String = "Skill13"
  ''' <summary>
  ''' 列ID(Skill14)
  ''' </summary>
  Public Const cidSkill14 As String = "Skill14"
  ''' <summary>
  ''' 列ID(Skill15)
  ''' </summary>
  Public Const cidSkill15 As String = "Skill15"
  ''' <summary>
  ''' 列ID(Skill16)
  ''' </summary>
  Public Const cidSkill16 As String = "Skill16"
#End Region

  ''' <summary>
  ''' 新しいデータテーブルを作成する
  ''' </summary>
  Public Sub New()
    Me.New(DefaultTableName)
  End Sub
  ''' <summary>
  ''' 新しいデータテーブルを作成する
  ''' </summary>
  ''' <param name="TableName">テーブル名</param>
  Public Sub New(ByVal TableName As String)
    ' An empty or Nothing name is rejected before any schema work starts, so
    ' DefaultReadCommandText always has a name to insert into its query.
    If String.IsNullOrEmpty(TableName) Then
      Throw New ArgumentException("テーブル名を指定してください。")
    End If

    ' BeginInit and EndInit bracket the whole schema setup, and the definitions must be assigned
    ' before InitializeSchema is called between them.
    BeginInit()
    ' Id is the only key column, and its parameter name @Key_Id differs from the @Id parameter
    ' that the same column has in ColumnDefinitions.
    KeyDefinitions = New OleDbColumnInfoArray(New OleDbColumnInfo() _
     {New OleDbColumnInfo(cidId, "@Key_Id", GetType(Integer), OleDb.OleDbType.Integer)})
    ' Each entry gives the column name, parameter name, .NET type and OleDb type, plus a length
    ' for the Char columns (32, 64, 8 and 120). The entries given an extra True are exactly the
    ' columns whose CardTableRow accessors store and read DBNull. The order matters because the
    ' next step addresses Id as index 0.
    ColumnDefinitions = New OleDbColumnInfoArray(New OleDbColumnInfo() _
     {New OleDbColumnInfo(cidId, "@Id", GetType(Integer), OleDb.OleDbType.Integer), _
      New OleDbColumnInfo(cidName, "@Name", GetType(String), OleDb.OleDbType.Char, 32), _
      New OleDbColumnInfo(cidPhonetic, "@Phonetic", GetType(String), OleDb.OleDbType.Char, 64), _
      New OleDbColumnInfo(cidAttributeId, "@AttributeId", GetType(Integer), OleDb.OleDbType.Integer), _
      New OleDbColumnInfo(cidCategory, "@Category", GetType(String), OleDb.OleDbType.Char, True, 8), _
      New OleDbColumnInfo(cidEstimation, "@Estimation", GetType(Single), OleDb.OleDbType.Single, True), _
      New OleDbColumnInfo(cidCurrentGrade, "@CurrentGrade", GetType(Short), OleDb.OleDbType.SmallInt), _
      New OleDbColumnInfo(cidCost, "@Cost", GetType(Short), OleDb.OleDbType.SmallInt, True), _
      New OleDbColumnInfo(cidLevel, "@Level", GetType(Short), OleDb.OleDbType.SmallInt, True), _
      New OleDbColumnInfo(cidHP, "@HP", GetType(Short), OleDb.OleDbType.SmallInt, True), _
      New OleDbColumnInfo(cidATK, "@ATK", GetType(Short), OleDb.OleDbType.SmallInt, True), _
      New OleDbColumnInfo(cidFinalGrade, "@FinalGrade", GetType(Short), OleDb.OleDbType.SmallInt), _
      New OleDbColumnInfo(cidTargetGrade, "@TargetGrade", GetType(Short), OleDb.OleDbType.SmallInt), _
      New OleDbColumnInfo(cidRemarks, "@Remarks", GetType(String), OleDb.OleDbType.Char, True, 120), _
      New OleDbColumnInfo(cidHidden, "@Hidden", GetType(Boolean), OleDb.OleDbType.Boolean), _
       New OleDbColumnInfo(cidSkill1, "@Skill1", GetType(Boolean), OleDb.OleDbType.Boolean), _
       New OleDbColumnInfo(cidSkill2, "@Skill2", GetType(Boolean), OleDb.OleDbType.Boolean), _
       New OleDbColumnInfo(cidSkill3, "@Skill3", GetType(Boolean), OleDb.OleDbType.Boolean), _
       New OleDbColumnInfo(cidSkill4, "@Skill4", GetType(Boolean), OleDb.OleDbType.Boolean), _
       New OleDbColumnInfo(cidSkill5, "@Skill5", GetType(Boolean), OleDb.OleDbType.Boolean), _
       New OleDbColumnInfo(cidSkill6, "@Skill6", GetType(Boolean), OleDb.OleDbType.Boolean), _
       New OleDbColumnInfo(cidSkill7, "@Skill7", GetType(Boolean), OleDb.OleDbType.Boolean), _
       New OleDbColumnInfo(cidSkill8, "@Skill8", GetType(Boolean), OleDb.OleDbType.Boolean), _
       New OleDbColumnInfo(cidSkill9, "@Skill9", GetType(Boolean), OleDb.OleDbType.Boolean), _
       New OleDbColumnInfo(cidSkill10, "@Skill10", GetType(Boolean), OleDb.OleDbType.Boolean), _
       New OleDbColumnInfo(cidSkill11, "@Skill11", GetType(Boolean), OleDb.OleDbType.Boolean), _
       New OleDbColumnInfo(cidSkill12, "@Skill12", GetType(Boolean), OleDb.OleDbType.Boolean), _
       New OleDbColumnInfo(cidSkill13, "@Skill13", GetType(Boolean), OleDb.OleDbType.Boolean), _
       New OleDbColumnInfo(cidSkill14, "@Skill14", GetType(Boolean), OleDb.OleDbType.Boolean), _
       New OleDbColumnInfo(cidSkill15, "@Skill15", GetType(Boolean), OleDb.OleDbType.Boolean), _
       New OleDbColumnInfo(cidSkill16, "@Skill16", GetType(Boolean), OleDb.OleDbType.Boolean)})
    ' Index 0 is the Id entry, so reordering the array would put the auto-increment flag on a
    ' different column.
    ColumnDefinitions(0).AutoIncrement = True
    InitializeSchema(TableName)
    EndInit()
  End Sub
  ''' <summary>
  ''' Runs the base setup first, then sets the defaults. CardTableRow reads these three columns with
  ''' CShort and no DBNull check, so without a default a newly created row would throw when they are
  ''' read.
  ''' </summary>
  Protected Overrides Sub SetupConstraints()
    MyBase.SetupConstraints()

    With Me.Columns
      .Item(cidCurrentGrade).DefaultValue = 0
      .Item(cidFinalGrade).DefaultValue = 0
      .Item(cidTargetGrade).DefaultValue = 0
    End With
  End Sub
  ''' <summary>
  ''' XMLデータから読み込む
  ''' </summary>
  ''' <param name="Path">XMLファイルのパス</param>
  ''' <param name="TableName">読み込むテーブル名</param>
  ''' <returns>新しいCardTable</returns>
  Public Shared Function LoadXml(ByVal Path As String, ByVal TableName As String) As CardTable
    ' The schema is built under the requested name before ReadXml loads the rows. AcceptChangesEx
    ' then runs, whereas LoadMdb and LoadSql only reset Changed.
    Dim table As New CardTable(TableName)
    table.ReadXml(Path)
    table.AcceptChangesEx()
    Return table
  End Function
  ''' <summary>
  ''' Builds a named table, reads it with the default SELECT over that name, and resets Changed to
  ''' False after the read.
  ''' </summary>
  Public Shared Function LoadMdb(ByVal Path As String, ByVal TableName As String) As CardTable
    Dim Table As New CardTable(TableName)
    Table.ReadMdb(Path)
    Table.Changed = False
    Return Table
  End Function
  ''' <summary>
  ''' Same sequence as LoadMdb, but reads through a connection string instead of a file path.
  ''' </summary>
  Public Shared Function LoadSql(ByVal ConnectionString As String, ByVal TableName As String) As CardTable
    Dim Table As New CardTable(TableName)
    Table.ReadSql(ConnectionString)
    Table.Changed = False
    Return Table
  End Function
#Region "テーブル処理"
  ''' <summary>
  ''' Builds the query from the current TableName; the default name gives SELECT * FROM CardTable;
  ''' and the name is inserted unquoted.
  ''' </summary>
  Public ReadOnly Property DefaultReadCommandText() As String
    Get
      Return "SELECT * FROM " & TableName & ";"
    End Get
  End Property
  ''' <summary>
  ''' These overloads pass DefaultReadCommandText as the command to the two-argument base versions.
  ''' </summary>
  Public Overloads Sub ReadMdb(ByVal Path As String)
    ReadMdb(Path, DefaultReadCommandText)
  End Sub
  Public Overloads Sub ReadSql(ByVal ConnectionString As String)
    ReadSql(ConnectionString, DefaultReadCommandText)
  End Sub
  ''' <summary>
  ''' The cast works because GetRowType makes the base Select build a CardTableRow array.
  ''' </summary>
  Public Overloads Function [Select](ByVal FilterExpression As String) As CardTableRow()
    Return CType(MyBase.Select(FilterExpression), CardTableRow())
  End Function
  ''' <summary>
  ''' Same as the single-argument overload, with Sort as a DataTable sort expression such as Name
  ''' ASC.
  ''' </summary>
  Public Overloads Function [Select](ByVal FilterExpression As String, ByVal Sort As String) As CardTableRow()
    Return CType(MyBase.Select(FilterExpression, Sort), CardTableRow())
  End Function
  ''' <summary>
  ''' Builds a filter such as Id=5 for Id 5. Every Id lookup below shares it, and DataTable.Select
  ''' with a filter skips deleted rows.
  ''' </summary>
  Private Function TableSelect(ByVal Id As Integer) As CardTableRow()
    Return [Select]("Id=" & Id)
  End Function
  ''' <summary>
  ''' Indexes by row position, not by Id, and an out-of-range Index throws from the Rows collection.
  ''' </summary>
  Public Function ItemAt(ByVal Index As Integer) As CardTableRow
    Return Rows(Index)
  End Function
  ''' <summary>
  ''' Returns the first row whose Id matches and throws ArgumentException on a miss; Find is the
  ''' form that tolerates a miss.
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal Id As Integer) As CardTableRow
    Get
      Dim rows As CardTableRow() = TableSelect(Id)
      If rows.Length = 0 Then
        Throw New ArgumentException("データテーブルに " & Id & " が存在しません。")
      End If
      Return rows(0)
    End Get
  End Property
  ''' <summary>
  ''' Returns Nothing instead of throwing when no current row has this Id.
  ''' </summary>
  Public Function Find(ByVal Id As Integer) As CardTableRow
    Dim rows As CardTableRow() = TableSelect(Id)
    If rows.Length > 0 Then Return rows(0) Else Return Nothing
  End Function
  Public Function Contains(ByVal Id As Integer) As Boolean
    Return TableSelect(Id).Length > 0
  End Function
  ''' <summary>
  ''' Linear scan that returns the row's position in Rows, which is the index ItemAt expects, or -1
  ''' when no row matches. For rows with Ids 3, 7 and 9, IndexOf(7) returns 1.
  ''' </summary>
  Public Function IndexOf(ByVal Id As Integer) As Integer
    With Me.Rows
      For i As Integer = 0 To .Count - 1
        Dim row As CardTableRow = .Item(i)
        If row.Id = Id Then
          Return i
        End If
      Next
    End With
    Return -1
  End Function
  ''' <summary>
  ''' The conversion from NewRow holds because NewRowFromBuilder creates a CardTableRow.
  ''' </summary>
  Public Function NewCardTableRow() As CardTableRow
    Return NewRow()
  End Function
  ''' <summary>
  ''' DataTable calls this for each new row, so every row of this table can use the typed
  ''' CardTableRow properties.
  ''' </summary>
  Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As System.Data.DataRow
    Return New CardTableRow(builder)
  End Function
  ''' <summary>
  ''' Tells DataTable which row type to use, so the row arrays it builds, as in Select, are
  ''' CardTableRow arrays.
  ''' </summary>
  Protected Overrides Function GetRowType() As System.Type
    Return GetType(CardTableRow)
  End Function
#End Region
End Class
End Namespace
