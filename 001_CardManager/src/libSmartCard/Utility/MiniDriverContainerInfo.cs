namespace libSmartCard.Utility;

/// <summary>
/// A container of a TCOS 4 card: its record of the container map, its assignment to a TCOS key and the key
/// application that its files in the virtual file system name.
/// </summary>
public class MiniDriverContainerInfo
{
    private readonly string aid;

    internal MiniDriverContainerInfo(int id, CMAPRecord cmap, CardContainerInfo info, string aid)
    {
        Id = id;
        myCMAP = cmap;
        myInfo = info;
        this.aid = aid;
    }

    public CMAPRecord myCMAP { get; }

    public CardContainerInfo myInfo { get; }

    /// <summary>The container's slot in the container map and in ZENREREX_System.</summary>
    public int Id { get; }

    public int iIndex => Id;

    /// <summary>
    /// The assigned container of a key application's certificate, which the low byte of the TCOS secret ID names:
    /// the record (record FF: the low byte of the certificate file's FID). Null when there is none.
    /// </summary>
    public static MiniDriverContainerInfo getContainerByCertFile(string aid, string certFile, byte record, MiniDriverContainerInfo[] containers)
    {
        byte certificate = record != 0xFF ? record : Convert.ToByte(certFile.Substring(certFile.Length - 2), 16);
        return containers?.FirstOrDefault(c => c.myInfo.bVersion != 0 && string.Equals(c.aid, aid, StringComparison.OrdinalIgnoreCase)
            && (byte)c.myInfo.wTcosSecretID == certificate);
    }
}
