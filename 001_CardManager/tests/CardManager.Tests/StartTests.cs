/*
 * Checks the main page through the shared host: the selected reader is marked with an asterisk,
 * and that card's number, type, TCOS version and Base CSP entry are shown.
 */
using Xunit;

namespace CardManager.Tests;

[Collection("App")]
public class StartTests(AppFixture app)
{
    [Fact]
    public void MainPageListsBothReadersAndShowsTheChosenCard()
    {
        string screen = app.Host.Command("select 2 1");
        Assert.Contains("1* " + AppFixture.Tcos3Reader, screen);
        Assert.Contains("2. " + AppFixture.Tcos4Reader, screen);
        Assert.Contains("Card number | 89490123456789012345", screen);
        Assert.Contains("Card type | TCOS 3.0", screen);
        Assert.Contains("TCOS version | 3.04", screen);
        Assert.Contains("Base CSP  ", screen);

        screen = app.Host.Command("select 2 2");
        Assert.Contains("2* " + AppFixture.Tcos4Reader, screen);
        Assert.Contains("Card number | 89490198765432109876", screen);
        Assert.Contains("Card type | TCOS 4.0", screen);
        Assert.Contains("TCOS version | 4.01", screen);
        Assert.Contains("Base CSP 4", screen);
        // After the switch to the TCOS 4 card, the TCOS 3 Base CSP line with its blank version
        // must be gone.
        Assert.DoesNotContain("Base CSP  ", screen);
    }
}
