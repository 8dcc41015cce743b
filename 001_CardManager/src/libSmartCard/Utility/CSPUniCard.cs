namespace libSmartCard.Utility;

/// <summary>
/// The minidriver application of TCOS 4 cards: its configuration file TSECCFG, its cache file cardcf and its
/// containers (see tcosVFS).
/// </summary>
public static class CSPUniCard
{
    /// <summary>The configuration file of CSP.AIDCSP11.</summary>
    public static string TSECCFG { get; } = "0E02";

    /// <summary>
    /// TSECCFG: format version, five reserved bytes, the key generation mode (02 = keys are generated on the card),
    /// and an XOR checksum, so that all bytes XOR to 0.
    /// </summary>
    public static bool checkXOR(byte[] data) => data.Aggregate(0, (x, b) => x ^ b) == 0;

    public static byte[] ActivateGAKP() => Configuration(0x02);

    public static byte[] DeactivateGAKP() => Configuration(0x00);

    /// <summary>
    /// Counts the container and file freshness of cardcf up, so that the minidriver reads the card anew. Layout:
    /// version, PIN freshness, container freshness and file freshness (2 bytes each, little-endian).
    /// </summary>
    public static void updateCacheFile(SmartCard card)
    {
        byte[] cardcf = tcosVFS.readFile(card, "", "cardcf");
        if (cardcf.Length < 6)
            return;
        for (int offset = 2; offset < 6; offset += 2)
            BitConverter.TryWriteBytes(cardcf.AsSpan(offset), (ushort)(BitConverter.ToUInt16(cardcf, offset) + 1));
        tcosVFS.writeFile(card, "", "cardcf", cardcf);
    }

    /// <summary>Empties container index of the container map (all: every container from index on).</summary>
    public static bool invalidateContainer(int index, SmartCard card, bool all) => card.InTransaction(() =>
    {
        byte[] cmap = tcosVFS.readCMAPFile(card);
        if (cmap == null || index < 0 || (!all && (index + 1) * CMAPRecord.Size > cmap.Length))
            return false;
        for (int i = index; (i + 1) * CMAPRecord.Size <= cmap.Length && (all || i == index); i++)
            Array.Clear(cmap, i * CMAPRecord.Size, CMAPRecord.Size);
        return WriteCMAP(card, cmap);
    });

    /// <summary>Makes the valid container index the only default container.</summary>
    public static bool setDefaultContainer(int index, SmartCard card) => card.InTransaction(() =>
    {
        byte[] cmap = tcosVFS.readCMAPFile(card);
        int flags = index * CMAPRecord.Size + CMAPRecord.FlagsOffset;
        if (cmap == null || index < 0 || (index + 1) * CMAPRecord.Size > cmap.Length || (cmap[flags] & CMAPRecord.ValidFlag) == 0)
            return false;
        for (int i = CMAPRecord.FlagsOffset; i < cmap.Length; i += CMAPRecord.Size)
            cmap[i] &= unchecked((byte)~CMAPRecord.DefaultFlag);
        cmap[flags] |= CMAPRecord.DefaultFlag;
        return WriteCMAP(card, cmap);
    });

    /// <summary>
    /// Registers a key as a container, as CSP.activateContainer does on TCOS 3: the container whose assignment names
    /// the key's secret ID, else the first free slot of ZENREREX_System, gets the assignment (PIN, key spec, no
    /// associated container) and a valid record of the container map with a new name and the key size as signature
    /// (key spec 2-5) or key exchange key. Returns the container's index, or -1.
    /// </summary>
    public static int activateContainer(SmartCard card, ushort secretID, byte pinID, byte keySpec, short keySize) => card.InTransaction(() =>
    {
        byte[] cmap = tcosVFS.readCMAPFile(card);
        if (cmap == null || !card.SelectApplicationbyAppID(tcosVFS.AIDCSP).Success || !card.SelectFilebyID(tcosVFS.ZENREREX_System).Success)
            return -1;
        CardResponse read = card.readBinaryFile();
        if (!read.Success || read.Response == null)
            return -1;
        var assignments = new serializedCardCSPData(read.Response, card);
        int index = assignments.cci.FindIndex(c => c.bVersion != 0 && c.wTcosSecretID == secretID);
        if (index < 0)
            index = assignments.cci.FindIndex(c => c.bVersion == 0);
        if (index < 0)
            return -1;
        assignments.cci[index] = new CardContainerInfo(new byte[] { 0x01, (byte)(secretID >> 8), (byte)secretID, pinID, keySpec, 0xFF });
        if (!card.writeBinaryFile(assignments.Serialize()).Success)
            return -1;
        Array.Resize(ref cmap, Math.Max(cmap.Length, (index + 1) * CMAPRecord.Size));
        int record = index * CMAPRecord.Size;
        Array.Clear(cmap, record, CMAPRecord.Size);
        System.Text.Encoding.Unicode.GetBytes(Guid.NewGuid().ToString("B").ToUpperInvariant()).CopyTo(cmap, record);
        cmap[record + CMAPRecord.FlagsOffset] = CMAPRecord.ValidFlag;
        BitConverter.TryWriteBytes(cmap.AsSpan(record + (keySpec is >= 2 and <= 5 ? 82 : 84)), keySize);
        return WriteCMAP(card, cmap) ? index : -1;
    });

    private static bool WriteCMAP(SmartCard card, byte[] cmap)
    {
        if (!tcosVFS.writeFile(card, tcosVFS.CMAPDir, tcosVFS.CMAPName, cmap))
            return false;
        updateCacheFile(card);
        return true;
    }

    private static byte[] Configuration(byte keyGeneration)
    {
        byte[] config = { 0x01, 0, 0, 0, 0, 0, keyGeneration, 0 };
        config[7] = config.Aggregate((x, b) => (byte)(x ^ b));
        return config;
    }
}
