namespace libSmartCard.Types;

/// <summary>
/// The kind of an internal (system) file, from the type bits of the file descriptor byte (see FCP).
/// Notset: a working EF or a DF.
/// </summary>
public enum InternalFileType
{
    Notset,
    EF,
    Transparent
}

/// <summary>
/// Life cycle status byte (tag 8A): the card applies a file's access rules from the operational state on.
/// </summary>
public enum LifeCycleStatus : byte
{
    Initialisation = 0x03,
    Activated = 0x05,
    OperationalState_activated_or_deactivated = Activated
}

/// <summary>
/// The file descriptor byte of a record EF (first byte of tag 82), e.g. 0x14: a key file of variable-length records.
/// </summary>
public enum FileDescriptor : byte
{
}

/// <summary>
/// File control parameters: the FCP template 62 (also inside an FCI 6F) that SELECT answers and CREATE FILE takes.
/// Tags: 80/81 size, 82 file descriptor (descriptor byte, data coding byte, max. record size in 1 or 2 bytes, number
/// of records), 83 FID, 84 DF name (AID), 88 SFI (bits 8-4; empty = none), 8A life cycle status,
/// AB security attributes (see ACL).
/// File descriptor byte: bits 3-1 the structure (1 transparent, 2/3 linear fixed, 4/5 linear variable, 6/7 cyclic),
/// bits 6-4 the type: 000 working EF, 001 internal EF, 010 key file, 011 password file, 111 DF.
/// </summary>
public class FCP
{
    private const byte DfType = 0x38, InternalType = 0x08, KeyType = 0x10, PasswordType = 0x18;

    private readonly TLVObject template;

    /// <summary>Reads an FCP template (62) or an FCI template (6F) holding one or the FCP's objects; no data: no objects.</summary>
    public FCP(byte[] data)
    {
        DATA = data;
        if (data.Length == 0)
            return;
        template = new TLVObject(data);
        if (template.Tag == 0x6F && template.hasSubObject(0x62))
            template = template.getSubObject(0x62);
    }

    public byte[] DATA { get; }

    private byte[] Value(int tag) => template?.getSubObject(tag)?.Value;

    private static int Number(byte[] bytes) => bytes == null ? 0 : bytes.Aggregate(0, (n, b) => n << 8 | b);

    private byte[] Descriptor => Value(0x82) ?? new byte[] { 0 };

    private int TypeBits => Descriptor[0] & DfType;

    public bool isDF => TypeBits == DfType;

    public bool isBinaryFile => !isDF && (Descriptor[0] & 0x07) == 0x01;

    public bool isRecord => !isDF && (Descriptor[0] & 0x07) > 0x01;

    public bool isKeyFile => TypeBits == KeyType;

    public bool isPasswordFile => TypeBits == PasswordType;

    public InternalFileType FileType => isDF || TypeBits == 0 ? InternalFileType.Notset : isBinaryFile ? InternalFileType.Transparent : InternalFileType.EF;

    /// <summary>Size in bytes: tag 80 (data bytes), else 81 (bytes taken).</summary>
    public int FileSize => Number(Value(0x80) ?? Value(0x81));

    public int RecordSize => Descriptor.Length switch
    {
        3 => Descriptor[2],
        >= 4 => Number(Descriptor[2..4]),
        _ => 0
    };

    public int RecordCount => Descriptor.Length >= 5 ? Number(Descriptor[4..]) : 0;

    public string FileIDAsString => Convert.ToHexString(Value(0x83) ?? Array.Empty<byte>());

    public string AIDAsString => Convert.ToHexString(Value(0x84) ?? Array.Empty<byte>());

    /// <summary>The SFI as two hex digits; "" when the file has none.</summary>
    public string ShortEFAsString => Value(0x88) is { Length: 1 } sfi && sfi[0] >> 3 != 0 ? (sfi[0] >> 3).ToString("X2") : "";

    public ACL AccessRules => Value(0xAB) is byte[] rules ? new ACL(rules) : null;

    public string FileTypeAsString => isDF ? "DF" : (Descriptor[0] & 0x07) switch
    {
        0x01 => "Transparent EF",
        0x02 or 0x03 => "Linear fixed EF",
        0x04 or 0x05 => "Linear variable EF",
        0x06 or 0x07 => "Cyclic EF",
        _ => "EF"
    };

    public string TypeAsString => TypeBits switch
    {
        DfType => "Dedicated file",
        0 => "Working EF",
        InternalType => "Internal EF",
        KeyType => "Key file",
        PasswordType => "Password file",
        _ => "Proprietary"
    };

    public string LifeCycleAsString => Value(0x8A)?[0] switch
    {
        null => "",
        0x01 => "Creation",
        0x03 => "Initialisation",
        0x05 or 0x07 => "Operational, activated",
        0x04 or 0x06 => "Operational, deactivated",
        >= 0x0C and <= 0x0F => "Termination",
        byte lcs => lcs.ToString("X2")
    };

    /// <summary>The text the file browser shows for an internal file.</summary>
    public static string getFileTypeDescription(InternalFileType type) => type switch
    {
        InternalFileType.EF => "Internal EF (records)",
        InternalFileType.Transparent => "Internal EF (transparent)",
        _ => ""
    };

    /// <summary>
    /// A CREATE FILE template: 62 { 80 size, 82 descriptor, 83 FID, 88 SFI, 8A LCS, AB access rules }.
    /// An internal file type other than Notset sets the descriptor's type bits unless the descriptor has its own:
    /// key file when keyFile, password file when passwordFile, else internal EF.
    /// </summary>
    internal static FCP Create(short size, ushort fid, byte[] descriptor, byte sfi, LifeCycleStatus lcs, InternalFileType type,
        bool keyFile, bool passwordFile, ACL acl)
    {
        if ((descriptor[0] & DfType) == 0 && (type != InternalFileType.Notset || keyFile || passwordFile))
            descriptor[0] |= keyFile ? KeyType : passwordFile ? PasswordType : InternalType;
        byte[] value = SBConvert.Combine(
            TLVObject.generateTLVObject(0x80, new[] { (byte)(size >> 8), (byte)size }),
            TLVObject.generateTLVObject(0x82, descriptor),
            TLVObject.generateTLVObject(0x83, new[] { (byte)(fid >> 8), (byte)fid }),
            TLVObject.generateTLVObject(0x88, sfi == 0 ? Array.Empty<byte>() : new[] { (byte)(sfi << 3) }),
            TLVObject.generateTLVObject(0x8A, (byte)lcs),
            acl == null ? Array.Empty<byte>() : TLVObject.generateTLVObject(0xAB, acl.DATA));
        return new FCP(TLVObject.generateTLVObject(0x62, value));
    }
}
