/*
 * Calls the minidriver code of libSmartCard (CSP, ContainerInfo) on the TCOS 3 card and reads its
 * files to check the bytes written. The constructor logs in PIN 00 on the test's own connection.
 * xUnit creates and disposes one instance per test, so Dispose runs after each test and restores
 * key 81 in container 0.
 */
using System.Text;
using libSmartCard;
using libSmartCard.Utility;
using Xunit;

namespace CardManager.Tests;

/// <summary>
/// The rules of the TCOS 3 minidriver application (libSmartCard CSP and ContainerInfo) on the virtual TCOS 3 card.
/// Each test leaves the card as it starts: key 81 (assignment entry 0) in a valid container 0, the other keys in none.
/// </summary>
[Collection("App")]
public class MinidriverTests : IDisposable
{
    private readonly SmartCard card = new CardFactory(false).Connect(AppFixture.Tcos3Reader);

    public MinidriverTests()
    {
        Assert.True(card.Login(0x00, Encoding.ASCII.GetBytes("123456")).Success);
    }

    public void Dispose()
    {
        // Freeing every container first means that activating key 0 gets container 0 again,
        // whatever the test left behind.
        Assert.True(CSP.invalidateContainer(0, card, true));
        Assert.Equal(0, CSP.activateContainer(0, card, 2048, true));
    }

    private byte[] Read(string fid)
    {
        Assert.True(card.SelectMF().Success && card.SelectApplicationbyAppID(CSP.AIDCSP).Success && card.SelectFilebyID(fid).Success);
        return card.readBinaryFile().Response;
    }

    /// <summary>
    /// BitConverter reads in the machine's byte order.
    /// </summary>
    private static ushort Word(byte[] file, int offset) => BitConverter.ToUInt16(file, offset);

    [Fact]
    public void AKeyGetsTheFirstFreeContainerWithItsSizeAndLosesItAgain()
    {
        Assert.True(CSP.invalidateContainer(0, card));
        // With container 0 freed, key index 2 gets the first free container, 0.
        Assert.Equal(0, CSP.activateContainer(2, card, 256, true));
        // Key index 1 then gets container 1.
        Assert.Equal(1, CSP.activateContainer(1, card, 2048, false));

        ContainerInfo[] keys = ContainerInfo.readContainerInfo(card);
        // Ids are per key index: key 0 has none (255), key 1 has container 1, and key 2 has
        // container 0.
        Assert.Equal(new byte[] { 255, 1, 0 }, keys.Select(k => k.Id));
        Assert.Equal(new[] { false, true, true }, keys.Select(k => k.Valid));
        Assert.True(keys[0].Empty);
        Assert.Matches("^\\{[0-9a-f-]{36}\\}$", keys[2].GuidAsString);
        byte[] cmap = Read(CSP.CMAPFILE);
        // Map entries are 86 bytes long after a 5-byte header. Key 2's size 256 lands at offset 82
        // of entry 0, and key 1's size 2048 at offset 84 of entry 1. The activation flag picks
        // which of the two offsets gets the size.
        Assert.Equal((256, 0), (Word(cmap, 5 + 82), Word(cmap, 5 + 84)));
        Assert.Equal((0, 2048), (Word(cmap, 5 + 86 + 82), Word(cmap, 5 + 86 + 84)));

        Assert.True(CSP.invalidateContainer(1, card));
        keys = ContainerInfo.readContainerInfo(card);
        Assert.Equal(new byte[] { 255, 255, 0 }, keys.Select(k => k.Id));
        // Invalidating container 1 zeroes its whole 86-byte entry.
        Assert.All(Read(CSP.CMAPFILE).Skip(5 + 86).Take(86), b => Assert.Equal(0, b));
        // For key index 3 the call returns -1 instead of a container.
        Assert.Equal(-1, CSP.activateContainer(3, card, 2048, true));
    }

    [Fact]
    public void OnlyAValidContainerBecomesTheOneDefaultAndEachChangeCountsTheCacheUp()
    {
        Assert.Equal(1, CSP.activateContainer(1, card, 2048, true));
        byte[] before = Read(CSP.CARDCF);
        // Key 2 has no container, so it cannot become the default.
        Assert.False(CSP.setDefaultContainer(2, card));
        Assert.True(CSP.setDefaultContainer(0, card));
        Assert.True(CSP.setDefaultContainer(1, card));

        // Setting 1 after 0 leaves only key 1 as the default.
        Assert.Equal(new[] { false, true, false }, ContainerInfo.readContainerInfo(card).Select(k => k.Default));
        byte[] after = Read(CSP.CARDCF);
        // Two successful changes raise the words at offsets 7 and 9 by 2 each, while the word at
        // offset 5 stays the same.
        Assert.Equal((Word(before, 7) + 2, Word(before, 9) + 2), (Word(after, 7), Word(after, 9)));
        Assert.Equal(Word(before, 5), Word(after, 5));
    }

    [Fact]
    public void ResettingFreesEveryKeyAndOnlyTheFilesTheMinidriverAddedAreDeletable()
    {
        Assert.True(CSP.createLinkFile(card, 0xB002, Convert.FromHexString("D2760000030D01"), 0xC002));
        Assert.Equal("000A043D0007D2760000030D01C002", Convert.ToHexString(Read("B002")));
        string[] own = { CSP.CARDAPPS, CSP.CARDCF, CSP.CMAPFILE, "A003" };
        Assert.Contains("B002", CSP.ListDeleteableCSPFiles(card));
        // The minidriver's own files, including A003, are never offered for deletion.
        Assert.Empty(CSP.ListDeleteableCSPFiles(card).Intersect(own));

        Assert.True(CSP.invalidateContainer(0, card, true));
        Assert.All(ContainerInfo.readContainerInfo(card), k => Assert.Equal((255, false), ((int)k.Id, k.Valid)));
        CSP.DeleteCSPFiles(card, new[] { "B002" });
        Assert.DoesNotContain("B002", CSP.ListDeleteableCSPFiles(card));
        // The container map file is still there after the reset and the file deletion.
        Assert.True(card.SelectFilebyID(CSP.CMAPFILE).Success);
    }
}
