/*
 * Drives the Base CSP 4 page of the running app on the virtual TCOS 4 card and checks the
 * minidriver formats underneath. BaseCSP4PageTests sends host commands, finds button references in
 * the returned text screens and asserts on table rows. Tests that change the card are wrapped in
 * SavedMinidriverFiles, which reads ZENREREX_System, two content EFs and the directory records at
 * the start and writes them back on dispose. BaseCSP4FormatTests builds container maps and
 * assignment files in memory, reads the card through tcosVFS and checks the TSECCFG images. Both
 * classes join the App collection, so xUnit runs them one after another on the one app and card.
 */
using System.Text;
using System.Text.RegularExpressions;
using libSmartCard;
using libSmartCard.Utility;
using Xunit;

namespace CardManager.Tests;

/// <summary>
/// The jobs of the Base CSP 4 page on the virtual TCOS 4 card, through the page as the host shows it. A test that
/// changes the minidriver files writes them back when it ends.
/// </summary>
[Collection("App")]
public class BaseCSP4PageTests(AppFixture app)
{
    /// <summary>
    /// Connects to the readers directly, apart from the app, so tests can check on the card what
    /// the page wrote and restore files.
    /// </summary>
    private static readonly CardFactory Factory = new(false);
    /// <summary>
    /// Open needs at least two sections, since it first picks one that differs from the target.
    /// </summary>
    private static readonly string[] Sections = { "Mini driver TCOS info", "ZENREREX mapfile viewer", "Container overview", "Filesystem viewer" };

    /// <summary>Chooses the TCOS 4 card on the main page and opens a section of Base CSP 4 (anew, after another one).</summary>
    private string Open(string section)
    {
        // Home, then the TCOS 4 card, then the page. Picking another section first makes choosing
        // the target a change, so its screen is built anew even when it was the last one shown.
        app.Host.Command("menu Home");
        app.Host.Command("select 2 2");
        app.Host.Command("menu Base CSP 4");
        app.Host.Command("select 1 " + Sections.First(s => s != section));
        return app.Host.Command("select 1 " + section);
    }

    /// <summary>The reference of the n-th button on the first screen line that holds the text.</summary>
    private static string Ref(string screen, string text, int n = 0) =>
        Regex.Matches(screen.Split('\n').First(line => line.Contains(text)), @"\[(\d+)\]")[n].Groups[1].Value;

    [Fact]
    public void ContainerMapListsTheUsedContainersAndShowsTheirRawRecords()
    {
        string screen = Open("Container overview");

        // Each row joins a container's map record with its ZENREREX assignment; slot 3 shows
        // secret ID 0905, the same one its certificate file kxc03 carries in the format tests.
        Assert.Contains("0 | {AD85BFDB-58B0-4590-9618-B3D5350CEAD3} | 0903 | TCKey | 0 | AT_SIGNATURE | 2048 | 03 | 3 |", screen);
        Assert.Contains("3 | {969A0B39-06DB-46B3-8967-216F5596CC70} | 0905 | TCKey | 0 | AT_ECDHE_P256 | 256 | 05 | 1 |", screen);
        // Binary shows the raw container map record by record: record 0 begins with the UTF-16LE
        // bytes of its container name, and record 5 with zero bytes.
        screen = app.Host.Command("tap Binary");
        Assert.Contains("CMAPFILE", screen);
        Assert.Contains("00: 7B00410044003800350042", screen);
        Assert.Contains("05: 0000", screen);
        // Closes the popup before the next test opens the page.
        app.Host.Command("tap OK");
    }

    [Fact]
    public void FileSystemListsViewsAndDeletesAFile()
    {
        using var saved = new SavedMinidriverFiles();
        string screen = Open("Filesystem viewer");
        // The mscp directory row is made up by ListAllFileEntries and has no record of its own on
        // the card.
        Assert.Contains(" | mscp | 0 |  |  |  | 0 | -1 |  | False | True |", screen);

        // The first button on the cardapps row shows the file's content; the second button on the
        // kxc03 row (n = 1) deletes that file.
        screen = app.Host.Command("tap " + Ref(screen, "| cardapps |"));
        Assert.Contains("6D73637000000000", screen);
        screen = app.Host.Command("tap OK");
        screen = app.Host.Command("tap " + Ref(screen, "| kxc03 |", 1));

        // The list is read again after the delete; tcosVFS skips records marked deleted, so kxc03
        // is gone while mscp/cmapfile stays.
        Assert.Contains("mscp | cmapfile |", screen);
        Assert.DoesNotContain("kxc03", screen);
    }

    [Fact]
    public void ZenrerexViewerListsShowsRawAndDeletesAnEntry()
    {
        using var saved = new SavedMinidriverFiles();
        string screen = Open("ZENREREX mapfile viewer");
        // The associated byte of slot 1 is FF (see the Binary view below) and shows as an empty
        // cell.
        Assert.Contains("1 | 0904 | TCKey | 0 | AT_KEYEXCHANGE | 04 |  |", screen);

        screen = app.Host.Command("tap Binary");
        Assert.Contains("Version 01, SecretID 0904, PIN 00, KeySpec 01, Associated FF", screen);
        screen = app.Host.Command("tap OK");
        // Deleting slot 1 frees it in place, so slot 2 keeps its number, as the next assertion
        // shows.
        screen = app.Host.Command("tap " + Ref(screen, "1 | 0904 |"));

        Assert.DoesNotContain("0904", screen);
        Assert.Contains("2 | 0802 | NetkeyPlus", screen);
    }

    [Fact]
    public void AnAssociatedKeyChosenInTheViewerIsWrittenToTheCardAndShownAgain()
    {
        using var saved = new SavedMinidriverFiles();
        string screen = Open("ZENREREX mapfile viewer");
        Assert.Contains("2 | 0802 | NetkeyPlus | 0 | AT_ECDSA_P256 | 02 |  |", screen);

        // The second button on the slot 2 row is a picker; choosing Container 3 sets that slot's
        // associated byte.
        app.Host.Command($"pick {Ref(screen, "2 | 0802 |", 1)} Container 3");

        // Reopening the viewer reads the files from the card again, so the new value must have
        // been written.
        Assert.Contains("2 | 0802 | NetkeyPlus | 0 | AT_ECDSA_P256 | 02 | 3 |", Open("ZENREREX mapfile viewer"));
        SmartCard card = Factory.Connect(AppFixture.Tcos4Reader);
        // Reads ZENREREX_System straight from the TCOS 4 application, checking the byte as stored
        // and not only as displayed.
        Assert.True(card.SelectApplicationbyAppID(CSP.AIDCSP11).Success && card.SelectFilebyID(tcosVFS.ZENREREX_System).Success);
        Assert.Equal(3, new serializedCardCSPData(card.readBinaryFile().Response, card).cci[2].bAssociated);
    }

    [Fact]
    public void ResetEmptiesTheContainerMapAndFreesTheAssignments()
    {
        using var saved = new SavedMinidriverFiles();
        Open("Mini driver TCOS info");
        string screen = app.Host.Command("tap Reset");
        Assert.Contains("-- ResetMscpPopup --", screen);

        // The popup asks first; only its own Reset button does the work.
        screen = app.Host.Command("tap " + Ref(screen, "Button \"Reset\""));

        Assert.Contains("Success", screen);
        // Both the container map and the assignments lose their TCKey entries.
        Assert.DoesNotContain("TCKey", Open("Container overview"));
        Assert.DoesNotContain("TCKey", Open("ZENREREX mapfile viewer"));
    }

    [Fact]
    public void ShrinkLeavesTheFreeSlotsAtTheEndOfTheContainerMap()
    {
        using var saved = new SavedMinidriverFiles();
        Open("Mini driver TCOS info");

        app.Host.Command("tap Shrink CMAPFILE");

        // 344 bytes are four 86-byte records, so container 3 is the last valid one and stays
        // listed after the free slots behind it are cut.
        Assert.Contains("mscp | cmapfile | 344 |", Open("Filesystem viewer"));
        Assert.Contains("3 | {969A0B39", Open("Container overview"));
    }

    [Fact]
    public void KeyGenerationIsSwitchedOffAndOnAfterThePin()
    {
        // The app skips the PIN entry when it logged PIN 0 in before; the card must then have it verified.
        Assert.True(Factory.Connect(AppFixture.Tcos4Reader).Login(0x00, "123456"u8.ToArray()).Success);
        Open("Mini driver TCOS info");

        // Whether the PIN popup appears depends on the app's login state, so the test answers it
        // only when it shows.
        string screen = app.Host.Command("tap Deactivate key gen");
        if (screen.Contains("-- LoginPopup --"))
        {
            app.Host.Command("type PinEntry 123456");
            screen = app.Host.Command("tap OK");
        }
        Assert.Contains("GAKP Setting | KeyGen nicht aktiv", screen);
        // Switches key generation back on so the card ends as it started; the button offers
        // Deactivate again.
        screen = app.Host.Command("tap Activate key gen");

        Assert.Contains("GAKP Setting | KeyGen aktiv", screen);
        Assert.Contains("\"Deactivate key gen\"", screen);
    }

    /// <summary>The minidriver files of the virtual TCOS 4 card as they were; disposing writes them back.</summary>
    private sealed class SavedMinidriverFiles : IDisposable
    {
        /// <summary>
        /// Its own connection, opened when a test creates the object.
        /// </summary>
        private readonly SmartCard card = Factory.Connect(AppFixture.Tcos4Reader);
        private readonly Dictionary<string, byte[]> files = new();
        private readonly List<byte[]> directory = new();

        public SavedMinidriverFiles()
        {
            card.SelectApplicationbyAppID(CSP.AIDCSP11);
            // Saves ZENREREX_System and the content EFs of directory records 2 and 4, since a
            // content EF is 0x5600 plus its record number.
            foreach (string fid in new[] { tcosVFS.ZENREREX_System, "5602", "5604" })
            {
                card.SelectFilebyID(fid);
                files[fid] = card.readBinaryFile().Response;
            }
            card.SelectFilebyID("5600");
            // Reads records 1, 2, … until a read fails, so directory[i] holds record i + 1.
            for (int nr = 1; card.readRecord(nr) is { Success: true } record; nr++)
                directory.Add(record.Response);
        }

        public void Dispose()
        {
            // Restores the binary files first, then every directory record to its number, which
            // also undoes any deleted flag set during the test.
            card.SelectApplicationbyAppID(CSP.AIDCSP11);
            foreach (var file in files)
            {
                card.SelectFilebyID(file.Key);
                card.writeBinaryFile(file.Value);
            }
            card.SelectFilebyID("5600");
            for (int i = 0; i < directory.Count; i++)
                card.updateRecord(i + 1, directory[i]);
        }
    }
}

/// <summary>
/// The formats the Base CSP 4 page rests on: the container map, TSECCFG and the virtual file system of the virtual
/// TCOS 4 card (see AppFixture).
/// </summary>
[Collection("App")]
public class BaseCSP4FormatTests
{
    private static readonly CardFactory Factory = new(false);

    /// <summary>
    /// An 86-byte container map record: the UTF-16LE name from byte 0, flags at 80, and the
    /// signature and key-exchange key sizes at 82 and 84 in BitConverter's machine byte order.
    /// </summary>
    private static byte[] Record(string name, byte flags, ushort sigBits = 0, ushort keyExBits = 0)
    {
        byte[] record = new byte[86];
        Encoding.Unicode.GetBytes(name).CopyTo(record, 0);
        record[80] = flags;
        BitConverter.GetBytes(sigBits).CopyTo(record, 82);
        BitConverter.GetBytes(keyExBits).CopyTo(record, 84);
        return record;
    }

    [Fact]
    public void ContainerMapShrinksToItsLastValidRecordAndKeepsFreeSlotsBeforeIt()
    {
        // Records A (flags 03) and C (01) are valid, B and D are not. An all-zero record follows,
        // then 10 bytes that make no whole record.
        byte[] map = Record("{A}", 0x03, 2048).Concat(Record("{B}", 0x00)).Concat(Record("{C}", 0x01, 0, 256))
            .Concat(Record("{D}", 0x00)).Concat(new byte[86]).Concat(new byte[10]).ToArray();

        byte[] shrunk = new serializedCardCMAPData(map).Serialize();

        // Serialize keeps the records up to the last valid one, C at index 2: 3 × 86 bytes, with
        // invalid B kept in its place.
        Assert.Equal(map.Take(3 * 86), shrunk);
        // A map without any valid record serializes to nothing.
        Assert.Empty(new serializedCardCMAPData(Record("{B}", 0x00)).Serialize());
    }

    [Fact]
    public void ContainerMapRecordsOfTheCardAreReadWithTheirAssignments()
    {
        SmartCard card = Factory.Connect(AppFixture.Tcos4Reader);
        // Sets the shared static AID to the TCOS 4 application; it stays set for every later test.
        tcosVFS.AIDCSP = CSP.AIDCSP11;

        MiniDriverContainerInfo[] containers = tcosVFS.readContainerInfo(card);

        // The header's slot count gives eight entries; slot 7 is empty in both the map and the
        // assignments.
        Assert.Equal(8, containers.Length);
        CMAPRecord first = containers[0].myCMAP;
        Assert.Equal(("{AD85BFDB-58B0-4590-9618-B3D5350CEAD3}", 2048, 0, true, true, false),
            (first.ContainerName, first.SigKeySizeBits, first.KeyExKeySizeBits, first.Valid, first.Default, first.Empty));
        Assert.Equal((2048, false), (containers[1].myCMAP.KeyExKeySizeBits, containers[1].myCMAP.Default));
        Assert.Equal((0x0904, 0x01, 0xFF), (containers[1].myInfo.wTcosSecretID, containers[1].myInfo.bKeySpec, containers[1].myInfo.bAssociated));
        Assert.True(containers[7].myCMAP.Empty);
        Assert.Equal(0, containers[7].myInfo.bVersion);
        // Container 3's certificate file names its key application; the secret ID's low byte names the certificate.
        Assert.Same(containers[3], MiniDriverContainerInfo.getContainerByCertFile("D2760000030C01", "C005", 0xFF, containers));
        Assert.Same(containers[3], MiniDriverContainerInfo.getContainerByCertFile("d2760000030c01", "0000", 5, containers));
        // No container under this application matches low byte 4, so the lookup gives null.
        Assert.Null(MiniDriverContainerInfo.getContainerByCertFile("D2760000030C01", "0000", 4, containers));
    }

    [Fact]
    public void AssignmentsKeepTheirSlotsWhenOneIsFreedSoTheAssociatedByteStaysAt0x19Plus6n()
    {
        // A 20-byte header with slot count 3 at byte 1, then three 6-byte slots at offsets 20, 26
        // and 32.
        byte[] file = new byte[20 + 3 * 6];
        file[1] = 3;
        new byte[] { 0x01, 0x08, 0x02, 0x00, 0x03, 0x02 }.CopyTo(file, 20);
        new byte[] { 0x01, 0x09, 0x03, 0x00, 0x02, 0xFF }.CopyTo(file, 26);
        new byte[] { 0x01, 0x08, 0x05, 0x00, 0x06, 0xFF }.CopyTo(file, 32);
        var data = new serializedCardCSPData(file, null);

        data.DeleteEntry(1);

        byte[] written = data.Serialize();
        Assert.Equal(file.Length, written.Length);
        // The file keeps its length. Slot 0's associated byte stays at 0x19 = 20 + 6 − 1, and slot
        // 1 becomes the free pattern, zeros with FF as its associated byte.
        Assert.Equal(0x02, written[0x19]);
        Assert.Equal(new byte[] { 0, 0, 0, 0, 0, 0xFF }, written.Skip(26).Take(6));
        // Slot 2 keeps its data: its secret ID bytes 08 05 still read as 0x0805.
        Assert.Equal(0x0805, data.cci[2].wTcosSecretID);
    }

    [Fact]
    public void TseccfgImagesSwitchKeyGenerationAndCarryTheirXorChecksum()
    {
        // Byte 6 is 2 in the image that turns key generation on; checkXOR checks the image's
        // checksum, which a changed byte breaks.
        byte[] on = CSPUniCard.ActivateGAKP(), off = CSPUniCard.DeactivateGAKP();

        Assert.Equal((2, true), (on[6], CSPUniCard.checkXOR(on)));
        Assert.True(off[6] != 2 && CSPUniCard.checkXOR(off));
        on[6] = 0;
        Assert.False(CSPUniCard.checkXOR(on));
    }

    [Fact]
    public void VirtualFileSystemNamesADirectoryBeforeItsFilesAndReadsEachFileToItsSize()
    {
        SmartCard card = Factory.Connect(AppFixture.Tcos4Reader);
        tcosVFS.AIDCSP = CSP.AIDCSP11;

        List<FileEntry> files = tcosVFS.ListAllFileEntries(card);

        // Root files have an empty directory name, hence the leading slash; the made-up mscp entry
        // comes just before its first file.
        Assert.Equal(new[] { "/cardid", "/cardcf", "/cardapps", "/mscp", "mscp/cmapfile" }, files.Take(5).Select(f => f.Dirname + "/" + f.Filename));
        FileEntry mscp = files[3];
        Assert.Equal((true, 0), (mscp.isDirectory, mscp.RecordNr));
        FileEntry cardcf = files[1];
        Assert.Equal((2, 6, "EveryoneReadUserWriteAc", -1, "0000", false), (cardcf.RecordNr, cardcf.FileSize, cardcf.Accessrights, cardcf.ContainerIndex, cardcf.SecretID, cardcf.isSecured));
        FileEntry certificate = files.Single(f => f.Filename == "kxc03");
        Assert.Equal(("D2760000030C01", 3, "0905", 406), (certificate.AppID, certificate.ContainerIndex, certificate.SecretID, certificate.FileSize));
        // Looks cardapps up in the directory by name; a name that is not there gives an empty
        // array.
        Assert.Equal("6D73637000000000", Convert.ToHexString(tcosVFS.readFile(card, "", "cardapps")));
        Assert.Empty(tcosVFS.readFile(card, "", "nofile"));
        // A directory entry has record number 0, so reading it gives null rather than an empty
        // array.
        Assert.Null(tcosVFS.readFile(card, mscp));
    }
}
