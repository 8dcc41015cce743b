using libSmartCard.Utility;

namespace libSmartCard;

/// <summary>
/// The card's asymmetric keys: writing an ECC key, generating a key pair on the card, and signing with a
/// key (MANAGE SECURITY ENVIRONMENT, then PERFORM SECURITY OPERATION). Data longer than one command
/// takes goes by command chaining (see Send).
/// </summary>
public partial class SmartCard
{
    /// <summary>
    /// MSE SET (00 22 p1 p2): the key reference (keyRefTag 01 keyId) and, if asked, the algorithm (80 01 algoId).
    /// </summary>
    public CardResponse MSESet(byte algoId, byte keyId, byte keyRefTag, byte p1, byte p2, bool sendAlgoId)
    {
        byte[] data = { keyRefTag, 0x01, keyId };
        if (sendAlgoId)
            data = SBConvert.Combine(data, new byte[] { 0x80, 0x01, algoId });
        return Send(0x22, p1, p2, data);
    }

    /// <summary>
    /// PSO with the key set by MSESet: COMPUTE DIGITAL SIGNATURE (2A 9E 9A) of a padded RSA block or a hash,
    /// or DECIPHER (2A 80 86) of a block that starts with the padding indicator 00.
    /// </summary>
    public CardResponse SignData(byte[] data, bool decipher)
    {
        return decipher ? Send(0x2A, 0x80, 0x86, data, 0) : Send(0x2A, 0x9E, 0x9A, data, 0);
    }

    /// <summary>
    /// Writes an ECC public key into the selected public key file: into the given record as 7F49 { 06 OID,
    /// 86 point }, or as the whole file with the curve's parameters, 7F49 { 06 OID, 81 p, 82 a, 83 b, 84 G,
    /// 85 n, 86 point, 87 cofactor }.
    /// </summary>
    public CardResponse ImportPublicKeyData(byte[] oid, byte[] publicKey, ECParams curve, string record)
    {
        var inner = new List<byte>(TLVObject.generateTLVObject(0x06, oid));
        if (string.IsNullOrEmpty(record))
        {
            for (int i = 0; i < 5; i++)
                inner.AddRange(TLVObject.generateTLVObject(0x81 + i, curve.Parameters[i]));
        }
        inner.AddRange(TLVObject.generateTLVObject(0x86, publicKey));
        if (string.IsNullOrEmpty(record))
            inner.AddRange(TLVObject.generateTLVObject(0x87, curve.Parameters[5]));
        byte[] template = SBConvert.Combine(new byte[] { 0x7F, 0x49 }, TLVObject.generateTLVLength(inner.Count), inner.ToArray());
        return string.IsNullOrEmpty(record) ? writeBinaryFile(template) : updateRecord(Convert.ToInt32(record), template);
    }

    /// <summary>
    /// Writes an ECC private key (the bare scalar) to the key keyId of the current
    /// application: PUT DATA (00 DB 3F FF) with 4D { 84 01 keyId, 06 curve OID, 92 scalar }. The card finds the
    /// key's place (file and record) through its keyD record; the curve and record offset of the slot are
    /// those of that record.
    /// </summary>
    public CardResponse ImportKeyData(byte keyId, byte[] oid, byte[] privateKey, ECParams curve, string recordOffset)
    {
        byte[] template = TLVObject.generateTLVObject(0x4D, SBConvert.Combine(
            new byte[] { 0x84, 0x01, keyId }, TLVObject.generateTLVObject(0x06, oid), TLVObject.generateTLVObject(0x92, privateKey)));
        return Send(0xDB, 0x3F, 0xFF, template);
    }

    /// <summary>
    /// GENERATE ASYMMETRIC KEY PAIR (00 46 00 00, 84 01 keyId): the card makes the key that its keyD record
    /// describes and writes the private and public key to their places.
    /// </summary>
    public CardResponse GenerateKeyPair(byte keyId)
    {
        return Send(0x46, 0x00, 0x00, new byte[] { 0x84, 0x01, keyId });
    }
}
