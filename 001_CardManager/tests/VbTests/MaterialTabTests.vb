Imports System.Drawing

''' <summary>
''' Tabs 2 and 3: the stock against what the cards need, up to the target and the final grade.
''' </summary>
Public Class MaterialTabTests
    Inherits FormTest

    Private Function Tabs() As TabControl
        ' Every call looks the tab control up again on Main.
        Return Ctl(Of TabControl)(Main, "tabMain")
    End Function

    <Fact>
    Public Sub StockEditsAreSavedWhenTab2IsLeftAndTab3ShowsThem()
        ' Index 1 is the second tab. Grid dgvMaterial_0 is the first material's grid, whose rows
        ' are grades.
        Tabs().SelectedIndex = 1
        Application.DoEvents()
        Dim Crystal = Grid("dgvMaterial_0")
        Assert.Equal({"C", "B", "A"}, Column(Crystal, "Grade"))
        Assert.Equal({"2", "3", "0"}, Column(Crystal, "Needs"))
        ' The first row is shaded MistyRose while its stock falls short of the 2 needed.
        Assert.Equal(Color.MistyRose, Crystal.Rows(0).DefaultCellStyle.BackColor)
        EditCell(Crystal, 0, "PresentBox", "3")
        EditCell(Crystal, 0, "Used", "1")
        ' The expected leftover of 0 fits 3 in the box, less 1 used, less 2 needed, and the
        ' shading clears with it.
        Assert.Equal("0", CStr(Crystal("Leftover", 0).Value))
        Assert.Equal(Color.Empty, Crystal.Rows(0).DefaultCellStyle.BackColor)
        ' Leaving tab 2 saves the stock, so the query below reads the edited values.
        Tabs().SelectedIndex = 2
        Application.DoEvents()
        Assert.Equal("3|0|1", Query("SELECT PresentBox||'|'||CardBox||'|'||Used FROM StockTable WHERE AttributeId=1 AND MaterialId=1 AND GradeId=1"))
        Dim Final = Grid("dgvMaterial_3")
        ' Tab 3's grid shows the same stock but counts needs up to the final grade, and its stock
        ' column is read-only.
        Assert.Equal({"3", "0", "0"}, Column(Final, "PresentBox"))
        Assert.Equal({"3", "3", "0"}, Column(Final, "Needs"))
        Assert.True(Final.Columns("PresentBox").ReadOnly)
    End Sub

    <Fact>
    Public Sub StockEditsAreSavedWhenTheProgramCloses()
        Tabs().SelectedIndex = 1
        Application.DoEvents()
        EditCell(Grid("dgvMaterial_1"), 1, "CardBox", "7")
        ' Closing formMain must save the pending stock edit without the tab being left.
        Main.Close()
        Assert.Equal(7L, Query("SELECT CardBox FROM StockTable WHERE AttributeId=1 AND MaterialId=2 AND GradeId=3"))
    End Sub

    <Fact>
    Public Sub StockCellsTakeDigitsOnly()
        Tabs().SelectedIndex = 1
        Application.DoEvents()
        Dim Crystal = Grid("dgvMaterial_0")
        Crystal.Focus()
        Crystal.CurrentCell = Crystal("PresentBox", 0)
        Crystal.BeginEdit(True)
        Dim Letter As New KeyPressEventArgs("x"c), Digit As New KeyPressEventArgs("5"c)
        Raise(Crystal.EditingControl, "OnKeyPress", Letter)
        Raise(Crystal.EditingControl, "OnKeyPress", Digit)
        ' A rejected key press has its KeyChar set to zero, while a digit passes unchanged.
        Assert.Equal(ChrW(0), Letter.KeyChar)
        Assert.Equal("5"c, Digit.KeyChar)
    End Sub

    <Fact>
    Public Sub AttributeChoiceIsSharedByTheTabsAndFiltersTheirGrids()
        Tabs().SelectedIndex = 1
        Application.DoEvents()
        ' Choosing the attribute on tab 2 also changes tab 1's combo box to 水 and refilters the
        ' grids to that attribute's grades.
        Ctl(Of ComboBox)(Main, "cbAttribute2").SelectedIndex = 1
        Application.DoEvents()
        Assert.Equal("水", Ctl(Of ComboBox)(Main, "cbAttribute1").Text)
        Assert.Equal({"A", "S", "SS"}, Column(Grid("dgvMaterial_2"), "Grade"))
        Assert.Equal({"2", "0", "0"}, Column(Grid("dgvMaterial_2"), "Needs"))
    End Sub

End Class
