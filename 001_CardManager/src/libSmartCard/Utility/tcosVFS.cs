namespace libSmartCard.Utility;

/// <summary>
/// The minidriver's files on a TCOS 4 card (cardid, cardcf, cardapps, mscp/cmapfile, certificates), kept in the
/// minidriver application AIDCSP: its record EF 5600 is the directory, one record per file (see FileEntry), and the
/// content of the file in directory record n is the transparent EF 56nn (its size is the one of the record, the EF
/// may be larger). Directories are not stored: a file's directory name makes them. The application also holds the
/// TCOS container assignments, the file ZENREREX_System (see serializedCardCSPData).
/// </summary>
public static class tcosVFS
{
    internal const string DirectoryFile = "5600";
    internal const string CMAPDir = "mscp", CMAPName = "cmapfile";

    /// <summary>The minidriver application; BaseCSP4ViewModel switches it to CSP.AIDCSP11 for TCOS 4 cards.</summary>
    public static string AIDCSP { get; set; } = CSP.AIDCSP;

    public static string ZENREREX_System { get; } = "0E01";

    /// <summary>
    /// The files of the directory, each directory named once before its first file. Empty when the application or
    /// its directory cannot be selected.
    /// </summary>
    public static List<FileEntry> ListAllFileEntries(SmartCard card) => card.InTransaction(() =>
    {
        var entries = new List<FileEntry>();
        if (!card.SelectApplicationbyAppID(AIDCSP).Success || !card.SelectFilebyID(DirectoryFile).Success)
            return entries;
        for (int nr = 1; ; nr++)
        {
            CardResponse record = card.readRecord(nr);
            if (!record.Success || record.Response == null)
                return entries;
            FileEntry file = new(record.Response, nr);
            if (file.Deleted)
                continue;
            if (file.Dirname != "" && !entries.Any(e => e.isDirectory && e.Filename == file.Dirname))
                entries.Add(FileEntry.Directory(file.Dirname));
            entries.Add(file);
        }
    });

    /// <summary>The content of a file; empty when there is no such file.</summary>
    public static byte[] readFile(SmartCard card, string dir, string file) => card.InTransaction(() =>
    {
        FileEntry entry = Find(card, dir, file);
        return entry == null ? Array.Empty<byte>() : readFile(card, entry) ?? Array.Empty<byte>();
    });

    /// <summary>The content of a file entry: the first FileSize bytes of its EF; null when it cannot be read.</summary>
    public static byte[] readFile(SmartCard card, FileEntry file) => card.InTransaction(() =>
    {
        if (file.RecordNr == 0 || !card.SelectApplicationbyAppID(AIDCSP).Success || !card.SelectFilebyID(ContentFile(file)).Success)
            return null;
        CardResponse content = card.readBinaryFile();
        return content.Success ? (content.Response ?? Array.Empty<byte>()).Take(file.FileSize).ToArray() : null;
    });

    /// <summary>Marks the file's directory record deleted; a directory, or a name that is not there, changes nothing.</summary>
    public static void deleteFile(SmartCard card, string dir, string file) => card.InTransaction(() =>
    {
        FileEntry entry = Find(card, dir, file);
        return entry != null && card.SelectFilebyID(DirectoryFile).Success && card.updateRecord(entry.RecordNr, new byte[] { FileEntry.DeletedFlag }).Success;
    });

    /// <summary>The container map mscp/cmapfile (CONTAINER_MAP_RECORDs, see CMAPRecord); null when it cannot be read.</summary>
    public static byte[] readCMAPFile(SmartCard card) => card.InTransaction(() =>
    {
        FileEntry entry = Find(card, CMAPDir, CMAPName);
        return entry == null ? null : readFile(card, entry);
    });

    public static void writeCMAPFile(SmartCard card, byte[] data)
    {
        writeFile(card, CMAPDir, CMAPName, data);
    }

    /// <summary>
    /// One entry a container: the assignments of ZENREREX_System give the count, the container map the records;
    /// a container the map does not reach has no data. Null when either file cannot be read.
    /// </summary>
    public static List<CMAPEntry> readCMAPEntries(SmartCard card) => card.InTransaction(() =>
    {
        MiniDriverContainerInfo[] containers = readContainerInfo(card);
        byte[] cmap = readCMAPFile(card);
        if (containers == null || cmap == null)
            return null;
        var records = new serializedCardCMAPData(cmap).Records;
        return containers.Select(c => new CMAPEntry(c.Id, c.Id < records.Count ? records[c.Id].Data : null)).ToList();
    });

    /// <summary>
    /// The containers of ZENREREX_System, each with its record of the container map (an empty record past the
    /// map's end) and the key application of its files. Null when either file cannot be read.
    /// </summary>
    public static MiniDriverContainerInfo[] readContainerInfo(SmartCard card) => card.InTransaction(() =>
    {
        List<FileEntry> files = ListAllFileEntries(card);
        FileEntry cmapFile = files.FirstOrDefault(f => f.Dirname == CMAPDir && f.Filename == CMAPName);
        byte[] cmap = cmapFile == null ? null : readFile(card, cmapFile);
        if (cmap == null || !card.SelectFilebyID(ZENREREX_System).Success)
            return null;
        CardResponse assignments = card.readBinaryFile();
        if (!assignments.Success || assignments.Response == null)
            return null;
        var records = new serializedCardCMAPData(cmap).Records;
        return new serializedCardCSPData(assignments.Response, card).cci
            .Select((info, i) => new MiniDriverContainerInfo(i, i < records.Count ? records[i] : new CMAPRecord(new byte[CMAPRecord.Size]), info,
                files.FirstOrDefault(f => f.ContainerIndex == i && f.AppID != "")?.AppID))
            .ToArray();
    });

    /// <summary>
    /// Writes a file's content into its EF and its new size into its directory record. False when the file is not
    /// there or the EF is too small.
    /// </summary>
    internal static bool writeFile(SmartCard card, string dir, string file, byte[] data) => card.InTransaction(() =>
    {
        FileEntry entry = Find(card, dir, file);
        return entry != null && card.SelectFilebyID(ContentFile(entry)).Success && card.writeBinaryFile(data).Success
            && card.SelectFilebyID(DirectoryFile).Success && card.updateRecord(entry.RecordNr, entry.WithSize(data.Length)).Success;
    });


    /// <summary>The file's entry; the minidriver application stays selected.</summary>
    private static FileEntry Find(SmartCard card, string dir, string file) =>
        ListAllFileEntries(card).FirstOrDefault(f => !f.isDirectory && f.Dirname == dir && f.Filename == file);

    private static string ContentFile(FileEntry file) => (0x5600 + file.RecordNr).ToString("X4");
}
