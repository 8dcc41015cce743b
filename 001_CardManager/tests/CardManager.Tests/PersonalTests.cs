/*
 * Drives the Personal page through text commands sent to the shared host and checks each result
 * twice: on the screen text the host returns, and directly on the cards through separate SmartCard
 * connections. A test selects a reader on the Home page, opens Personal and picks a row by its
 * certificate file or key name. It then taps buttons and fills popups, and reads files, records,
 * public keys or the container map back from the card to compare. The constructor deletes C002 and
 * C003 before every test. Tests that change C001, the TCOS 4 records or the container data write
 * the saved bytes back in a finally block.
 */
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text.RegularExpressions;
using CardManager.Classes;
using libSmartCard;
using libSmartCard.Utility;
using Xunit;

namespace CardManager.Tests;

/// <summary>
/// The jobs of the Personal page as a user does them in the host: on the TCOS 3 card key 1 (certificate "Card Key One"
/// in C001, which each test leaves as it was) and keys 2 and 3 (RSA and ECC, which start without certificate); on the
/// TCOS 4 card key 82 (certificate in C000, container 0) and key 81 (generated on the card).
/// </summary>
[Collection("App")]
public class PersonalTests
{
    /// <summary>
    /// KeyApplication is selected before each direct access to the TCOS 3 key application;
    /// Tcos4KeyApplication selects the application that holds the C000 records on the TCOS 4 card.
    /// </summary>
    private const string KeyApplication = "D2760000030D01", Tcos4KeyApplication = "D2760000030C01";
    private readonly AppFixture app;
    /// <summary>
    /// xUnit makes a new instance for each test, so every test gets its own connection to the TCOS
    /// 3 reader, beside the one the app uses.
    /// </summary>
    private readonly SmartCard card = new CardFactory(false).Connect(AppFixture.Tcos3Reader);

    public PersonalTests(AppFixture app)
    {
        this.app = app;
        // The result of deleteFile is not checked, so a certificate file that is already gone does
        // not stop the test; either way keys 2 and 3 start without certificate.
        foreach (string certificate in new[] { "C002", "C003" })
        {
            card.SelectApplicationbyAppID(KeyApplication);
            card.deleteFile(certificate);
        }
    }

    /// <summary>
    /// Carriage returns are dropped so that the patterns in the tests can match line breaks as a
    /// plain "\n".
    /// </summary>
    private string Do(string command) => app.Host.Command(command).Replace("\r", "");

    /// <summary>
    /// Returns the number in brackets that the screen puts before an element, e.g. "[7] List" gives
    /// "7"; if the element is not on the screen the result is an empty string.
    /// </summary>
    private static string Ref(string screen, string element) => Regex.Match(screen, @"\[(\d+)\] " + element).Groups[1].Value;

    /// <summary>Shows the reader's card on the main page, then the Personal page with the row of this certificate file.</summary>
    private string Open(string reader, string row = null)
    {
        // The card chosen in the Home page's list decides what the Personal page shows, so it is
        // selected before the page opens.
        Do($"select {Ref(Do("menu Home"), "List")} {reader}");
        string screen = Do("menu Personal");
        // Without a row the Personal page is returned as first drawn.
        return row == null ? screen : Do($"select {Ref(screen, "List")} {row}");
    }

    /// <summary>
    /// Single throws if no key or more than one key on the card has this name, which fails the test
    /// at once.
    /// </summary>
    private KeyInfo Key(SmartCard on, string name) => KeyTests.Keys(on).Single(k => k.Name == name);

    /// <summary>
    /// Gives null when the file cannot be selected; the tests use this to prove that a certificate
    /// file is gone.
    /// </summary>
    private byte[] Read(string fid)
    {
        card.SelectApplicationbyAppID(KeyApplication);
        CardResponse selected = card.SelectFilebyID(fid);
        return selected.Success ? card.readBinaryFile().Response : null;
    }

    /// <summary>Types the common name into the open request popup, takes DER if asked and taps Generate.</summary>
    private string Generate(string commonName, bool der = false)
    {
        // The screen is read first because the number of the common name entry stands on the line
        // after its label.
        string screen = Do("show");
        // Left unchecked, the request is saved as PEM, as VerifiedRequest expects.
        if (der)
            Do("check RbDER");
        Do($"type {Regex.Match(screen, @"Common name\n\s*\[(\d+)\]").Groups[1].Value} {commonName}");
        return Do("tap Generate");
    }

    /// <summary>The records of a record file of the key application on a card.</summary>
    private static List<byte[]> Records(SmartCard on, string aid, string fid)
    {
        // Asserting both selections keeps records of some other file from being read when the
        // application or file is missing.
        Assert.True(on.SelectApplicationbyAppID(aid).Success && on.SelectFilebyID(fid).Success);
        var records = new List<byte[]>();
        // Record numbers start at 1 and reading stops at the first one the card refuses, so the
        // list holds the records in order and index 2 is record 3.
        for (int nr = 1; on.readRecord(nr) is { Success: true } record; nr++)
            records.Add(record.Response);
        return records;
    }

    /// <summary>Asks for a request of the selected row, saved as PEM, and returns it with its signature verified.</summary>
    private CertificateRequest VerifiedRequest(string commonName)
    {
        // Each call uses a new temporary directory, so the full path can be matched exactly in the
        // save message.
        string file = TempFile("request.pem");
        // The save folder is set before the popup opens so that Generate saves into it.
        Do("folder " + Path.GetDirectoryName(file));
        Do("tap Request");
        Assert.Contains("Save file success: " + file, Generate(commonName));
        // With the default options the load checks the request's signature, so a request signed by
        // a key other than its public key throws here.
        return CertificateRequest.LoadSigningRequestPem(File.ReadAllText(file), HashAlgorithmName.SHA256);
    }

    private static string TempFile(string name) => Path.Combine(Directory.CreateTempSubdirectory("cardmanager-personal").FullName, name);

    [Fact]
    public void TheKeysAndCertificatesOfEachCardAreListed()
    {
        string screen = Open(AppFixture.Tcos3Reader);
        Assert.Contains("Card Key One Card Key One 01/01/2035 RSA 2048 D2760000030D01 C001", screen);
        // The optional group lets key 2 match with or without "RSA 2048" while it has no
        // certificate.
        Assert.Matches(@"Key 2 -- -- (RSA 2048 )?D2760000030D01 C002", screen);

        screen = Open(AppFixture.Tcos4Reader);
        Assert.Contains("TCOS 4 Signature Key TCOS 4 Signature Key 01/01/2036 RSA 2048 D2760000030C01 C000", screen);
        // The TCOS 4 key 1 has no certificate yet but is listed with the same file C000 as key 82.
        Assert.Matches(@"Key 1 -- -- (ECC 256 )?D2760000030C01 C000", screen);
    }

    [Fact]
    public void ShowCertificateShowsTheCardsCertificate()
    {
        Open(AppFixture.Tcos3Reader, "C001");
        // The popup text is kept before OK closes it.
        string screen = Do("tap Show certificate");
        Do("tap OK");
        Assert.Contains("-- CertPopup --", screen);
        Assert.Contains("Subject | Card Key One", screen);
    }

    [Fact]
    public void CheckRunsTheOfflineChecksAndTheOnlineCheckIsTurnedOffInTheSettings()
    {
        // The online check is a host setting kept between tests; the checkbox numbered 4 is
        // toggled only if it is ticked.
        if (Do("menu Settings").Contains("Online certificate check\n[4] CheckBox [x]"))
            Do("check 4");
        Open(AppFixture.Tcos3Reader, "C001");
        string screen = Do("tap Check");
        Do("tap OK");
        Assert.Contains("Date | OK", screen);
        Assert.Contains("Offline chain check | OK no CA", screen);
        Assert.Contains("Online chain check | deactivated", screen);
    }

    [Fact]
    public void PublicKeyShowsTheKeyReadFromTheCard()
    {
        Open(AppFixture.Tcos3Reader, "C001");
        string screen = Do("tap Public key");
        Do("tap OK");
        Assert.Contains("-- PublicKeyPopup --\n  Key 1\n", screen);
        // Only the leading bytes of the public key shown in the editor are compared.
        Assert.Contains("Editor#DataEditor \"30 82 01 0A 02 82 01 01 00 E5 96 66 1A", screen);
    }

    [Fact]
    public void ImportWritesTheKeyAndCertificateOfAPkcs12FileAndAWrongPasswordIsRefused()
    {
        using RSA key = RSA.Create(2048);
        // A fresh key and a self-signed certificate are exported as a PKCS#12 file protected by
        // "secret".
        var request = new CertificateRequest("CN=Imported Key", key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
        string file = TempFile("key.p12");
        File.WriteAllBytes(file, request.CreateSelfSigned(DateTimeOffset.Now, DateTimeOffset.Now.AddYears(1)).Export(X509ContentType.Pkcs12, "secret"));
        Open(AppFixture.Tcos3Reader, "C002");
        Do("tap Import");
        Assert.Contains("-- PasswordEnterPopup --", Do("file " + file));
        Do("type PasswordEntry wrong");
        // A wrong password shows the refusal and writes nothing: C002 still cannot be selected.
        Assert.Contains("the password may be incorrect", Do("tap OK"));
        Assert.Null(Read("C002"));

        Do("tap Import");
        Do("file " + file);
        Do("type PasswordEntry secret");
        string screen = Do("tap OK");

        Assert.Matches(@"Imported Key Imported Key [\d/]+ RSA 2048 D2760000030D01 C002", screen);
        // The card's public key of key 2, read in the form given by false, must equal the PKCS#1
        // encoding of the imported key.
        Assert.Equal(key.ExportRSAPublicKey(), KeyManager.GetPublicKeyData(card, Key(card, "Key 2"), false));
    }

    [Fact]
    public void ASelfSignedCertificateOfAnEccKeyWithoutCertificateIsSignedByTheCard()
    {
        Open(AppFixture.Tcos3Reader, "C003");
        // A new ECC key replaces key 3 first, and the row is selected again on the current screen
        // before the next button.
        Do("tap Create ECC P-256");
        Do($"select {Ref(Do("show"), "List")} C003");
        // Self-signed certificate opens the request popup in its CreateCRT mode.
        Assert.Contains("-- RequestPopup --\n  CreateCRT", Do("tap Self-signed certificate"));
        string screen = Generate("Self Signed");

        Assert.Matches(@"Self Signed Self Signed [\d/]+ ECC 256 D2760000030D01 C003", screen);
        // The certificate read back from C003 must build a chain with revocation off and an
        // unknown root allowed; a signature that does not verify still makes the build fail.
        using var certificate = X509CertificateLoader.LoadCertificate(Read("C003"));
        using var chain = new X509Chain();
        chain.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck;
        chain.ChainPolicy.VerificationFlags = X509VerificationFlags.AllowUnknownCertificateAuthority;
        Assert.True(chain.Build(certificate));
    }

    [Fact]
    public void ARequestIsSignedByTheCardAndSavedAsDer()
    {
        string file = TempFile("request.der");
        // The save folder is set before Open and is kept by the host while the page changes.
        Do("folder " + Path.GetDirectoryName(file));
        Open(AppFixture.Tcos3Reader, "C001");
        Assert.Contains("-- RequestPopup --\n  CreateCSR", Do("tap Request"));
        Assert.Contains("Save file success: " + file, Generate("Requested Key", der: true));

        var request = CertificateRequest.LoadSigningRequest(File.ReadAllBytes(file), HashAlgorithmName.SHA256);
        Assert.Contains("CN=Requested Key", request.SubjectName.Name);
        // The request must carry the public key of key 1 as read from the card, so its verified
        // signature came from that key.
        Assert.Equal(KeyManager.GetPublicKeyData(card, Key(card, "Key 1"), false), request.PublicKey.EncodedKeyValue.RawData);
    }

    [Fact]
    public void RenewWritesACertificateOfTheCardsKeyAndAnotherKeysOnlyWhenConfirmed()
    {
        // The original C001 is kept to compare after the refused renewal and to write back at the
        // end.
        byte[] cardCertificate = Read("C001");
        using RSA cardKey = RSA.Create(), otherKey = RSA.Create(2048);
        // Only the card's public key is needed to issue a certificate for it; the issuer's private
        // key is otherKey.
        cardKey.ImportRSAPublicKey(KeyManager.GetPublicKeyData(card, Key(card, "Key 1"), false), out _);
        // Issues a certificate for the subject key, signed by otherKey with issuer "CN=Test CA"
        // and serial 1, and writes its DER form to the file.
        X509Certificate2 Issue(RSA subjectKey, string file)
        {
            var request = new CertificateRequest("CN=Renewed Key", subjectKey, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
            var certificate = request.Create(new X500DistinguishedName("CN=Test CA"), X509SignatureGenerator.CreateForRSA(otherKey, RSASignaturePadding.Pkcs1),
                DateTimeOffset.Now, DateTimeOffset.Now.AddYears(1), new byte[] { 1 });
            File.WriteAllBytes(file, certificate.RawData);
            return certificate;
        }
        string other = TempFile("other.cer"), renewed = TempFile("renewed.cer");
        // This certificate is for otherKey, not for the card's key 1, so Renew must report a
        // mismatch.
        Issue(otherKey, other);
        byte[] expected = Issue(cardKey, renewed).RawData;
        try
        {
            Open(AppFixture.Tcos3Reader, "C001");
            Do("tap Renew");
            Assert.Contains("-- Alert: Certificate mismatch --", Do("file " + other));
            // Answering No must leave C001 byte for byte as it was.
            Do("answer No");
            Assert.Equal(cardCertificate, Read("C001"));

            Do($"select {Ref(Do("show"), "List")} C001");
            Do("tap Renew");
            Assert.Contains("Renewed Key", Do("file " + renewed));
            // The certificate for the card's own key is written with no question asked, and C001
            // then holds exactly its bytes.
            Assert.Equal(expected, Read("C001"));
        }
        finally
        {
            // The key application and C001 are still selected from Read, and the original is
            // written back with its file ID C0 01, resizing the file if needed.
            Assert.True(card.writeBinaryFileResize(cardCertificate, new byte[] { 0xC0, 0x01 }).Success);
        }
    }

    [Fact]
    public void RenewOnTheTcos4CardWritesTheCertificateRecord()
    {
        SmartCard card4 = new CardFactory(false).Connect(AppFixture.Tcos4Reader);
        // Index 2 is record 3 of C000, which holds the certificate of key 82; it is restored by
        // number 3 below.
        byte[] cardCertificate = Records(card4, Tcos4KeyApplication, "C000")[2];
        // The new certificate reuses the card key's public key taken from its current certificate,
        // so the app accepts it as the same key.
        using var key = X509CertificateLoader.LoadCertificate(cardCertificate).GetRSAPublicKey();
        using RSA issuer = RSA.Create(2048);
        string renewed = TempFile("renewed4.cer");
        var request = new CertificateRequest("CN=Renewed TCOS 4 Key", key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
        byte[] expected = request.Create(new X500DistinguishedName("CN=Test CA"), X509SignatureGenerator.CreateForRSA(issuer, RSASignaturePadding.Pkcs1),
            DateTimeOffset.Now, DateTimeOffset.Now.AddYears(1), new byte[] { 1 }).RawData;
        File.WriteAllBytes(renewed, expected);
        try
        {
            Open(AppFixture.Tcos4Reader, "C000");
            Do("tap Renew");

            Assert.Contains("Renewed TCOS 4 Key", Do("file " + renewed));
            Assert.Equal(expected, Records(card4, Tcos4KeyApplication, "C000")[2]);
        }
        finally
        {
            // updateRecord writes to the file Records selected last, C000 in the TCOS 4 key
            // application.
            Assert.True(card4.updateRecord(3, cardCertificate).Success);
        }
    }

    [Fact]
    public void AnEccKeyImportedFromPkcs12SignsARequest()
    {
        using ECDsa key = ECDsa.Create(ECCurve.NamedCurves.nistP256);
        var self = new CertificateRequest("CN=Imported ECC Key", key, HashAlgorithmName.SHA256);
        string file = TempFile("ecc.p12");
        File.WriteAllBytes(file, self.CreateSelfSigned(DateTimeOffset.Now, DateTimeOffset.Now.AddYears(1)).Export(X509ContentType.Pkcs12, "secret"));
        Open(AppFixture.Tcos3Reader, "C003");
        Do("tap Import");
        Do("file " + file);
        Do("type PasswordEntry secret");

        Assert.Matches(@"Imported ECC Key Imported ECC Key [\d/]+ ECC 256 D2760000030D01 C003", Do("tap OK"));
        Do($"select {Ref(Do("show"), "List")} C003");
        // The request made by key 3 must carry the imported public key, and VerifiedRequest's
        // signature check shows the card signs with the matching private key.
        Assert.Equal(key.ExportSubjectPublicKeyInfo(), VerifiedRequest("ECC Request").PublicKey.ExportSubjectPublicKeyInfo());
    }

    [Fact]
    public void TheTcos4KeyGeneratedOnTheCardGetsASelfSignedCertificateInItsRecordAndSignsARequest()
    {
        SmartCard card4 = new CardFactory(false).Connect(AppFixture.Tcos4Reader);
        try
        {
            Open(AppFixture.Tcos4Reader, "Key 1");
            Do("tap Generate key on card");
            // Key 1 is selected again after generating, before the self-signed certificate is
            // asked for.
            Do($"select {Ref(Do("show"), "List")} Key 1");
            Do("tap Self-signed certificate");

            // The new row shows the common name as both subject and issuer.
            Assert.Matches(@"Key 81 Self Key 81 Self [\d/]+ ECC 256 D2760000030C01 C000", Generate("Key 81 Self"));
            Do($"select {Ref(Do("show"), "List")} Key 81 Self");
            Assert.Equal(KeyManager.GetPublicKeyData(card4, Key(card4, "Key 1"), false), VerifiedRequest("Key 81 Request").PublicKey.EncodedKeyValue.RawData);
        }
        finally
        {
            // One zero byte is written over record 1 of C000 so that later tests list key 1
            // without certificate again, as the listing test expects.
            Assert.True(card4.SelectApplicationbyAppID(Tcos4KeyApplication).Success && card4.SelectFilebyID("C000").Success && card4.updateRecord(1, new byte[] { 0 }).Success);
        }
    }

    [Fact]
    public void DeleteCertificateLeavesTheKey()
    {
        using RSA key = RSA.Create(2048);
        var request = new CertificateRequest("CN=To Delete", key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
        // Exportable lets the private key be taken out of the loaded PKCS#12 for ImportP12, which
        // writes it without going through the page.
        using var p12 = X509CertificateLoader.LoadPkcs12(request.CreateSelfSigned(DateTimeOffset.Now, DateTimeOffset.Now.AddYears(1)).Export(X509ContentType.Pkcs12, "pw"), "pw", X509KeyStorageFlags.Exportable);
        Assert.True(new KeyManager(card).ImportP12(Key(card, "Key 2"), p12, "pw"));

        Open(AppFixture.Tcos3Reader, "C002");
        string screen = Do("tap Delete certificate");

        // After deleting, the row shows no certificate but still an RSA 2048 key, and C002 cannot
        // be selected.
        Assert.Contains("icon-F084 Key 2 -- -- RSA 2048 D2760000030D01 C002", screen);
        Assert.Null(Read("C002"));
    }

    [Fact]
    public void RegisterDeregisterAndSetDefaultChangeTheContainerOfTheTcos4Key()
    {
        SmartCard card4 = new CardFactory(false).Connect(AppFixture.Tcos4Reader);
        // AIDCSP is static state of tcosVFS and is set before the container map is read.
        tcosVFS.AIDCSP = CSP.AIDCSP11;
        // The container map is kept to be written back in finally, whatever the taps changed.
        byte[] map = tcosVFS.readCMAPFile(card4);
        try
        {
            Open(AppFixture.Tcos4Reader, "C000");
            // Each action redraws the row with a different icon, and the row is selected again
            // before the next one.
            Assert.Contains("icon-F15B TCOS 4 Signature Key", Do("tap Deregister"));
            Do($"select {Ref(Do("show"), "List")} C000");
            Assert.Contains("icon-F5AB TCOS 4 Signature Key", Do("tap Register"));
            Do($"select {Ref(Do("show"), "List")} C000");
            Assert.Contains("icon-F505 TCOS 4 Signature Key", Do("tap Set default"));

            CMAPRecord container = tcosVFS.readContainerInfo(card4)[0].myCMAP;
            // Container 0 must end valid, default and with a 2048-bit signature key.
            Assert.Equal((true, true, 2048), (container.Valid, container.Default, container.SigKeySizeBits));
            Assert.NotEqual("{AD85BFDB-58B0-4590-9618-B3D5350CEAD3}", container.ContainerName);
        }
        finally
        {
            tcosVFS.writeCMAPFile(card4, map);
        }
    }

    [Fact]
    public void CreateRsaKeyWritesANewKey()
    {
        // The public key is read before the action so the test can show it was replaced.
        byte[] before = KeyManager.GetPublicKeyData(card, Key(card, "Key 2"), false);
        Open(AppFixture.Tcos3Reader, "C002");
        string screen = Do("tap Create RSA 2048");

        Assert.Contains("icon-F084 Key 2 -- -- RSA 2048 D2760000030D01 C002", screen);
        Assert.NotEqual(before, KeyManager.GetPublicKeyData(card, Key(card, "Key 2"), false));
    }

    [Fact]
    public void CreateEccKeyWritesANewKey()
    {
        byte[] before = KeyManager.GetPublicKeyData(card, Key(card, "Key 3"), false);
        Open(AppFixture.Tcos3Reader, "C003");
        string screen = Do("tap Create ECC brainpoolP256r1");

        Assert.Contains("icon-F084 Key 3 -- -- ECC 256 D2760000030D01 C003", screen);
        Assert.NotEqual(before, KeyManager.GetPublicKeyData(card, Key(card, "Key 3"), false));
    }

    [Fact]
    public void GenerateKeyOnCardMakesANewKeyOnTheTcos4Card()
    {
        SmartCard card4 = new CardFactory(false).Connect(AppFixture.Tcos4Reader);
        byte[] before = KeyManager.GetPublicKeyData(card4, Key(card4, "Key 1"), false);
        Open(AppFixture.Tcos4Reader, "Key 1");
        string screen = Do("tap Generate key on card");

        Assert.Contains("icon-F084 Key 1 -- -- ECC 256 D2760000030C01 C000", screen);
        byte[] point = KeyManager.GetPublicKeyData(card4, Key(card4, "Key 1"), false);
        // An uncompressed P-256 point is 65 bytes: the 0x04 tag and two 32-byte coordinates.
        Assert.Equal((65, 0x04), (point.Length, point[0]));
        Assert.NotEqual(before, point);
    }

    [Fact]
    public void DeleteKeyFreesTheSlotAndItsKeyDRecordAndThePublicKeyIsThenMissing()
    {
        // A key is first written into slot 2, so the delete has something to remove.
        Assert.True(new KeyManager(card).GenerateAndInsertRSA(Key(card, "Key 2"), 2048));
        Open(AppFixture.Tcos3Reader, "C002");
        string screen = Do("tap Delete key");

        Assert.Contains("Schlüsseldateien erfolgreich gelöscht!", screen);
        // The row is listed without certificate and without key type.
        Assert.Matches(@"\n  \d\. Key 2 -- -- D2760000030D01 C002", screen);
        // Read in the form of the default argument, the public key of key 2 is then null.
        Assert.Null(KeyManager.GetPublicKeyData(card, Key(card, "Key 2")));
        List<byte[]> keyD = Records(card, KeyApplication, "5349");
        // The KeyD file 5349 must no longer hold any record with 0x83 at offset 2 and 0x82 at
        // offset 4, and must hold the five-byte record given below.
        Assert.DoesNotContain(keyD, r => r.Length > 4 && r[2] == 0x83 && r[4] == 0x82);
        Assert.Contains(keyD, r => r.SequenceEqual(new byte[] { 0xA0, 0x03, 0x83, 0x01, 0xFE }));

        Do($"select {Ref(screen, "List")} C002");
        // The selected row's Public key button then fails with the card's read error.
        Assert.Contains("Read file error: 4002", Do("tap Public key"));
    }

    [Fact]
    public void SaveCertificateWritesTheCardsCertificate()
    {
        // The file name is the certificate's common name, and the save message must report exactly
        // this path.
        string file = TempFile("Card Key One.cer");
        Do("folder " + Path.GetDirectoryName(file));
        Open(AppFixture.Tcos3Reader, "C001");

        Assert.Contains("Save file success: " + file, Do("tap Save certificate"));
        Assert.Equal(Read("C001"), File.ReadAllBytes(file));
    }

    [Fact]
    public void AKeyWithoutContainerIsRegisteredInTheFirstFreeSlotAndAKeyWithOneKeepsIt()
    {
        SmartCard card4 = new CardFactory(false).Connect(AppFixture.Tcos4Reader);
        tcosVFS.AIDCSP = CSP.AIDCSP11;
        byte[] map = tcosVFS.readCMAPFile(card4);
        // The assignments file of the CSP application is read raw, so it can be written back after
        // the activations change it.
        card4.SelectApplicationbyAppID(CSP.AIDCSP11);
        card4.SelectFilebyID(tcosVFS.ZENREREX_System);
        byte[] assignments = card4.readBinaryFile().Response;
        try
        {
            // The container with secret ID 0x0903 keeps slot 0, while 0x0907 is given slot 4, the
            // first free slot.
            Assert.Equal(0, CSPUniCard.activateContainer(card4, 0x0903, 0x00, 0x02, 2048));
            Assert.Equal(4, CSPUniCard.activateContainer(card4, 0x0907, 0x00, 0x03, 256));

            MiniDriverContainerInfo added = tcosVFS.readContainerInfo(card4)[4];
            Assert.Equal("Version 01, SecretID 0907, PIN 00, KeySpec 03, Associated FF", added.myInfo.ToString());
            // The new container is valid, not default, with a 256-bit signature key and no
            // exchange key.
            Assert.Equal((true, false, 256, 0), (added.myCMAP.Valid, added.myCMAP.Default, added.myCMAP.SigKeySizeBits, added.myCMAP.KeyExKeySizeBits));
        }
        finally
        {
            // The assignments are written back before the container map, each after selecting its
            // own file.
            card4.SelectApplicationbyAppID(CSP.AIDCSP11);
            card4.SelectFilebyID(tcosVFS.ZENREREX_System);
            card4.writeBinaryFile(assignments);
            tcosVFS.writeCMAPFile(card4, map);
        }
    }
}
