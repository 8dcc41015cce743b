Imports System.Drawing

''' <summary>
''' Tab 1: the card list, its filters, sorting and remarks tooltip.
''' </summary>
Public Class CardListTests
    Inherits FormTest

    <Fact>
    Public Sub AttributeChoiceListsThatAttributesCards()
        ' Index 1 is the second attribute, 水, which has a single card.
        Ctl(Of ComboBox)(Main, "cbAttribute1").SelectedIndex = 1
        Application.DoEvents()
        Assert.Equal({"水の精"}, Column(Grid("dgvList"), "dgvcolName"))
    End Sub

    <Fact>
    Public Sub EvolutionIncompleteAndShowAllFilters()
        Dim List = Grid("dgvList")
        ' Show all adds 灰の術士, a card that the default list leaves out.
        Ctl(Of CheckBox)(Main, "chkShowAll").Checked = True
        Assert.Equal({"赤い剣士", "灰の術士", "炎の竜"}, Column(List, "dgvcolName"))
        ' The filters combine: only 炎の竜 remains among the three cards when only evolvable cards
        ' are shown.
        Ctl(Of CheckBox)(Main, "chkOnlyEvolution").Checked = True
        Assert.Equal({"炎の竜"}, Column(List, "dgvcolName"))
        Ctl(Of CheckBox)(Main, "chkOnlyEvolution").Checked = False
        ' With show all still on, the incomplete filter keeps all three cards. Turning show all
        ' off drops 灰の術士 again.
        Ctl(Of CheckBox)(Main, "chkOnlyIncompleted").Checked = True
        Assert.Equal({"赤い剣士", "灰の術士", "炎の竜"}, Column(List, "dgvcolName"))
        Ctl(Of CheckBox)(Main, "chkShowAll").Checked = False
        Assert.Equal({"赤い剣士", "炎の竜"}, Column(List, "dgvcolName"))
    End Sub

    <Fact>
    Public Sub SkillFilterPanelOpensAndFiltersBySkill()
        Dim Panel = Ctl(Of Panel)(Main, "pnlSkillFilter")
        ' Clicking the label toggles the panel: this click opens it and the one at the end closes
        ' it.
        Raise(Ctl(Of Label)(Main, "lblSkillFilter"), "OnClick", EventArgs.Empty)
        Assert.True(Panel.Visible)
        Ctl(Of CheckBox)(Main, "chkSkill3").Checked = True
        Assert.Equal({"炎の竜"}, Column(Grid("dgvList"), "dgvcolName"))
        ' Adding skill 1 to skill 3 is expected to leave the same single card.
        Ctl(Of CheckBox)(Main, "chkSkill1").Checked = True
        Assert.Equal({"炎の竜"}, Column(Grid("dgvList"), "dgvcolName"))
        Raise(Ctl(Of Label)(Main, "lblSkillFilter"), "OnClick", EventArgs.Empty)
        Assert.False(Panel.Visible)
    End Sub

    <Fact>
    Public Sub HeaderClicksSortByPhoneticCategoryAndEstimation()
        Dim List = Grid("dgvList")
        Ctl(Of CheckBox)(Main, "chkShowAll").Checked = True
        ' The first click on the name header sorts ascending by reading, and a second click
        ' reverses the order.
        ClickHeader(List, "dgvcolName")
        Assert.Equal({"赤い剣士", "灰の術士", "炎の竜"}, Column(List, "dgvcolName"))
        ClickHeader(List, "dgvcolName")
        Assert.Equal({"炎の竜", "灰の術士", "赤い剣士"}, Column(List, "dgvcolName"))
        ClickHeader(List, "dgvcolEstimation")
        Assert.Equal({"炎の竜", "赤い剣士", "灰の術士"}, Column(List, "dgvcolName"))
        ClickHeader(List, "dgvcolCategory")
        Assert.Equal({"ドラゴン", "戦士", "術士"}, Column(List, "dgvcolCategory"))
    End Sub

    <Fact>
    Public Sub RemarksTooltipShowsTheHoveredCardsRemarks()
        Dim List = Grid("dgvList")
        ' The tooltip is a private field of formMain, so it is read through reflection.
        Dim Tip = CType(GetType(Global.CardManager.formMain).GetField("_ttList", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Main), ToolTip)
        ' The event arguments are column 1 and row 1, so the tip shows the remarks of that row's
        ' card.
        Raise(List, "OnCellMouseEnter", New DataGridViewCellEventArgs(1, 1))
        Assert.Equal("全体攻撃", Tip.GetToolTip(List))
        Raise(List, "OnCellMouseEnter", New DataGridViewCellEventArgs(1, 0))
        Assert.Equal("特記事項無し", Tip.GetToolTip(List))
    End Sub

    Private Shared Sub ClickHeader(ByVal List As DataGridView, ByVal Name As String)
        ' Row -1 marks a header cell. A single left click is what the sort handler receives.
        Raise(List, "OnColumnHeaderMouseClick", New DataGridViewCellMouseEventArgs(List.Columns(Name).Index, -1, 0, 0, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)))
    End Sub

End Class
