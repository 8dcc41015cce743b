using System.Collections.Generic;
using System.Linq;

namespace libASN1
{
    /// <summary>
    /// An ASN.1 object in DER: a one-byte tag, the DER length and the value. The value is the
    /// primitive content followed by the encodings of the child objects added to it. The derived
    /// classes fix the tag and encode their content.
    /// </summary>
    public class asn1
    {
        private readonly int tag;
        private byte[] content = new byte[0];
        private readonly List<asn1> items = new List<asn1>();

        protected asn1(int tag, byte[] content)
        {
            this.tag = tag;
            SetContent(content);
        }

        protected asn1(int tag, asn1[] items) : this(tag, new byte[0])
        {
            foreach (asn1 item in items)
            {
                Add(item);
            }
        }

        protected void SetContent(byte[] content)
        {
            this.content = content ?? new byte[0];
        }

        /// <summary>
        /// Appends a child object. A null child is left out, so optional parts can be passed as null.
        /// </summary>
        public void Add(asn1 child)
        {
            if (child != null)
            {
                items.Add(child);
            }
        }

        /// <summary>
        /// The complete encoding, a new array on each call.
        /// </summary>
        public byte[] asArray
        {
            get
            {
                byte[] value = content.Concat(items.SelectMany(item => item.asArray)).ToArray();
                return new[] { (byte)tag }.Concat(asn1Utilities.DerLengthEncode(value.Length)).Concat(value).ToArray();
            }
        }

        /// <summary>
        /// Length of the complete encoding, tag and length bytes included.
        /// </summary>
        public int Length
        {
            get { return asArray.Length; }
        }

        /// <summary>
        /// Tests one bit of a byte, bit 7 being the most significant (the sign bit of an INTEGER).
        /// </summary>
        public static bool CheckBitSet(byte b, int bit)
        {
            return (b & (1 << bit)) != 0;
        }

        public static asn1 oidRSAEncryption()
        {
            return AlgorithmIdentifier("1.2.840.113549.1.1.1", new asn1Unspecific(0x05));
        }

        public static asn1 oidSha256WithRSAEncryption()
        {
            return AlgorithmIdentifier("1.2.840.113549.1.1.11", new asn1Unspecific(0x05));
        }

        public static asn1 oidSha256()
        {
            return AlgorithmIdentifier("2.16.840.1.101.3.4.2.1", new asn1Unspecific(0x05));
        }

        public static asn1 oidEcdsaWithSHA256()
        {
            return AlgorithmIdentifier("1.2.840.10045.4.3.2", null);
        }

        /// <summary>
        /// id-ecPublicKey with the named curve as its parameter.
        /// </summary>
        public static asn1 oidECPublicKey(asn1ObjectIdentifier curve)
        {
            return AlgorithmIdentifier("1.2.840.10045.2.1", curve);
        }

        /// <summary>
        /// The PKCS#9 extensionRequest attribute of a certificate request, holding the extensions.
        /// </summary>
        public static asn1 createRequestExtension(asn1[] extensions)
        {
            return new asn1Sequence(new asn1ObjectIdentifier("1.2.840.113549.1.9.14"), new asn1Set(new asn1Sequence(extensions)));
        }

        /// <summary>
        /// The critical keyUsage extension; bits[n] is key usage bit n (0 = digitalSignature).
        /// </summary>
        public static asn1 createKeyUsageSequence(bool[] bits)
        {
            BitString usage = new BitString(bits.Length);
            for (int bit = 0; bit < bits.Length; bit++)
            {
                if (bits[bit])
                {
                    usage.Set(bit);
                }
            }
            return Extension("2.5.29.15", true, new asn1BitString(usage.GetBytes(), (8 - bits.Length % 8) % 8));
        }

        /// <summary>
        /// The extKeyUsage extension with the given purpose OIDs.
        /// </summary>
        public static asn1 createExtendedKeyUsageSequence(asn1[] oids)
        {
            return Extension("2.5.29.37", false, new asn1Sequence(oids));
        }

        private static asn1 AlgorithmIdentifier(string oid, asn1 parameters)
        {
            return new asn1Sequence(new asn1ObjectIdentifier(oid), parameters);
        }

        private static asn1 Extension(string oid, bool critical, asn1 value)
        {
            return new asn1Sequence(
                new asn1ObjectIdentifier(oid),
                critical ? new asn1Unspecific(0x01, new byte[] { 0xFF }) : null,
                new asn1Octetstring(value.asArray));
        }
    }
}
