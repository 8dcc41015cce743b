''' <summary>
''' Tab 1's add, edit, delete and evolve, through formCardEditor where the program opens it.
''' </summary>
Public Class CardEditorTests
    Inherits FormTest

    ''' <summary>
    ''' Looks the button up on Main, so the first call in a test also creates and shows formMain.
    ''' </summary>
    Private Function Button(ByVal Name As String) As Button
        Return Ctl(Of Button)(Main, Name)
    End Function

    Private Sub SelectCard(ByVal Name As String)
        Dim List = Grid("dgvList")
        ' Selects the card by moving the current cell onto the row with that name. First throws if
        ' no row has the name. DoEvents lets the list's selection handlers run before a button is
        ' pressed.
        List.CurrentCell = List.Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells("dgvcolName").Value) = Name).Cells("dgvcolAttribute")
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub AddSavesCardStepsAndMaterialsUnderTheNewId()
        ' The answer has to be queued before btnAdd is clicked, because the click blocks in the
        ' modal editor until the editor closes. While it blocks, the FormTest timer hands the
        ' editor to this lambda.
        OnDialog(Sub(Editor)
                     ' OK is expected to start disabled while the new card has no name.
                     Assert.False(Ctl(Of Button)(Editor, "btnOK").Enabled)
                     Ctl(Of TextBox)(Editor, "txtName").Text = "雷の鳥"
                     Ctl(Of ComboBox)(Editor, "cbCategory").Text = "鳥"
                     Ctl(Of TextBox)(Editor, "txtEstimation").Text = "4.5"
                     Ctl(Of TextBox)(Editor, "txtCost").Text = "18"
                     Ctl(Of TextBox)(Editor, "txtHP").Text = "2100"
                     Ctl(Of CheckBox)(Editor, "chkSkill5").Checked = True
                     Dim Steps = Ctl(Of DataGridView)(Editor, "dgvGradeList")
                     ' Each edit on row -1 appends a step, so the steps become B then A and are
                     ' stored as indices 0 and 1.
                     EditCell(Steps, -1, "dgvcolGradeId", "B")
                     EditCell(Steps, -1, "dgvcolGradeId", "A")
                     ' Making step 0 current points the materials grid at that step, so the
                     ' material added below is saved with Index 0.
                     Steps.CurrentCell = Steps(0, 0)
                     Application.DoEvents()
                     Dim Materials = Ctl(Of DataGridView)(Editor, "dgvMaterials")
                     ' Only the count is entered, so the material id 1 and grade id 1 in the saved
                     ' row come from the new row's defaults.
                     EditCell(Materials, -1, "matcolCount", "2")
                     Click(Ctl(Of Button)(Editor, "btnOK"))
                 End Sub)
        Button("btnAdd").PerformClick()
        Dim Id = CInt(Query("SELECT Id FROM CardTable WHERE Name='雷の鳥'"))
        ' Read in column order: category 鳥, estimation 4.5, cost 18, HP 2100, Skill5 on, Skill4
        ' off, FinalGrade 1 (the index of the last of the two steps) and CurrentGrade 0.
        Assert.Equal("鳥|4.5|18|2100|1|0|1|0", Query("SELECT Category||'|'||Estimation||'|'||Cost||'|'||HP||'|'||Skill5||'|'||Skill4||'|'||FinalGrade||'|'||CurrentGrade FROM CardTable WHERE Id=" & Id))
        ' These are Index:GradeId pairs, so B and A are stored as grade ids 2 and 3.
        Assert.Equal("0:2,1:3", Query("SELECT group_concat([Index]||':'||GradeId) FROM GradeIndexTable WHERE CardId=" & Id))
        Assert.Equal("0:1:1:2", Query("SELECT group_concat([Index]||':'||MaterialId||':'||GradeId||':'||Count) FROM MaterialTable WHERE CardId=" & Id))
        ' After saving, the list's current row is expected to be the new card.
        Assert.Equal("雷の鳥", CStr(Grid("dgvList").CurrentRow.Cells("dgvcolName").Value))
    End Sub

    <Fact>
    Public Sub EditLoadsTheCardAndSavesItsChanges()
        SelectCard("炎の竜")
        OnDialog(Sub(Editor)
                     Assert.Equal("炎の竜", Ctl(Of TextBox)(Editor, "txtName").Text)
                     Assert.Equal("C", Ctl(Of ComboBox)(Editor, "cbGrade").Text)
                     Assert.Equal("A", Ctl(Of ComboBox)(Editor, "cbTarget").Text)
                     Dim Steps = Ctl(Of DataGridView)(Editor, "dgvGradeList")
                     Assert.Equal({"C", "B", "A"}, Column(Steps, "dgvcolGradeId"))
                     Assert.Equal({"クリスタル", "エッセンス"}, Column(Ctl(Of DataGridView)(Editor, "dgvMaterials"), "matcolMaterialId"))
                     Ctl(Of TextBox)(Editor, "txtHP").Text = "2600"
                     ' Target index 1 is the second step, B, so TargetGrade is saved as 1 and the
                     ' list shows B.
                     Ctl(Of ComboBox)(Editor, "cbTarget").SelectedIndex = 1
                     Click(Ctl(Of Button)(Editor, "btnOK"))
                 End Sub)
        Button("btnMod").PerformClick()
        Assert.Equal("2600|1", Query("SELECT HP||'|'||TargetGrade FROM CardTable WHERE Id=1"))
        Assert.Equal("B", CStr(Grid("dgvList").CurrentRow.Cells("dgvcolTarget").Value))
    End Sub

    <Fact>
    Public Sub TargetBelowTheCurrentGradeIsSavedAsTheCurrentGrade()
        SelectCard("赤い剣士")
        OnDialog(Sub(Editor)
                     ' Sets current grade index 2 with target index 0. A target below the current
                     ' grade is expected to be saved raised to the current grade, giving 2|2.
                     Ctl(Of ComboBox)(Editor, "cbGrade").SelectedIndex = 2
                     Ctl(Of ComboBox)(Editor, "cbTarget").SelectedIndex = 0
                     Click(Ctl(Of Button)(Editor, "btnOK"))
                 End Sub)
        Button("btnMod").PerformClick()
        Assert.Equal("2|2", Query("SELECT CurrentGrade||'|'||TargetGrade FROM CardTable WHERE Id=2"))
    End Sub

    <Fact>
    Public Sub AFailedSaveShowsTheErrorKeepsTheDialogOpenAndSavesNothing()
        SelectCard("赤い剣士")
        OnDialog(Sub(Editor)
                     ' A category this long makes the save fail, so a message box opens from
                     ' inside the editor's own answer.
                     Ctl(Of ComboBox)(Editor, "cbCategory").Text = "長すぎる種族の名前"
                     Ctl(Of TextBox)(Editor, "txtHP").Text = "9999"
                     Dim Shown As Boolean = False
                     ' The nested answer is queued before OK is clicked, so it is next in the
                     ' queue when the message box opens.
                     OnDialog(Sub(Box)
                                  Shown = True
                                  Press(Box, "OK")
                              End Sub)
                     Click(Ctl(Of Button)(Editor, "btnOK"))
                     Assert.True(Shown)
                     ' The editor must still be open after the error. Cancel then closes it
                     ' without saving.
                     Assert.True(Editor.Visible)
                     Click(Ctl(Of Button)(Editor, "btnCancel"))
                 End Sub)
        Button("btnMod").PerformClick()
        ' The card keeps its stored category and HP, so nothing from the failed save was written.
        Assert.Equal("戦士|1800", Query("SELECT Category||'|'||HP FROM CardTable WHERE Id=2"))
    End Sub

    <Fact>
    Public Sub ANewMaterialRowKeepsItsDefaultsWhenTheCurrentCellMovesInsideIt()
        SelectCard("炎の竜")
        OnDialog(Sub(Editor)
                     Dim Steps = Ctl(Of DataGridView)(Editor, "dgvGradeList")
                     ' Makes step row 2, A, current, so the materials below belong to Index 2.
                     Steps.CurrentCell = Steps(0, 2)
                     Application.DoEvents()
                     Dim Materials = Ctl(Of DataGridView)(Editor, "dgvMaterials")
                     EditCell(Materials, -1, "matcolMaterialId", "クリスタル")
                     ' Row 0 is the row just added. Moving into its count cell must not reset its
                     ' material and grade defaults, so the save is MaterialId 1, GradeId 1, Count
                     ' 4.
                     EditCell(Materials, 0, "matcolCount", "4")
                     Click(Ctl(Of Button)(Editor, "btnOK"))
                 End Sub)
        Button("btnMod").PerformClick()
        Assert.Equal("1:1:4", Query("SELECT group_concat(MaterialId||':'||GradeId||':'||Count) FROM MaterialTable WHERE CardId=1 AND [Index]=2"))
    End Sub

    <Fact>
    Public Sub DeleteInTheCountBoxEditsTheTextAndANewRowRepeatingAMaterialIsDropped()
        SelectCard("炎の竜")
        OnDialog(Sub(Editor)
                     Dim Materials = Ctl(Of DataGridView)(Editor, "dgvMaterials")
                     Materials.Focus()
                     Materials.CurrentCell = Materials(Materials.Columns("matcolCount").Index, 0)
                     Materials.BeginEdit(True)
                     ' Delete raised on the editing box is expected to edit the text rather than
                     ' remove the material row, so two rows remain.
                     Raise(Materials.EditingControl, "OnKeyDown", New KeyEventArgs(Keys.Delete))
                     Assert.Equal(2, Column(Materials, "matcolCount").Length)
                     Materials.EditingControl.Text = "4"
                     Materials.EndEdit()
                     ' the new row's defaults, クリスタル C, are those of row 0
                     EditCell(Materials, -1, "matcolCount", "5")
                     ' Leaving the new row drops it because it repeats row 0's material and grade.
                     ' The counts therefore read 4 and 1, and the 5 is never saved.
                     Materials.CurrentCell = Materials(0, 0)
                     Application.DoEvents()
                     Assert.Equal({"4", "1"}, Column(Materials, "matcolCount"))
                     Click(Ctl(Of Button)(Editor, "btnOK"))
                 End Sub)
        Button("btnMod").PerformClick()
        ' Index 0 keeps クリスタル C with the new count 4, alongside the untouched second material.
        Assert.Equal("1:1:4,2:2:1", Query("SELECT group_concat(MaterialId||':'||GradeId||':'||Count) FROM MaterialTable WHERE CardId=1 AND [Index]=0"))
    End Sub

    <Fact>
    Public Sub RemovingTheLastStepsRemovesTheirMaterialsAndLowersTheFinalGrade()
        SelectCard("炎の竜")
        OnDialog(Sub(Editor)
                     Dim Steps = Ctl(Of DataGridView)(Editor, "dgvGradeList")
                     Steps.Focus()
                     ' Rows are deleted in the order 2 then 1, so each Delete hits the last step
                     ' that remains.
                     For Each Last In {2, 1}
                         Steps.CurrentCell = Steps(0, Last)
                         Raise(Steps, "OnKeyDown", New KeyEventArgs(Keys.Delete))
                     Next
                     Assert.Equal({"C"}, Column(Steps, "dgvcolGradeId"))
                     Click(Ctl(Of Button)(Editor, "btnOK"))
                 End Sub)
        Button("btnMod").PerformClick()
        ' One step is left, and FinalGrade is lowered to that step's index, 0.
        Assert.Equal("1|0", Query("SELECT COUNT(*)||'|'||(SELECT FinalGrade FROM CardTable WHERE Id=1) FROM GradeIndexTable WHERE CardId=1"))
        ' Only the two materials of step 0 survive.
        Assert.Equal("0,0", Query("SELECT group_concat([Index]) FROM MaterialTable WHERE CardId=1"))
    End Sub

    <Fact>
    Public Sub DeleteAfterYesRemovesCardStepsAndMaterials()
        SelectCard("炎の竜")
        ' Answering No first must leave the card in place. The second press, answered Yes, deletes
        ' the card with its steps and materials.
        OnDialog(Sub(Box) Press(Box, "No"))
        Button("btnDel").PerformClick()
        Assert.Equal(1L, Query("SELECT COUNT(*) FROM CardTable WHERE Id=1"))
        OnDialog(Sub(Box) Press(Box, "Yes"))
        Button("btnDel").PerformClick()
        Assert.Equal("0|0|0", Query("SELECT (SELECT COUNT(*) FROM CardTable WHERE Id=1)||'|'||(SELECT COUNT(*) FROM GradeIndexTable WHERE CardId=1)||'|'||(SELECT COUNT(*) FROM MaterialTable WHERE CardId=1)"))
        Assert.Equal({"赤い剣士"}, Column(Grid("dgvList"), "dgvcolName"))
    End Sub

    <Fact>
    Public Sub EvolveUsesTheStepsMaterialsAndRaisesTheGrade()
        ' Evolve is still expected to record Used for material 2 grade 2 after this stock row has
        ' been deleted.
        Query("DELETE FROM StockTable WHERE AttributeId=1 AND MaterialId=2 AND GradeId=2")
        SelectCard("赤い剣士")
        Assert.False(Button("btnEvolve").Enabled)
        SelectCard("炎の竜")
        Button("btnEvolve").PerformClick()
        ' Evolving raises CurrentGrade from 0 to 1. It also records the step's material counts as
        ' Used: 2 of material 1 grade 1 and 1 of material 2 grade 2.
        Assert.Equal(1L, Query("SELECT CurrentGrade FROM CardTable WHERE Id=1"))
        Assert.Equal("1:1:2,2:2:1", Query("SELECT group_concat(MaterialId||':'||GradeId||':'||Used) FROM StockTable WHERE AttributeId=1 AND Used<>0"))
        ' Row 1 of the list is 炎の竜, which is now shown at grade B.
        Assert.Equal("B", CStr(Grid("dgvList").Rows(1).Cells("dgvcolGrade").Value))
    End Sub

End Class
