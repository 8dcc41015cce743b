/*
 * Runs the host's PKCS#15 page through text commands and checks the screens and the TCOS 3 card's
 * DF15, read over a separate connection. Open selects the card on Home, clears the logged-in PIN
 * and opens the page. Installed and Removed build on it and create or delete the application
 * through the page as needed, so each test starts from a known state whatever the previous test
 * left. The last test checks the TCOS 4 script parts on their own, without a card.
 */
using System.Text;
using System.Text.RegularExpressions;
using CardManager.Classes;
using CardManager.ViewModels;
using CardManager.Views;
using libSmartCard;
using Xunit;

namespace CardManager.Tests;

/// <summary>
/// The PKCS#15 page's jobs against the virtual cards (see AppFixture): the TCOS 3 card, whose DF15 the page creates
/// and deletes (PIN 00 is 123456; PIN 03 stays null), and the TCOS 4 card, which holds an application. Each test first
/// brings the TCOS 3 card's application into the state it needs, through the page. Then the rules they rest on.
/// </summary>
[Collection("App")]
public class PKCS15Tests(AppFixture app)
{
    private static readonly CardFactory Factory = new(false);

    [Fact]
    public void CreatingWhileThePinIsStillNullWarnsAndSendsNothing()
    {
        Removed();
        // The page model's PIN ID is set through the host's UI dispatcher, where the page runs.
        // PIN 03 is still null on this card.
        app.Host.Ui.Invoke(() => ((PKCS15)app.Host.CurrentPage).Model.PinID = 3);

        string screen = Do("tap Create PKCS15");
        Assert.Contains("Init user PIN first", screen);
        Assert.DoesNotContain("LoginPopup", screen);
        // The Create button remains, and the check on a separate connection finds no DF15.
        Assert.Contains("\"Create PKCS15\"", screen);
        Assert.False(OnCard());
    }

    [Fact]
    public void CreateAsksForThePinAndBuildsTheApplicationWithItsTokenInfo()
    {
        Assert.Contains("\"Create PKCS15\"", Removed());
        Assert.Contains("-- LoginPopup --", Do("tap Create PKCS15"));

        string screen = Login();
        Assert.Contains("Create PKCS15 success", screen);
        Assert.Matches(@"1. PrKDF 4401\n *2. CDF 4402\n *3. AODF 4404\n *4\* TokenInfo 5032", screen);
        Assert.Contains("0 | 89490123456789012345 | T-Systems IDKey Card | TCOS3 Card 89490123456789012345 | 0780", screen);
        Assert.True(OnCard());
    }

    [Fact]
    public void TheDirectoryFilesListTheirCertificatesAndPins()
    {
        string screen = Installed();
        Assert.Matches(@"\| Label \| Flags \| Authentication ID \| ID \| Usage \| ID type \| ID value \| Path \| Length \| TCOSID\n\S*TCOS", Select(screen, "PrKDF"));

        screen = Select(screen, "CDF");
        // The CDF lists 16 certificates.
        Assert.Equal(16, Regex.Matches(screen, "icon-F0AC").Count);
        Assert.Contains("icon-F0AC | External Certificate 1 | 00 | 81 | 3F00DF084331 |", screen);
        Assert.Contains("icon-F0AC | TrustCenter Certificate 6 | 00 | 76 | 3F00DF074336 |", screen);

        screen = Select(screen, "AODF");
        Assert.Matches(@"PIN \| 06C0 \| 01 \| 0088 \| 1 \| 6 \| 10 \| 00 \| \d \| True \| False \| False", screen);
        Assert.Matches(@"PUK \| 06C0 \| 02 \| 0089 \| 1 \| 8 \| 10 \| 01 \| \d \| True \| False \| False", screen);
    }

    [Fact]
    public void ACertificateIsShownFromItsPathAndAMissingOneIsNot()
    {
        string screen = Select(Installed(), "CDF");
        // The greedy ".*" takes the last bracketed reference on that row.
        screen = Do("tap " + Regex.Match(screen, @"External Certificate 1 \|.*\[(\d+)\]").Groups[1].Value);
        Assert.Contains("-- CertPopup --", screen);
        Assert.Contains("Subject | Test User", screen);
        Assert.Contains("Issued by | CardManager Test TrustCenter CA", screen);

        screen = Do("tap OK");
        screen = Do("tap " + Regex.Match(screen, @"TrustCenter Certificate 2 \|.*\[(\d+)\]").Groups[1].Value);
        // Certificate 2 has no file at its path, so no certificate popup opens.
        Assert.DoesNotContain("-- CertPopup --", screen);
    }

    [Fact]
    public void RefreshBuildsTheApplicationAnew()
    {
        Select(Installed(), "TokenInfo");
        SmartCard card = Factory.Connect(AppFixture.Tcos3Reader);
        card.BeginTransaction();
        // Zeroes the first 8 bytes of TokenInfo 5032 over a separate connection. Refresh must then
        // rebuild the row shown.
        Assert.True(card.SelectApplicationbyAppID(PKCS15ViewModel.AID).Success && card.SelectFilebyID("5032").Success);
        Assert.True(card.updateBinaryFile(new byte[8], 0).Success);
        card.EndTransaction();

        Do("tap Refresh PKCS15");
        string screen = Login();
        Assert.Contains("Refresh PKCS15 success", screen);
        Assert.Contains("0 | 89490123456789012345 | T-Systems IDKey Card | TCOS3 Card 89490123456789012345 | 0780", screen);
    }

    [Fact]
    public void DeleteRemovesTheApplication()
    {
        Select(Installed(), "TokenInfo");
        Do("tap Delete PKCS15");
        string screen = Login();
        Assert.Contains("Delete PKCS15 success", screen);
        Assert.Contains("\"Create PKCS15\"", screen);
        Assert.False(OnCard());
    }

    [Fact]
    public void OnTheTcos4CardThePageFindsTheApplicationAndListsItsKeys()
    {
        // Selects the TCOS 4 reader in the Home list.
        Do($"select {Ref(Do("menu Home"), "List")} {AppFixture.Tcos4Reader}");
        string screen = Do("menu PKCS#15");
        Assert.Matches(@"1. PrKDF 4401\n *2. CDF 4402\n *3. AODF 4404\n *4. TokenInfo 5032", screen);
        // The TCOS 4 card already holds an application, so no Create button is shown.
        Assert.DoesNotContain("Create PKCS15", screen);

        Assert.Contains("icon-F084 | Test User key | 0780 | 01 | 01 | 0520 | 4 | 5FE5A49925F783F5C465CE817F0A5078C19D7C53 | 3F00DF154E01 | 256 | 81",
            Select(screen, "PrKDF"));
    }

    [Fact]
    public void Tcos4TokenInfoAndPinsAreEncodedAsTheIdlmFilesHoldThem()
    {
        static string Text(string text) => Convert.ToHexString(Encoding.UTF8.GetBytes(text));
        // The expected DER is compared as a whole, built from fixed pieces with the text parts
        // converted to UTF-8 hex.
        Assert.Equal("3036" + "020100" + "04028949" + "0C13" + Text("EXAMPLE CARD VENDOR") + "8014" + Text("TCOS4 IDLM Card 8949") + "03020480",
            Convert.ToHexString(PKCS15ScriptPartsTCOS4.CreateTokenInfo("8949")));

        TLVObject pins = new(PKCS15ScriptPartsTCOS4.CreatePinInfo());
        // The label under tag 0x0C of each of the 4 PIN objects.
        Assert.Equal(new[] { "PW1.CH", "PW2.CH", "Pin NetKeyPlus", "Puk NetKeyPlus" },
            pins.getSubObjects().Select(pin => Encoding.UTF8.GetString(pin.getSubObject(0x0C).Value)));
        TLVObject[] attributes = pins.getSubObjects().Select(pin => pin.getSubObject(0xA1).getSubObject(0x30)).ToArray();
        // For each PIN, the first INTEGER and the second ENUMERATED value in its attributes.
        Assert.Equal(new[] { 6, 8, 6, 8 }, attributes.Select(a => (int)a.getSubObjects(0x02)[0].Value[0]));
        Assert.Equal(new[] { 0, 1, 3, 1 }, attributes.Select(a => (int)a.getSubObjects(0x0A)[1].Value[0]));
        Assert.Equal("3F00", Convert.ToHexString(attributes[3].getSubObject(0x30).getSubObject(0x04).Value));
    }

    /// <summary>Whether the TCOS 3 card holds DF15, asked on a connection of its own.</summary>
    private static bool OnCard() => Factory.Connect(AppFixture.Tcos3Reader).SelectApplicationbyAppID(PKCS15ViewModel.AID).Success;

    /// <summary>Shows the TCOS 3 card on the main page, then the PKCS#15 page, with nobody logged in.</summary>
    private string Open()
    {
        Do($"select {Ref(Do("menu Home"), "List")} {AppFixture.Tcos3Reader}");
        // With no PIN logged in, the page's next job asks for the PIN, which Login then types.
        app.Host.Ui.Invoke(() => Global.Instance.LoggedInPinID = null);
        return Do("menu PKCS#15");
    }

    /// <summary>The page with the application on the card, created through the page when it is not there.</summary>
    private string Installed()
    {
        string screen = Open();
        // A Create button means DF15 is missing.
        if (!screen.Contains("\"Create PKCS15\""))
            return screen;
        Do("tap Create PKCS15");
        return Login();
    }

    /// <summary>The page without the application on the card, deleted through the page when it is there.</summary>
    private string Removed()
    {
        string screen = Open();
        if (screen.Contains("\"Create PKCS15\""))
            return screen;
        // As in DeleteRemovesTheApplication, an item is selected before Delete is tapped.
        Select(screen, "TokenInfo");
        Do("tap Delete PKCS15");
        return Login();
    }

    private string Login()
    {
        Do("type PinEntry 123456");
        return Do("tap OK");
    }

    private string Select(string screen, string item) => Do($"select {Ref(screen, "List")} {item}");

    /// <summary>
    /// Carriage returns are removed so that patterns using \n match.
    /// </summary>
    private string Do(string command) => app.Host.Command(command).Replace("\r", "");

    /// <summary>
    /// Without a match the result is empty, so the command that follows carries no reference.
    /// </summary>
    private static string Ref(string screen, string element) => Regex.Match(screen, @"\[(\d+)\] " + Regex.Escape(element)).Groups[1].Value;
}
