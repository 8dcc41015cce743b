using System.Text;

namespace libSmartCard.Utility;

/// <summary>
/// A key of a TCOS 3 card as the minidriver application sees it: its entry of the container assignment and, when
/// it has one, its container of the map file (see CSP for the formats).
/// </summary>
public class ContainerInfo
{
    private static readonly string[] KeySpecs = { "", "AT_KEYEXCHANGE", "AT_SIGNATURE", "AT_ECDSA_P256", "AT_ECDSA_P384", "AT_ECDSA_P521", "AT_ECDHE_P256", "AT_ECDHE_P384", "AT_ECDHE_P521" };

    private readonly ushort secretID;

    private ContainerInfo(byte[] entry, int index)
    {
        ZENREREXIndex = index;
        Id = entry[0];
        secretID = (ushort)(entry[1] << 8 | entry[2]);
        KeyUsage = entry[3];
        KeyID = entry[4];
        AlgoID = entry[5];
        KeySize = entry[6] << 8 | entry[7];
        FileIDCert = (ushort)(entry[8] << 8 | entry[9]);
        FileIDPrivate = (ushort)(entry[10] << 8 | entry[11]);
        FileIDLink = (ushort)(entry[12] << 8 | entry[13]);
        AID = entry.Skip(15).Take(entry[14]).ToArray();
    }

    /// <summary>The container of the map file, 255 when the key has none.</summary>
    public byte Id { get; set; }

    /// <summary>The number of the key's entry in the container assignment.</summary>
    public int ZENREREXIndex { get; }

    public byte[] AID { get; }

    public string AIDAsString => SBConvert.HexValuesToHexString(AID);

    public ushort FileIDCert { get; }

    public string FileIDCertAsString => FileIDCert.ToString("X4");

    public ushort FileIDPrivate { get; }

    public ushort FileIDLink { get; }

    public byte KeyID { get; }

    public byte AlgoID { get; }

    public int KeySize { get; }

    /// <summary>The key spec: 1 AT_KEYEXCHANGE, 2 AT_SIGNATURE, 3-5 ECDSA, 6-8 ECDHE.</summary>
    public int KeyUsage { get; }

    public string KeyUsageAsString => KeyUsage < KeySpecs.Length ? KeySpecs[KeyUsage] : KeyUsage.ToString();

    public string KeyType => KeyUsage > 2 ? "ECC" : "RSA";

    /// <summary>The key signs (AT_SIGNATURE or ECDSA), so the map file holds its size as signature key size.</summary>
    public bool SignatureKey => KeyUsage >= 2 && KeyUsage <= 5;

    /// <summary>A key of the ExternalKey application, which keeps its private key in a file of its own.</summary>
    public bool ExternalKey => secretID >> 8 == 0x06;

    public bool Valid { get; private set; }

    public bool Default { get; private set; }

    /// <summary>The container's name (a GUID); empty when the key has no container.</summary>
    public string GuidAsString { get; private set; } = "";

    public bool Empty => GuidAsString.Length == 0;

    /// <summary>The keys of the card with their containers, or null when the card has no minidriver application.</summary>
    public static ContainerInfo[] readContainerInfo(SmartCard card)
    {
        byte[] cmap = CSP.ReadFile(card, CSP.CMAPFILE), assignment = CSP.ReadFile(card, CSP.ZENREREX);
        if (cmap == null || assignment == null)
            return null;
        var containers = new ContainerInfo[CSP.Length(assignment) / CSP.EntrySize];
        for (int i = 0; i < containers.Length; i++)
        {
            var info = new ContainerInfo(assignment.Skip(CSP.HeaderSize + i * CSP.EntrySize).Take(CSP.EntrySize).ToArray(), i);
            int record = CSP.HeaderSize + info.Id * CSP.RecordSize;
            if (info.Id != 0xFF && record + CSP.RecordSize <= CSP.HeaderSize + CSP.Length(cmap))
            {
                info.Valid = (cmap[record + 80] & 1) != 0;
                info.Default = (cmap[record + 80] & 2) != 0;
                info.GuidAsString = Encoding.Unicode.GetString(cmap, record, 80).Split('\0')[0];
            }
            containers[i] = info;
        }
        return containers;
    }

    /// <summary>The key whose certificate is file certFile of application aid (a TCOS 3 certificate is a whole file, so record does not count).</summary>
    public static ContainerInfo getContainerByCertFile(string aid, string certFile, byte record, ContainerInfo[] containers) =>
        containers.FirstOrDefault(c => c != null && string.Equals(c.AIDAsString, aid, StringComparison.OrdinalIgnoreCase)
            && string.Equals(c.FileIDCertAsString, certFile, StringComparison.OrdinalIgnoreCase));
}
