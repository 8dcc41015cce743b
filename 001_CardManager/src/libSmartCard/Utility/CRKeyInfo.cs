namespace libSmartCard.Utility;

/// <summary>
/// A challenge-response key of config/libPinHandling.xml (a CRKey element): record 1 of KeyFile holds it, a record
/// of KeyDFile describes it (both under the MF).
/// </summary>
public class CRKeyInfo
{
    /// <summary>The key's reference on the card, as hex ("10").</summary>
    public string ID { get; internal set; }

    public byte IDAsByte => SBConvert.HexStringToByte(ID)[0];

    public string Name { get; internal set; }

    public string AID { get; internal set; }

    public bool GlobalKey => AID == "";

    public string KeyDFile { get; internal set; }

    public short KeyDFileAsShort => (short)SBConvert.HexStringToInt(KeyDFile);

    public string KeyFile { get; internal set; }

    /// <summary>The key's length in bytes, in decimal.</summary>
    public string Keylen { get; internal set; }
}
