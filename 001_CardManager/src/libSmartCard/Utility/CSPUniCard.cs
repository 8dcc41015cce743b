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
    /// Counts up the freshness of cardcf (PINs, containers and files), so that the minidriver reads the card anew.
    /// Layout: version, PIN freshness, container freshness and file freshness (2 bytes each, little-endian).
    /// </summary>
    public static void updateCacheFile(SmartCard card)
    {
        byte[] cardcf = tcosVFS.readFile(card, "", "cardcf");
        if (cardcf.Length < 6)
            return;
        cardcf[1]++;
        for (int i = 2; i < 6; i += 2)
        {
            ushort freshness = (ushort)(BitConverter.ToUInt16(cardcf, i) + 1);
            cardcf[i] = (byte)freshness;
            cardcf[i + 1] = (byte)(freshness >> 8);
        }
        tcosVFS.writeFile(card, "", "cardcf", cardcf);
    }

    /// <summary>
    /// Takes the container out of the container map (its record no longer valid, nor default); with
    /// freeAssignment also frees its slot in ZENREREX_System.
    /// </summary>
    public static bool invalidateContainer(int index, SmartCard card, bool freeAssignment)
    {
        card.BeginTransaction();
        try
        {
            byte[] cmap = tcosVFS.readCMAPFile(card);
            if (cmap == null || index < 0 || (index + 1) * CMAPRecord.Size > cmap.Length)
                return false;
            cmap[index * CMAPRecord.Size + CMAPRecord.FlagsOffset] = 0;
            if (!tcosVFS.writeFile(card, tcosVFS.CMAPDir, tcosVFS.CMAPName, cmap))
                return false;
            if (!freeAssignment)
                return true;
            // Reading ZENREREX_System leaves it selected for the write.
            byte[] assignments = tcosVFS.ReadZENREREX(card);
            if (assignments == null)
                return false;
            var data = new serializedCardCSPData(assignments, card);
            data.DeleteEntry(index);
            return card.writeBinaryFile(data.Serialize()).Success;
        }
        finally
        {
            card.EndTransaction();
        }
    }

    /// <summary>Makes a valid container the default one and the others not.</summary>
    public static bool setDefaultContainer(int index, SmartCard card)
    {
        byte[] cmap = tcosVFS.readCMAPFile(card);
        if (cmap == null || index < 0 || (index + 1) * CMAPRecord.Size > cmap.Length)
            return false;
        if ((cmap[index * CMAPRecord.Size + CMAPRecord.FlagsOffset] & CMAPRecord.ValidFlag) == 0)
            return false;
        for (int flags = CMAPRecord.FlagsOffset; flags < cmap.Length; flags += CMAPRecord.Size)
            cmap[flags] &= unchecked((byte)~CMAPRecord.DefaultFlag);
        cmap[index * CMAPRecord.Size + CMAPRecord.FlagsOffset] |= CMAPRecord.DefaultFlag;
        return tcosVFS.writeFile(card, tcosVFS.CMAPDir, tcosVFS.CMAPName, cmap);
    }

    private static byte[] Configuration(byte keyGeneration)
    {
        byte[] config = { 0x01, 0, 0, 0, 0, 0, keyGeneration, 0 };
        config[7] = config.Aggregate((x, b) => (byte)(x ^ b));
        return config;
    }
}
