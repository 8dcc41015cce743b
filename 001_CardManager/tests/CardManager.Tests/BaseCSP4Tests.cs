using System.Text;
using libSmartCard;
using libSmartCard.Utility;
using Xunit;

namespace CardManager.Tests;

/// <summary>
/// The formats the Base CSP 4 page rests on: the container map, TSECCFG and the virtual file system of the virtual
/// TCOS 4 card (see AppFixture).
/// </summary>
[Collection("App")]
public class BaseCSP4FormatTests
{
    private static readonly CardFactory Factory = new(false);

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
        byte[] map = Record("{A}", 0x03, 2048).Concat(Record("{B}", 0x00)).Concat(Record("{C}", 0x01, 0, 256))
            .Concat(Record("{D}", 0x00)).Concat(new byte[86]).Concat(new byte[10]).ToArray();

        byte[] shrunk = new serializedCardCMAPData(map).Serialize();

        Assert.Equal(map.Take(3 * 86), shrunk);
        Assert.Empty(new serializedCardCMAPData(Record("{B}", 0x00)).Serialize());
    }

    [Fact]
    public void ContainerMapRecordsOfTheCardAreReadWithTheirAssignments()
    {
        SmartCard card = Factory.Connect(AppFixture.Tcos4Reader);
        tcosVFS.AIDCSP = CSP.AIDCSP11;

        MiniDriverContainerInfo[] containers = tcosVFS.readContainerInfo(card);

        Assert.Equal(8, containers.Length);
        CMAPRecord first = containers[0].myCMAP;
        Assert.Equal(("{AD85BFDB-58B0-4590-9618-B3D5350CEAD3}", 2048, 0, true, true, false),
            (first.ContainerName, first.SigKeySizeBits, first.KeyExKeySizeBits, first.Valid, first.Default, first.Empty));
        Assert.Equal((2048, false), (containers[1].myCMAP.KeyExKeySizeBits, containers[1].myCMAP.Default));
        Assert.Equal((0x0904, 0x01, 0xFF), (containers[1].myInfo.wTcosSecretID, containers[1].myInfo.bKeySpec, containers[1].myInfo.bAssociated));
        Assert.True(containers[7].myCMAP.Empty);
        Assert.Equal(0, containers[7].myInfo.bVersion);
    }

    [Fact]
    public void AssignmentsKeepTheirSlotsWhenOneIsFreedSoTheAssociatedByteStaysAt0x19Plus6n()
    {
        byte[] file = new byte[20 + 3 * 6];
        file[1] = 3;
        new byte[] { 0x01, 0x08, 0x02, 0x00, 0x03, 0x02 }.CopyTo(file, 20);
        new byte[] { 0x01, 0x09, 0x03, 0x00, 0x02, 0xFF }.CopyTo(file, 26);
        new byte[] { 0x01, 0x08, 0x05, 0x00, 0x06, 0xFF }.CopyTo(file, 32);
        var data = new serializedCardCSPData(file, null);

        data.DeleteEntry(1);

        byte[] written = data.Serialize();
        Assert.Equal(file.Length, written.Length);
        Assert.Equal(0x02, written[0x19]);
        Assert.Equal(new byte[] { 0, 0, 0, 0, 0, 0xFF }, written.Skip(26).Take(6));
        Assert.Equal(0x0805, data.cci[2].wTcosSecretID);
    }

    [Fact]
    public void TseccfgImagesSwitchKeyGenerationAndCarryTheirXorChecksum()
    {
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

        Assert.Equal(new[] { "/cardid", "/cardcf", "/cardapps", "/mscp", "mscp/cmapfile" }, files.Take(5).Select(f => f.Dirname + "/" + f.Filename));
        FileEntry mscp = files[3];
        Assert.Equal((true, 0), (mscp.isDirectory, mscp.RecordNr));
        FileEntry cardcf = files[1];
        Assert.Equal((2, 6, "EveryoneReadUserWriteAc", -1, "0000", false), (cardcf.RecordNr, cardcf.FileSize, cardcf.Accessrights, cardcf.ContainerIndex, cardcf.SecretID, cardcf.isSecured));
        Assert.Equal("6D73637000000000", Convert.ToHexString(tcosVFS.readFile(card, "", "cardapps")));
        Assert.Empty(tcosVFS.readFile(card, "", "nofile"));
        Assert.Null(tcosVFS.readFile(card, mscp));
    }
}
