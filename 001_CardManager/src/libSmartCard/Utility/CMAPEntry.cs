namespace libSmartCard.Utility;

/// <summary>A container's record of the container map as it is on the card (see tcosVFS.readCMAPEntries).</summary>
public class CMAPEntry
{
    private readonly int index;

    internal CMAPEntry(int index, byte[] data)
    {
        this.index = index;
        CMAPData = data;
    }

    /// <summary>The raw record; null when the map ends before this container.</summary>
    public byte[] CMAPData { get; }

    public override string ToString() => $"{index:D2}: {(CMAPData == null ? "-" : Convert.ToHexString(CMAPData))}";
}
