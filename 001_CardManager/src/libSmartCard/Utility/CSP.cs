using libSmartCard.Types;
using System.Text;

namespace libSmartCard.Utility;

/// <summary>
/// The minidriver application (MSCP) of a TCOS 3 card: the files of the Windows smart card minidriver (cardapps,
/// cardcf, cmapfile) and the TCOS container assignment, which ties each key of the card to a container of the map
/// file. Each of these files starts with a 5-byte header: the length of the content (2 bytes, big endian), the
/// access word (2 bytes) and a zero byte; the rest of the file is free room.
/// <list type="bullet">
/// <item>cmapfile: 86-byte CONTAINER_MAP_RECORDs: the container name (40 UTF-16 characters, zero-padded), flags
/// (1 = valid, 2 = default), a reserved byte, then the signature and the key exchange key size in bits (2 bytes
/// each, little endian).</item>
/// <item>cardcf: version and PIN freshness (a byte each), container and file freshness (2 bytes each, little endian).</item>
/// <item>cardapps: the 8-byte names of the applications ("mscp").</item>
/// <item>container assignment: one 32-byte entry per key of the card: the container (FF = none), the TCOS secret
/// ID (2 bytes; high byte 09 TCKey, 06 ExternalKey, 08 NetKeyPlus), the key spec (1 AT_KEYEXCHANGE, 2 AT_SIGNATURE,
/// 3-5 ECDSA, 6-8 ECDHE), key ID, algorithm ID, key size in bits (2 bytes), the FIDs of the certificate, of the
/// private key file (0000 when the key application holds it) and of the link file, then the length and the bytes
/// of the key application's AID.</item>
/// </list>
/// A link file, in the minidriver application, names the key application's AID (length, bytes) and the FID of the
/// container's certificate.
/// </summary>
public static class CSP
{
    internal const int RecordSize = 86, EntrySize = 32, HeaderSize = 5;

    public static string AIDCSP => "4D534350";

    public static string AIDCSP11 => "4D5343502056312E31";

    public static string CARDAPPS => "A000";

    public static string CARDCF => "A001";

    public static string CMAPFILE => "A002";

    /// <summary>The TCOS container assignment.</summary>
    internal static string ZENREREX => "A003";

    /// <summary>
    /// Gives the key of assignment entry index a free container of the map file, with a new name and its key size
    /// as signature or key exchange key. Returns the container's number, or -1.
    /// </summary>
    public static int activateContainer(int index, SmartCard card, short keySize, bool signatureKey) => card.InTransaction(() =>
    {
        byte[] cmap = ReadFile(card, CMAPFILE), assignment = ReadFile(card, ZENREREX);
        int entry = HeaderSize + index * EntrySize;
        if (cmap == null || assignment == null || index < 0 || entry + EntrySize > HeaderSize + Length(assignment))
            return -1;
        int id = 0;
        while (HeaderSize + (id + 1) * RecordSize <= cmap.Length && (cmap[Record(id) + 80] & 1) != 0)
            id++;
        int record = Record(id);
        if (record + RecordSize > cmap.Length)
            return -1;
        byte[] name = Encoding.Unicode.GetBytes(Guid.NewGuid().ToString("B"));
        Array.Clear(cmap, record, RecordSize);
        name.CopyTo(cmap, record);
        cmap[record + 80] = 1;
        BitConverter.TryWriteBytes(cmap.AsSpan(record + (signatureKey ? 82 : 84)), keySize);
        SetLength(cmap, Math.Max(Length(cmap), (id + 1) * RecordSize));
        assignment[entry] = (byte)id;
        return WriteFile(card, CMAPFILE, cmap) && WriteFile(card, ZENREREX, assignment) && updateCacheFile(card) ? id : -1;
    });

    /// <summary>
    /// Writes the link file of a container: the AID of the key application and the FID of the certificate. An
    /// existing link file is overwritten.
    /// </summary>
    public static bool createLinkFile(SmartCard card, ushort fileIDLink, byte[] aid, ushort fileIDCert) => card.InTransaction(() =>
    {
        byte[] content = SBConvert.Combine(new[] { (byte)aid.Length }, aid, new[] { (byte)(fileIDCert >> 8), (byte)fileIDCert });
        byte[] file = SBConvert.Combine(new byte[] { 0, (byte)content.Length, 0x04, 0x3D, 0 }, content);
        if (!SelectApplication(card))
            return false;
        if (!card.SelectFilebyID(fileIDLink).Success
            && !card.createFile(card.createBinaryFCP((short)file.Length, fileIDLink, 0, LifeCycleStatus.Activated, InternalFileType.Notset, false, false, ACL.TCOS3_ALL)).Success)
            return false;
        return card.writeBinaryFile(file).Success;
    });

    public static bool invalidateContainer(int id, SmartCard card) => invalidateContainer(id, card, false);

    /// <summary>
    /// Empties container id of the map file (all: every container from id on) and takes it from the keys it was
    /// assigned to.
    /// </summary>
    public static bool invalidateContainer(int id, SmartCard card, bool all) => card.InTransaction(() =>
    {
        byte[] cmap = ReadFile(card, CMAPFILE), assignment = ReadFile(card, ZENREREX);
        if (cmap == null || assignment == null || id < 0 || (!all && Record(id) + RecordSize > cmap.Length))
            return false;
        for (int i = id; Record(i) + RecordSize <= cmap.Length && (all || i == id); i++)
            Array.Clear(cmap, Record(i), RecordSize);
        for (int entry = HeaderSize; entry + EntrySize <= HeaderSize + Length(assignment); entry += EntrySize)
        {
            if (assignment[entry] == id || (all && assignment[entry] > id))
                assignment[entry] = 0xFF;
        }
        return WriteFile(card, CMAPFILE, cmap) && WriteFile(card, ZENREREX, assignment) && updateCacheFile(card);
    });

    /// <summary>Makes the valid container id the only default container.</summary>
    public static bool setDefaultContainer(int id, SmartCard card) => card.InTransaction(() =>
    {
        byte[] cmap = ReadFile(card, CMAPFILE);
        if (cmap == null || id < 0 || id * RecordSize >= Length(cmap) || (cmap[Record(id) + 80] & 1) == 0)
            return false;
        for (int i = 0; i * RecordSize < Length(cmap); i++)
            cmap[Record(i) + 80] &= 0xFD;
        cmap[Record(id) + 80] |= 2;
        return WriteFile(card, CMAPFILE, cmap) && updateCacheFile(card);
    });

    /// <summary>Counts the container and file freshness of cardcf up, so that the minidriver reads the card anew.</summary>
    public static bool updateCacheFile(SmartCard card) => card.InTransaction(() =>
    {
        byte[] cardcf = ReadFile(card, CARDCF);
        if (cardcf == null || Length(cardcf) < 6)
            return false;
        for (int offset = HeaderSize + 2; offset < HeaderSize + 6; offset += 2)
            BitConverter.TryWriteBytes(cardcf.AsSpan(offset), (ushort)(BitConverter.ToUInt16(cardcf, offset) + 1));
        return WriteFile(card, CARDCF, cardcf);
    });

    /// <summary>The files of the minidriver application other than its own (link files and the minidriver's files).</summary>
    public static string[] ListDeleteableCSPFiles(SmartCard card)
    {
        if (!SelectApplication(card))
            return new string[0];
        string[] own = { CARDAPPS, CARDCF, CMAPFILE, ZENREREX };
        return card.ListFiles().Where(fid => !own.Contains(fid, StringComparer.OrdinalIgnoreCase)).ToArray();
    }

    public static void DeleteCSPFiles(SmartCard card, string[] files)
    {
        if (!SelectApplication(card))
            return;
        foreach (string fid in files)
            card.deleteFile(fid);
    }

    /// <summary>
    /// Resets the minidriver application of a TCOS 4 card (see tcosVFS): empties its container map and frees every
    /// container assignment of ZENREREX_System.
    /// </summary>
    public static bool cleanUp(SmartCard card) => card.InTransaction(() =>
    {
        if (!CSPUniCard.invalidateContainer(0, card, true))
            return false;
        if (!card.SelectApplicationbyAppID(AIDCSP11).Success || !card.SelectFilebyID(tcosVFS.ZENREREX_System).Success)
            return false;
        CardResponse read = card.readBinaryFile();
        if (!read.Success || read.Response == null)
            return false;
        var assignments = new serializedCardCSPData(read.Response, card);
        for (int i = 0; i < assignments.cci.Count; i++)
            assignments.DeleteEntry(i);
        return card.writeBinaryFile(assignments.Serialize()).Success;
    });

    private static int Record(int id) => HeaderSize + id * RecordSize;

    internal static int Length(byte[] file) => file[0] << 8 | file[1];

    private static void SetLength(byte[] file, int length)
    {
        file[0] = (byte)(length >> 8);
        file[1] = (byte)length;
    }

    private static bool SelectApplication(SmartCard card) => card.SelectMF().Success && card.SelectApplicationbyAppID(AIDCSP).Success;

    /// <summary>A whole file of the minidriver application, or null when it is missing or has no whole header.</summary>
    internal static byte[] ReadFile(SmartCard card, string fid) => card.InTransaction(() =>
    {
        if (!SelectApplication(card) || !card.SelectFilebyID(fid).Success)
            return null;
        CardResponse response = card.readBinaryFile();
        byte[] file = response.Response;
        return response.Success && file != null && file.Length >= HeaderSize && HeaderSize + Length(file) <= file.Length ? file : null;
    });

    private static bool WriteFile(SmartCard card, string fid, byte[] file) =>
        card.InTransaction(() => SelectApplication(card) && card.SelectFilebyID(fid).Success && card.writeBinaryFile(file).Success);

}
