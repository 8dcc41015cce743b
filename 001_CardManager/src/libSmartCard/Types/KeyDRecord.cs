namespace libSmartCard.Types;

/// <summary>
/// The record of a KeyD file that describes a key (its data objects, among them 83 01 key id).
/// </summary>
public class KeyDRecord
{
    internal KeyDRecord(byte[] record)
    {
        Record = record;
    }

    public byte[] Record { get; }
}
