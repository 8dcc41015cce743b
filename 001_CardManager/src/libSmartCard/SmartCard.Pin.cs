using System.Security.Cryptography;
using libSmartCard.Types;

namespace libSmartCard;

/// <summary>
/// PINs and challenge-response keys: VERIFY (20), CHANGE REFERENCE DATA (24), RESET RETRY COUNTER (2C), GET CHALLENGE
/// (84) and EXTERNAL AUTHENTICATE (82), the same with the PIN entered on the reader's pin pad (PC/SC part 10), and the
/// key records of a KeyD file. P2 is the reference of the PIN or key, looked up by the card from the current DF up to
/// the MF; PINs go to the card as the callers give them (ASCII).
/// </summary>
public partial class SmartCard
{
    /// <summary>PC/SC part 10 feature tags: the reader verifies, or changes, a PIN entered on its pin pad.</summary>
    private const byte FeatureVerifyPinDirect = 0x06, FeatureModifyPinDirect = 0x07;

    public bool SupportsModifyPinPad => wrapper.getTerminalFeatures(card).Features.ContainsKey(FeatureModifyPinDirect);

    public CardResponse Login(byte pinId, byte[] pin) => Send(0x20, 0x00, pinId, pin);

    public CardResponse ChangePin(byte pinId, byte[] oldPin, byte[] newPin) => Send(0x24, 0x00, pinId, SBConvert.Combine(oldPin, newPin));

    /// <summary>Gives a PIN in its null (transport) state its first value: a change from the null PIN.</summary>
    public CardResponse initPin(byte pinId, byte[] nullPin, byte[] newPin) => ChangePin(pinId, nullPin, newPin);

    /// <summary>
    /// Unblocks a PIN and sets its new value: after the reset code (PUK), or without one (null) once the PIN's reset key
    /// is authenticated (AuthenticateCR).
    /// </summary>
    public CardResponse resetPin(byte pinId, byte[] resetCode, byte[] newPin) => resetCode == null
        ? Send(0x2C, 0x02, pinId, newPin)
        : Send(0x2C, 0x00, pinId, SBConvert.Combine(resetCode, newPin));

    /// <summary>
    /// The state of a PIN, which costs no try: VERIFY without data answers 63Cx (x tries left), 6983 (blocked) or 6984
    /// (null PIN). Any other answer, such as an unknown PIN, throws.
    /// </summary>
    public PinStatus getPinStatus(byte pinId)
    {
        CardResponse answer = Send(0x20, 0x00, pinId);
        int sw = answer.SW & 0xFFFF;
        if ((sw & 0xFFF0) != 0x63C0 && sw != 0x6983 && sw != 0x6984)
            throw new InvalidOperationException($"{answer.Method}: the card answered {answer.Message}.");
        int left = (sw & 0xFFF0) == 0x63C0 ? sw & 0x0F : 0;
        return new PinStatus(left, sw == 0x6984, sw != 0x6984 && left == 0);
    }

    /// <summary>
    /// Challenge-response with a symmetric key: GET CHALLENGE (16 bytes), then EXTERNAL AUTHENTICATE with the challenge
    /// encrypted by the key (AES, ECB). A key that is no AES key (16, 24 or 32 bytes) gets 6700 without a command.
    /// </summary>
    public CardResponse AuthenticateCR(byte keyId, byte[] key)
    {
        if (key.Length is not (16 or 24 or 32))
            return new CardResponse(0x82, 0x6700, null, "6700", nameof(AuthenticateCR));
        CardResponse challenge = Send(0x84, 0x00, 0x00, le: 16);
        if (!challenge.Success)
            return challenge;
        using Aes aes = Aes.Create();
        aes.Key = key;
        return Send(0x82, 0x00, keyId, aes.EncryptEcb(challenge.Response, PaddingMode.None));
    }

    /// <summary>
    /// The record of the KeyD file (a FID under the MF) that describes the key: the one whose template holds 83 01
    /// keyId. Null when no record does.
    /// </summary>
    public KeyDRecord getGlobalKeyStatus(byte keyId, short keyDFile)
    {
        Check(Send(0xA4, 0x00, 0x0C, new byte[] { 0x3F, 0x00 }));
        Check(Send(0xA4, 0x02, 0x0C, new byte[] { (byte)(keyDFile >> 8), (byte)keyDFile }));
        for (byte record = 1; ; record++)
        {
            CardResponse answer = Send(0xB2, record, 0x04, le: 0);
            if (!answer.Success)
                return null;
            if (new TLVObject(answer.Response).getSubObject(0x83)?.Value is [byte id] && id == keyId)
                return new KeyDRecord(answer.Response);
        }
    }

    public CardResponse LoginPinPad(byte pinId, int minLen, int maxLen) =>
        PinPad(FeatureVerifyPinDirect, 0x00, minLen, maxLen, 0x20, 0x00, pinId);

    /// <summary>The reader asks for the current PIN and the new one twice.</summary>
    public CardResponse ChangePinPinPad(byte pinId, int minLen, int maxLen) =>
        PinPad(FeatureModifyPinDirect, 0x03, minLen, maxLen, 0x24, 0x00, pinId);

    /// <summary>The reader asks for the new PIN twice and puts it after the null PIN.</summary>
    public CardResponse initPinPinPad(byte pinId, byte[] nullPin, int minLen, int maxLen) =>
        PinPad(FeatureModifyPinDirect, 0x01, minLen, maxLen, 0x24, 0x00, pinId, nullPin);

    /// <summary>The reader asks for the reset code (PUK) and the new PIN twice.</summary>
    public CardResponse resetPinPinPad(byte pinId, int minLen, int maxLen) =>
        PinPad(FeatureModifyPinDirect, 0x03, minLen, maxLen, 0x2C, 0x00, pinId);

    /// <summary>
    /// A command whose PINs the user enters on the reader: the PIN_VERIFY or PIN_MODIFY structure of PC/SC part 10
    /// (ASCII PINs of minLen to maxLen digits, ended with the OK key, which the reader puts after the given data and
    /// counts into Lc). confirm says which PINs a change asks for: bit 0 the new one twice, bit 1 the current one too.
    /// The answer is the card's status word, or the reader's (6400 timeout, 6401 cancelled, 64xx other).
    /// </summary>
    private CardResponse PinPad(byte feature, byte confirm, int minLen, int maxLen, byte ins, byte p1, byte pinId, byte[] data = null)
    {
        data ??= Array.Empty<byte>();
        byte[] apdu = [0x00, ins, p1, pinId, (byte)data.Length, .. data];
        var block = new List<byte> { 0x00, 0x00, 0x82, 0x00, 0x00 };
        if (feature == FeatureModifyPinDirect)
            block.AddRange(new byte[] { (byte)data.Length, (byte)data.Length });
        block.AddRange(new byte[] { (byte)maxLen, (byte)minLen });
        if (feature == FeatureModifyPinDirect)
            block.Add(confirm);
        block.AddRange(new byte[] { 0x02, 0x01, 0x09, 0x04, 0x00 });
        if (feature == FeatureModifyPinDirect)
            block.AddRange(new byte[] { 0x01, 0x02 });
        block.AddRange(new byte[] { 0x00, 0x00, 0x00, (byte)apdu.Length, 0x00, 0x00, 0x00 });
        block.AddRange(apdu);
        uint control = wrapper.getTerminalFeatures(card).Features[feature];
        byte[] answer = wrapper.SCardControl(card, control, block.ToArray(), (nuint)block.Count);
        short sw = answer is { Length: >= 2 } ? unchecked((short)(answer[^2] << 8 | answer[^1])) : (short)0;
        return new CardResponse(ins, sw, null, $"{sw:X4}", nameof(PinPad));
    }
}
