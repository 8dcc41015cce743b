using System;

namespace libASN1
{
    /// <summary>
    /// OCTET STRING.
    /// </summary>
    public class asn1Octetstring : asn1
    {
        public asn1Octetstring(byte[] v) : base(0x04, v)
        {
        }

        /// <summary>
        /// The octets given as hex digits; an odd count gets a leading 0 ("3F00", "1" = 01).
        /// </summary>
        public asn1Octetstring(string hex) : base(0x04, Convert.FromHexString(hex.Length % 2 == 0 ? hex : "0" + hex))
        {
        }
    }
}
