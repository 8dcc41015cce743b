using System.Linq;

namespace libASN1
{
    /// <summary>
    /// A fixed number of named bits, numbered as in ASN.1: bit 0 is the highest bit of the first
    /// byte. GetBytes gives the bytes of an asn1BitString.
    /// </summary>
    public class BitString
    {
        private readonly bool[] bits;

        public BitString(int bits)
        {
            this.bits = new bool[bits];
        }

        /// <summary>
        /// The bits as a string of '0' and '1', bit 0 first.
        /// </summary>
        public BitString(string bits)
        {
            this.bits = bits.Select(c => c == '1').ToArray();
        }

        public void Set(int bit)
        {
            bits[bit] = true;
        }

        public byte[] GetBytes()
        {
            byte[] bytes = new byte[(bits.Length + 7) / 8];
            for (int bit = 0; bit < bits.Length; bit++)
            {
                if (bits[bit])
                {
                    bytes[bit / 8] |= (byte)(0x80 >> (bit % 8));
                }
            }
            return bytes;
        }
    }
}
