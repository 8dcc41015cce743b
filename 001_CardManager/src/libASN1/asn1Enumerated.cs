namespace libASN1
{
    /// <summary>
    /// ENUMERATED with the given content bytes.
    /// </summary>
    public class asn1Enumerated : asn1
    {
        public asn1Enumerated(byte[] v) : base(0x0A, v)
        {
        }
    }
}
