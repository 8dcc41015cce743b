using System.Security.Cryptography;

namespace libSmartCard;

/// <summary>
/// An RSA key in the parts the card stores: the private key as CRT parts (records Q, P, InvQ, DQ, DP and
/// the exponent) and the public key as modulus and exponent.
/// </summary>
public class RSAKeyData
{
    public int KeySizeInBits { get; set; }

    public byte[] M { get; set; }

    public byte[] PubExponent { get; set; }

    public byte[] P { get; set; }

    public byte[] Q { get; set; }

    public byte[] DP { get; set; }

    public byte[] DQ { get; set; }

    public byte[] InvQ { get; set; }

    /// <summary>The public key as a TCOS template: 7F49 { 81 modulus, 82 exponent }.</summary>
    public byte[] PublicTLV
    {
        get
        {
            byte[] inner = TLVObject.generateTLVObject(0x81, M).Concat(TLVObject.generateTLVObject(0x82, PubExponent)).ToArray();
            return new byte[] { 0x7F, 0x49 }.Concat(TLVObject.generateTLVLength(inner.Length)).Concat(inner).ToArray();
        }
    }

    /// <summary>The public key as a TCOS 4 record: SEQUENCE { INTEGER modulus, INTEGER exponent }.</summary>
    public byte[] PublicTLVTCOS4 => new libASN1.asn1Sequence(new libASN1.asn1Integer(M), new libASN1.asn1Integer(PubExponent)).asArray;
}

/// <summary>
/// An elliptic-curve key: the private key, the public key, its size and curve. KeySizeInBits 0 marks a key
/// that could not be read.
/// </summary>
public class ECCKeyData
{
    public byte[] PrivateKey { get; set; }

    public byte[] PublicKey { get; set; }

    public int KeySizeInBits { get; set; }

    public ECCurve Curve { get; set; }
}

/// <summary>
/// An elliptic-curve key pair to write to the card (the private key as SEC1 ECPrivateKey or as the bare
/// scalar, the public key as the point), with the certificate that goes with it, if any.
/// </summary>
public class ECCBundle
{
    public ECCBundle(byte[] privateKey, byte[] publicKey, byte[] certificate = null)
    {
        bPrivateKey = privateKey;
        bPublicKey = publicKey;
        bCertificate = certificate;
    }

    public byte[] bPrivateKey { get; }

    public byte[] bPublicKey { get; }

    public byte[] bCertificate { get; }

    public bool CertThere => bCertificate != null;

    /// <summary>The size of the curve: the point 04 X Y has X and Y of KeySizeInBits / 8 bytes each.</summary>
    public int KeySizeInBits => (bPublicKey.Length - 1) / 2 * 8;
}
