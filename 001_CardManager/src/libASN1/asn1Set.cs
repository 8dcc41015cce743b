namespace libASN1
{
    /// <summary>
    /// SET: the child objects in the order given.
    /// </summary>
    public class asn1Set : asn1
    {
        public asn1Set(params asn1[] items) : base(0x31, items)
        {
        }
    }
}
