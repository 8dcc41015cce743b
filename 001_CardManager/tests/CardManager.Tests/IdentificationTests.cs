/*
 * Connects to each virtual card and checks what libSmartCard reads from it: card number, TCOS
 * flags and version, applications, and memory. It also checks how transactions nest.
 */
using libSmartCard;
using Xunit;

namespace CardManager.Tests;

/// <summary>
/// libSmartCard's identification rules, against the virtual cards (see AppFixture).
/// </summary>
[Collection("App")]
public class IdentificationTests
{
    private static readonly CardFactory Factory = new(false);

    [Fact]
    public void Tcos3CardIsIdentifiedAndFindsTheApplicationEfDirDoesNotList()
    {
        SmartCard card = Factory.Connect(AppFixture.Tcos3Reader);
        Assert.Equal("89490123456789012345", card.getCardNumber());
        Assert.True(card.TCOS);
        Assert.False(card.IsTCOS4Card);
        Assert.False(card.IsSignatureCard3);
        Assert.Equal((3, 4), (card.getMajorVersion(), card.getMinorVersion()));
        // EF.DIR lists only these two applications. The MSCP application (AID 4D534350) is found
        // through getAdditionalApplications.
        Assert.Equal(new[] { "TCOS PKCS15", "TCKey" }, card.ListApplications().Select(app => app.Name));
        Assert.Equal("4D534350", Assert.Single(card.getAdditionalApplications()).AID);
        // Free memory lies strictly between 0 and the total memory size.
        Assert.InRange(card.getFreeMem(), 1, card.getMemSize() - 1);
    }

    [Fact]
    public void Tcos4CardIsTcos4AndHasNoAdditionalApplications()
    {
        SmartCard card = Factory.Connect(AppFixture.Tcos4Reader);
        Assert.True(card.IsTCOS4Card);
        Assert.Contains(card.ListApplications(), app => app.Name == "MSCP V1.1" && app.AID == "4D5343502056312E31");
        Assert.Null(card.getAdditionalApplications());
    }

    [Fact]
    public void ReadersWithCardsAreAvailableAndTransactionsTolerateASurplusEnd()
    {
        Assert.All(Factory.ListReaders(), reader => Assert.True(reader.IsAvailable && reader.IsTCOS));
        SmartCard card = Factory.Connect(AppFixture.Tcos3Reader);
        // Two begins are followed by three ends, and the card still answers afterwards.
        card.BeginTransaction();
        card.BeginTransaction();
        card.EndTransaction();
        card.EndTransaction();
        card.EndTransaction();
        Assert.Equal("89490123456789012345", card.getCardNumber());
    }
}
