namespace libSmartCard.Utility;

/// <summary>
/// The container map mscp/cmapfile as its records (see CMAPRecord). Serialized, it ends with its last valid
/// record: the free slots after it are left out, which shrinks the file; a part of a record at the end is dropped.
/// </summary>
public class serializedCardCMAPData
{
    public serializedCardCMAPData(byte[] data)
    {
        Records = data.Chunk(CMAPRecord.Size).Where(r => r.Length == CMAPRecord.Size).Select(r => new CMAPRecord(r)).ToList();
    }

    internal List<CMAPRecord> Records { get; }

    public byte[] Serialize()
    {
        int used = Records.FindLastIndex(r => r.Valid) + 1;
        return Records.Take(used).SelectMany(r => r.Data).ToArray();
    }
}
