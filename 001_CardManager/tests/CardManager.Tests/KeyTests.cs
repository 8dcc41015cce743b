/*
 * Creates keys through KeyManager on the TCOS 3 card, reads their public keys back, signs on the
 * card with MSE SET and PSO, and verifies the signatures with .NET crypto. OnCard connects and
 * builds the key slot configuration from the card's version and applications before it runs the
 * test body.
 */
using System.Security.Cryptography;
using CardManager.Classes;
using libSmartCard;
using Xunit;

namespace CardManager.Tests;

/// <summary>
/// The key rules the Personal page rests on, through KeyManager and libSmartCard on the virtual TCOS 3 card: a key
/// written by the host or generated on the card signs (MSE SET, PSO) so that its public key, read back, verifies.
/// </summary>
[Collection("App")]
public class KeyTests
{
    private static readonly CardFactory Factory = new(false);

    /// <summary>
    /// Returns the body's result. The tests return true only because Func needs a result.
    /// </summary>
    private static T OnCard<T>(Func<SmartCard, KeyInfo[], T> action)
    {
        SmartCard card = Factory.Connect(AppFixture.Tcos3Reader);
        return action(card, Keys(card));
    }

    /// <summary>The configured key slots of the card's applications.</summary>
    internal static KeyInfo[] Keys(SmartCard card)
    {
        // GetKeyConfiguration derives the slots from the TCOS major version and the application
        // list set here.
        var version = new VersionInformation("CardManager", 1, 0) { TcosMajorVersion = card.getMajorVersion() };
        version.Applications.AddRange(card.ListApplications());
        return KeyInfo.GetKeyConfiguration(version);
    }

    private static byte[] Sign(SmartCard card, KeyInfo k, byte[] data)
    {
        // Holding a transaction keeps the selected application and the security environment from
        // MSE SET in place until SignData runs.
        card.BeginTransaction();
        try
        {
            Assert.True(card.SelectApplicationbyAppID(k.Aid).Success);
            // Sets the slot's key ID and algorithm ID as the signing key.
            Assert.True(card.MSESet(0x0A, k.IdByte, 0x84, 0x41, 0xB6, k.SetMSEAlgoID).Success);
            // SignData's result is returned unchecked apart from Success; the caller verifies it.
            CardResponse signature = card.SignData(data, false);
            Assert.True(signature.Success, signature.Message);
            return signature.Response;
        }
        finally
        {
            card.EndTransaction();
        }
    }

    [Fact]
    public void AnRsaKeyMadeOnTheHostSignsForItsPublicKey()
    {
        OnCard((card, keys) =>
        {
            KeyInfo k = keys.Single(k => k.Name == "Key 2");
            Assert.True(new KeyManager(card).GenerateAndInsertRSA(k, 2048));
            using RSA publicKey = RSA.Create();
            publicKey.ImportRSAPublicKey(KeyManager.GetPublicKeyData(card, k, false), out _);
            byte[] hash = SHA256.HashData("to be signed"u8);
            // The block the request popup sends: 00 01 FF .. 00 DigestInfo(SHA-256), as long as the modulus.
            byte[] digestInfo = Convert.FromHexString("3031300D060960864801650304020105000420").Concat(hash).ToArray();
            // For a 2048-bit key the block is 256 bytes: 00 01, then 256 - 3 - 51 = 202 bytes of
            // FF, then 00, then the 51-byte DigestInfo (a 19-byte prefix plus the 32-byte hash).
            byte[] block = new byte[] { 0x00, 0x01 }.Concat(Enumerable.Repeat((byte)0xFF, 256 - 3 - digestInfo.Length)).Append((byte)0x00).Concat(digestInfo).ToArray();
            // The card signs the raw block, and PKCS#1 v1.5 verification with SHA-256 accepts it
            // only if the padding and the key both fit.
            Assert.True(publicKey.VerifyHash(hash, Sign(card, k, block), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1));
            return true;
        });
    }

    [Fact]
    public void AnEccKeyMadeOnTheHostSignsForItsPublicKeyAndTheKeyDRecordNamesItsCurve()
    {
        OnCard((card, keys) =>
        {
            KeyInfo k = keys.Single(k => k.Name == "Key 3");
            Assert.True(new KeyManager(card).GenerateAndInsertECC(k, ECCurve.NamedCurves.brainpoolP256r1));
            // Byte 0 of the point is skipped. X and Y are 32 bytes each for this 256-bit curve.
            byte[] point = KeyManager.GetPublicKeyData(card, k, false);
            using ECDsa publicKey = ECDsa.Create(new ECParameters
            {
                Curve = ECCurve.NamedCurves.brainpoolP256r1,
                Q = new ECPoint { X = point[1..33], Y = point[33..] }
            });
            byte[] hash = SHA256.HashData("to be signed"u8);
            // For ECC, the card signs the 32-byte hash itself.
            Assert.True(publicKey.VerifyHash(hash, Sign(card, k, hash)));
            Assert.True(card.SelectApplicationbyAppID(k.Aid).Success && card.SelectFilebyID(k.KeyDFile).Success);
            // The keyD record is found by its 83 01 tag carrying the key ID, and bytes 12 to 13
            // are compared.
            byte[] record = card.readRecord(card.searchRecord(new byte[] { 0x83, 0x01, k.IdByte }).Response[0]).Response;
            Assert.Equal(new byte[] { 0x00, 0x04 }, record[12..14]);
            return true;
        });
    }

    [Fact]
    public void ADeletedKeyFreesItsKeyDRecordForTheNextKey()
    {
        OnCard((card, keys) =>
        {
            KeyInfo k = keys.Single(k => k.Name == "Key 2");
            var manager = new KeyManager(card);
            Assert.True(manager.GenerateAndInsertRSA(k, 2048));
            // DeleteKeys reports through a message string, which is compared verbatim.
            Assert.Equal("Schlüsseldateien erfolgreich gelöscht!", KeyManager.DeleteKeys(card, k));
            Assert.Null(KeyManager.GetPublicKeyData(card, k));
            Assert.True(card.SelectApplicationbyAppID(k.Aid).Success && card.SelectFilebyID(k.KeyDFile).Success);
            // The first free record after the deletion, which the new key's record is expected to
            // take.
            int free = card.searchRecord(new byte[] { 0xA0, 0x03, 0x83, 0x01, 0xFE }).Response[0];
            Assert.True(manager.GenerateAndInsertRSA(k, 2048));
            Assert.True(card.SelectApplicationbyAppID(k.Aid).Success && card.SelectFilebyID(k.KeyDFile).Success);
            // The regenerated key's keyD record is the one found free above.
            Assert.Equal(free, card.searchRecord(new byte[] { 0x83, 0x01, k.IdByte }).Response[0]);
            return true;
        });
    }
}
