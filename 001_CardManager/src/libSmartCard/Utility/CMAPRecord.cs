using System.Buffers.Binary;
using System.Text;

namespace libSmartCard.Utility;

/// <summary>
/// A record of the minidriver's container map (CONTAINER_MAP_RECORD, 86 bytes): the container name (a GUID) in
/// 40 UTF-16 characters, zero-padded; flags (01 valid, 02 default); a reserved byte; the signature and the key
/// exchange key sizes in bits (2 bytes each, little-endian).
/// </summary>
public class CMAPRecord
{
    internal const int Size = 86, FlagsOffset = 80;
    internal const byte ValidFlag = 0x01, DefaultFlag = 0x02;

    internal CMAPRecord(byte[] data)
    {
        Data = data;
    }

    internal byte[] Data { get; }

    public string ContainerName => Encoding.Unicode.GetString(Data, 0, FlagsOffset).Split('\0')[0];

    public string GuidAsString => ContainerName;

    public byte Flags => Data[FlagsOffset];

    public int SigKeySizeBits => BinaryPrimitives.ReadUInt16LittleEndian(Data.AsSpan(82));

    public int KeyExKeySizeBits => BinaryPrimitives.ReadUInt16LittleEndian(Data.AsSpan(84));

    public bool Valid => (Flags & ValidFlag) != 0;

    public bool Default => (Flags & DefaultFlag) != 0;

    /// <summary>No container name: the slot was never used.</summary>
    public bool Empty => ContainerName.Length == 0;
}
