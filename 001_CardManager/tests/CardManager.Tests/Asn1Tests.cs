/*
 * Checks the libASN1 and libSmartCard encoders against DER. Each test builds objects with the asn1
 * classes, TLVObject or SBConvert and compares their bytes as hex strings. Where .NET covers the
 * same structure, the System.Formats.Asn1 writer and reader, X509KeyUsageExtension or
 * CertificateRequest supply or decode the reference. The tests share no state, and Hex only turns
 * bytes into uppercase hex so expected encodings read as strings.
 */
using System;
using System.Formats.Asn1;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using libASN1;
using libSmartCard;
using Xunit;

namespace CardManager.Tests
{
    /// <summary>
    /// The DER and TLV rules that the PKCS#15 files and the certificate requests rest on.
    /// </summary>
    public class Asn1Tests
    {
        private static string Hex(byte[] data) => Convert.ToHexString(data);

        /// <summary>
        /// One length for each DER length form: 127 fits the short form in one byte, 128 needs the
        /// long form 81 80 (one length byte follows), and 256 needs 82 01 00 (two follow).
        /// </summary>
        [Theory]
        [InlineData(127, "7F")]
        [InlineData(128, "8180")]
        [InlineData(256, "820100")]
        public void LengthFormsAreEncodedAndDecodedAlike(int length, string lengthField)
        {
            // An octet string of that many zero bytes puts its length field right after the
            // one-byte tag, which is why every decoder below starts at offset 1.
            byte[] encoded = new asn1Octetstring(new byte[length]).asArray;

            // Takes as many bytes after the tag as the expected field holds (two hex digits a
            // byte) and compares them with the standalone length encoder's output.
            Assert.Equal(lengthField, Hex(encoded.Skip(1).Take(lengthField.Length / 2).ToArray()));
            Assert.Equal(lengthField, Hex(TLVObject.generateTLVLength(length)));
            Assert.Equal(length, asn1Utilities.DerLengthDecode(encoded, 1));
            // DerLenLengthDecode counts the bytes of the length field itself: 1, 2 and 3 for the
            // three cases.
            Assert.Equal(lengthField.Length / 2, asn1Utilities.DerLenLengthDecode(encoded, 1));
        }

        [Fact]
        public void IntegersAreMinimalWithASignByteWhenTheHighBitIsSet()
        {
            // 0x80 alone would read as negative in two's complement, so a 00 byte is put in front
            // of it. A given 00 80 is kept as it is, and surplus leading zeros, as in 00 00 05,
            // shrink to one content byte.
            Assert.Equal("02020080", Hex(new asn1Integer(new byte[] { 0x80 }).asArray));
            Assert.Equal("02020080", Hex(new asn1Integer(new byte[] { 0x00, 0x80 }).asArray));
            Assert.Equal("020105", Hex(new asn1Integer(new byte[] { 0x00, 0x00, 0x05 }).asArray));
            Assert.Equal("02020080", Hex(new asn1Integer(128).asArray));
            Assert.Equal("020100", Hex(asn1Integer.v1().asArray));
            // v3 is the integer 2 wrapped in context tag [0] (A0), with the inner encoding 02 01
            // 02 as its content.
            Assert.Equal("A003020102", Hex(new asn1Choice(0, asn1Integer.v3()).asArray));

            // A random 10-byte integer: the header must say length 10, and the first content byte
            // must lie in 01..7F, so no sign byte is needed and no redundant zero leads.
            byte[] serial = asn1Integer.Random(10).asArray;
            Assert.Equal("020A", Hex(serial.Take(2).ToArray()));
            Assert.InRange(serial[2], 0x01, 0x7F);
        }

        [Fact]
        public void BitStringsCarryTheirUnusedBitsAndNumberBitsFromTheTop()
        {
            // Bit 0 is the top bit of the first byte, so setting bits 0 and 4 gives 0x88; with 3
            // unused bits declared the encoding is 03 02 03 88.
            BitString flags = new BitString(8);
            flags.Set(0);
            flags.Set(4);
            Assert.Equal("03020388", Hex(new asn1BitString(flags.GetBytes(), 3).asArray));
            // An empty bit string still carries its unused-bits byte 00, so its length is 1.
            Assert.Equal("030100", Hex(new asn1BitString(new BitString("").GetBytes()).asArray));

            // true, false, true sets key usage bits 0 and 2 (digitalSignature, keyEncipherment),
            // giving A0 with 5 unused bits. The extension is read back as OID, critical flag and
            // the wrapped bit string, which X509KeyUsageExtension decodes to the same flags.
            asn1 keyUsage = asn1.createKeyUsageSequence(new[] { true, false, true });
            AsnReader extension = new AsnReader(keyUsage.asArray, AsnEncodingRules.DER).ReadSequence();
            Assert.Equal("2.5.29.15", extension.ReadObjectIdentifier());
            Assert.True(extension.ReadBoolean());
            byte[] value = extension.ReadOctetString();
            Assert.Equal("030205A0", Hex(value));
            Assert.Equal(X509KeyUsageFlags.DigitalSignature | X509KeyUsageFlags.KeyEncipherment,
                new X509KeyUsageExtension(new AsnEncodedData(value), true).KeyUsages);
        }

        /// <summary>
        /// The OIDs cover a first arc of 1, a first arc of 0 with later arcs above 127, and a 2.25
        /// arc too large for a 64-bit integer.
        /// </summary>
        [Theory]
        [InlineData("1.2.840.113549.1.9.14")]
        [InlineData("0.9.2342.19200300.100.1.25")]
        [InlineData("2.25.329800735698586629295641978511506172918")]
        public void ObjectIdentifiersAreEncodedInBase128(string oid)
        {
            AsnWriter writer = new AsnWriter(AsnEncodingRules.DER);
            writer.WriteObjectIdentifier(oid);
            byte[] expected = writer.Encode();

            Assert.Equal(Hex(expected), Hex(new asn1ObjectIdentifier(oid).asArray));
            // The second constructor takes only the content, so two bytes of tag and length are
            // skipped, which fits the one-byte length form these short encodings have.
            Assert.Equal(Hex(expected), Hex(new asn1ObjectIdentifier(expected.Skip(2).ToArray()).asArray));
        }

        [Fact]
        public void OddHexIdsGetALeadingZero()
        {
            // An odd number of hex digits is padded at the front: "1" becomes 01, "800" becomes 08
            // 00, "8" becomes the content byte 08.
            Assert.Equal("040101", Hex(new asn1Octetstring("1").asArray));
            Assert.Equal("0800", Hex(SBConvert.HexStringToByte("800")));
            Assert.Equal("020108", Hex(TLVObject.generateTLVObject(0x02, SBConvert.HexStringToByte("8"))));
        }

        [Fact]
        public void TlvObjectsReadBackWhatWasEncoded()
        {
            asn1Sequence sequence = new asn1Sequence(new asn1Integer(new byte[200]), new asn1UTF8string("PW1.CH"));
            byte[] encoded = sequence.asArray;

            // Two trailing zero bytes must stay outside the parsed object: TLV and LenTLV cover
            // the encoded sequence only.
            TLVObject parsed = new TLVObject(encoded.Concat(new byte[] { 0x00, 0x00 }).ToArray());
            Assert.Equal(0x30, parsed.Tag);
            Assert.Equal(Hex(encoded), Hex(parsed.TLV));
            Assert.Equal(sequence.Length, parsed.LenTLV);
            Assert.Equal(new[] { 0x02, 0x0C }, parsed.getSubObjects().Select(sub => sub.Tag));
            Assert.Equal("PW1.CH", System.Text.Encoding.UTF8.GetString(parsed.getSubObject(0x0C).Value));
            // getSubObject looks a child up by its tag and gives null when no child has it.
            Assert.Null(parsed.getSubObject(0x04));

            // A public key template whose two-byte tag 7F49 must be read whole; its length 0A is
            // the two 5-byte children, 81 03 … and 82 03 ….
            byte[] publicKey = SBConvert.Combine(new byte[] { 0x7F, 0x49, 0x0A },
                TLVObject.generateTLVObject(0x81, new byte[] { 0xC1, 0x02, 0x03 }),
                TLVObject.generateTLVObject(0x82, new byte[] { 0x01, 0x00, 0x01 }));
            TLVObject template = new TLVObject(publicKey);
            Assert.Equal(0x7F49, template.Tag);
            Assert.True(template.hasSubObject(0x81));
            Assert.Equal("010001", Hex(template.getSubObject(0x82).Value));
        }

        [Fact]
        public void ACertificateRequestBuiltFromTheseObjectsLoadsInDotNet()
        {
            using RSA key = RSA.Create(2048);
            // Only modulus and exponent are exported; they go into the subject public key info as
            // a sequence of two integers inside a bit string.
            RSAParameters parameters = key.ExportParameters(false);
            asn1Sequence subject = new asn1Sequence(
                new asn1Set(new asn1Sequence(new asn1ObjectIdentifier("2.5.4.3"), new asn1IA5String("Card User"))),
                null);
            asn1Sequence publicKeyInfo = new asn1Sequence(asn1.oidRSAEncryption(),
                new asn1BitString(new asn1Sequence(new asn1Integer(parameters.Modulus), new asn1Integer(parameters.Exponent)).asArray));
            asn1 extensions = asn1.createRequestExtension(new[] {
                asn1.createExtendedKeyUsageSequence(new asn1[] { new asn1ObjectIdentifier("1.3.6.1.5.5.7.3.2") }) });
            // Version 0, subject, key and the extension request under context tag [0] form the
            // request info that is signed.
            asn1Sequence requestInfo = new asn1Sequence(new asn1Integer(new byte[] { 0 }), subject, publicKeyInfo, new asn1Choice(0, new[] { extensions }));

            byte[] digestInfo = new asn1Sequence(asn1.oidSha256(), new asn1Octetstring(SHA256.HashData(requestInfo.asArray))).asArray;
            // Checks the fixed DER prefix of a SHA-256 DigestInfo, ending in the 32-byte octet
            // string header 04 20, before the hash itself.
            Assert.StartsWith("3031300D060960864801650304020105000420", Hex(digestInfo));

            // The .NET key signs; LoadSigningRequest by default verifies that signature with the
            // embedded public key, so a wrong encoding anywhere in requestInfo throws.
            byte[] signature = key.SignData(requestInfo.asArray, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
            byte[] request = new asn1Sequence(requestInfo, asn1.oidSha256WithRSAEncryption(), new asn1BitString(signature)).asArray;

            // UnsafeLoadCertificateExtensions makes the requested extended key usage appear in
            // CertificateExtensions.
            CertificateRequest loaded = CertificateRequest.LoadSigningRequest(request, HashAlgorithmName.SHA256,
                CertificateRequestLoadOptions.UnsafeLoadCertificateExtensions);
            Assert.Equal("CN=Card User", loaded.SubjectName.Name);
            Assert.Equal("2.5.29.37", loaded.CertificateExtensions.Single().Oid.Value);
        }
    }
}
