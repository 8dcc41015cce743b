namespace libSmartCard.Types;

/// <summary>
/// A file's access rules: the value of the FCP's security attribute template AB (expanded format). Access mode
/// objects 84 01 &lt;INS&gt; name commands; the security condition object after them applies to each:
/// 90 00 always, 97 00 never, A4 { 83 01 &lt;PIN ref&gt; 95 01 08 } after that PIN's verification.
/// A command that no 84 names is refused once the file is operational.
/// </summary>
public class ACL
{
    public ACL(byte[] acl)
    {
        DATA = acl;
    }

    public byte[] DATA { get; }

    /// <summary>Every command on a transparent EF, always: read, update, search, resize, activate, delete.</summary>
    public static ACL TCOS3_ALL => Always(0xB0, 0xB1, 0xD6, 0xD7, 0xA0, 0xD4, 0x44, 0xE4);

    /// <summary>A certificate file: read, update, resize and delete, always.</summary>
    public static ACL Certificate_TCOS3 => Always(0xB0, 0xB1, 0xD6, 0xD7, 0xD4, 0xE4);

    /// <summary>TCOS 2 cards take the same rules here (no TCOS 2 encoding of its own is known).</summary>
    public static ACL TCOS2_ALL => TCOS3_ALL;

    public static ACL Certificate_TCOS2 => Certificate_TCOS3;

    private static ACL Always(params byte[] instructions) =>
        new(instructions.SelectMany(ins => new byte[] { 0x84, 0x01, ins }).Concat(new byte[] { 0x90, 0x00 }).ToArray());
}
