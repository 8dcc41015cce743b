/*
 * Drives the PIN handling page through host commands and checks the status table and messages on
 * the returned screen. Open chooses the reader and entry, and each action taps a button and fills
 * its popup through Enter, which types and taps OK. Tests that change a PIN or the key change it
 * back with the same steps; the lock test clears the lock with the PUK. The theory loads the
 * shipped rule file and checks PinVerify directly, without the host.
 */
using System.Data;
using System.Text.RegularExpressions;
using libSmartCard.Utility;
using Xunit;

namespace CardManager.Tests;

/// <summary>
/// The PIN handling page's jobs against the virtual cards (see AppFixture and config/libPinHandling.xml): on the TCOS 4
/// card the signature PIN 02 (135790), the PUK 01 (12345678) and the unblock key 10; on the TCOS 3 card the null PIN 02.
/// Each test leaves the PIN and the key as it found them.
/// </summary>
[Collection("App")]
public class PinHandlingTests(AppFixture app)
{
    private const string SignaturePin = "135790", Puk = "12345678";
    /// <summary>
    /// Key is the unblock key's value on the card; OtherKey is used for wrong tries and as a
    /// temporary new value.
    /// </summary>
    private const string Key = "00112233445566778899AABBCCDDEEFF", OtherKey = "0F0E0D0C0B0A09080706050403020100";

    [Fact]
    public void PinsAndKeysAreListedWithTheirStatus()
    {
        string screen = Open(AppFixture.Tcos4Reader, "PIN");
        Assert.Contains("1* PIN", screen);
        Assert.Contains("2. PUK", screen);
        Assert.Contains("3. Signature PIN", screen);
        Assert.Contains("4. Unblock key", screen);
        Assert.Contains("PIN ID | 00", screen);
        Assert.Contains("Reset PIN | PUK", screen);
        Assert.Contains("Reset key | Unblock key", screen);
        Assert.Contains("Retry counter | 3", screen);
        // The picker lists the ways to unlock, with "Unlock PIN" shown as chosen.
        Assert.Matches(@"\[\d+\] Picker : ""Unlock PIN"" of 1 Unlock PIN, 2 PUK, 3 Unblock key", screen);

        screen = Open(AppFixture.Tcos4Reader, "Unblock key");
        Assert.Contains("Key ID | 10", screen);
        Assert.Contains("Key file | 0x0011", screen);
        Assert.Contains("Key length | 16", screen);
    }

    [Fact]
    public void AShortPinIsNotSentAndTheRightOneIsVerified()
    {
        Open(AppFixture.Tcos4Reader, "Signature PIN");
        Do("tap Enter PIN");
        // Five digits are refused before sending: the login popup stays open.
        Assert.Contains("-- LoginPopup --", Enter("PinEntry", "13579"));
        Assert.Contains("Authentication successful", Enter("PinEntry", SignaturePin));
    }

    [Fact]
    public void AWrongPinCostsOneTryAndResettingTheCounterGivesThemBack()
    {
        Open(AppFixture.Tcos4Reader, "Signature PIN");
        Do("tap Enter PIN");
        string screen = Enter("PinEntry", "246801");
        // One wrong try takes the counter from 3 to 2, shown both in the message and in the status
        // table.
        Assert.Contains("Authentication failed\nRetry counter: 2", screen);
        Assert.Contains("Retry counter | 2", screen);

        Do("tap Reset retry counter");
        // Resetting the retry counter asks for the right PIN, and the counter is back at 3.
        screen = Enter("PinEntry", SignaturePin);
        Assert.Contains("Reset retry counter success", screen);
        Assert.Contains("Retry counter | 3", screen);
    }

    [Fact]
    public void APinIsChangedAndChangedBack()
    {
        Open(AppFixture.Tcos4Reader, "Signature PIN");
        Assert.Contains("Change successful", Change(SignaturePin, "246801"));
        Do("tap Enter PIN");
        Assert.Contains("Authentication successful", Enter("PinEntry", "246801"));
        Assert.Contains("Change successful", Change("246801", SignaturePin));
    }

    [Fact]
    public void TheNullPinIsInitialisedOnce()
    {
        string screen = Open(AppFixture.Tcos3Reader, "Signature PIN");
        // On the TCOS 3 card the null PIN shows a retry counter of 0 before it is initialised.
        Assert.Contains("Retry counter | 0", screen);
        Do("tap Initialize PIN");
        Do("type NewPinEntry 246801");
        screen = Enter("NewPin2Entry", "246801");
        Assert.Contains("Initialize PIN success", screen);
        Assert.Contains("Retry counter | 3", screen);
        // After one initialisation the button is disabled.
        Assert.Matches(@"""Initialize PIN"" \(disabled\)", screen);
    }

    [Fact]
    public void ALockedPinRefusesEverythingButTheUnblockWithThePuk()
    {
        Open(AppFixture.Tcos4Reader, "Signature PIN");
        string screen = "";
        // Three wrong tries take the counter from 3 to 0 and lock the PIN.
        for (int i = 0; i < 3; i++)
        {
            Do("tap Enter PIN");
            screen = Enter("PinEntry", "246801");
        }
        Assert.Contains("Authentication failed\nLocked", screen);
        Assert.Contains("Retry counter | 0", screen);
        Assert.Matches(@"""Enter PIN"" \(disabled\)", screen);
        Assert.Matches(@"""Change PIN"" \(disabled\)", screen);

        // Choosing PUK in the picker opens the popup that takes the PUK and the new PIN twice.
        Do($"pick {Ref(screen, "Picker")} PUK");
        Do("type ResetPinEntry " + Puk);
        Do("type NewPinEntry " + SignaturePin);
        screen = Enter("NewPin2Entry", SignaturePin);
        Assert.Contains("Change successful", screen);
        Assert.Contains("Retry counter | 3", screen);
    }

    [Fact]
    public void APinIsUnblockedWithTheKeyOnlyAfterTheRightKey()
    {
        string screen = Open(AppFixture.Tcos4Reader, "Signature PIN");
        Do($"pick {Ref(screen, "Picker")} Unblock key");
        // A wrong key is refused, and the picker is chosen again on the current screen for the
        // second try.
        Assert.Contains("Authentication failed", Enter("CREntry", OtherKey));

        Do($"pick {Ref(Do("show"), "Picker")} Unblock key");
        // The right key opens the popup for the new PIN.
        Assert.Contains("-- ResetPinCRPopup --", Enter("CREntry", Key));
        Do("type NewPinEntry " + SignaturePin);
        screen = Enter("NewPin2Entry", SignaturePin);
        Assert.Contains("Unlock PIN success", screen);
        Assert.Contains("Retry counter | 3", screen);
    }

    [Fact]
    public void TheKeyAuthenticatesOnlyWithItsValue()
    {
        Open(AppFixture.Tcos4Reader, "Unblock key");
        Do("tap Enter key");
        Assert.Contains("Authentication successful", Enter("CREntry", Key));
        Do("tap Enter key");
        Assert.Contains("Authentication failed", Enter("CREntry", OtherKey));
    }

    [Fact]
    public void TheKeyIsChangedAfterItsAuthenticationAndChangedBack()
    {
        Open(AppFixture.Tcos4Reader, "Unblock key");
        // ChangeKey first authenticates with the old key, then types the new one twice.
        Assert.Contains("Change key successful", ChangeKey(Key, OtherKey));
        Do("tap Enter key");
        Assert.Contains("Authentication successful", Enter("CREntry", OtherKey));
        Assert.Contains("Change key successful", ChangeKey(OtherKey, Key));
    }

    [Theory]
    [InlineData("135790", PinVerifyReturn.Success, null)]
    [InlineData("12345", PinVerifyReturn.PinTooShort, null)]
    [InlineData("13579024680", PinVerifyReturn.PinTooLong, null)]
    [InlineData("13579a", PinVerifyReturn.RuleVerificationError, 0)]
    [InlineData("777777", PinVerifyReturn.RuleVerificationError, 1)]
    [InlineData("456789", PinVerifyReturn.RuleVerificationError, 2)]
    [InlineData("9876543", PinVerifyReturn.RuleVerificationError, 2)]
    public void TheShippedRulesRefuseWeakPinsAndWrongLengths(string pin, PinVerifyReturn expected, int? rule)
    {
        // Reads the rule file shipped in the output folder; Init must succeed before Verify is
        // used.
        var rules = new DataSet();
        rules.ReadXml(Path.Combine(AppContext.BaseDirectory, "Resources/config/libPinVerifyRules.xml"));
        var verify = new PinVerify();
        Assert.True(verify.Init(rules));

        // With a range of 6 to 10 digits, "12345" (5) is too short and "13579024680" (11) too
        // long; the other weak PINs are refused by the rule whose Id is given.
        Assert.Equal(expected, verify.Verify(pin, 6, 10, out PinRuleReturnValue result));
        // The returned value and the out result must agree, and Rule is null for outcomes no rule
        // caused.
        Assert.Equal(expected, result.Value);
        Assert.Equal(rule, result.Rule?.Id);
    }

    /// <summary>Shows the reader's card on the main page, then the PIN handling page with this entry selected.</summary>
    private string Open(string reader, string entry)
    {
        string screen = Do("menu Home");
        Do($"select {Ref(screen, "List")} {reader}");
        screen = Do("menu PIN handling");
        // Selecting the entry that is selected already would not read its status again.
        Do($"select {Ref(screen, "List")} {(entry == "PIN" ? "PUK" : "PIN")}");
        // The screen is drawn again so the list's number is current before the wanted entry is
        // selected.
        return Do($"select {Ref(Do("show"), "List")} {entry}");
    }

    private string Change(string oldPin, string newPin)
    {
        Do("tap Change PIN");
        Do("type OldPinEntry " + oldPin);
        Do("type NewPinEntry " + newPin);
        return Enter("NewPin2Entry", newPin);
    }

    private string ChangeKey(string oldKey, string newKey)
    {
        Do("tap Change key");
        // The first popup authenticates with the old key; the same entry then takes the new key,
        // and CR2Entry repeats it.
        Enter("CREntry", oldKey);
        Do("type CREntry " + newKey);
        return Enter("CR2Entry", newKey);
    }

    /// <summary>Types into an entry of the open popup and taps its OK.</summary>
    private string Enter(string entry, string text)
    {
        Do($"type {entry} {text}");
        return Do("tap OK");
    }

    private string Do(string command) => app.Host.Command(command).Replace("\r", "");

    /// <summary>
    /// Regex.Escape makes the element name match literally after the bracketed number.
    /// </summary>
    private static string Ref(string screen, string element) => Regex.Match(screen, @"\[(\d+)\] " + Regex.Escape(element)).Groups[1].Value;
}
