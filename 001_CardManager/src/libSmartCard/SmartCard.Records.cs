namespace libSmartCard;

/// <summary>
/// Record EFs: the current EF's records, numbered from 1 (P2 04: the record number is in P1). A record number given
/// as a string is decimal.
/// </summary>
public partial class SmartCard
{
    public CardResponse readRecord(int recordNr) => Send(0xB2, (byte)recordNr, 0x04, le: 0);

    public CardResponse readRecordIntNr(string recordNr) => readRecord(Convert.ToInt32(recordNr));

    public CardResponse updateRecord(int recordNr, byte[] data) => Send(0xDC, (byte)recordNr, 0x04, data);

    public CardResponse updateRecord(string recordNr, byte[] data) => updateRecordIntNr(recordNr, data);

    public CardResponse updateRecordIntNr(string recordNr, byte[] data) => updateRecord(Convert.ToInt32(recordNr), data);

    public CardResponse appendRecord(byte[] data) => Send(0xE2, 0x00, 0x00, data);

    /// <summary>ERASE RECORD: the record stays, empty.</summary>
    public CardResponse eraseRecord(string recordNr) => Send(0x0C, (byte)Convert.ToInt32(recordNr), 0x04);

    /// <summary>
    /// SEARCH RECORD from record 1 on (00 A2 01 04): Response holds the numbers of the records that contain pattern,
    /// one byte each, and is null when none does.
    /// </summary>
    public CardResponse searchRecord(byte[] pattern) => Send(0xA2, 0x01, 0x04, pattern, 0);
}
