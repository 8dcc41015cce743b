Namespace CardManager
''' <summary>
''' OleDbColumnInfo のListを扱うクラス
''' </summary>
Public Class OleDbColumnInfoArray
    Inherits DbColumnInfoArray

    Public Sub New(ByVal Parameters() As OleDbColumnInfo)
        ' The caller's array is stored as is, so later changes to its elements show through this
        ' object.
        mItems = Parameters
    End Sub

End Class

''' <summary>
''' OLE DB のコラムの定義情報。mDbTypeValue には OleDbType を保持する。
''' </summary>
Public Class OleDbColumnInfo
    Inherits DbColumnInfo

    Public Sub New(ByVal ColumnName As String, _
                   ByVal ParameterName As String, _
                   ByVal DataType As Type, _
                   ByVal OleDbType As OleDb.OleDbType, _
                   ByVal IsNullable As Boolean, _
                   ByVal Size As Integer)
        ' Every other overload forwards to this one, filling in IsNullable False and/or Size 0.
        Me.ColumnName = ColumnName
        Me.ParameterName = ParameterName
        Me.DataType = DataType
        ' The OleDbType is kept as an integer in mDbTypeValue. DbType and
        ' AppendCreateColumnListBuffer cast it back to OleDbType to read it.
        mDbTypeValue = CInt(OleDbType)
        Me.IsNullable = IsNullable
        Me.Size = Size
        ' Every column compares with "=", whichever overload built it.
        Me.ComparisonOperator = "="
    End Sub

    Public Sub New(ByVal ColumnName As String, _
                   ByVal ParameterName As String, _
                   ByVal DataType As Type, _
                   ByVal OleDbType As OleDb.OleDbType, _
                   ByVal Size As Integer)
        Me.New(ColumnName, ParameterName, DataType, OleDbType, False, Size)
    End Sub

    Public Sub New(ByVal ColumnName As String, _
                   ByVal ParameterName As String, _
                   ByVal DataType As Type, _
                   ByVal OleDbType As OleDb.OleDbType, _
                   ByVal IsNullable As Boolean)
        Me.New(ColumnName, ParameterName, DataType, OleDbType, IsNullable, 0)
    End Sub

    Public Sub New(ByVal ColumnName As String, _
                   ByVal ParameterName As String, _
                   ByVal DataType As Type, _
                   ByVal OleDbType As OleDb.OleDbType)
        Me.New(ColumnName, ParameterName, DataType, OleDbType, False, 0)
    End Sub

    ''' <summary>
    ''' OleDbType と DbType の対応は OLE DB のパラメータと同じ。
    ''' </summary>
    Public Overrides Property DbType() As System.Data.DbType
        Get
            ' Only five OleDbTypes are told apart. Any other value, for example OleDbType.VarChar
            ' or Integer itself, reads as Int32.
            Select Case CType(mDbTypeValue, OleDb.OleDbType)
                Case OleDb.OleDbType.Boolean
                    Return System.Data.DbType.Boolean
                Case OleDb.OleDbType.Char
                    Return System.Data.DbType.AnsiStringFixedLength
                Case OleDb.OleDbType.Single
                    Return System.Data.DbType.Single
                Case OleDb.OleDbType.SmallInt
                    Return System.Data.DbType.Int16
                Case Else
                    Return System.Data.DbType.Int32
            End Select
        End Get
        Set(ByVal Value As System.Data.DbType)
            ' The mapping is lossy. The four string DbTypes all become Char, so setting
            ' DbType.String and reading it back gives AnsiStringFixedLength. Any unlisted DbType,
            ' such as Int64, becomes Integer and reads back as Int32.
            Select Case Value
                Case System.Data.DbType.Boolean
                    mDbTypeValue = OleDb.OleDbType.Boolean
                Case System.Data.DbType.AnsiStringFixedLength, System.Data.DbType.AnsiString, _
                     System.Data.DbType.String, System.Data.DbType.StringFixedLength
                    mDbTypeValue = OleDb.OleDbType.Char
                Case System.Data.DbType.Single
                    mDbTypeValue = OleDb.OleDbType.Single
                Case System.Data.DbType.Int16
                    mDbTypeValue = OleDb.OleDbType.SmallInt
                Case Else
                    mDbTypeValue = OleDb.OleDbType.Integer
            End Select
        End Set
    End Property

    ''' <summary>
    ''' "(" の後に最初のコラム、"," の後に以降のコラムを Jet の型名で書く。例: ",[Name] CHAR(32) NOT NULL"
    ''' </summary>
    Public Function AppendCreateColumnListBuffer(ByVal Buffer As System.Text.StringBuilder) As System.Text.StringBuilder
        ' An empty buffer means the first column, which opens the list with "(". The caller
        ' appends the closing ")". For example, a first CardId column gives "([CardId] INTEGER NOT
        ' NULL".
        If Buffer.Length = 0 Then
            Buffer.Append("(")
        Else
            Buffer.Append(",")
        End If
        Buffer.Append("[").Append(ColumnName).Append("] ")
        ' An auto-increment column is written as COUNTER alone. Both the type from mDbTypeValue
        ' and NOT NULL are skipped.
        If AutoIncrement Then
            Buffer.Append("COUNTER")
        Else
            Select Case CType(mDbTypeValue, OleDb.OleDbType)
                Case OleDb.OleDbType.Boolean
                    Buffer.Append("BIT")
                Case OleDb.OleDbType.Char
                    ' Size is written as given, so a Char column left at Size 0 becomes CHAR(0).
                    Buffer.Append("CHAR(").Append(Size).Append(")")
                Case OleDb.OleDbType.Single
                    Buffer.Append("REAL")
                Case OleDb.OleDbType.SmallInt
                    Buffer.Append("SMALLINT")
                Case Else
                    Buffer.Append("INTEGER")
            End Select
            ' IsNullable False, the constructors' default, adds NOT NULL. A nullable column gets
            ' no clause at all.
            If Not IsNullable Then Buffer.Append(" NOT NULL")
        End If
        Return Buffer
    End Function

End Class
End Namespace
