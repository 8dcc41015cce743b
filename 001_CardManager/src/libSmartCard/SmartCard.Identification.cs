using System.Text;
using libPCSC;

namespace libSmartCard;

/// <summary>
/// Identification of the card: ATR, card number (EF.GDO), the system data object (operating system
/// version, card type, chip, memory) and the applications (EF.DIR).
/// </summary>
public partial class SmartCard
{
    /// <summary>GET DATA tag of the system data object; its inner tags follow.</summary>
    internal const int SystemDataTag = 0xBF20;
    internal const byte CardTypeTag = 0x80, ChipTypeTag = 0x81, VersionTag = 0x82, FreeMemoryTag = 0x83, MemorySizeTag = 0x84;

    /// <summary>Applications the card may hold without listing them in EF.DIR, with their names.</summary>
    private static readonly Applications[] KnownApplications =
    {
        new("4D534350", "MSCP"),
        new("4D5343502056312E31", "MSCP V1.1"),
    };

    public string getATRAsString()
    {
        object state = wrapper.getReaderState(context, Reader);
        (int length, byte[] atr) = state switch
        {
            READERSTATE64 s => ((int)s.cbAtr, s.rgbAtr),
            READERSTATE32 s => ((int)s.cbAtr, s.rgbAtr),
            _ => (0, Array.Empty<byte>())
        };
        return Convert.ToHexString(atr, 0, length);
    }

    /// <summary>
    /// The card's serial number (tag 5A of EF.GDO 2F02 under the MF) as hex. It throws when the card
    /// does not answer, so it also tells whether the card is still there.
    /// </summary>
    public string getCardNumber() => InTransaction(ReadCardNumber);

    private string ReadCardNumber()
    {
        Check(Send(0xA4, 0x00, 0x0C, new byte[] { 0x3F, 0x00 }));
        Check(Send(0xA4, 0x02, 0x0C, new byte[] { 0x2F, 0x02 }));
        // The file is shorter than the 256 bytes asked for: 6282 is the usual answer.
        CardResponse gdo = Send(0xB0, 0x00, 0x00, le: 0);
        var number = new TLVObject(gdo.SW == 0x6282 ? gdo.Response : Check(gdo));
        return number.Tag == 0x5A ? Convert.ToHexString(number.Value) : throw new InvalidDataException("EF.GDO holds no card number.");
    }

    public string getCardType() => Encoding.ASCII.GetString(SystemData(CardTypeTag));

    public string getChipType() => Encoding.ASCII.GetString(SystemData(ChipTypeTag));

    public int getMajorVersion() => SystemData(VersionTag)[0];

    public int getMinorVersion() => SystemData(VersionTag)[1];

    public int getFreeMem() => (int)System.Buffers.Binary.BinaryPrimitives.ReadUInt32BigEndian(SystemData(FreeMemoryTag));

    public int getMemSize() => (int)System.Buffers.Binary.BinaryPrimitives.ReadUInt32BigEndian(SystemData(MemorySizeTag));

    /// <summary>The card answers the TCOS system data object.</summary>
    public bool TCOS => Send(0xCA, SystemDataTag >> 8, SystemDataTag & 0xFF, le: 0).Success;

    public bool IsTCOS4Card => getMajorVersion() == 4;

    public bool IsSignatureCard2 => getCardType() == "Signature Card 2.0";

    public bool IsSignatureCard3 => getCardType() == "Signature Card 3.0";

    /// <summary>
    /// The applications of EF.DIR (2F00): one record per application, 61 { 4F AID, 50 label }.
    /// Null when the card has no EF.DIR.
    /// </summary>
    public Applications[] ListApplications() => InTransaction(ReadApplications);

    private Applications[] ReadApplications()
    {
        Check(Send(0xA4, 0x00, 0x0C, new byte[] { 0x3F, 0x00 }));
        if (!Send(0xA4, 0x02, 0x0C, new byte[] { 0x2F, 0x00 }).Success)
            return null;
        var apps = new List<Applications>();
        for (byte record = 1; ; record++)
        {
            CardResponse answer = Send(0xB2, record, 0x04, le: 0);
            if (!answer.Success || answer.Response == null)
                break;
            var template = new TLVObject(answer.Response);
            if (template.hasSubObject(0x4F))
                apps.Add(new Applications(Convert.ToHexString(template.getSubObject(0x4F).Value),
                    Encoding.ASCII.GetString(template.getSubObject(0x50)?.Value ?? Array.Empty<byte>())));
        }
        return apps.ToArray();
    }

    /// <summary>
    /// The known applications that EF.DIR does not list but the card selects. Null when there are none.
    /// </summary>
    public Applications[] getAdditionalApplications()
    {
        Applications[] listed = ListApplications() ?? Array.Empty<Applications>();
        Applications[] found = KnownApplications
            .Where(app => !listed.Any(l => l.AID == app.AID) && Send(0xA4, 0x04, 0x0C, Convert.FromHexString(app.AID)).Success)
            .ToArray();
        return found.Length > 0 ? found : null;
    }

    private byte[] SystemData(byte tag) =>
        new TLVObject(Check(Send(0xCA, SystemDataTag >> 8, SystemDataTag & 0xFF, le: 0))).getSubObject(tag)?.Value
            ?? throw new InvalidDataException($"The system data hold no tag {tag:X2}.");

    private static byte[] Check(CardResponse answer) =>
        answer.Success ? answer.Response ?? Array.Empty<byte>() : throw new InvalidOperationException($"{answer.Method}: the card answered {answer.Message}.");
}
