using System.Text;

namespace libSmartCard.Utility;

/// <summary>
/// A file of the TCOS 4 virtual file system (see tcosVFS), read from its directory record:
/// flags (01 secured: written after the user PIN, 80 deleted), access condition (the minidriver's
/// CARD_FILE_ACCESS_CONDITION), container index (FF none), TCOS secret ID (2 bytes, 0000 none), size (2 bytes),
/// then the AID of the key application the file belongs to, the directory name and the file name, each with a
/// length byte in front (AID length 0 = none, directory length 0 = root).
/// Example: 00 01 FF 0000 0006 00 00 06 "cardcf" is cardcf in the root, 6 bytes, everyone reads, the user writes.
/// </summary>
public class FileEntry
{
    internal const byte SecuredFlag = 0x01, DeletedFlag = 0x80;

    private static readonly string[] AccessConditions =
    {
        "InvalidAc", "EveryoneReadUserWriteAc", "UserWriteExecuteAc", "EveryoneReadAdminWriteAc", "UnknownAc", "UserReadWriteAc", "AdminReadWriteAc"
    };

    private readonly byte[] record;

    internal FileEntry(byte[] record, int recordNr)
    {
        this.record = record;
        RecordNr = recordNr;
        if (Deleted)
            return;
        Flags = record[0].ToString("X2");
        isSecured = (record[0] & SecuredFlag) != 0;
        Accessrights = record[1] < AccessConditions.Length ? AccessConditions[record[1]] : record[1].ToString("X2");
        ContainerIndex = record[2] == 0xFF ? -1 : record[2];
        SecretID = record[3].ToString("X2") + record[4].ToString("X2");
        FileSize = record[5] << 8 | record[6];
        int i = 7;
        AppID = Convert.ToHexString(Field(ref i));
        Dirname = Encoding.ASCII.GetString(Field(ref i));
        Filename = Encoding.ASCII.GetString(Field(ref i));
    }

    private FileEntry()
    {
    }

    /// <summary>The entry of a directory (not stored; named by its files).</summary>
    internal static FileEntry Directory(string name) => new() { Dirname = "", Filename = name, isDirectory = true, ContainerIndex = -1 };

    public string Dirname { get; private set; }

    public string Filename { get; private set; }

    public int FileSize { get; private set; }

    public string Flags { get; private set; }

    public string Accessrights { get; private set; }

    public string AppID { get; private set; }

    /// <summary>The file's directory record, 0 for a directory: there is nothing to read.</summary>
    public int RecordNr { get; }

    /// <summary>The container the file belongs to (a certificate), -1 for none.</summary>
    public int ContainerIndex { get; private set; }

    public string SecretID { get; private set; }

    public bool isSecured { get; private set; }

    public bool isDirectory { get; private set; }

    internal bool Deleted => record.Length == 0 || (record[0] & DeletedFlag) != 0;

    /// <summary>The directory record with another file size.</summary>
    internal byte[] WithSize(int size)
    {
        byte[] changed = (byte[])record.Clone();
        changed[5] = (byte)(size >> 8);
        changed[6] = (byte)size;
        return changed;
    }

    private byte[] Field(ref int i)
    {
        byte[] value = record.Skip(i + 1).Take(record[i]).ToArray();
        i += 1 + record[i];
        return value;
    }
}
