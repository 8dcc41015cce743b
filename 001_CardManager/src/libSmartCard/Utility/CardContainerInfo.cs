namespace libSmartCard.Utility;

/// <summary>
/// A container's assignment to a TCOS key, 6 bytes of ZENREREX_System: version (0 = unused slot), TCOS secret ID
/// (2 bytes, big-endian; the high byte is the key application, 09 TCKey, 06 ExternalKey, 08 NetKeyPlus, the low
/// byte the certificate), the PIN, the key spec (1 AT_KEYEXCHANGE, 2 AT_SIGNATURE, 3-5 ECDSA, 6-8 ECDHE) and the
/// associated container (an ECDHE key for an ECDSA one; FF none).
/// </summary>
public class CardContainerInfo
{
    internal const int Size = 6;

    internal CardContainerInfo(byte[] data)
    {
        bVersion = data[0];
        wTcosSecretID = (ushort)(data[1] << 8 | data[2]);
        bPinID = data[3];
        bKeySpec = data[4];
        bAssociated = data[5];
    }

    /// <summary>An unused slot.</summary>
    internal static CardContainerInfo Free => new(new byte[] { 0, 0, 0, 0, 0, 0xFF });

    public byte bVersion { get; }

    public ushort wTcosSecretID { get; }

    public byte bPinID { get; }

    public byte bKeySpec { get; }

    public byte bAssociated { get; }

    internal byte[] Serialize() => new[] { bVersion, (byte)(wTcosSecretID >> 8), (byte)wTcosSecretID, bPinID, bKeySpec, bAssociated };

    public override string ToString() =>
        $"Version {bVersion:X2}, SecretID {wTcosSecretID:X4}, PIN {bPinID:X2}, KeySpec {bKeySpec:X2}, Associated {bAssociated:X2}";
}
