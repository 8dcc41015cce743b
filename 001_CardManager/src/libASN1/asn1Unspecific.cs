namespace libASN1
{
    /// <summary>
    /// An object with any one-byte tag and content given as raw bytes, e.g. a context-specific
    /// [0] label (0x80), NULL (0x05) or a SEQUENCE whose content is already encoded.
    /// </summary>
    public class asn1Unspecific : asn1
    {
        public asn1Unspecific(int tag) : base(tag, new byte[0])
        {
        }

        public asn1Unspecific(int tag, byte[] data) : base(tag, data)
        {
        }

        public void setData(byte[] d)
        {
            SetContent(d);
        }
    }
}
