' Defines a typed DataTable whose rows are keyed by CardId and Index, each holding a GradeId, with
' the columns described as OLE DB column definitions. The constructor assigns the key and column
' definitions inside BeginInit/EndInit, before InitializeSchema. The shared Load functions
' construct a table, fill it from an XML file, an MDB file or a SQL connection, and then clear its
' change state. Key lookups go through TableSelect's filter expression, while IndexOf scans Rows
' directly. The row class exposes typed properties over the three columns.
Namespace CardManager
Public Class GradeIndexTable
    Inherits TableBasedOnDataTable

    Public Const DefaultTableName As String = "GradeIndexTable"
    Public Const cidCardId As String = "CardId"
    Public Const cidIndex As String = "Index"
    Public Const cidGradeId As String = "GradeId"

    Public Sub New()
        Me.New(DefaultTableName)
    End Sub

    Public Sub New(ByVal TableName As String)
        ' An empty name is rejected here, before any initialisation starts.
        If String.IsNullOrEmpty(TableName) Then
            Throw New ArgumentException("テーブル名を指定してください。")
        Else
            BeginInit()

            With Me
                ' Key parameters use @Key_ names, distinct from the @ column names below, so key
                ' filters and column values can share one command without colliding in
                ' Parameters.Contains lookups.
                .KeyDefinitions = _
                    New OleDbColumnInfoArray( _
                        New OleDbColumnInfo() _
                            { _
                                New OleDbColumnInfo(cidCardId, _
                                                    "@Key_CardId", _
                                                    GetType(Int32), _
                                                    OleDb.OleDbType.Integer), _
                                New OleDbColumnInfo(cidIndex, _
                                                    "@Key_Index", _
                                                    GetType(Int16), _
                                                    OleDb.OleDbType.SmallInt) _
                            })
            End With
            With Me
                .ColumnDefinitions = _
                    New OleDbColumnInfoArray( _
                        New OleDbColumnInfo() _
                            { _
                                New OleDbColumnInfo(cidCardId, _
                                                    "@CardId", _
                                                    GetType(Int32), _
                                                    OleDb.OleDbType.Integer), _
                                New OleDbColumnInfo(cidIndex, _
                                                    "@Index", _
                                                    GetType(Int16), _
                                                    OleDb.OleDbType.SmallInt), _
                                New OleDbColumnInfo(cidGradeId, _
                                                    "@GradeId", _
                                                    GetType(Int32), _
                                                    OleDb.OleDbType.Integer) _
                            })
            End With

            InitializeSchema(TableName)
            EndInit()
        End If
    End Sub

    Protected Overrides Sub SetupConstraints()
        MyBase.SetupConstraints()
    End Sub

    Public Shared Function LoadXml( _
        ByVal Path As String, _
        ByVal TableName As String) As GradeIndexTable
        Dim t As New GradeIndexTable(TableName)
        t.ReadXml(Path)
        ' XML-loaded rows go through AcceptChangesEx, while the MDB and SQL loaders only reset
        ' Changed to False.
        t.AcceptChangesEx()
        Return t
    End Function

    Public Shared Function LoadMdb( _
        ByVal Path As String, _
        ByVal TableName As String) As GradeIndexTable
        Dim t As New GradeIndexTable(TableName)
        t.ReadMdb(Path)
        t.Changed = False
        Return t
    End Function

    Public Overloads Shared Function LoadSql( _
        ByVal ConnectionString As String, _
        ByVal TableName As String) As GradeIndexTable
        Dim t As New GradeIndexTable(TableName)
        t.ReadSql(ConnectionString)
        t.Changed = False
        Return t
    End Function

    ''' <summary>
    ''' For the default name this is "SELECT * FROM GradeIndexTable;". A custom TableName is
    ''' inserted as given.
    ''' </summary>
    Public ReadOnly Property DefaultReadCommandText() As String
        Get
            Return "SELECT * FROM " & TableName & ";"
        End Get
    End Property

    Public Overloads Sub ReadMdb(ByVal Path As String)
        ReadMdb(Path, DefaultReadCommandText)
    End Sub

    Public Overloads Sub ReadSql(ByVal ConnectionString As String)
        ReadSql(ConnectionString, DefaultReadCommandText)
    End Sub

    Public Overloads Function [Select]( _
        ByVal FilterExpression As String) As GradeIndexTableRow()
        Return MyBase.Select(FilterExpression)
    End Function

    Public Overloads Function [Select]( _
        ByVal FilterExpression As String, _
        ByVal Sort As String) As GradeIndexTableRow()
        Return MyBase.Select(FilterExpression, Sort)
    End Function

    ''' <summary>
    ''' Builds a DataTable filter such as "CardId=5 AND Index=2" for CardId 5 and Index 2. Index is
    ''' widened with CInt before it is joined into the text.
    ''' </summary>
    Private Overloads Function TableSelect( _
        ByVal CardId As Int32, _
        ByVal Index As Int16) As GradeIndexTableRow()
        Return [Select]("CardId=" & CardId & " AND Index=" & CInt(Index))
    End Function

    Public Shadows Function ItemAt( _
        ByVal Index As Integer) As GradeIndexTableRow
        Return _
            CType(Rows.Item(Index), _
                  GradeIndexTableRow)
    End Function

    ''' <summary>
    ''' Returns the first matching row and throws ArgumentException when none matches, whereas Find
    ''' returns Nothing instead.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item( _
        ByVal CardId As Int32, _
        ByVal Index As Int16) As GradeIndexTableRow
        Get
            Dim rows() As GradeIndexTableRow = TableSelect(CardId, Index)

            If rows.Length = 0 Then
                Throw New ArgumentException("データテーブルに " & CardId & _
                                            ", " & CInt(Index) & _
                                            " が存在しません。")
            Else
                Return rows(0)
            End If
        End Get
    End Property

    Public Overloads Function Find( _
        ByVal CardId As Int32, _
        ByVal Index As Int16) As GradeIndexTableRow
        Dim rows() As GradeIndexTableRow = TableSelect(CardId, Index)

        If rows.Length > 0 Then
            Return rows(0)
        Else
            Return Nothing
        End If
    End Function

    Public Overloads Function Contains( _
        ByVal CardId As Int32, _
        ByVal Index As Int16) As Boolean
        Return TableSelect(CardId, Index).Length > 0
    End Function

    ''' <summary>
    ''' Linear scan that returns the position in Rows, or -1 when no row matches. Unlike Find, it
    ''' does not use a filter expression.
    ''' </summary>
    Public Overloads Function IndexOf( _
        ByVal CardId As Int32, _
        ByVal Index As Int16) As Integer
        Dim row As GradeIndexTableRow

        With Rows
            For I As Integer = 0 To .Count - 1
                row = CType(.Item(I), GradeIndexTableRow)
                If row.CardId = CardId AndAlso _
                row.Index = Index Then
                    Return I
                End If
            Next
        End With

        Return -1
    End Function

    Public Function NewGradeIndexTableRow() As GradeIndexTableRow
        Return CType(NewRow(), GradeIndexTableRow)
    End Function

    ''' <summary>
    ''' Makes NewRow build GradeIndexTableRow objects, so the casts in NewGradeIndexTableRow and
    ''' ItemAt succeed.
    ''' </summary>
    Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
        Return New GradeIndexTableRow(builder)
    End Function

    Protected Overrides Function GetRowType() As System.Type
        Return GetType(GradeIndexTableRow)
    End Function

End Class

Public Class GradeIndexTableRow
    Inherits DataRow

    Protected Friend Sub New(ByVal builder As DataRowBuilder)
        MyBase.New(builder)
    End Sub

    ''' <summary>
    ''' Each getter casts the stored value, so reading a column that holds DBNull throws
    ''' InvalidCastException.
    ''' </summary>
    Public Property CardId() As Int32
        Get
            Return CType(Me(GradeIndexTable.cidCardId), Int32)
        End Get
        Set(ByVal value As Int32)
            Me(GradeIndexTable.cidCardId) = value
        End Set
    End Property

    Public Property Index() As Int16
        Get
            Return CType(Me(GradeIndexTable.cidIndex), Int16)
        End Get
        Set(ByVal value As Int16)
            Me(GradeIndexTable.cidIndex) = value
        End Set
    End Property

    Public Property GradeId() As Int32
        Get
            Return CType(Me(GradeIndexTable.cidGradeId), Int32)
        End Get
        Set(ByVal value As Int32)
            Me(GradeIndexTable.cidGradeId) = value
        End Set
    End Property

End Class

End Namespace
