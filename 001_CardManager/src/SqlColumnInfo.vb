Namespace CardManager
''' <summary>
''' SQL Server のコラムの定義情報。mDbTypeValue には SqlDbType を保持する。
''' </summary>
Public Class SqlColumnInfo
    Inherits DbColumnInfo

    Public Sub New(ByVal ColumnName As String, _
                   ByVal ParameterName As String, _
                   ByVal DataType As Type, _
                   ByVal SqlDbType As System.Data.SqlDbType)
        ' Only name, parameter name, type and SqlDbType are set. Nullability, Size and
        ' AutoIncrement are not touched here.
        Me.ColumnName = ColumnName
        Me.ParameterName = ParameterName
        Me.DataType = DataType
        mDbTypeValue = CInt(SqlDbType)
        Me.ComparisonOperator = "="
    End Sub

    ''' <summary>
    ''' SqlDbType と DbType の対応は SqlParameter に任せる。
    ''' </summary>
    Public Overrides Property DbType() As System.Data.DbType
        Get
            ' A throwaway SqlParameter does the mapping in both directions, so the getter and
            ' setter follow SqlClient's own table.
            Dim p As New System.Data.SqlClient.SqlParameter
            p.SqlDbType = CType(mDbTypeValue, System.Data.SqlDbType)
            Return p.DbType
        End Get
        Set(ByVal Value As System.Data.DbType)
            Dim p As New System.Data.SqlClient.SqlParameter
            p.DbType = Value
            mDbTypeValue = CInt(p.SqlDbType)
        End Set
    End Property

    ''' <summary>
    ''' "(" の後に最初のコラム、"," の後に以降のコラムを SQL Server の型名で書く。例: ",[Name] NCHAR(32) NOT NULL"
    ''' </summary>
    Public Function AppendCreateColumnListBuffer(ByVal Buffer As System.Text.StringBuilder) As System.Text.StringBuilder
        If Buffer.Length = 0 Then
            Buffer.Append("(")
        Else
            Buffer.Append(",")
        End If
        Buffer.Append("[").Append(ColumnName).Append("] ")
        ' The enum name, upper-cased, is the type name. For example, SqlDbType.NChar with Size 32
        ' gives "NCHAR(32)". IDENTITY and NOT NULL follow the size, in that order.
        Buffer.Append(CType(mDbTypeValue, System.Data.SqlDbType).ToString().ToUpper())
        If Size > 0 Then Buffer.Append("(").Append(Size).Append(")")
        If AutoIncrement Then Buffer.Append(" IDENTITY")
        If Not IsNullable Then Buffer.Append(" NOT NULL")
        Return Buffer
    End Function

End Class
End Namespace
