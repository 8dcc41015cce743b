using System.Collections.Generic;
using System.Linq;
using libASN1;

namespace libSmartCard
{
    /// <summary>
    /// A BER-TLV object read from bytes: tag (one byte, or more when the low five bits of the
    /// first are all set, as in 7F49), DER length and value. The value of a constructed object
    /// (bit 0x20 of the first tag byte) is read as its sub-objects.
    /// </summary>
    public class TLVObject
    {
        private readonly List<TLVObject> subObjects = new List<TLVObject>();

        /// <summary>
        /// Reads the first object of data; bytes after it are ignored.
        /// </summary>
        public TLVObject(byte[] data) : this(data, 0)
        {
        }

        private TLVObject(byte[] data, int offset)
        {
            int i = offset;
            Tag = data[i++];
            if ((Tag & 0x1F) == 0x1F)
            {
                do
                {
                    Tag = (Tag << 8) | data[i];
                }
                while ((data[i++] & 0x80) != 0);
            }
            int length = asn1Utilities.DerLengthDecode(data, i);
            i += asn1Utilities.DerLenLengthDecode(data, i);
            Value = data.Skip(i).Take(length).ToArray();
            TLV = data.Skip(offset).Take(i - offset + Value.Length).ToArray();

            if ((data[offset] & 0x20) != 0)
            {
                try
                {
                    for (int sub = 0; sub < Value.Length; sub += subObjects.Last().LenTLV)
                    {
                        subObjects.Add(new TLVObject(Value, sub));
                    }
                }
                catch (IndexOutOfRangeException)
                {
                    // A constructed tag around a value that is no list of objects (the PKCS#15 script
                    // writes pinReference as A0 01 00) keeps only its value.
                    subObjects.Clear();
                }
            }
        }

        public int Tag { get; }

        public byte[] Value { get; }

        /// <summary>
        /// The complete encoding: tag, length and value.
        /// </summary>
        public byte[] TLV { get; }

        public int LenTLV
        {
            get { return TLV.Length; }
        }

        public bool hasSubObject(int tag)
        {
            return getSubObject(tag) != null;
        }

        /// <summary>
        /// The first direct sub-object with this tag, or null.
        /// </summary>
        public TLVObject getSubObject(int tag)
        {
            return subObjects.FirstOrDefault(sub => sub.Tag == tag);
        }

        public TLVObject[] getSubObjects()
        {
            return subObjects.ToArray();
        }

        public TLVObject[] getSubObjects(int tag)
        {
            return subObjects.Where(sub => sub.Tag == tag).ToArray();
        }

        /// <summary>
        /// The DER length field for a value of this length.
        /// </summary>
        public static byte[] generateTLVLength(int length)
        {
            return asn1Utilities.DerLengthEncode(length);
        }

        /// <summary>
        /// One-byte tag, DER length and value.
        /// </summary>
        public static byte[] generateTLVObject(int tag, byte[] value)
        {
            return new[] { (byte)tag }.Concat(generateTLVLength(value.Length)).Concat(value).ToArray();
        }

        public static byte[] generateTLVObject(int tag, byte value)
        {
            return generateTLVObject(tag, new[] { value });
        }
    }
}
