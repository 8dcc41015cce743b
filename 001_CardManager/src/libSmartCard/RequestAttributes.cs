using libASN1;

namespace libSmartCard;

/// <summary>
/// The entries of a certificate request template (the Name, KeyUsage and ExtendedKeyUsage tables): texts
/// as the template has them; flags are "true" or "false".
/// </summary>
public class NameAttribute
{
    public NameAttribute(string oid, string name, string caption, string defaultValue, string mandatory, string displayed)
    {
        Oid = oid;
        Name = name;
        Caption = caption;
        DefaultValue = defaultValue;
        Mandatory = bool.Parse(mandatory);
        Displayed = bool.Parse(displayed);
    }

    public string Oid { get; }

    public string Name { get; }

    public string Caption { get; }

    public string DefaultValue { get; }

    public bool Mandatory { get; }

    public bool Displayed { get; }
}

/// <summary>
/// What an entry field of a name attribute is bound to.
/// </summary>
public class NameAttributeBinding
{
    public string Oid { get; set; }

    public string Name { get; set; }

    public string Caption { get; set; }

    public string DefaultValue { get; set; }

    public bool Mandatory { get; set; }
}

/// <summary>
/// One bit of the key usage extension (0 = digitalSignature ... 8 = decipherOnly).
/// </summary>
public class KeyUsageAttribute
{
    public KeyUsageAttribute(string bit, string name, string caption, string selected, string displayed)
    {
        Bit = int.Parse(bit);
        Caption = caption;
        Selected = bool.Parse(selected);
        Displayed = bool.Parse(displayed);
    }

    public int Bit { get; }

    public string Caption { get; }

    public bool Selected { get; }

    public bool Displayed { get; }
}

/// <summary>
/// One purpose (OID) of the extended key usage extension.
/// </summary>
public class ExtendedKeyUsageAttribute
{
    public ExtendedKeyUsageAttribute(string oid, string name, string caption, string selected, string displayed)
    {
        this.oid = oid;
        Caption = caption;
        Selected = bool.Parse(selected);
        Displayed = bool.Parse(displayed);
    }

    private readonly string oid;

    public string Caption { get; }

    public bool Selected { get; }

    public bool Displayed { get; }

    public asn1 asASN1 => new asn1ObjectIdentifier(oid);
}
