using System.Data;
using System.Security.Cryptography.X509Certificates;
using CardManager.Classes;

namespace libSmartCard;

/// <summary>
/// One key slot of a card application: where its certificate, public key and private key live, and what
/// may be done with it. The slots come from config/libKeyConfiguration.xml (GetKeyConfiguration).
/// A file is given by its FID; a record-oriented slot adds the record number (certificate, public key)
/// or the first of the private key's records. The keyD file holds one record per key: A0 { 83 01 key id,
/// 81 02 private key FID, 89 03 algorithm (01 = RSA + size in bits, 02 = ECC + curve 0003 P-256,
/// 0004 brainpoolP256r1), 82 01 first private key record, 84 02 public key FID, 85 01 public key record,
/// [8A 01 exponent length] }; A0 03 83 01 FE marks a free record.
/// </summary>
public class KeyInfo
{
    public const string ECC = "ECC";

    private string keyType;

    public KeyInfo(bool recordOriented)
    {
        RecordOriented = recordOriented;
    }

    /// <summary>
    /// The configured slots of the applications the card holds, for its TCOS major version, in file order
    /// (which is also their first Rank).
    /// </summary>
    public static KeyInfo[] GetKeyConfiguration(VersionInformation version)
    {
        DataSet ds = new DataSet();
        ds.ReadXml(Path.Combine(Util.GetResourcesPath(), "config", "libKeyConfiguration.xml"));
        var keys = new List<KeyInfo>();
        foreach (DataRow dr in ds.Tables["Key"].Rows)
        {
            string Get(string column) => dr.Table.Columns.Contains(column) && dr[column] != DBNull.Value ? (string)dr[column] : "";
            bool Flag(string column) => Get(column) == "true";
            if (!version.ContainsAID(Get("aid")) || Get("tcos") != version.TcosMajorVersion.ToString())
                continue;
            string[] certificate = Get("certificate").Split('-'), publicKey = Get("public").Split('-'), privateKey = Get("private").Split('-');
            int size = int.Parse(Get("keysize"));
            keys.Add(new KeyInfo(privateKey.Length > 1)
            {
                Name = Get("name"),
                Application = Get("application"),
                Aid = Get("aid"),
                Id = Get("id"),
                KeyType = Get("keytype"),
                KeysizeinBitsRSA = Get("keytype") == ECC ? 0 : size,
                KeysizeinBitsECC = Get("keytype") == ECC ? size : 0,
                CertificateFile = certificate[0],
                CertificateRecord = certificate.Length > 1 ? certificate[1] : "",
                PublicKeyFile = publicKey[0],
                PublicKeyRecord = publicKey.Length > 1 ? publicKey[1] : "",
                PrivateKeyFile = privateKey[0],
                PrivateKeyRecordOffset = privateKey.Length > 1 ? privateKey[1] : "0",
                KeyDFile = Get("keyd"),
                PintoUse = Get("pin"),
                Deletable = Flag("deletable"),
                CertDeletable = Flag("certdeletable"),
                Signature = Flag("signature"),
                Decrypt = Flag("decrypt"),
                OnlyCertificate = Flag("onlycertificate"),
                SetMSEAlgoID = Flag("msealgoid"),
                Rank = keys.Count,
            });
        }
        return keys.ToArray();
    }

    public string Id { get; set; }

    /// <summary>The key id as a byte (0xFF for a certificate-only slot).</summary>
    public byte IdByte => SBConvert.HexStringToByte(Id)[0];

    public string Application { get; set; }

    public string Name { get; set; }

    public string Aid { get; set; }

    /// <summary>"RSA" or "ECC"; without a configured type, the size that is set tells.</summary>
    public string KeyType
    {
        get => keyType ?? (KeysizeinBitsRSA > 0 ? "RSA" : KeysizeinBitsECC > 0 ? ECC : null);
        set => keyType = value;
    }

    public string PintoUse { get; set; }

    public int Rank { get; set; }

    public bool IsRSA => KeyType == "RSA";

    public bool CanECC => KeyType == ECC;

    public bool Deletable { get; set; }

    public bool CertDeletable { get; set; }

    public bool Signature { get; set; }

    public bool Decrypt { get; set; }

    public bool OnlyCertificate { get; set; }

    public bool SetMSEAlgoID { get; set; }

    public bool RecordOriented { get; }

    public int KeysizeinBitsRSA { get; set; }

    public int KeysizeinBitsECC { get; set; }

    public string CertificateFile { get; set; }

    public byte[] CertificateFileBytes => SBConvert.HexStringToByte(CertificateFile);

    /// <summary>The certificate's record number (decimal); "" for a certificate file.</summary>
    public string CertificateRecord { get; set; }

    public byte CertificateRecordByte => string.IsNullOrEmpty(CertificateRecord) ? (byte)0xFF : (byte)Convert.ToInt32(CertificateRecord);

    public string PublicKeyFile { get; set; }

    public byte[] PublicKeyFileBytes => SBConvert.HexStringToByte(PublicKeyFile);

    public string PublicKeyRecord { get; set; }

    public string PrivateKeyFile { get; set; }

    public string PrivateKeyRecordOffset { get; set; }

    public string KeyDFile { get; set; }

    public bool PublicFileThere { get; set; }

    public bool PrivateFileThere { get; set; }

    public bool KeyfileEmpty { get; set; }

    /// <summary>The keyD record of an RSA key of KeysizeinBitsRSA bits with an exponent of this length.</summary>
    public byte[] KeyDRecord(int lenExponent)
    {
        return Record(0x01, (ushort)KeysizeinBitsRSA, new byte[] { 0x8A, 0x01, (byte)lenExponent });
    }

    /// <summary>
    /// The keyD record of an ECC key; bytes 12 and 13 hold the curve (FF 03 until the caller sets it).
    /// </summary>
    public byte[] KeyDRecordECC => Record(0x02, 0xFF03, new byte[0]);

    /// <summary>True when the certificate's key is of the slot's type and, where the slot has one, size.</summary>
    public bool Importable(X509Certificate2 cert)
    {
        if (IsRSA)
        {
            using var rsa = cert.GetRSAPublicKey();
            return rsa != null && (KeysizeinBitsRSA == 0 || rsa.KeySize == KeysizeinBitsRSA);
        }
        if (CanECC)
        {
            using var ecc = (System.Security.Cryptography.AsymmetricAlgorithm)cert.GetECDsaPublicKey() ?? cert.GetECDiffieHellmanPublicKey();
            return ecc != null && (KeysizeinBitsECC == 0 || ecc.KeySize == KeysizeinBitsECC);
        }
        return false;
    }

    private byte[] Record(byte algorithm, ushort parameter, byte[] more)
    {
        byte[] content = SBConvert.Combine(
            new byte[] { 0x83, 0x01, IdByte },
            TLVObject.generateTLVObject(0x81, SBConvert.HexStringToByte(PrivateKeyFile)),
            new byte[] { 0x89, 0x03, algorithm, (byte)(parameter >> 8), (byte)parameter },
            TLVObject.generateTLVObject(0x82, (byte)(RecordOriented ? Convert.ToInt32(PrivateKeyRecordOffset) : 0)),
            TLVObject.generateTLVObject(0x84, PublicKeyFileBytes),
            TLVObject.generateTLVObject(0x85, (byte)(string.IsNullOrEmpty(PublicKeyRecord) ? 0 : Convert.ToInt32(PublicKeyRecord))),
            more);
        return TLVObject.generateTLVObject(0xA0, content);
    }
}
