Namespace CardManager
''' <summary>
''' Under Mono a data-bound DataGridView mishandles its new-row placeholder: entering it adds an
''' item to the list at once and removes the placeholder while it holds the current cell, so that
''' committing the new row and moving on cancels the row or fails with ArgumentOutOfRangeException;
''' its cells cannot be committed, a committed new item is listed twice, DefaultValuesNeeded is
''' never raised, and Rows.Remove leaves the bound item in the list. This grid adds the item when
''' an edit of the placeholder begins, fills it through DefaultValuesNeeded and edits it in its own
''' row, drops it again when it is left unchanged, drops the second listing, and commits the item
''' when the grid is left. Edits of listed items are committed at once. Rows.Remove deletes the
''' bound item.
''' </summary>
Public Class BoundDataGridView
    Inherits DataGridView

    Private mList As DataView
    ''' <summary>
    ''' The item added from the placeholder, until a value of it is changed.
    ''' </summary>
    Private mAdded As DataRowView

    Private ReadOnly Property Manager As CurrencyManager
        Get
            Return CType(BindingContext(DataSource, DataMember), CurrencyManager)
        End Get
    End Property

    ''' <summary>
    ''' Mono sets the list's position to the placeholder's index, which the list lacks, and so moves
    ''' the current cell to the last item: it is put back. It also skips EditOnEnter there, which is
    ''' done when the user, not a reset of the list, brings the current cell there.
    ''' </summary>
    Protected Overrides Sub OnUserAddedRow(ByVal e As DataGridViewRowEventArgs)
        If CurrentCellAddress.Y <> NewRowIndex Then
            Dim Column As Integer = CurrentCellAddress.X
            Dim HadFocus As Boolean = ContainsFocus
            CancelEdit()
            If HadFocus Then Focus()
            CurrentCell = Rows(NewRowIndex).Cells(Column)
        ElseIf EditMode = DataGridViewEditMode.EditOnEnter AndAlso ContainsFocus AndAlso MouseButtons <> MouseButtons.None Then
            BeginEdit(True)
        End If
    End Sub

    ''' <summary>
    ''' An edit begins only while the grid has the focus: Mono begins one on EditOnEnter whenever
    ''' the current cell is set, and when the list is filtered anew it commits that edit to a row
    ''' that is gone.
    ''' </summary>
    Protected Overrides Sub OnCellBeginEdit(ByVal e As DataGridViewCellCancelEventArgs)
        If Not ContainsFocus Then
            e.Cancel = True
        ElseIf DataSource IsNot Nothing AndAlso e.RowIndex >= Manager.Count Then
            e.Cancel = True
            Manager.AddNew()
            Dim Added As DataGridViewRow = Rows(NewRowIndex - 1)
            OnDefaultValuesNeeded(New DataGridViewRowEventArgs(Added))
            mAdded = CType(Added.DataBoundItem, DataRowView)
            CurrentCell = Added.Cells(e.ColumnIndex)
            BeginEdit(True)
            Dim List As ComboBox = TryCast(EditingControl, ComboBox)
            If List IsNot Nothing Then List.SelectedIndex = List.FindStringExact(CStr(CurrentCell.FormattedValue))
        Else
            MyBase.OnCellBeginEdit(e)
        End If
    End Sub

    ''' <summary>
    ''' A changed value of a listed item is committed to its row at once: Mono commits the row only
    ''' when the list's position moves, not when the grid is left for a tab or closed.
    ''' </summary>
    Protected Overrides Sub OnCellEndEdit(ByVal e As DataGridViewCellEventArgs)
        Dim Item As DataRowView = TryCast(Rows(e.RowIndex).DataBoundItem, DataRowView)
        If Item IsNot Nothing AndAlso Not Item.IsNew Then Item.EndEdit()
        MyBase.OnCellEndEdit(e)
    End Sub

    ''' <summary>
    ''' Mono commits an untouched empty cell as a change to "".
    ''' </summary>
    Protected Overrides Sub OnCellValueChanged(ByVal e As DataGridViewCellEventArgs)
        If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 AndAlso mAdded IsNot Nothing AndAlso Rows(e.RowIndex).DataBoundItem Is mAdded Then
            If Rows(e.RowIndex).Cells(e.ColumnIndex).FormattedValue.ToString() <> "" Then mAdded = Nothing
        End If
        MyBase.OnCellValueChanged(e)
    End Sub

    ''' <summary>
    ''' Mono raises RowLeave and RowEnter also when the current cell moves inside one row, so the
    ''' added item is dropped only when another row is entered.
    ''' </summary>
    Protected Overrides Sub OnRowEnter(ByVal e As DataGridViewCellEventArgs)
        If mAdded IsNot Nothing AndAlso Rows(e.RowIndex).DataBoundItem IsNot mAdded Then DropUnchanged()
        MyBase.OnRowEnter(e)
    End Sub

    Private Sub DropUnchanged()
        If mAdded IsNot Nothing Then
            Dim Item As DataRowView = mAdded
            mAdded = Nothing
            BeginInvoke(New MethodInvoker(AddressOf Item.Delete))
        End If
    End Sub

    ''' <summary>
    ''' The grid rows past the end of the list, but the placeholder, stand for no item.
    ''' </summary>
    Private Sub List_ListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)
        If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then
            For Index As Integer = Rows.Count - 1 - If(AllowUserToAddRows, 1, 0) To mList.Count Step -1
                Rows.RemoveAt(Index)
            Next
        End If
    End Sub

    Protected Overrides Sub OnDataBindingComplete(ByVal e As DataGridViewBindingCompleteEventArgs)
        If mList IsNot Nothing Then RemoveHandler mList.ListChanged, AddressOf List_ListChanged
        mList = TryCast(ListBindingHelper.GetList(DataSource, DataMember), DataView)
        If mList IsNot Nothing Then AddHandler mList.ListChanged, AddressOf List_ListChanged
        MyBase.OnDataBindingComplete(e)
    End Sub

    Protected Overrides Sub OnLeave(ByVal e As EventArgs)
        ' The edit is ended first: a value typed into the added item is a change.
        Dim Ended As Boolean = DataSource IsNot Nothing AndAlso EndEdit()
        DropUnchanged()
        If Ended Then Manager.EndCurrentEdit()
        MyBase.OnLeave(e)
    End Sub

    ''' <summary>
    ''' Mono throws a failed commit of the current item out of the move of the current cell, where
    ''' .NET raises DataError.
    ''' </summary>
    Protected Overrides Function SetCurrentCellAddressCore(ByVal columnIndex As Integer, ByVal rowIndex As Integer, ByVal setAnchorCellAddress As Boolean, ByVal validateCurrentCell As Boolean, ByVal throughMouseClick As Boolean) As Boolean
        Try
            Return MyBase.SetCurrentCellAddressCore(columnIndex, rowIndex, setAnchorCellAddress, validateCurrentCell, throughMouseClick)
        Catch ex As DataException
            OnDataError(False, New DataGridViewDataErrorEventArgs(ex, CurrentCellAddress.X, Manager.Position, DataGridViewDataErrorContexts.Commit))
            Return False
        End Try
    End Function

    Protected Overrides Function CreateRowsInstance() As DataGridViewRowCollection
        Return New BoundRowCollection(Me)
    End Function

    Private Class BoundRowCollection
        Inherits DataGridViewRowCollection

        Public Sub New(ByVal Grid As DataGridView)
            MyBase.New(Grid)
        End Sub

        Public Overrides Sub Remove(ByVal dataGridViewRow As DataGridViewRow)
            Dim Item = TryCast(dataGridViewRow.DataBoundItem, DataRowView)
            If Item IsNot Nothing Then
                Item.Delete()
            Else
                MyBase.Remove(dataGridViewRow)
            End If
        End Sub

    End Class

End Class
End Namespace
