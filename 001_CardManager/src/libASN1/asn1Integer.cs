using System.Numerics;
using System.Security.Cryptography;

namespace libASN1
{
    /// <summary>
    /// INTEGER in its shortest two's complement form.
    /// </summary>
    public class asn1Integer : asn1
    {
        /// <summary>
        /// A non-negative number from its big-endian bytes: leading zero bytes are dropped and a
        /// 0x00 sign byte goes in front when the highest bit is set.
        /// </summary>
        public asn1Integer(byte[] v) : base(0x02, new BigInteger(v, true, true).ToByteArray(false, true))
        {
        }

        public asn1Integer(int v) : base(0x02, new BigInteger(v).ToByteArray(false, true))
        {
        }

        /// <summary>
        /// Version v1 (0), as in PKCS#15 TokenInfo.
        /// </summary>
        public static asn1Integer v1()
        {
            return new asn1Integer(0);
        }

        /// <summary>
        /// Version v3 (2) of an X.509 certificate.
        /// </summary>
        public static asn1Integer v3()
        {
            return new asn1Integer(2);
        }

        /// <summary>
        /// A random positive number of exactly length bytes, e.g. a certificate serial number.
        /// </summary>
        public static asn1Integer Random(int length)
        {
            byte[] value = RandomNumberGenerator.GetBytes(length);
            value[0] = (byte)(value[0] % 0x7F + 1);
            return new asn1Integer(value);
        }
    }
}
