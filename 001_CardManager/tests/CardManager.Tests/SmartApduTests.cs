/*
 * Checks the Smart APDU page through the shared host, and checks the SmartAPDU script runner
 * directly against the virtual TCOS 3 card. The page tests send text commands to the host and use
 * Ref to find element numbers on the returned screen. They read the protocol from the screen or
 * from the saved file. Both page tests call RunShippedScript first, which opens the page, loads
 * the shipped script and sends it. Run builds a SmartAPDU over its own connection and records each
 * OutputAdd event in order.
 */
using System.Text.RegularExpressions;
using libSmartCard;
using libSmartCard.Utility;
using Xunit;

namespace CardManager.Tests;

/// <summary>
/// The Smart APDU page runs the script that ships with the app and saves the protocol; the script rules of
/// libSmartCard's SmartAPDU against the virtual TCOS 3 card.
/// </summary>
[Collection("App")]
public class SmartApduTests(AppFixture app)
{
    [Fact]
    public void TheShippedScriptReadsTheCardNumber()
    {
        RunShippedScript();
        string screen = app.Host.Command("show");
        Assert.Contains("-> 00A4000C023F00", screen);
        // The pattern checks only the shape of the card number, 8949 followed by sixteen digits,
        // not the digits themselves.
        Assert.Matches(@"<- 5A0A8949\d{16} 9000", screen);
    }

    [Fact]
    public void TheProtocolIsSavedAsShown()
    {
        RunShippedScript();
        string folder = Directory.CreateTempSubdirectory("cardmanager-protocol").FullName;
        app.Host.Command("folder " + folder);
        // Ref looks up the Save picker's number on the current screen, so the command does not
        // depend on where the picker sits; picking Output starts the save.
        string screen = app.Host.Command($"pick {Ref(app.Host.Command("show"), "Picker : \"Save\"")} Output");
        // The file is written off the UI thread: the notification tells that it is done.
        for (int i = 0; i < 100 && !screen.Contains("Save output success"); i++)
            screen = app.Host.Command("show");
        // The protocol lands in a file named only ".txt" inside the folder chosen above.
        string protocol = File.ReadAllText(Path.Combine(folder, ".txt"));
        Assert.Contains("Save output success: " + Path.Combine(folder, ".txt"), screen);
        Assert.Contains("-> 00B000000C", protocol);
        // The saved protocol, trimmed, must appear as one unbroken block on the screen once
        // carriage returns are stripped from the screen text.
        Assert.Contains(protocol.Trim(), screen.Replace("\r", ""));
    }

    [Fact]
    public void ScriptSkipsCommentsWarnsOnOtherLinesAndStopsAtAnUnexpectedStatus()
    {
        Assert.Equal(new[]
        {
            (OutputType.Warning, "Line 3: not a command, skipped: select 3F00"),
            (OutputType.Request, "-> 00A4000C023F00"), (OutputType.Result, "<- 9000"),
            (OutputType.Request, "-> 00A4020C022F02"), (OutputType.Result, "<- 9000"),
            (OutputType.Request, "-> 00B000000C"), (OutputType.Result, "<- 5A0A89490123456789012345 9000"),
            (OutputType.Request, "-> 00A4020C02ABCD"), (OutputType.Result, "<- 6A82"),
            (OutputType.Error, "Line 8: expected 9000, the card answered 6A82; the script stops."),
        }, Run(
            "# select the MF",
            "",
            "select 3F00",
            "send: 00 a4 00 0c 02 3f 00, 9000",
            "send: 00A4020C022F02",
            "send: 00B000000C,9000",
            "  ",
            "send: 00A4020C02ABCD, 9000",
            "send: 00A4000C023F00, 9000"));
    }

    [Fact]
    public void AnApduThatIsNoHexOrTooShortEndsTheScriptBeforeItIsSent()
    {
        Assert.Equal((OutputType.Error, "Line 1: no valid APDU: send: 00A4000G, 9000"), Assert.Single(Run("send: 00A4000G, 9000", "send: 00A4000C023F00")));
        // Three bytes are too short to be an APDU, and the script ends with exactly one error
        // entry.
        Assert.Equal(OutputType.Error, Assert.Single(Run("send: 00A400, 9000")).Item1);
        // An expected status of only one byte, 90, is rejected the same way.
        Assert.Equal(OutputType.Error, Assert.Single(Run("send: 00A4000C023F00, 90")).Item1);
    }

    private void RunShippedScript()
    {
        string screen = app.Host.Command("menu Smart APDU");
        screen = app.Host.Command($"pick {Ref(screen, "Picker : \"Load script\"")} ReadCardNumber.tcos");
        Assert.Contains("send: 00 B0 00 00 0C, 9000", screen);
        app.Host.Command("tap Send");
    }

    /// <summary>
    /// Returns the number in brackets before the element text; for example "[3] Picker : "Save""
    /// gives "3". If the element is not on the screen, the failed match's group yields an empty
    /// string.
    /// </summary>
    private static string Ref(string screen, string element) => Regex.Match(screen, @"\[(\d+)\] " + Regex.Escape(element)).Groups[1].Value;

    private static List<(OutputType, string)> Run(params string[] script)
    {
        var output = new List<(OutputType, string)>();
        // Each call opens its own connection to AppFixture's TCOS 3 reader.
        var apdu = new SmartAPDU(script, new CardFactory(false).Connect(AppFixture.Tcos3Reader));
        // The handler is attached before SendCommands so that every message, warnings included, is
        // recorded in the order it is raised.
        apdu.OutputAdd += (sender, e) => output.Add((e.OutputType, e.Message));
        apdu.SendCommands();
        return output;
    }
}
