using System.Linq;

namespace libASN1
{
    /// <summary>
    /// DER length fields: one byte for 0 to 127, else 0x80 + the count of the big-endian length
    /// bytes that follow (81 80 = 128, 82 01 00 = 256).
    /// </summary>
    public static class asn1Utilities
    {
        /// <summary>
        /// The length value of the length field at offset.
        /// </summary>
        public static int DerLengthDecode(byte[] data, int offset)
        {
            if (data[offset] < 0x80)
            {
                return data[offset];
            }
            return data.Skip(offset + 1).Take(data[offset] & 0x7F).Aggregate(0, (length, b) => length * 256 + b);
        }

        /// <summary>
        /// The number of bytes of the length field at offset.
        /// </summary>
        public static int DerLenLengthDecode(byte[] data, int offset)
        {
            return data[offset] < 0x80 ? 1 : 1 + (data[offset] & 0x7F);
        }

        internal static byte[] DerLengthEncode(int length)
        {
            if (length < 0x80)
            {
                return new[] { (byte)length };
            }
            byte[] bytes = new[] { (byte)(length >> 24), (byte)(length >> 16), (byte)(length >> 8), (byte)length }.SkipWhile(b => b == 0).ToArray();
            return new[] { (byte)(0x80 | bytes.Length) }.Concat(bytes).ToArray();
        }
    }
}
