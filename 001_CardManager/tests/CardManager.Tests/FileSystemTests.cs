/*
 * Calls libSmartCard's file-system members directly on the virtual TCOS 3 and TCOS 4 cards.
 * InTransaction connects, opens a transaction, runs the test body and ends the transaction in a
 * finally block. The tests cover listing and FCP parsing, reading a protected key file, and a full
 * lifecycle for binary file 4711 and record file 4712. Both files are deleted in finally blocks.
 */
using libPCSC;
using libSmartCard;
using libSmartCard.Types;
using Xunit;

namespace CardManager.Tests;

/// <summary>
/// libSmartCard's file system members against the virtual cards (see AppFixture). Each test holds a transaction, so
/// the app's own card accesses do not move the current file in between, and removes what it creates.
/// </summary>
[Collection("App")]
public class FileSystemTests
{
    private const string Pkcs15Aid = "A000000063504B43532D3135";
    /// <summary>
    /// One factory is shared, but each test connects anew through InTransaction.
    /// </summary>
    private static readonly CardFactory Factory = new(false);

    private static void InTransaction(string reader, Action<SmartCard> test)
    {
        SmartCard card = Factory.Connect(reader);
        // The transaction spans the whole test body, so the current file chosen by one select
        // still holds at the next call.
        card.BeginTransaction();
        try
        {
            test(card);
        }
        finally
        {
            // Ends the transaction even when an assert throws.
            card.EndTransaction();
        }
    }

    [Fact]
    public void TheListingNamesTheTreeAndSelectAnswersTheFcpOfEachFile() => InTransaction(AppFixture.Tcos3Reader, card =>
    {
        Assert.True(card.SelectMF().Success);
        // Superset lets the card hold more files. The next assertion shows that DF01 is listed
        // only as a directory.
        Assert.Superset(new HashSet<string> { "2F02", "2F00", "0012" }, card.ListFiles().ToHashSet());
        Assert.Superset(new HashSet<string> { "DF01", "DF07" }, card.ListDirectories().ToHashSet());
        Assert.DoesNotContain("DF01", card.ListFiles());

        // eFileInfo.Response makes the select return the data that getFCPFromData parses.
        FCP dir = card.getFCPFromData(card.SelectFilebyID("2F00", eFileInfo.Response).Response);
        Assert.Equal(("2F00", "1E", InternalFileType.Notset), (dir.FileIDAsString, dir.ShortEFAsString, dir.FileType));
        Assert.True(dir.isRecord && !dir.isBinaryFile);
        // 2F00 holds 2 records of 0x23 bytes each.
        Assert.Equal((2, 0x23), (dir.RecordCount, dir.RecordSize));
        Assert.Equal("Operational, activated", dir.LifeCycleAsString);
        Assert.Null(dir.AccessRules);

        FCP app = card.getFCPFromData(card.SelectApplicationbyFileID("DF01", eFileInfo.AllInfos).Response);
        Assert.Equal(("4D534350", "DF"), (app.AIDAsString, app.FileTypeAsString));
        // FileExists looks in the current DF. After DF01 was selected, 2F00, which lives in the
        // MF, is not found.
        Assert.False(card.FileExists("2F00"));
        // The path starts at 3F00, so it reaches 2F02 from inside DF01.
        Assert.True(card.SelectFilePath("3F002F02", eFileInfo.None).Success);
        // The select of 4711, which this test does not create, still yields an FCP, and its
        // FileSize is 0.
        Assert.Equal(0, card.getFCPFromData(card.SelectFilebyID("4711", eFileInfo.FCP).Response).FileSize);
    });

    [Fact]
    public void AProtectedFileShowsItsRulesAndRefusesReading() => InTransaction(AppFixture.Tcos4Reader, card =>
    {
        card.SelectMF();
        FCP key = card.getFCPFromData(card.SelectFilebyID("0012", eFileInfo.FCP).Response);
        Assert.True(key.isKeyFile);
        Assert.Equal(InternalFileType.EF, key.FileType);
        Assert.Equal(new byte[] { 0x84, 0x01, 0xE4, 0x90, 0x00 }, key.AccessRules.DATA);
        CardResponse read = card.readRecord(1);
        // SW is masked to 16 bits. 6982 is the ISO 7816 status for an unsatisfied security
        // condition.
        Assert.Equal((false, 0x6982), (read.Success, read.SW & 0xFFFF));
    });

    [Fact]
    public void ABinaryFileIsCreatedWrittenInBlocksReadWholeResizedEmptiedAndDeleted() => InTransaction(AppFixture.Tcos4Reader, card =>
    {
        // 600 bytes with the pattern i*7 (for example, byte 40 is 280 mod 256 = 24), so a
        // misplaced block would not compare equal.
        byte[] data = Enumerable.Range(0, 600).Select(i => (byte)(i * 7)).ToArray();
        Assert.True(card.SelectApplicationbyAppID(Pkcs15Aid).Success);
        // The file is created in the Initialisation state in the PKCS#15 application and becomes
        // the current file.
        FCP template = card.createBinaryFCP(600, 0x4711, 0x00, LifeCycleStatus.Initialisation, InternalFileType.Notset, false, false, ACL.Certificate_TCOS3);
        Assert.True(card.createFile(template).Success);
        try
        {
            Assert.True(card.writeBinaryFile(data).Success);
            Assert.Equal(data, card.readBinaryFile().Response);
            Assert.Equal(data[..5], card.readBinaryFile(5).Response);
            // The update at offset 0x1FF writes bytes 511 and 512, which span the 512-byte mark.
            Assert.True(card.updateBinaryFile(new byte[] { 1, 2 }, 0x1FF).Success);
            Assert.Equal(new byte[] { 1, 2 }, card.readBinaryFile().Response[0x1FF..0x201]);
            Assert.True(card.activateFile().Success);

            // Resizes 4711 to 300 bytes. The FCP read next shows that it is also activated.
            Assert.True(card.writeBinaryFileResize(data[..300], new byte[] { 0x47, 0x11 }).Success);
            FCP written = card.getFCPFromData(card.SelectFilebyID("4711", eFileInfo.FCP).Response);
            Assert.Equal((300, "Operational, activated", true), (written.FileSize, written.LifeCycleAsString, written.isBinaryFile));
            Assert.Equal(data[..300], card.readBinaryFile().Response);
            // The content is zeroed but the size of 300 is kept.
            Assert.True(card.emptyFile("4711").Success);
            Assert.Equal(new byte[300], card.readBinaryFile().Response);
            // The template's file ID is still taken, so a second create fails.
            Assert.False(card.createFile(template).Success);
        }
        finally
        {
            Assert.True(card.deleteFile("4711").Success);
        }
        // Checked after the finally block, once the file is gone.
        Assert.False(card.FileExists("4711"));
    });

    [Fact]
    public void RecordsAreAppendedSearchedUpdatedErasedAndProtectedOnceActivated() => InTransaction(AppFixture.Tcos3Reader, card =>
    {
        // keyD is a key record and free is an empty slot record. The search patterns below match
        // their 83 01 parts.
        byte[] keyD = { 0xA0, 0x06, 0x83, 0x01, 0x05, 0x90, 0x01, 0x00 }, free = { 0xA0, 0x03, 0x83, 0x01, 0xFE };
        Assert.True(card.SelectMF().Success && card.SelectApplicationbyFileID("DF07").Success);
        FCP template = card.createRecordFCP(528, 0x4712, 0x0102, 6, 0x00, (FileDescriptor)0x14, LifeCycleStatus.Initialisation,
            InternalFileType.EF, true, false, new ACL(new byte[] { 0x84, 0x01, 0xB2, 0x84, 0x01, 0xE4, 0x90, 0x00 }));
        Assert.True(card.createFile(template).Success);
        try
        {
            Assert.True(card.appendRecord(keyD).Success);
            Assert.True(card.appendRecord(free).Success);
            Assert.True(card.appendRecord(free).Success);
            // searchRecord returns the numbers of the matching records: the two free ones, records
            // 2 and 3.
            Assert.Equal(new byte[] { 2, 3 }, card.searchRecord(new byte[] { 0x83, 0x01, 0xFE }).Response);
            CardResponse none = card.searchRecord(new byte[] { 0x83, 0x01, 0x77 });
            // A search without a match succeeds, with a null response.
            Assert.True(none.Success);
            Assert.Null(none.Response);

            // Record 2, the first free one, is overwritten with keyD and read back by number as a
            // string.
            Assert.True(card.updateRecord(card.searchRecord(free).Response[0], keyD).Success);
            Assert.Equal(keyD, card.readRecordIntNr("2").Response);
            Assert.True(card.eraseRecord("1").Success);
            // An erased record reads back as null, while record 4, beyond the 3 appended, fails to
            // read.
            Assert.Null(card.readRecord(1).Response);
            Assert.False(card.readRecord(4).Success);

            Assert.True(card.activateFile().Success);
            FCP fcp = card.getFCPFromData(card.SelectFilebyID("4712", eFileInfo.FCP).Response);
            // After activation the FCP shows a key file holding 3 records with the record size and
            // file size given at creation.
            Assert.Equal((true, 3, 0x0102, 528), (fcp.isKeyFile, fcp.RecordCount, fcp.RecordSize, fcp.FileSize));
            Assert.Equal(free, card.readRecord(3).Response);
            // Once activated, the file's rules refuse the append with 6982.
            Assert.Equal(0x6982, card.appendRecord(free).SW & 0xFFFF);
        }
        finally
        {
            Assert.True(card.deleteFile("4712").Success);
        }
    });
}
