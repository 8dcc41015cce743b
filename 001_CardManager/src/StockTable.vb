Namespace CardManager
''' <summary>
''' Typed table of the material stock per (AttributeId, MaterialId, GradeId).
''' </summary>
Public Class StockTable
    Inherits TableBasedOnDataTable

    ''' <summary>
    ''' Name used when the table is built through the parameterless constructor.
    ''' </summary>
    Public Const DefaultTableName As String = "StockTable"
    ''' <summary>
    ''' Column names shared by the definitions, the filter built in TableSelect and the
    ''' StockTableRow accessors.
    ''' </summary>
    Public Const cidAttributeId As String = "AttributeId"
    Public Const cidMaterialId As String = "MaterialId"
    Public Const cidGradeId As String = "GradeId"
    Public Const cidPresentBox As String = "PresentBox"
    Public Const cidCardBox As String = "CardBox"
    Public Const cidUsed As String = "Used"

    Public Sub New()
        ' Forwards to the named constructor, so its name check and setup run once.
        Me.New(DefaultTableName)
    End Sub

    Public Sub New(ByVal TableName As String)
        ' A Nothing or empty name throws before any setup, as in MaterialTable.
        If String.IsNullOrEmpty(TableName) Then
            Throw New ArgumentException("テーブル名を指定してください。")
        Else
            ' BeginInit and EndInit bracket the definitions and InitializeSchema so the setup is
            ' done as one unit.
            BeginInit()

            With Me
                ' The key is the three id columns, so one stock row stands for one attribute,
                ' material and grade. The three counts are plain values, and every column is NOT
                ' NULL through the four-argument constructor.
                .KeyDefinitions = _
                    New OleDbColumnInfoArray( _
                        New OleDbColumnInfo() _
                            { _
                                New OleDbColumnInfo(cidAttributeId, _
                                                    "@Key_AttributeId", _
                                                    GetType(Int32), _
                                                    OleDb.OleDbType.Integer), _
                                New OleDbColumnInfo(cidMaterialId, _
                                                    "@Key_MaterialId", _
                                                    GetType(Int32), _
                                                    OleDb.OleDbType.Integer), _
                                New OleDbColumnInfo(cidGradeId, _
                                                    "@Key_GradeId", _
                                                    GetType(Int32), _
                                                    OleDb.OleDbType.Integer) _
                            })
                ' The three key columns come first, in the same order as KeyDefinitions, and the
                ' three counts follow.
                .ColumnDefinitions = _
                    New OleDbColumnInfoArray( _
                        New OleDbColumnInfo() _
                            { _
                                New OleDbColumnInfo(cidAttributeId, _
                                                    "@AttributeId", _
                                                    GetType(Int32), _
                                                    OleDb.OleDbType.Integer), _
                                New OleDbColumnInfo(cidMaterialId, _
                                                    "@MaterialId", _
                                                    GetType(Int32), _
                                                    OleDb.OleDbType.Integer), _
                                New OleDbColumnInfo(cidGradeId, _
                                                    "@GradeId", _
                                                    GetType(Int32), _
                                                    OleDb.OleDbType.Integer), _
                                New OleDbColumnInfo(cidPresentBox, _
                                                    "@PresentBox", _
                                                    GetType(Int16), _
                                                    OleDb.OleDbType.SmallInt), _
                                New OleDbColumnInfo(cidCardBox, _
                                                    "@CardBox", _
                                                    GetType(Int16), _
                                                    OleDb.OleDbType.SmallInt), _
                                New OleDbColumnInfo(cidUsed, _
                                                    "@Used", _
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
    ''' A row created for a material that has no stock yet starts with 0 of each count.
    ''' </summary>
    Protected Overrides Sub SetupConstraints()
        ' The base setup runs first, then the defaults are added. A fresh row then reads 0 in all
        ' three counts, but its three id columns have no default and must be set before their
        ' getters are used.
        MyBase.SetupConstraints()

        With Me.Columns
            .Item(cidPresentBox).DefaultValue = 0
            .Item(cidCardBox).DefaultValue = 0
            .Item(cidUsed).DefaultValue = 0
        End With
    End Sub

    Public Overloads Function [Select]( _
        ByVal FilterExpression As String) As StockTableRow()
        ' Deleted rows are left out, as DataTable.Select does by default. No match gives an empty
        ' array.
        Return CType(MyBase.Select(FilterExpression), StockTableRow())
    End Function

    Private Function TableSelect( _
        ByVal AttributeId As Int32, _
        ByVal MaterialId As Int32, _
        ByVal GradeId As Int32) As StockTableRow()
        ' The integers are concatenated straight into the filter. For example, (1, 20, 3) gives
        ' "AttributeId=1 AND MaterialId=20 AND GradeId=3", and a negative id such as -2 reads as
        ' "=-2".
        Return [Select]("AttributeId=" & AttributeId & " AND MaterialId=" & MaterialId & " AND GradeId=" & GradeId)
    End Function

    ''' <summary>
    ''' Throws ArgumentException when the stock row is missing. Find returns Nothing instead.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item( _
        ByVal AttributeId As Int32, _
        ByVal MaterialId As Int32, _
        ByVal GradeId As Int32) As StockTableRow
        Get
            ' Should several rows match the three ids, the first one returned by Select is used
            ' and the others are ignored.
            Dim rows() As StockTableRow = TableSelect(AttributeId, MaterialId, GradeId)

            If rows.Length = 0 Then
                ' The message names the three ids that were looked up, in the order attribute,
                ' material, grade.
                Throw New ArgumentException("データテーブルに " & AttributeId & _
                                            ", " & MaterialId & _
                                            ", " & GradeId & _
                                            " が存在しません。")
            Else
                Return rows(0)
            End If
        End Get
    End Property

    Public Overloads Function Find( _
        ByVal AttributeId As Int32, _
        ByVal MaterialId As Int32, _
        ByVal GradeId As Int32) As StockTableRow
        ' Same lookup as Item, but a missing row gives Nothing instead of an exception. Callers
        ' that may meet a new material use this and then create the row.
        Dim rows() As StockTableRow = TableSelect(AttributeId, MaterialId, GradeId)

        If rows.Length > 0 Then
            Return rows(0)
        Else
            Return Nothing
        End If
    End Function

    Public Function NewStockTableRow() As StockTableRow
        ' The cast holds because NewRowFromBuilder makes every row a StockTableRow. As with
        ' DataTable.NewRow, the row is detached until it is added to Rows.
        Return CType(NewRow(), StockTableRow)
    End Function

    Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
        ' Every row made by NewRow comes from here, which is what the casts in Select and
        ' NewStockTableRow rely on.
        Return New StockTableRow(builder)
    End Function

    Protected Overrides Function GetRowType() As System.Type
        ' Must name the same class that NewRowFromBuilder creates, or the cast of the Select
        ' result fails.
        Return GetType(StockTableRow)
    End Function

End Class

''' <summary>
''' Typed accessors over the row's string indexer, one for each of the six columns.
''' </summary>
Public Class StockTableRow
    Inherits DataRow

    ''' <summary>
    ''' Protected Friend, so rows are only made by the table through its DataRowBuilder.
    ''' </summary>
    Protected Friend Sub New(ByVal builder As DataRowBuilder)
        MyBase.New(builder)
    End Sub

    Public Property AttributeId() As Int32
        Get
            ' A DBNull id, as in a new row whose ids were not yet set, throws InvalidCastException
            ' here.
            Return CType(Me(StockTable.cidAttributeId), Int32)
        End Get
        Set(ByVal value As Int32)
            Me(StockTable.cidAttributeId) = value
        End Set
    End Property

    Public Property MaterialId() As Int32
        Get
            Return CType(Me(StockTable.cidMaterialId), Int32)
        End Get
        Set(ByVal value As Int32)
            Me(StockTable.cidMaterialId) = value
        End Set
    End Property

    Public Property GradeId() As Int32
        Get
            Return CType(Me(StockTable.cidGradeId), Int32)
        End Get
        Set(ByVal value As Int32)
            Me(StockTable.cidGradeId) = value
        End Set
    End Property

    Public Property PresentBox() As Int16
        Get
            ' PresentBox, CardBox and Used start at 0 through the defaults in SetupConstraints, so
            ' their getters work on a new row.
            Return CType(Me(StockTable.cidPresentBox), Int16)
        End Get
        Set(ByVal value As Int16)
            ' Int16 matches the SmallInt column, so each count runs from -32768 to 32767.
            Me(StockTable.cidPresentBox) = value
        End Set
    End Property

    Public Property CardBox() As Int16
        Get
            Return CType(Me(StockTable.cidCardBox), Int16)
        End Get
        Set(ByVal value As Int16)
            Me(StockTable.cidCardBox) = value
        End Set
    End Property

    Public Property Used() As Int16
        Get
            Return CType(Me(StockTable.cidUsed), Int16)
        End Get
        Set(ByVal value As Int16)
            Me(StockTable.cidUsed) = value
        End Set
    End Property

End Class

End Namespace
