/*
 * Checks HexView's row layout and Util's hex-input helpers without a card.
 */
using CardManager.Classes;
using Xunit;

namespace CardManager.Tests;

/// <summary>
/// The hex dump of the file view (HexView) and the hex input of the key entries (Util).
/// </summary>
public class HexTests
{
    [Fact]
    public void HexViewHasSixteenBytesARowAndAShortLastRow()
    {
        // 20 bytes: row 0 holds 16, and row 1 holds the 4 bytes "GH\0J". Row 1's fifth cell is
        // empty, and \0 dumps as '.'.
        byte[] data = "0123456789ABCDEFGH\0J"u8.ToArray();
        HexViewRow[] rows = new HexView("Content", data).Rows.ToArray();
        Assert.Equal(2, rows.Length);
        Assert.Equal(("00000000", "30", "46", "0123456789ABCDEF"), (rows[0].Address, rows[0].C0, rows[0].CF, rows[0].Dump));
        Assert.Equal(("00000010", "00", "4A", "", "GH.J"), (rows[1].Address, rows[1].C2, rows[1].C3, rows[1].C4, rows[1].Dump));
        // 257 bytes give 17 rows, and row 16 starts at address 0x100.
        Assert.Equal("00000100", new HexView(new byte[257]).Rows[16].Address);
        Assert.Empty(new HexView("Content", null).Rows);
    }

    [Fact]
    public void HexInputIsUpperCaseInPairsAndAcceptsOnlyHexAndSpaces()
    {
        // Spaces are ignored and the digits are regrouped in pairs, so "a1b 2c" becomes "A1 B2 C".
        Assert.Equal("A1 B2 C", Util.FormatHexString("a1b 2c"));
        Assert.Equal("A1 B2", Util.FormatHexString("A1 B2 "));
        Assert.True(Util.IsHexString("a1 B2\n"));
        Assert.True(Util.IsHexString(""));
        Assert.False(Util.IsHexString("A1 G2"));
        Assert.False(Util.IsHexString(null));
    }
}
