using System.Collections.Generic;
using System.Linq;
using System.Numerics;

namespace libASN1
{
    /// <summary>
    /// OBJECT IDENTIFIER.
    /// </summary>
    public class asn1ObjectIdentifier : asn1
    {
        /// <summary>
        /// From dotted notation, e.g. "2.5.4.3".
        /// </summary>
        public asn1ObjectIdentifier(string oid) : base(0x06, Encode(oid))
        {
        }

        /// <summary>
        /// From the encoded content bytes, e.g. 2A 86 48 CE 3D 03 01 07.
        /// </summary>
        public asn1ObjectIdentifier(byte[] oid) : base(0x06, oid)
        {
        }

        /// <summary>
        /// The first two arcs make one subidentifier (40 * first + second); each subidentifier is
        /// written in base 128, highest group first, with bit 8 set on all groups but the last.
        /// </summary>
        private static byte[] Encode(string oid)
        {
            BigInteger[] arcs = oid.Split('.').Select(BigInteger.Parse).ToArray();
            List<byte> encoded = new List<byte>();
            foreach (BigInteger arc in new[] { arcs[0] * 40 + arcs[1] }.Concat(arcs.Skip(2)))
            {
                List<byte> groups = new List<byte> { (byte)(arc & 0x7F) };
                for (BigInteger rest = arc >> 7; rest > 0; rest >>= 7)
                {
                    groups.Insert(0, (byte)((rest & 0x7F) | 0x80));
                }
                encoded.AddRange(groups);
            }
            return encoded.ToArray();
        }
    }
}
