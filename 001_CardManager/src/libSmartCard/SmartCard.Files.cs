using libPCSC;
using libSmartCard.Types;

namespace libSmartCard;

/// <summary>
/// The file system: SELECT (00 A4), the directory listing, transparent EFs (READ/UPDATE BINARY, RESIZE) and the
/// life cycle of files (CREATE FILE, DELETE FILE, ACTIVATE). Record EFs are in SmartCard.Records.cs.
/// </summary>
public partial class SmartCard
{
    /// <summary>
    /// The directory listing of the current DF: 00 AA P1 00 00, P1 01 for its DFs, 02 for its EFs; the card answers
    /// their FIDs, two bytes each.
    /// </summary>
    internal const byte ListInstruction = 0xAA;

    /// <summary>UPDATE BINARY writes at most this many bytes a command.</summary>
    private const int WriteBlock = 0xFF;

    public CardResponse SelectMF() => Select(0x00, new byte[] { 0x3F, 0x00 }, eFileInfo.None);

    public CardResponse SelectApplicationbyAppID(string aid) => SelectApplicationbyAppID(SBConvert.HexStringToByte(aid));

    public CardResponse SelectApplicationbyAppID(byte[] aid) => Select(0x04, aid, eFileInfo.None);

    public CardResponse SelectApplicationbyFileID(string fid) => SelectApplicationbyFileID(fid, eFileInfo.None);

    public CardResponse SelectApplicationbyFileID(byte[] fid) => Select(0x01, fid, eFileInfo.None);

    public CardResponse SelectApplicationbyFileID(string fid, eFileInfo info) => Select(0x01, SBConvert.HexStringToByte(fid), info);

    public CardResponse SelectFilebyID(string fid) => SelectFilebyID(fid, eFileInfo.None);

    public CardResponse SelectFilebyID(byte[] fid) => Select(0x02, fid, eFileInfo.None);

    public CardResponse SelectFilebyID(ushort fid) => Select(0x02, new[] { (byte)(fid >> 8), (byte)fid }, eFileInfo.None);

    public CardResponse SelectFilebyID(string fid, eFileInfo info) => Select(0x02, SBConvert.HexStringToByte(fid), info);

    /// <summary>A path of FIDs from the MF as hex, with or without the MF's 3F00 in front (as the PKCS#15 page passes it).</summary>
    public CardResponse SelectFilePath(string path, eFileInfo info)
    {
        byte[] fids = SBConvert.HexStringToByte(path);
        if (fids.Length > 2 && fids[0] == 0x3F && fids[1] == 0x00)
            return Select(0x08, fids[2..], info);
        return fids.Length == 2 && fids[0] == 0x3F && fids[1] == 0x00 ? Select(0x00, fids, info) : Select(0x08, fids, info);
    }

    public bool FileExists(string fid) => SelectFilebyID(fid).Success;

    /// <summary>The FIDs of the current DF's EFs as hex.</summary>
    public string[] ListFiles() => List(0x02);

    /// <summary>The FIDs of the current DF's DFs as hex.</summary>
    public string[] ListDirectories() => List(0x01);

    /// <summary>
    /// Reads the FCP of a SELECT answer; an answer without data (a failed SELECT) gives an FCP without objects, as the
    /// certificate import takes it; null when the data is no FCP.
    /// </summary>
    public FCP getFCPFromData(byte[] data)
    {
        try
        {
            return new FCP(data ?? Array.Empty<byte>());
        }
        catch (Exception)
        {
            return null;
        }
    }

    /// <summary>
    /// SELECT with the answer that info asks for (P2): None 0C (no data), FCI and AllInfos 00 (FCI), the others 04 (FCP).
    /// </summary>
    private CardResponse Select(byte p1, byte[] data, eFileInfo info, [System.Runtime.CompilerServices.CallerMemberName] string method = "")
    {
        byte p2 = info switch
        {
            eFileInfo.None => 0x0C,
            eFileInfo.FCI or eFileInfo.AllInfos => 0x00,
            _ => 0x04
        };
        return Send(0xA4, p1, p2, data, p2 == 0x0C ? -1 : 0, method: method);
    }

    private string[] List(byte p1)
    {
        byte[] fids = Send(ListInstruction, p1, 0x00, le: 0).Response ?? Array.Empty<byte>();
        return fids.Chunk(2).Select(Convert.ToHexString).ToArray();
    }

    /// <summary>READ BINARY of the whole current EF, 256 bytes a command, until the card reports its end.</summary>
    public CardResponse readBinaryFile() => InTransaction(() => ReadBinary(-1));

    /// <summary>READ BINARY of the first length bytes of the current EF.</summary>
    public CardResponse readBinaryFile(int length) => InTransaction(() => ReadBinary(length));

    /// <summary>
    /// Reads from offset 0: length bytes, or the whole file when length is negative. The card ends a file with 6282
    /// (fewer bytes than asked for) or, when the last read ended exactly there, 6B00.
    /// </summary>
    private CardResponse ReadBinary(int length, [System.Runtime.CompilerServices.CallerMemberName] string method = "")
    {
        var data = new List<byte>();
        while (length < 0 || data.Count < length)
        {
            int le = length < 0 ? 256 : Math.Min(256, length - data.Count);
            CardResponse answer = Send(0xB0, (byte)(data.Count >> 8), (byte)data.Count, le: le, method: method);
            data.AddRange(answer.Response ?? Array.Empty<byte>());
            if (length < 0 && (answer.SW == 0x6282 || answer.SW == 0x6B00 && data.Count > 0))
                break;
            if (!answer.Success)
                return answer;
        }
        return new CardResponse(0xB0, unchecked((short)0x9000), data.Count > 0 ? data.ToArray() : null, "OK", method);
    }

    /// <summary>UPDATE BINARY of the current EF from offset 0.</summary>
    public CardResponse writeBinaryFile(byte[] data) => updateBinaryFile(data, 0);

    /// <summary>UPDATE BINARY of the current EF from offset on, 255 bytes a command (the offset goes in P1 P2).</summary>
    public CardResponse updateBinaryFile(byte[] data, int offset) => InTransaction(() => UpdateBinary(data, offset));

    private CardResponse UpdateBinary(byte[] data, int offset)
    {
        CardResponse answer;
        int done = 0;
        do
        {
            int at = offset + done;
            answer = Send(0xD6, (byte)(at >> 8), (byte)at, data.Skip(done).Take(WriteBlock).ToArray());
            done += WriteBlock;
        }
        while (answer.Success && done < data.Length);
        return answer;
    }

    /// <summary>
    /// Gives the EF fid of the current DF the size of data (RESIZE FILE 00 D4 00 00 with 62 { 80 size, 83 FID }),
    /// which selects it, and writes data.
    /// </summary>
    public CardResponse writeBinaryFileResize(byte[] data, byte[] fid) => InTransaction(() => ResizeAndWrite(data, fid));

    private CardResponse ResizeAndWrite(byte[] data, byte[] fid)
    {
        byte[] template = TLVObject.generateTLVObject(0x62, SBConvert.Combine(
            TLVObject.generateTLVObject(0x80, new[] { (byte)(data.Length >> 8), (byte)data.Length }),
            TLVObject.generateTLVObject(0x83, fid)));
        CardResponse resized = Send(0xD4, 0x00, 0x00, template);
        return resized.Success ? writeBinaryFile(data) : resized;
    }

    /// <summary>The CREATE FILE template of a transparent EF (descriptor 01).</summary>
    public FCP createBinaryFCP(short size, ushort fid, byte sfi, LifeCycleStatus lcs, InternalFileType type, bool keyFile,
        bool passwordFile, ACL acl) =>
        FCP.Create(size, fid, new byte[] { 0x01 }, sfi, lcs, type, keyFile, passwordFile, acl);

    /// <summary>The CREATE FILE template of a record EF: descriptor fd, data coding byte 41, record size, number of records.</summary>
    public FCP createRecordFCP(short size, ushort fid, int recordSize, int records, byte sfi, FileDescriptor fd, LifeCycleStatus lcs,
        InternalFileType type, bool keyFile, bool passwordFile, ACL acl) =>
        FCP.Create(size, fid, new byte[] { (byte)fd, 0x41, (byte)(recordSize >> 8), (byte)recordSize, (byte)records }, sfi, lcs, type,
            keyFile, passwordFile, acl);

    /// <summary>CREATE FILE in the current DF (00 E0 00 00); the new file is selected.</summary>
    public CardResponse createFile(FCP fcp) => Send(0xE0, 0x00, 0x00, fcp.DATA);

    /// <summary>DELETE FILE of the current EF, or of the current DF when no EF is selected (00 E4 00 00).</summary>
    public CardResponse deleteFile() => Send(0xE4, 0x00, 0x00);

    /// <summary>DELETE FILE of the file fid of the current DF (00 E4 00 00 02 FID).</summary>
    public CardResponse deleteFile(string fid) => Send(0xE4, 0x00, 0x00, SBConvert.HexStringToByte(fid));

    /// <summary>
    /// Clears the EF fid of the current DF and leaves it selected: a transparent EF is overwritten with zeros, the records
    /// of a record EF are erased (ERASE RECORD 00 0C 01 05: from record 1 to the last).
    /// </summary>
    public CardResponse emptyFile(string fid) => InTransaction(() => Empty(fid));

    private CardResponse Empty(string fid)
    {
        CardResponse selected = SelectFilebyID(fid, eFileInfo.FCP);
        FCP fcp = getFCPFromData(selected.Response);
        if (!selected.Success || fcp == null)
            return selected;
        return fcp.isRecord ? Send(0x0C, 0x01, 0x05) : writeBinaryFile(new byte[fcp.FileSize]);
    }

    /// <summary>ACTIVATE FILE of the current EF, or of the current DF when no EF is selected (00 44 00 00).</summary>
    public CardResponse activateFile() => Send(0x44, 0x00, 0x00);
}
