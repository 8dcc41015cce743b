namespace libSmartCard.Utility;

/// <summary>A container of a TCOS 4 card: its record of the container map and its assignment to a TCOS key.</summary>
public class MiniDriverContainerInfo
{
    internal MiniDriverContainerInfo(int id, CMAPRecord cmap, CardContainerInfo info)
    {
        Id = id;
        myCMAP = cmap;
        myInfo = info;
    }

    public CMAPRecord myCMAP { get; }

    public CardContainerInfo myInfo { get; }

    /// <summary>The container's slot in the container map and in ZENREREX_System.</summary>
    public int Id { get; }

    public int iIndex => Id;

    /// <summary>The application codes of secret IDs (see CardContainerInfo) by the AID of their key application.</summary>
    private static readonly Dictionary<string, byte> ApplicationCodes = new() { ["D2760000030C01"] = 0x09 };

    /// <summary>
    /// The container of the key whose certificate is record record (0xFF: the whole file) of file certFile in application aid.
    /// A TCOS 4 container names its key by the secret ID, the application's code and the certificate record; null when none.
    /// </summary>
    public static MiniDriverContainerInfo getContainerByCertFile(string aid, string certFile, byte record, MiniDriverContainerInfo[] containers) =>
        ApplicationCodes.TryGetValue(aid.ToUpperInvariant(), out byte code)
            ? containers.FirstOrDefault(c => c != null && c.myInfo.bVersion != 0 && c.myInfo.wTcosSecretID == (code << 8 | record))
            : null;
}
