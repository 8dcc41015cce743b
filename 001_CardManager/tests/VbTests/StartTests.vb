''' <summary>
''' Opening formMain on the fresh database lists only 火's cards, 赤い剣士 then 炎の竜.
''' </summary>
Public Class StartTests
    Inherits FormTest

    <Fact>
    Public Sub MainFormListsTheCardsOfTheFirstAttribute()
        Dim Names = Grid("dgvList").Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("dgvcolName").Value)).ToArray()
        Assert.Equal({"赤い剣士", "炎の竜"}, Names)
        Assert.Equal("火", Ctl(Of ComboBox)(Main, "cbAttribute1").Text)
    End Sub

End Class
