namespace libASN1
{
    /// <summary>
    /// A context-specific constructed object [tag] (tag byte 0xA0 + tag) around its content, e.g.
    /// [0] for the attributes of a certificate request or the version of a certificate.
    /// </summary>
    public class asn1Choice : asn1
    {
        public asn1Choice(int tag, params asn1[] content) : base(0xA0 | tag, content)
        {
        }
    }
}
