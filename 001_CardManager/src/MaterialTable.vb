Namespace CardManager
''' <summary>
''' Typed table of the materials that a card needs to evolve from the step Index.
''' </summary>
Public Class MaterialTable
    Inherits TableBasedOnDataTable

    ''' <summary>
    ''' Name used when the table is built through the parameterless constructor.
    ''' </summary>
    Public Const DefaultTableName As String = "MaterialTable"
    ''' <summary>
    ''' These constants are the column names shared by the key definitions, the column definitions
    ''' and the accessors of MaterialTableRow. Renaming one changes the schema and the row lookups
    ''' together.
    ''' </summary>
    Public Const cidCardId As String = "CardId"
    Public Const cidIndex As String = "Index"
    Public Const cidMaterialId As String = "MaterialId"
    Public Const cidGradeId As String = "GradeId"
    Public Const cidCount As String = "Count"

    Public Sub New()
        ' Forwards to the named constructor, so the empty-name check and the whole setup run once,
        ' in one place.
        Me.New(DefaultTableName)
    End Sub

    Public Sub New(ByVal TableName As String)
        ' A Nothing or empty name throws before BeginInit, so no half-built schema is left behind.
        If String.IsNullOrEmpty(TableName) Then
            Throw New ArgumentException("テーブル名を指定してください。")
        Else
            ' BeginInit and EndInit (the DataTable's ISupportInitialize pair) bracket the
            ' definitions and InitializeSchema, so the setup is completed as one unit.
            BeginInit()

            With Me
                ' The key covers four of the five columns and leaves out Count. The same material
                ' can therefore appear once per grade at a given card and step. Each key parameter
                ' name (@Key_...) differs from the value parameter name of the same column. The
                ' four-argument constructor sets IsNullable False and Size 0, so every column here
                ' is NOT NULL.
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
                                                    OleDb.OleDbType.SmallInt), _
                                New OleDbColumnInfo(cidMaterialId, _
                                                    "@Key_MaterialId", _
                                                    GetType(Int32), _
                                                    OleDb.OleDbType.Integer), _
                                New OleDbColumnInfo(cidGradeId, _
                                                    "@Key_GradeId", _
                                                    GetType(Int32), _
                                                    OleDb.OleDbType.Integer) _
                            })
                ' The order CardId, Index, MaterialId, GradeId, Count sets the order of columns,
                ' value lists and positional parameters.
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
                                New OleDbColumnInfo(cidMaterialId, _
                                                    "@MaterialId", _
                                                    GetType(Int32), _
                                                    OleDb.OleDbType.Integer), _
                                New OleDbColumnInfo(cidGradeId, _
                                                    "@GradeId", _
                                                    GetType(Int32), _
                                                    OleDb.OleDbType.Integer), _
                                New OleDbColumnInfo(cidCount, _
                                                    "@Count", _
                                                    GetType(Int16), _
                                                    OleDb.OleDbType.SmallInt) _
                            })
            End With

            ' Runs only after both definition arrays are assigned, and it gets nothing but the
            ' table name.
            InitializeSchema(TableName)
            EndInit()
        End If
    End Sub

    ''' <summary>
    ''' The cast holds because Select allocates its result array from GetRowType.
    ''' </summary>
    Public Overloads Function [Select]( _
        ByVal FilterExpression As String) As MaterialTableRow()
        ' Deleted rows are left out of the result, as DataTable.Select does by default. A filter
        ' that matches nothing gives an empty array, not Nothing.
        Return CType(MyBase.Select(FilterExpression), MaterialTableRow())
    End Function

    Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
        ' Every row made by NewRow comes from here, so each row in the table is a
        ' MaterialTableRow. Together with GetRowType, this is what lets the casts in Select hold.
        Return New MaterialTableRow(builder)
    End Function

    Protected Overrides Function GetRowType() As System.Type
        ' Must name the same class that NewRowFromBuilder creates. If the two disagree, the cast
        ' of the Select result fails.
        Return GetType(MaterialTableRow)
    End Function

End Class

''' <summary>
''' Typed accessors over the row's string indexer. The Index column has no accessor here, so it is
''' read through the indexer with cidIndex.
''' </summary>
Public Class MaterialTableRow
    Inherits DataRow

    ''' <summary>
    ''' Protected Friend, so rows are only made by the table through its DataRowBuilder.
    ''' </summary>
    Protected Friend Sub New(ByVal builder As DataRowBuilder)
        MyBase.New(builder)
    End Sub

    Public Property CardId() As Int32
        Get
            ' CType of a DBNull throws InvalidCastException. A new row read before CardId is set
            ' throws here rather than returning 0.
            Return CType(Me(MaterialTable.cidCardId), Int32)
        End Get
        Set(ByVal value As Int32)
            Me(MaterialTable.cidCardId) = value
        End Set
    End Property

    Public Property MaterialId() As Int32
        Get
            Return CType(Me(MaterialTable.cidMaterialId), Int32)
        End Get
        Set(ByVal value As Int32)
            Me(MaterialTable.cidMaterialId) = value
        End Set
    End Property

    Public Property GradeId() As Int32
        Get
            Return CType(Me(MaterialTable.cidGradeId), Int32)
        End Get
        Set(ByVal value As Int32)
            Me(MaterialTable.cidGradeId) = value
        End Set
    End Property

    Public Property Count() As Int16
        Get
            ' Int16 matches the SmallInt column, so a count runs from -32768 to 32767.
            Return CType(Me(MaterialTable.cidCount), Int16)
        End Get
        Set(ByVal value As Int16)
            Me(MaterialTable.cidCount) = value
        End Set
    End Property

End Class

End Namespace
