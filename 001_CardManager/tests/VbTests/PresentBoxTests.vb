''' <summary>
''' Tab 4: the present box's filters, edit mode, adding, soft deleting and cleaning up.
''' </summary>
Public Class PresentBoxTests
    Inherits FormTest

    Private Function Box() As DataGridView
        ' Each call switches to the fourth tab, index 3, before returning the grid.
        Ctl(Of TabControl)(Main, "tabMain").SelectedIndex = 3
        Application.DoEvents()
        Return Grid("dgvPresentBox")
    End Function

    ''' <summary>
    ''' Clicks tab 1 as a user does: the tabs take the focus first, so the grid is left.
    ''' </summary>
    Private Sub LeaveTab()
        Ctl(Of TabControl)(Main, "tabMain").Focus()
        Ctl(Of TabControl)(Main, "tabMain").SelectedIndex = 0
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub FiltersByMaterialNameGradeAndAttribute()
        Dim Presents = Box()
        ' The third present has no attribute, so its cell is empty.
        Assert.Equal({"火", "水", ""}, Column(Presents, "pbcolAttribute"))
        Ctl(Of ComboBox)(Main, "cbPresentMaterial").SelectedIndex = 1
        Assert.Equal({"クリスタル"}, Column(Presents, "pbcolName"))
        ' Typing オ in the name box adds オーブ alongside クリスタル rather than narrowing the list.
        Ctl(Of ComboBox)(Main, "cbPresentName").Text = "オ"
        Assert.Equal({"クリスタル", "オーブ"}, Column(Presents, "pbcolName"))
        Ctl(Of ComboBox)(Main, "cbPresentGrade").Text = "A"
        Assert.Equal({"オーブ"}, Column(Presents, "pbcolName"))
        ' Clearing the grade before picking 火 leaves the attribute as the only added condition.
        Ctl(Of ComboBox)(Main, "cbPresentGrade").Text = ""
        Ctl(Of ComboBox)(Main, "cbPresentAttribute").Text = "火"
        Assert.Equal({"クリスタル"}, Column(Presents, "pbcolName"))
    End Sub

    <Fact>
    Public Sub EditModeAddsAndChangesRowsSavedWhenTheTabIsLeft()
        Dim Presents = Box()
        Assert.Equal(DataGridViewEditMode.EditProgrammatically, Presents.EditMode)
        ' Checking edit mode switches the grid from programmatic editing to editing on enter.
        Ctl(Of CheckBox)(Main, "chkEditPresentBox").Checked = True
        Assert.Equal(DataGridViewEditMode.EditOnEnter, Presents.EditMode)
        ' The placeholder edit appends row 3, which the next two edits fill in.
        EditCell(Presents, -1, "pbcolName", "オーブ")
        ' Typed as ss, the grade is saved as SS.
        EditCell(Presents, 3, "pbcolGrade", "ss")
        EditCell(Presents, 3, "pbcolAttribute", "雷")
        ' A blank attribute on row 1 is saved as NULL.
        EditCell(Presents, 1, "pbcolAttribute", " ")
        LeaveTab()
        ' The added row is expected to get Id 5, with Deleted 0 and attribute 雷 stored as 3.
        Assert.Equal("オーブ|SS|3|0", Query("SELECT Name||'|'||Grade||'|'||AttributeId||'|'||Deleted FROM PresentBox WHERE Id=5"))
        Assert.Equal(DBNull.Value, Query("SELECT AttributeId FROM PresentBox WHERE Id=2"))
        ' Leaving the tab also turns edit mode off again.
        Assert.False(Ctl(Of CheckBox)(Main, "chkEditPresentBox").Checked)
    End Sub

    <Fact>
    Public Sub ANewRowEnteredEmptyIsKeptWhileTheCurrentCellMovesInsideIt()
        Dim Presents = Box()
        Ctl(Of CheckBox)(Main, "chkEditPresentBox").Checked = True
        Presents.Focus()
        ' Enters the placeholder row without typing anything, then edits its cells through row 3.
        Presents.CurrentCell = Presents.Rows(Presents.NewRowIndex).Cells("pbcolName")
        Presents.BeginEdit(True)
        Application.DoEvents()
        EditCell(Presents, 3, "pbcolGrade", "s")
        EditCell(Presents, 3, "pbcolName", "オーブ")
        LeaveTab()
        ' The row entered empty must be kept while its cells are filled, and it is saved with the
        ' later grade and name.
        Assert.Equal("オーブ|S", Query("SELECT Name||'|'||Grade FROM PresentBox WHERE Id=5"))
    End Sub

    <Fact>
    Public Sub DeleteFlagsARowShowAllListsItAndCleanUpRemovesFlaggedRows()
        Dim Presents = Box()
        Presents.Rows(0).Selected = True
        ' Delete on a row only sets its Deleted flag, so the row disappears from the default list.
        Raise(Presents, "ProcessDeleteKey", Keys.Delete)
        LeaveTab()
        Assert.Equal(True, Query("SELECT Deleted FROM PresentBox WHERE Id=1"))
        Presents = Box()
        Assert.Equal({"エッセンス", "オーブ"}, Column(Presents, "pbcolName"))
        Ctl(Of CheckBox)(Main, "chkShowAllPresents").Checked = True
        ' Show all lists flagged rows again, and row 3 here is the already flagged Id 4.
        Assert.Equal({"クリスタル", "エッセンス", "オーブ", "クリスタル"}, Column(Presents, "pbcolName"))
        Presents.Rows(3).Selected = True
        ' Deleting a row that is already flagged removes it from the table.
        Raise(Presents, "ProcessDeleteKey", Keys.Delete)
        LeaveTab()
        Assert.Equal(0L, Query("SELECT COUNT(*) FROM PresentBox WHERE Id=4"))
        ' Clean up removes every remaining flagged row, leaving two presents.
        Presents.ContextMenuStrip.Items("tsmipbCleanUp").PerformClick()
        Assert.Equal(0L, Query("SELECT COUNT(*) FROM PresentBox WHERE Deleted<>0"))
        Assert.Equal(2L, Query("SELECT COUNT(*) FROM PresentBox"))
    End Sub

End Class
