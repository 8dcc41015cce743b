/*
 * Drives the host's Base CSP mini driver page through text commands and checks both the rendered
 * screens and the card itself, which is read over a second connection. The constructor puts the
 * card's minidriver state back before every test. The helpers build on one another: Overview
 * selects the TCOS 3 reader on Home and opens the container overview, RowMenu opens key 81's row
 * menu from that screen, and Pin answers a login popup only when one is shown. Read selects MF, an
 * application and a file, in that order, before reading the file.
 */
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Text.RegularExpressions;
using libSmartCard;
using libSmartCard.Types;
using libSmartCard.Utility;
using Xunit;

namespace CardManager.Tests;

/// <summary>
/// The jobs of the Base CSP page on the virtual TCOS 3 card, as a user does them in the host. Each test starts with
/// key 81 (certificate file C001) in container 0, valid and not the default, its link file B001 on the card and
/// PIN 00 verified; the app asks for the PIN only when it has not logged in yet.
/// </summary>
[Collection("App")]
public class BaseCspTests
{
    /// <summary>
    /// The key application's AID. It is used both to read certificate C001 and as the target
    /// written into link file B001.
    /// </summary>
    private const string KeyApplication = "D2760000030D01";
    private readonly AppFixture app;
    /// <summary>
    /// A connection separate from the host's, so the asserts see what the card holds rather than
    /// what the page shows.
    /// </summary>
    private readonly SmartCard card = new CardFactory(false).Connect(AppFixture.Tcos3Reader);

    public BaseCspTests(AppFixture app)
    {
        this.app = app;
        Assert.True(card.Login(0x00, Encoding.ASCII.GetBytes("123456")).Success);
        // With true, every container is freed, not only container 0 (MinidriverTests shows this).
        // Keys that an earlier test left in containers therefore cannot change which container key
        // 81 gets.
        Assert.True(CSP.invalidateContainer(0, card, true));
        // activateContainer returns the container it assigns. After the full reset above, the
        // first free container is 0.
        Assert.Equal(0, CSP.activateContainer(0, card, 2048, true));
        // Link file B001 points at certificate C001 in the key application. Create and Delete
        // expect it to be there.
        Assert.True(CSP.createLinkFile(card, 0xB001, Convert.FromHexString(KeyApplication), 0xC001));
    }

    /// <summary>
    /// The host returns the rendered screen as text, and every helper parses that text.
    /// </summary>
    private string Command(string command) => app.Host.Command(command);

    /// <summary>
    /// Opens the page with the TCOS 3 card and its container overview anew (another entry first, so that it is read again).
    /// </summary>
    private string Overview()
    {
        // On Home, the regex finds the List whose first entry is the TCOS 3 reader and takes its
        // reference number from the brackets.
        string home = Command("menu Home");
        Command($"select {Regex.Match(home, @"\[(\d+)\] List\s+1. " + AppFixture.Tcos3Reader).Groups[1].Value} 1");
        // Moving to the Mini driver entry first means the container overview is read again when it
        // is selected next.
        Submenu(Command("menu Base CSP"), "Mini driver");
        return Submenu(Command("show"), "Container overview");
    }

    /// <summary>
    /// The screen passed in must show the list that starts with "Mini driver". If the regex finds
    /// no match, the group value is empty and the command carries no reference.
    /// </summary>
    private string Submenu(string screen, string entry) =>
        Command($"select {Regex.Match(screen, @"\[(\d+)\] List\s+1. Mini driver").Groups[1].Value} {entry}");

    /// <summary>Opens the menu of key 81's row and taps the item.</summary>
    private string RowMenu(string item)
    {
        // The bracketed number on the C001 row is that row's reference, and "context" opens its
        // menu.
        Command("context " + Regex.Match(Overview(), @"\| C001 \| \[(\d+)\]").Groups[1].Value);
        return Command("tap " + item);
    }

    /// <summary>Enters the PIN when the app asks for it.</summary>
    private string Pin(string screen)
    {
        // If no login popup is shown, the screen is returned unchanged, so callers work whether or
        // not the app is already logged in.
        if (!screen.Contains("-- LoginPopup --"))
            return screen;
        Command("type PinEntry 123456");
        return Command("tap OK");
    }

    private byte[] Read(string aid, string fid)
    {
        // The file ID is selected inside the application, so MF and the application are selected
        // first. Each select must succeed.
        Assert.True(card.SelectMF().Success && card.SelectApplicationbyAppID(aid).Success && card.SelectFilebyID(fid).Success);
        return card.readBinaryFile().Response;
    }

    /// <summary>
    /// Entry 0 of the container info belongs to key 81. It is read again on every access, so
    /// asserts see the card after the last step.
    /// </summary>
    private ContainerInfo Key81 => ContainerInfo.readContainerInfo(card)[0];

    [Fact]
    public void OverviewShowsEachKeyWithItsContainer()
    {
        string screen = Overview();

        Assert.Contains("Cert | Key | Valid | Default | Container ID | Usage | Size | Key type | Cert file |", screen);
        // Key 81 has certificate, key and valid marks, no default mark, and container 0. The keys
        // on the next two lines have no certificate mark and no container ("--").
        Assert.Contains("icon-F00C | icon-F00C | icon-F00C |  | 0 | AT_SIGNATURE | 2048 | RSA | C001 |", screen);
        Assert.Contains(" | icon-F00C |  |  | -- | AT_SIGNATURE | 2048 | RSA | C002 |", screen);
        Assert.Contains(" | icon-F00C |  |  | -- | AT_ECDSA_P256 | 256 | ECC | C003 |", screen);
    }

    [Fact]
    public void CreateGivesAKeyWithACertificateAContainerAndALinkFile()
    {
        // Undoes the constructor's container and link file, so Create has to build both.
        Assert.True(CSP.invalidateContainer(0, card));
        CSP.DeleteCSPFiles(card, new[] { "B001" });

        string screen = Pin(RowMenu("Create"));

        Assert.Contains("Create container success", screen);
        Assert.Contains("icon-F00C | icon-F00C | icon-F00C |  | 0 | AT_SIGNATURE | 2048 | RSA | C001 |", screen);
        Assert.True(Key81.Valid);
        // The link file is compared byte for byte: a fixed prefix, then the key application AID,
        // then certificate file ID C001.
        Assert.Equal("000A043D0007" + KeyApplication + "C001", Convert.ToHexString(Read(CSP.AIDCSP, "B001")));
    }

    [Fact]
    public void CreateWhoseLinkFileFailsShowsTheContainerItActivated()
    {
        Assert.True(CSP.invalidateContainer(0, card));
        CSP.DeleteCSPFiles(card, new[] { "B001" });
        // A 4-byte B001 is placed in the CSP application so that writing the link file fails. The
        // container that Create activates before that step stays in place.
        Assert.True(card.SelectMF().Success && card.SelectApplicationbyAppID(CSP.AIDCSP).Success);
        Assert.True(card.createFile(card.createBinaryFCP(4, 0xB001, 0, LifeCycleStatus.Activated, InternalFileType.Notset, false, false, ACL.TCOS3_ALL)).Success);
        try
        {
            string screen = Pin(RowMenu("Create"));

            Assert.Contains("Create container fail", screen);
            Assert.Contains("icon-F00C | icon-F00C | icon-F00C |  | 0 | AT_SIGNATURE | 2048 | RSA | C001 |", screen);
            // Id 0 and valid: the failed link file does not undo the container.
            Assert.Equal((0, true), ((int)Key81.Id, Key81.Valid));
        }
        finally
        {
            // Runs even when an assert fails; the next test's constructor writes a new B001.
            CSP.DeleteCSPFiles(card, new[] { "B001" });
        }
    }

    [Fact]
    public void MarkAsDefaultMakesTheContainerTheDefaultOne()
    {
        string screen = Pin(RowMenu("Mark as default"));

        Assert.Contains("Set default container success", screen);
        Assert.Contains("icon-F00C | icon-F00C | icon-F00C | icon-F00C | 0 | AT_SIGNATURE | 2048 | RSA | C001 |", screen);
        Assert.True(Key81.Default);
    }

    [Fact]
    public void DeleteAsksFirstAndNoLeavesTheCardAsItWas()
    {
        // A snapshot of the container map, to show that answering No writes nothing.
        byte[] map = Read(CSP.AIDCSP, CSP.CMAPFILE);
        Assert.Contains("-- Alert: Delete container --", RowMenu("Delete"));
        Command("answer No");
        Assert.Equal(map, Read(CSP.AIDCSP, CSP.CMAPFILE));

        // The alert closed the row menu, so it is opened again.
        RowMenu("Delete");
        string screen = Pin(Command("answer Yes"));

        Assert.Contains("Delete container success", screen);
        Assert.Contains("icon-F00C | icon-F00C |  |  | -- | AT_SIGNATURE | 2048 | RSA | C001 |", screen);
        // 255 is the Id of a key without a container, as in the Reset test and MinidriverTests.
        Assert.Equal((255, false), ((int)Key81.Id, Key81.Valid));
    }

    [Fact]
    public void ViewShowsTheContainersCertificate()
    {
        string screen = RowMenu("View");

        Assert.Contains("-- CertPopup --", screen);
        Assert.Contains("Subject | Card Key One", screen);
        // Closes the popup so the next test starts without it.
        Command("tap OK");
    }

    [Fact]
    public void RenewWritesTheCertificateFromAFileAfterTheMismatchIsConfirmed()
    {
        // The card's certificate is kept so the finally block can write it back.
        byte[] cardCertificate = Read(KeyApplication, "C001");
        using RSA key = RSA.Create(2048);
        // The new key pair differs from key 81's, so the file's certificate does not match the
        // card key and the mismatch alert appears.
        var request = new CertificateRequest("CN=Renewed Key", key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
        byte[] renewed = request.CreateSelfSigned(DateTimeOffset.Now, DateTimeOffset.Now.AddYears(1)).RawData;
        // The process ID in the name keeps concurrent runs from sharing one file.
        string file = Path.Combine(Path.GetTempPath(), $"renewed-{Environment.ProcessId}.cer");
        File.WriteAllBytes(file, renewed);
        try
        {
            Assert.Contains("-- File picker: Select certificate --", RowMenu("Renew"));
            Assert.Contains("-- Alert: Certificate mismatch --", Command("file " + file));
            Command("answer No");
            Assert.Equal(cardCertificate, Read(KeyApplication, "C001"));

            RowMenu("Renew");
            Command("file " + file);
            Command("answer Yes");
            // Answering Yes writes exactly the file's bytes to C001.
            Assert.Equal(renewed, Read(KeyApplication, "C001"));
        }
        finally
        {
            File.Delete(file);
            // Called for its selects: it leaves the key application and C001 current for the write
            // below.
            Read(KeyApplication, "C001");
            // Puts key 81's original certificate back for the tests that follow, such as View.
            Assert.True(card.writeBinaryFileResize(cardCertificate, new byte[] { 0xC0, 0x01 }).Success);
        }
    }

    [Fact]
    public void ResetEmptiesTheMinidriverApplicationAndDeletesTheFilesItAdded()
    {
        // Selecting Mini driver in the overview's list brings up the page with the Reset button.
        Submenu(Overview(), "Mini driver");
        string screen = Pin(Command("tap Reset"));
        // The reset popup lists B001, which the constructor added, among the files it deletes.
        Assert.Contains("1. B001", screen);

        // The popup's own Reset button comes after the popup marker, so the regex skips any
        // earlier Reset.
        screen = Command("tap " + Regex.Match(screen, @"-- ResetMscpPopup --[\s\S]*\[(\d+)\] Button ""Reset""").Groups[1].Value);

        Assert.Contains("Success", screen);
        Assert.All(ContainerInfo.readContainerInfo(card), key => Assert.Equal((255, false), ((int)key.Id, key.Valid)));
        byte[] map = Read(CSP.AIDCSP, CSP.CMAPFILE);
        // Only the first 5 bytes of the container map survive the reset; every later byte is zero.
        Assert.Equal("045E043D00", Convert.ToHexString(map, 0, 5));
        Assert.All(map.Skip(5), b => Assert.Equal(0, b));
        Assert.Equal("00080435006D73637000000000", Convert.ToHexString(Read(CSP.AIDCSP, CSP.CARDAPPS)));
        // With nothing the minidriver added left, no file remains deletable.
        Assert.Empty(CSP.ListDeleteableCSPFiles(card));
    }
}
