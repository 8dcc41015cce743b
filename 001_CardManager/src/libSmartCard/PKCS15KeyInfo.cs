namespace libSmartCard;

/// <summary>
/// A key or certificate of the PKCS#15 application as the TCOS 4 IDLM rewrite describes it: a KeyInfo with the
/// key's TCOS id, the path of its application and the hash that identifies its public key.
/// </summary>
public class PKCS15KeyInfo : KeyInfo
{
    public PKCS15KeyInfo(SmartCard card) : base(false)
    {
    }

    public PKCS15KeyInfo(bool recordOriented, SmartCard card) : base(recordOriented)
    {
    }

    public string TCOSId { get; set; }

    public byte[] ApplicationPathBytes { get; set; }

    public byte[] SubjectKeyHash { get; set; }
}
