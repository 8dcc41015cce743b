' Describes table columns and turns lists of them into SQL text fragments and parameters on a
' DbCommand. DbColumnInfo holds one column's name, parameter name, types and flags, and appends
' its own piece of a column list, VALUES list, SET list or WHERE clause. DbColumnInfoArray filters
' a set of these against a DataRow and runs the same appends over every item. Filter text looks up
' parameters that are already on the command, so AppendParameters must run before
' AppendFilterBuffer. Each append chooses its separator by checking whether the StringBuilder is
' empty.
Namespace CardManager
''' <summary>
''' DbColumnInfo のListを扱うクラス
''' </summary>
Public Class DbColumnInfoArray
    Implements System.Collections.IEnumerable

    ''' <summary>
    ''' Backing array for every member. The parameterless constructor leaves it Nothing, so a
    ''' subclass that uses that constructor must assign the array before any other member runs.
    ''' </summary>
    Protected mItems() As DbColumnInfo = Nothing

    Protected Sub New()

    End Sub

    Public Sub New(ByVal Parameters() As DbColumnInfo)
        ' Keeps the caller's array itself, not a copy, so later changes to that array show through
        ' this object.
        mItems = Parameters
    End Sub

    Public ReadOnly Property Length() As Integer
        Get
            Return mItems.Length
        End Get
    End Property

    ''' <summary>
    ''' Keeps only columns that are not auto-increment and have a parameter name. The result shares
    ''' the same DbColumnInfo objects as this array. An empty array gives an empty result.
    ''' </summary>
    Public Function ExceptAutoIncrement() As DbColumnInfoArray
        Dim list As New System.Collections.Generic.List(Of DbColumnInfo)

        For Each p In mItems
            If Not p.AutoIncrement AndAlso _
            Not String.IsNullOrEmpty(p.ParameterName) Then
                list.Add(p)
            End If
        Next

        Return New DbColumnInfoArray(list.ToArray)
    End Function

    ''' <summary>
    ''' Keeps columns with a parameter name whose value in Source is not null. Source must
    ''' contain every such ColumnName, or the DataRow indexer throws.
    ''' </summary>
    Public Function ExceptNullValue(ByVal Source As System.Data.DataRow) As DbColumnInfoArray
        Dim list As New System.Collections.Generic.List(Of DbColumnInfo)

        For Each p In mItems
            If Not String.IsNullOrEmpty(p.ParameterName) Then
                If Source(p.ColumnName) IsNot DBNull.Value Then
                    list.Add(p)
                End If
            End If
        Next

        Return New DbColumnInfoArray(list.ToArray)
    End Function

    ''' <summary>
    ''' Chooses INSERT columns from Source's current values. Auto-increment and unnamed columns are
    ''' dropped, and so is a non-nullable column whose value is DBNull. For example, with nullable A
    ''' = DBNull, non-nullable B = DBNull and C = 3, the result holds A and C.
    ''' </summary>
    Public Function ExtructForInsert(ByVal Source As System.Data.DataRow) As DbColumnInfoArray
        Dim list As New System.Collections.Generic.List(Of DbColumnInfo)

        For Each p In mItems
            If Not p.AutoIncrement AndAlso _
            Not String.IsNullOrEmpty(p.ParameterName) Then
                If Source(p.ColumnName) IsNot DBNull.Value OrElse p.IsNullable Then
                    list.Add(p)
                End If
            End If
        Next

        Return New DbColumnInfoArray(list.ToArray)
    End Function

    ''' <summary>
    ''' Chooses SET columns for an UPDATE. Only columns whose current value differs from the
    ''' Original version are kept, so Source must have an Original version or the DataRow indexer
    ''' throws.
    ''' </summary>
    Public Function ExtructForUpdate(ByVal Source As System.Data.DataRow) As DbColumnInfoArray
        Dim list As New System.Collections.Generic.List(Of DbColumnInfo)
        Dim value As Object
        Dim np As DbColumnInfo

        For Each p In mItems
            If Not p.AutoIncrement AndAlso _
            Not String.IsNullOrEmpty(p.ParameterName) Then
                value = Source(p.ColumnName)
                ' Equals also handles DBNull, so a change from 5 to DBNull, or back, counts as a
                ' change, while 5 to 5 is skipped.
                If Not value.Equals(Source(p.ColumnName, DataRowVersion.Original)) Then
                    If value IsNot DBNull.Value OrElse p.IsNullable Then
                        list.Add(p)
                    Else
                        ' A non-nullable column that changed to DBNull is kept as a clone with no
                        ' parameter name, and the shared item is left untouched. Without a
                        ' parameter name, the clone gets no SET entry from
                        ' DbColumnInfo.AppendUpdateColumnListBuffer and no parameter from
                        ' AppendParameters.
                        np = p.Clone
                        np.ParameterName = Nothing
                        list.Add(np)
                    End If
                End If
            End If
        Next

        Return New DbColumnInfoArray(list.ToArray)
    End Function

    ''' <summary>
    ''' Each item adds its own comma when the buffer is not empty, so a non-empty Buffer is
    ''' continued rather than restarted. With Prefix "t" and columns A and B, the text is
    ''' "t.[A],t.[B]".
    ''' </summary>
    Public Function AppendColumnListBuffer( _
    ByVal Buffer As System.Text.StringBuilder, _
    Optional ByVal Prefix As String = Nothing) As System.Text.StringBuilder

        For Each p In mItems
            p.AppendColumnListBuffer(Buffer, Prefix)
        Next

        Return Buffer
    End Function

    ''' <summary>
    ''' Seeds a new buffer with ListText, so the first column is appended after it with a leading
    ''' comma.
    ''' </summary>
    Public Function AppendColumnListBuffer( _
    ByVal ListText As String, _
    Optional ByVal Prefix As String = Nothing) As System.Text.StringBuilder
        Dim buffer As New System.Text.StringBuilder()
        If Not String.IsNullOrEmpty(ListText) Then buffer.Append(ListText)
        Return AppendColumnListBuffer(buffer, Prefix)
    End Function

    Public Function GetColumnListBuffer(Optional ByVal Prefix As String = Nothing) As System.Text.StringBuilder
        Dim buffer As New System.Text.StringBuilder
        Return AppendColumnListBuffer(buffer, Prefix)
    End Function

    Public Function GetColumnListText(Optional ByVal Prefix As String = Nothing) As String

        Return GetColumnListBuffer(Prefix).ToString

    End Function

    ''' <summary>
    ''' Adds one condition for each item whose parameter is already on Command. Parameter values
    ''' must be set before this call, because a DBNull value becomes IS NULL. Items without a
    ''' matching parameter add nothing.
    ''' </summary>
    Public Function AppendFilterBuffer( _
    ByVal Command As System.Data.Common.DbCommand, _
    ByVal Buffer As System.Text.StringBuilder, _
    Optional ByVal Prefix As String = Nothing) As System.Text.StringBuilder

        For Each p In mItems
            p.AppendFilterBuffer(Command, Buffer, Prefix)
        Next

        Return Buffer
    End Function

    ''' <summary>
    ''' A non-empty FilterText makes the first condition start with " AND " instead of " WHERE ", so
    ''' this text should hold earlier conditions only, not a whole statement.
    ''' </summary>
    Public Function AppendFilterBuffer( _
    ByVal FilterText As String, _
    ByVal Command As System.Data.Common.DbCommand, _
    Optional ByVal Prefix As String = Nothing) As System.Text.StringBuilder
        Dim buffer As New System.Text.StringBuilder()
        If Not String.IsNullOrEmpty(FilterText) Then buffer.Append(FilterText)
        Return AppendFilterBuffer(Command, buffer, Prefix)
    End Function

    Public Function GetFilterBuffer( _
        ByVal Command As System.Data.Common.DbCommand, _
        Optional ByVal Prefix As String = Nothing) As System.Text.StringBuilder
        Dim buffer As New System.Text.StringBuilder
        Return AppendFilterBuffer(Command, buffer, Prefix)
    End Function

    Public Function GetFilterText( _
        ByVal Command As System.Data.Common.DbCommand, _
        Optional ByVal Prefix As String = Nothing) As String

        Return GetFilterBuffer(Command, Prefix).ToString

    End Function

    ''' <summary>
    ''' Works like AppendColumnListBuffer but skips columns without a parameter name. This keeps it
    ''' in step, item for item, with AppendInsertValueListBuffer and with the parameters that
    ''' AppendParameters adds.
    ''' </summary>
    Public Function AppendInsertColumnListBuffer( _
        ByVal Buffer As System.Text.StringBuilder, _
        Optional ByVal Prefix As String = Nothing) As System.Text.StringBuilder

        For Each p In mItems
            If Not String.IsNullOrEmpty(p.ParameterName) Then
                p.AppendColumnListBuffer(Buffer, Prefix)
            End If
        Next

        Return Buffer
    End Function

    Public Function AppendInsertColumnListBuffer( _
        ByVal ListText As String, _
        Optional ByVal Prefix As String = Nothing) As System.Text.StringBuilder
        Dim buffer As New System.Text.StringBuilder()
        If Not String.IsNullOrEmpty(ListText) Then buffer.Append(ListText)
        Return AppendInsertColumnListBuffer(buffer, Prefix)
    End Function

    Public Function GetInsertColumnListBuffer( _
        Optional ByVal Prefix As String = Nothing) As System.Text.StringBuilder
        Dim buffer As New System.Text.StringBuilder
        Return AppendInsertColumnListBuffer(buffer, Prefix)
    End Function

    Public Function GetInsertColumnListText( _
        Optional ByVal Prefix As String = Nothing) As String
        Return GetInsertColumnListBuffer(Prefix).ToString
    End Function

    Public Function AppendInsertValueListBuffer( _
        ByVal Buffer As System.Text.StringBuilder) As System.Text.StringBuilder

        For Each p In mItems
            p.AppendParameterNameListBuffer(Buffer)
        Next

        Return Buffer
    End Function

    Public Function AppendInsertValueListBuffer( _
        ByVal ListText As String) As System.Text.StringBuilder
        Dim buffer As New System.Text.StringBuilder()
        If Not String.IsNullOrEmpty(ListText) Then buffer.Append(ListText)
        Return AppendInsertValueListBuffer(buffer)
    End Function

    Public Function GetInsertValueListBuffer() As System.Text.StringBuilder
        Dim buffer As New System.Text.StringBuilder
        Return AppendInsertValueListBuffer(buffer)
    End Function

    Public Function GetInsertValueListText() As String
        Return GetInsertValueListBuffer().ToString
    End Function

    Public Function AppendUpdateColumnListBuffer( _
        ByVal Buffer As System.Text.StringBuilder) As System.Text.StringBuilder

        For Each p In mItems
            If String.IsNullOrEmpty(p.ColumnName) Then
                p.AppendUpdateColumnListBuffer(Buffer, "DEFAULT")
            Else
                p.AppendUpdateColumnListBuffer(Buffer)
            End If
        Next

        Return Buffer
    End Function

    Public Function AppendUpdateColumnListBuffer( _
    ByVal ListText As String) As System.Text.StringBuilder
        Dim buffer As New System.Text.StringBuilder()
        If Not String.IsNullOrEmpty(ListText) Then buffer.Append(ListText)
        Return AppendUpdateColumnListBuffer(buffer)
    End Function

    Public Function GetUpdateColumnListBuffer() As System.Text.StringBuilder
        Dim buffer As New System.Text.StringBuilder
        Return AppendUpdateColumnListBuffer(buffer)
    End Function

    Public Function GetUpdateColumnListText() As String
        Return GetUpdateColumnListBuffer().ToString
    End Function

    Default Public ReadOnly Property Item(ByVal Index As Integer) As DbColumnInfo
        Get
            Return mItems(Index)
        End Get
    End Property

    ''' <summary>
    ''' Linear search that returns the first item whose ColumnName matches. An empty name, or no
    ''' match, throws ArgumentException rather than returning Nothing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal ColumnName As String) As DbColumnInfo
        Get
            Dim p As DbColumnInfo

            If String.IsNullOrEmpty(ColumnName) Then
                Throw New ArgumentException("コラム名を指定して下さい。")
            Else
                For Each p In mItems
                    If p.ColumnName = ColumnName Then
                        Return p
                    End If
                Next

                Throw New ArgumentException("コラム " & ColumnName & " はありません。")
            End If
        End Get
    End Property

    ''' <summary>
    ''' Deep copy: each item is cloned, so changing the copy's items leaves this array alone. An
    ''' empty array gives last = -1 and an empty params array.
    ''' </summary>
    Public Function Clone() As DbColumnInfoArray
        Dim last As Integer = mItems.Length - 1
        Dim params(last) As DbColumnInfo

        For I As Integer = 0 To last
            params(I) = mItems(I).Clone
        Next

        Return New DbColumnInfoArray(params)
    End Function

    ''' <summary>
    ''' Builds the parameters through the Command's own provider. OLE DB binds parameters by
    ''' position, so this order must match the placeholders in the SQL text. If Source is Nothing,
    ''' or its value is Nothing for a column that does not allow nulls, the parameter's Value is
    ''' left unset.
    ''' </summary>
    Public Overridable Function AppendParameters( _
    ByVal Command As System.Data.Common.DbCommand, _
    ByVal Source As System.Data.DataRow) As System.Data.Common.DbCommand

        Dim param As System.Data.Common.DbParameter
        Dim paraValue As Object = Nothing

        With Command.Parameters
            For Each p In mItems
                If Not String.IsNullOrEmpty(p.ParameterName) Then
                    param = Command.CreateParameter()
                    param.ParameterName = p.ParameterName
                    param.DbType = p.DbType
                    ' A Size of 0 or less leaves the parameter's Size as CreateParameter made it.
                    If p.Size > 0 Then param.Size = p.Size
                    param.IsNullable = p.IsNullable

                    If Source IsNot Nothing Then
                        paraValue = Source(p.ColumnName)
                        If paraValue Is Nothing Then
                            If p.IsNullable Then param.Value = System.DBNull.Value
                        Else
                            param.Value = paraValue
                        End If
                    End If

                    ' Parameters are added in item order, which is the same order the column and
                    ' value lists are written in.
                    .Add(param)
                End If
            Next
        End With

        Return Command
    End Function

    ''' <summary>
    ''' Adds typed parameters with no values, ready for SetParameterValues to fill from a row later.
    ''' </summary>
    Public Overridable Function AppendParameters( _
    ByVal Command As System.Data.Common.DbCommand) As System.Data.Common.DbCommand

        Return AppendParameters(Command, Nothing)
    End Function

    ''' <summary>
    ''' Fills only the parameters already on Command, using Source in the given row version. Names
    ''' missing from the command, such as one that AppendFilterBuffer removed for IS NULL, are
    ''' skipped. Passing DataRowVersion.Original reads the values as they were before edits.
    ''' </summary>
    Public Overridable Function SetParameterValues( _
    ByVal Command As System.Data.Common.DbCommand, _
    ByVal Source As System.Data.DataRow, _
    Optional ByVal Version As System.Data.DataRowVersion = DataRowVersion.Current) As System.Data.Common.DbCommand
        With Command
            For Each p In mItems
                If Not String.IsNullOrEmpty(p.ParameterName) AndAlso _
                .Parameters.Contains(p.ParameterName) Then
                    .Parameters(p.ParameterName).Value = _
                        Source(p.ColumnName, Version)
                End If
            Next
        End With

        Return Command
    End Function

    ''' <summary>
    ''' Reuses one OleDbColumnInfo as a scratch object. CopyFrom overwrites its fields with each
    ''' item's fields, and the scratch object then appends that column's definition. Only the
    ''' closing parenthesis is added here, so with no items the text is just ")".
    ''' </summary>
    Public Overridable Function GetCreateOleDbColumnListBuffer() As System.Text.StringBuilder
        Dim c As OleDbColumnInfo = _
            New OleDbColumnInfo(String.Empty, _
                                String.Empty, _
                                GetType(Int32), _
                                OleDb.OleDbType.Integer)
        Dim buff As New System.Text.StringBuilder

        For Each cd In mItems
            c.CopyFrom(cd)
            c.AppendCreateColumnListBuffer(buff)
        Next

        Return buff.Append(")")
    End Function

    Public Overridable Function GetCreateOleDbColumnListText() As String
        Return GetCreateOleDbColumnListBuffer.ToString
    End Function

    ''' <summary>
    ''' Same as the OLE DB version, but through a SqlColumnInfo scratch object.
    ''' </summary>
    Public Overridable Function GetCreateSqlColumnListBuffer() As System.Text.StringBuilder
        Dim c As SqlColumnInfo = _
            New SqlColumnInfo(Nothing, _
                              Nothing, _
                              GetType(Int32), _
                              System.Data.SqlDbType.Int)
        Dim buff As New System.Text.StringBuilder

        For Each cd In mItems
            c.CopyFrom(cd)
            c.AppendCreateColumnListBuffer(buff)
        Next

        Return buff.Append(")")
    End Function

    Public Overridable Function GetCreateSqlColumnListText() As String
        Return GetCreateSqlColumnListBuffer.ToString
    End Function

    ''' <summary>
    ''' Enumerates the backing array directly, so For Each sees the items in stored order.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return mItems.GetEnumerator
    End Function

End Class

''' <summary>
''' コラムの定義情報
''' </summary>
Public Class DbColumnInfo
    ''' <summary>
    ''' Written in brackets into column lists, SET text and WHERE text, and used as the key when
    ''' reading values from a DataRow.
    ''' </summary>
    Public ColumnName As String = Nothing
    ''' <summary>
    ''' Used as the placeholder in SQL text and as the DbParameter name. An empty value leaves the
    ''' column out of parameters, VALUES lists, filters and parameterised SET entries.
    ''' </summary>
    Public ParameterName As String = Nothing
    Public DataType As Type = Nothing
    ''' <summary>
    ''' Backing store for DbType, kept as an integer that subclasses can read directly.
    ''' </summary>
    Protected mDbTypeValue As Integer = -1
    Public IsNullable As Boolean = False
    Public Size As Integer = 0
    Public AutoIncrement As Boolean = False
    ''' <summary>
    ''' Written between the column and the parameter in filter text. CopyFrom leaves the target's
    ''' own value, and Clone resets it to "=".
    ''' </summary>
    Public ComparisonOperator As String
    ''' <summary>
    ''' When set, column lists write "[OriginalName] AS [ColumnName]", so the selected column gets
    ''' ColumnName as its alias.
    ''' </summary>
    Public OriginalName As String

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Every other public overload chains to this one, and ComparisonOperator starts as "=" here.
    ''' </summary>
    Public Sub New(ByVal ColumnName As String, _
                   ByVal ParameterName As String, _
                   ByVal DataType As Type, _
                   ByVal DbType As System.Data.DbType, _
                   ByVal IsNullable As Boolean, _
                   ByVal Size As Integer, _
                   ByVal AutoIncrement As Boolean, _
                   Optional ByVal OriginalName As String = Nothing)
        Me.ColumnName = ColumnName
        Me.ParameterName = ParameterName
        Me.DataType = DataType
        mDbTypeValue = CInt(DbType)
        Me.IsNullable = IsNullable
        Me.Size = Size
        Me.AutoIncrement = AutoIncrement
        Me.OriginalName = OriginalName
        Me.ComparisonOperator = "="
    End Sub

    ''' <summary>
    ''' The shorter overloads set IsNullable and AutoIncrement to False and Size to 0 unless those
    ''' are given.
    ''' </summary>
    Public Sub New(ByVal ColumnName As String, _
                   ByVal ParameterName As String, _
                   ByVal DataType As Type, _
                   ByVal DbType As System.Data.DbType, _
                   ByVal Size As Integer, _
                   Optional ByVal OriginalName As String = Nothing)
        Me.New(ColumnName, ParameterName, DataType, DbType, False, Size, False, OriginalName)
    End Sub

    Public Sub New(ByVal ColumnName As String, _
                   ByVal ParameterName As String, _
                   ByVal DataType As Type, _
                   ByVal DbType As System.Data.DbType, _
                   ByVal IsNullable As Boolean, _
                   ByVal AutoIncrement As Boolean, _
                   Optional ByVal OriginalName As String = Nothing)
        Me.New(ColumnName, ParameterName, DataType, DbType, IsNullable, 0, AutoIncrement, OriginalName)
    End Sub

    Public Sub New(ByVal ColumnName As String, _
                   ByVal ParameterName As String, _
                   ByVal DataType As Type, _
                   ByVal DbType As System.Data.DbType, _
                   ByVal AutoIncrement As Boolean, _
                   Optional ByVal OriginalName As String = Nothing)
        Me.New(ColumnName, ParameterName, DataType, DbType, False, 0, AutoIncrement, OriginalName)
    End Sub

    Public Sub New(ByVal ColumnName As String, _
                   ByVal ParameterName As String, _
                   ByVal DataType As Type, _
                   ByVal DbType As System.Data.DbType, _
                   Optional ByVal OriginalName As String = Nothing)
        Me.New(ColumnName, ParameterName, DataType, DbType, False, 0, False, OriginalName)
    End Sub

    ''' <summary>
    ''' Overridable, and CopyFrom and Clone read and write through this property rather than the
    ''' field, so an override applies to them too.
    ''' </summary>
    Public Overridable Property DbType() As System.Data.DbType
        Get
            Return CType(mDbTypeValue, System.Data.DbType)
        End Get
        Set(ByVal Value As System.Data.DbType)
            mDbTypeValue = CInt(Value)
        End Set
    End Property

    ''' <summary>
    ''' Copies every field except ComparisonOperator. Because DbType is written through the
    ''' property, a subclass target's setter is applied.
    ''' </summary>
    Public Sub CopyFrom(ByVal Source As DbColumnInfo)
        ColumnName = Source.ColumnName
        ParameterName = Source.ParameterName
        DataType = Source.DataType
        DbType = Source.DbType
        IsNullable = Source.IsNullable
        Size = Source.Size
        AutoIncrement = Source.AutoIncrement
        OriginalName = Source.OriginalName
    End Sub

    ''' <summary>
    ''' Always builds a base DbColumnInfo, even when called on a subclass.
    ''' </summary>
    Public Function Clone() As DbColumnInfo
        Return New DbColumnInfo(ColumnName, _
                       ParameterName, _
                       DataType, _
                       DbType, _
                       IsNullable, _
                       Size, _
                       AutoIncrement, _
                       OriginalName)
    End Function

    ''' <summary>
    ''' Only the name and type go into the DataColumn. Nullability, size and auto-increment are not
    ''' applied.
    ''' </summary>
    Public Function CreateColumn() As System.Data.DataColumn
        Return New System.Data.DataColumn(ColumnName, DataType)
    End Function

    Public Function AppendFilterBuffer( _
    ByVal Command As System.Data.Common.DbCommand, _
    ByVal Buffer As System.Text.StringBuilder, _
    Optional ByVal Prefix As String = Nothing) As System.Text.StringBuilder
        Dim param As System.Data.Common.DbParameter

        If Not String.IsNullOrEmpty(ParameterName) AndAlso _
        Command.Parameters.Contains(ParameterName) Then
            With Command.Parameters
                param = .Item(ParameterName)

                Dim sep As String
                If Buffer.Length = 0 Then
                    sep = " WHERE "
                Else
                    sep = " AND "
                End If

                Buffer.Append(sep)
                If Not String.IsNullOrEmpty(Prefix) Then
                    Buffer.Append(Prefix)
                    Buffer.Append(".")
                End If
                Buffer.Append("["c)
                Buffer.Append(ColumnName)
                Buffer.Append("]"c)
                ' A parameter whose Value was never set is not DBNull, so it still gets a
                ' comparison.
                If param.Value IsNot System.DBNull.Value Then
                    Buffer.Append(ComparisonOperator)
                    Buffer.Append(ParameterName)
                Else
                    Buffer.Append(" IS NULL")
                    ' The IS NULL form has no placeholder, so its parameter is removed to keep the
                    ' command's parameters matched one for one with the placeholders in the text.
                    .Remove(param)
                End If
            End With
        End If

        Return Buffer
    End Function

    Public Function AppendFilterBuffer( _
    ByVal FilterText As String, _
    ByVal Command As System.Data.Common.DbCommand, _
    Optional ByVal Prefix As String = Nothing) As System.Text.StringBuilder
        Dim buffer As New System.Text.StringBuilder()
        If Not String.IsNullOrEmpty(FilterText) Then buffer.Append(FilterText)
        Return AppendFilterBuffer(Command, buffer, Prefix)
    End Function

    ''' <summary>
    ''' The separator is decided before the prefix is added and is used only once, so the comma goes
    ''' before "t." rather than after it.
    ''' </summary>
    Public Function AppendColumnListBuffer( _
    ByVal Buffer As System.Text.StringBuilder, _
    Optional ByVal Prefix As String = Nothing) As System.Text.StringBuilder
        Dim sep As String
        If Buffer.Length > 0 Then
            sep = ","
        Else
            sep = Nothing
        End If
        If Not String.IsNullOrEmpty(Prefix) Then
            Buffer.Append(sep)
            Buffer.Append(Prefix)
            Buffer.Append(".")
            sep = Nothing
        End If

        ' With OriginalName "X" and Prefix "t", column A is written as "t.[X] AS [A]". The prefix
        ' qualifies the original name, and the alias follows.
        Dim op As String = OriginalName
        If Not String.IsNullOrEmpty(op) Then
            Buffer.Append(sep)
            Buffer.Append("["c)
            Buffer.Append(op)
            Buffer.Append("]"c)
            Buffer.Append(" AS ")
            sep = Nothing
        End If

        Buffer.Append(sep)
        Buffer.Append("["c)
        Buffer.Append(ColumnName)
        Buffer.Append("]"c)

        Return Buffer
    End Function

    Public Function AppendColumnListBuffer( _
    ByVal ListText As String, _
    Optional ByVal Prefix As String = Nothing) As System.Text.StringBuilder
        Dim buffer As New System.Text.StringBuilder()
        If Not String.IsNullOrEmpty(ListText) Then buffer.Append(ListText)
        Return AppendColumnListBuffer(buffer, Prefix)
    End Function

    Public Function AppendParameterNameListBuffer( _
    ByVal Buffer As System.Text.StringBuilder) As System.Text.StringBuilder

        ' Unnamed columns add nothing, not even a separator.
        If Not String.IsNullOrEmpty(ParameterName) Then
            If Buffer.Length > 0 Then
                Buffer.Append(",")
            End If

            Buffer.Append(ParameterName)
        End If

        Return Buffer
    End Function

    Public Function AppendParameterNameListBuffer( _
    ByVal ListText As String) As System.Text.StringBuilder

        Dim buffer As New System.Text.StringBuilder()
        If Not String.IsNullOrEmpty(ListText) Then buffer.Append(ListText)
        Return AppendParameterNameListBuffer(buffer)
    End Function

    ''' <summary>
    ''' Starts with " SET " on an empty buffer and a comma after that. A non-Nothing Value is
    ''' written literally in place of the parameter name, and it also lets a column without a
    ''' parameter name be written.
    ''' </summary>
    Public Function AppendUpdateColumnListBuffer( _
    ByVal Buffer As System.Text.StringBuilder, _
    Optional ByVal Value As String = Nothing) As System.Text.StringBuilder

        If Value IsNot Nothing OrElse Not String.IsNullOrEmpty(ParameterName) Then
            Dim sep As String
            If Buffer.Length = 0 Then
                sep = " SET "
            Else
                sep = ","
            End If

            Buffer.Append(sep)
            Buffer.Append("["c)
            Buffer.Append(ColumnName)
            Buffer.Append("]"c)
            Buffer.Append("=")
            If Value Is Nothing Then
                Buffer.Append(ParameterName)
            Else
                Buffer.Append(Value)
            End If
        End If

        Return Buffer
    End Function

    Public Function AppendUpdateColumnListBuffer( _
    ByVal ListText As String, _
    Optional ByVal Value As String = Nothing) As System.Text.StringBuilder

        Dim buffer As New System.Text.StringBuilder()
        If Not String.IsNullOrEmpty(ListText) Then buffer.Append(ListText)
        Return AppendUpdateColumnListBuffer(buffer, Value)
    End Function

End Class

End Namespace
