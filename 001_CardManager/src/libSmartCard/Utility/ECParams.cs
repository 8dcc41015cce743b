using System.Security.Cryptography;

namespace libSmartCard.Utility;

/// <summary>
/// The domain parameters of a named curve as the card's public key template holds them: 81 prime p,
/// 82 a, 83 b, 84 base point G (04 X Y), 85 order n, 87 cofactor; and the curve's OID (content bytes).
/// </summary>
public class ECParams
{
    private ECParams(ECCurve curve)
    {
        using ECDsa key = ECDsa.Create(curve);
        ECParameters explicitCurve = key.ExportExplicitParameters(false);
        ECCurve c = explicitCurve.Curve;
        OID = CryptoConfig.EncodeOID(curve.Oid.Value).Skip(2).ToArray();
        Parameters = new[] { c.Prime, c.A, c.B, new byte[] { 0x04 }.Concat(c.G.X).Concat(c.G.Y).ToArray(), c.Order, c.Cofactor };
    }

    public static ECParams secp256r1 { get; } = new ECParams(ECCurve.NamedCurves.nistP256);

    public static ECParams brainpoolP256r1 { get; } = new ECParams(ECCurve.NamedCurves.brainpoolP256r1);

    public byte[] OID { get; }

    /// <summary>The values of tags 81, 82, 83, 84, 85 and 87, in that order.</summary>
    internal byte[][] Parameters { get; }

    /// <summary>
    /// True when the values of tags 81, 82, 83, 84, 85 and 87 of a public key template are this curve's.
    /// </summary>
    public bool EqualCurve(byte[] p, byte[] a, byte[] b, byte[] fp, byte[] g, byte[] n)
    {
        byte[][] given = { p, a, b, fp, g, n };
        return given.Zip(Parameters, (x, y) => Trim(x).SequenceEqual(Trim(y))).All(equal => equal);
    }

    private static IEnumerable<byte> Trim(byte[] value) => value.SkipWhile(v => v == 0);
}
