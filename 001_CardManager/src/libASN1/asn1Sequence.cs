namespace libASN1
{
    /// <summary>
    /// SEQUENCE: the child objects in the order given or added.
    /// </summary>
    public class asn1Sequence : asn1
    {
        public asn1Sequence(params asn1[] items) : base(0x30, items)
        {
        }
    }
}
