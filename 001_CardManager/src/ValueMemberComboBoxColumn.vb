Namespace CardManager
''' <summary>
''' Under Mono, DataGridViewComboBoxCell shows its raw value (an Id) rather than the DisplayMember
''' of the matching DataSource item, and commits the chosen item's text as the value; cells made
''' before the column's DataSource was set get no list. These cells read the column's DataSource,
''' ValueMember and DisplayMember and map between value and text, as .NET does.
''' </summary>
Public Class ValueMemberComboBoxColumn
    Inherits DataGridViewComboBoxColumn

    Public Sub New()
        CellTemplate = New ValueMemberComboBoxCell()
    End Sub

End Class

Public Class ValueMemberComboBoxCell
    Inherits DataGridViewComboBoxCell

    Private ReadOnly Property Column As DataGridViewComboBoxColumn
        Get
            Dim Owner = TryCast(OwningColumn, DataGridViewComboBoxColumn)
            If Owner Is Nothing OrElse Owner.CellTemplate Is Me Then Return Nothing
            Return Owner
        End Get
    End Property

    Public Overrides Property DataSource As Object
        Get
            If Column Is Nothing Then Return MyBase.DataSource
            Return Column.DataSource
        End Get
        Set(ByVal value As Object)
            MyBase.DataSource = value
        End Set
    End Property

    Public Overrides Property DisplayMember As String
        Get
            If Column Is Nothing Then Return MyBase.DisplayMember
            Return Column.DisplayMember
        End Get
        Set(ByVal value As String)
            MyBase.DisplayMember = value
        End Set
    End Property

    Public Overrides Property ValueMember As String
        Get
            If Column Is Nothing Then Return MyBase.ValueMember
            Return Column.ValueMember
        End Get
        Set(ByVal value As String)
            MyBase.ValueMember = value
        End Set
    End Property

    ''' <summary>
    ''' The member Wanted of the first DataSource item whose member Key reads as Value, or Nothing.
    ''' </summary>
    Private Function Lookup(ByVal Key As String, ByVal Value As Object, ByVal Wanted As String) As Object
        If DataSource Is Nothing OrElse Value Is Nothing OrElse IsDBNull(Value) Then Return Nothing
        Dim Properties = ListBindingHelper.GetListItemProperties(DataSource)
        For Each Item In CType(ListBindingHelper.GetList(DataSource), IEnumerable)
            If Properties(Key).GetValue(Item).ToString() = Value.ToString() Then
                Return Properties(Wanted).GetValue(Item)
            End If
        Next
        Return Nothing
    End Function

    Protected Overrides Function GetFormattedValue(ByVal value As Object, ByVal rowIndex As Integer, _
                                                   ByRef cellStyle As DataGridViewCellStyle, _
                                                   ByVal valueTypeConverter As System.ComponentModel.TypeConverter, _
                                                   ByVal formattedValueTypeConverter As System.ComponentModel.TypeConverter, _
                                                   ByVal context As DataGridViewDataErrorContexts) As Object
        Dim Text = Lookup(ValueMember, value, DisplayMember)
        If Text IsNot Nothing Then value = Text
        Return MyBase.GetFormattedValue(value, rowIndex, cellStyle, valueTypeConverter, formattedValueTypeConverter, context)
    End Function

    Public Overrides Function ParseFormattedValue(ByVal formattedValue As Object, ByVal cellStyle As DataGridViewCellStyle, _
                                                  ByVal formattedValueTypeConverter As System.ComponentModel.TypeConverter, _
                                                  ByVal valueTypeConverter As System.ComponentModel.TypeConverter) As Object
        Dim Value = Lookup(DisplayMember, formattedValue, ValueMember)
        If Value IsNot Nothing Then Return Value
        ' A list with no item chosen keeps the value.
        If CStr(formattedValue) = "" Then Return Me.Value
        Return MyBase.ParseFormattedValue(formattedValue, cellStyle, formattedValueTypeConverter, valueTypeConverter)
    End Function

    ''' <summary>
    ''' Mono reports every commit as a change, even of the same value, and the editor's handlers
    ''' reset a row's grade on a change of its material.
    ''' </summary>
    Protected Overrides Function SetValue(ByVal rowIndex As Integer, ByVal value As Object) As Boolean
        If Object.Equals(GetValue(rowIndex), value) Then Return True
        Return MyBase.SetValue(rowIndex, value)
    End Function

    ''' <summary>
    ''' The list opens on the cell's own item, not on the first one.
    ''' </summary>
    Public Overrides Sub InitializeEditingControl(ByVal rowIndex As Integer, ByVal initialFormattedValue As Object, _
                                                  ByVal dataGridViewCellStyle As DataGridViewCellStyle)
        MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle)
        Dim Editor = CType(DataGridView.EditingControl, ComboBox)
        Editor.SelectedIndex = Editor.FindStringExact(CStr(initialFormattedValue))
    End Sub

End Class
End Namespace
