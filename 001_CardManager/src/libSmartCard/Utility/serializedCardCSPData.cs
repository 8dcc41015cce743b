namespace libSmartCard.Utility;

/// <summary>
/// The file ZENREREX_System: a 20-byte header (format version, number of container slots, reserved bytes), then
/// one assignment of 6 bytes a container slot (see CardContainerInfo), so the last byte of slot n is at 0x19 + 6n.
/// </summary>
public class serializedCardCSPData
{
    internal const int HeaderSize = 20;

    private readonly byte[] header;

    public serializedCardCSPData(byte[] data, SmartCard card)
    {
        header = data.Take(HeaderSize).ToArray();
        cci = data.Skip(HeaderSize).Chunk(CardContainerInfo.Size).Where(c => c.Length == CardContainerInfo.Size)
            .Take(header.Length > 1 ? header[1] : 0).Select(c => new CardContainerInfo(c)).ToList();
    }

    public List<CardContainerInfo> cci { get; }

    /// <summary>Frees the slot; the others keep their place.</summary>
    public void DeleteEntry(int index)
    {
        cci[index] = CardContainerInfo.Free;
    }

    public byte[] Serialize() => header.Concat(cci.SelectMany(c => c.Serialize())).ToArray();

    public override string ToString() => $"ZENREREX_System version {header.ElementAtOrDefault(0):X2}, {cci.Count} container slots";
}
