using System.Linq;

namespace libASN1
{
    /// <summary>
    /// BIT STRING: the count of unused bits in the last byte, then the bytes.
    /// </summary>
    public class asn1BitString : asn1
    {
        public asn1BitString(byte[] v, int unused = 0) : base(0x03, new[] { (byte)unused }.Concat(v).ToArray())
        {
        }
    }
}
