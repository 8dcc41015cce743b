/*
 * Moves RSA and elliptic-curve key pairs and their certificates between .NET crypto objects and
 * the application files of a smart card. An import runs ImportP12, then WriteCertificate, then
 * WriteKeyData, which extracts the secrets with GetSecretfromCertificate or
 * GetSecretfromCertificateECC. WriteKeyData then writes them record by record, into new files or
 * through ImportECC, and sets a KeyD record that describes the key. The read paths pull key data
 * back from files or records and rebuild DER sequences or 7F49 templates, while the delete paths
 * remove files or blank records and retire the KeyD record. Instance methods share the one
 * SmartCard given to the constructor and wrap their card work in Begin/EndTransaction, usually
 * selecting the application before the file because writes act on the currently selected file.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using libSmartCard;
using libSmartCard.Types;
using libASN1;
using libSmartCard.Utility;
using libPCSC;
using System.Xml;
using System.Formats.Asn1;
using System.Security.Cryptography.Pkcs;

namespace CardManager.Classes
{
	/// <summary>
	/// Holds state only through MyCard; the static members take the card as a parameter and can run
	/// without an instance.
	/// </summary>
	public class KeyManager
	{
		/// <summary>
		/// One logger shared by all instances; the import paths write their progress and failure
		/// messages to it.
		/// </summary>
		static pcscLogging MyLogger = new pcscLogging();

		/// <summary>
		/// The card that every instance method talks to; the constructor sets it and nothing here
		/// replaces it.
		/// </summary>
		SmartCard MyCard;

		public KeyManager(SmartCard card)
		{
			MyCard = card;
		}

		/// <summary>
		/// Extracts an EC key pair from a certificate whose private key can be exported. It returns
		/// an empty ECCKeyData (KeySizeInBits 0, which WriteKeyData checks) when the certificate
		/// has no private key or when neither export works. The password is used only when the
		/// plaintext export fails.
		/// </summary>
		public static ECCKeyData GetSecretfromCertificateECC(X509Certificate2 cert, String password)
		{
			AsymmetricAlgorithm key;
			byte[] keyBytes, pkcs8;

			if (!cert.HasPrivateKey)
				return new ECCKeyData();

			// ECDSA is tried first; a key usable only for key agreement comes back through the
			// ECDH accessor instead.
			key = cert.GetECDsaPrivateKey();
			if (key == null)
			{
				key = cert.GetECDiffieHellmanPrivateKey();
			}

			// The public half stays a full SubjectPublicKeyInfo here; callers decide whether to
			// cut it down to the bare point with DecodePublicKey.
			keyBytes = key.ExportSubjectPublicKeyInfo();

			pkcs8 = null;
			// A key that refuses plaintext export throws here; the exception is swallowed so the
			// encrypted export below can be tried.
			try
			{
				pkcs8 = key.ExportPkcs8PrivateKey();
			}
			catch (Exception)
			{
			}

			bool encrypted = pkcs8 == null;
			if (pkcs8 == null)
			{
				try
				{
					// The encrypted export uses the caller's password with AES-256-CBC, SHA-256
					// and 100000 iterations, and the same password decrypts it again below.
					pkcs8 = key.ExportEncryptedPkcs8PrivateKey(password, new PbeParameters(PbeEncryptionAlgorithm.Aes256Cbc, HashAlgorithmName.SHA256, 100000));
				}
				catch (Exception)
				{
				}
			}

			// Both exports failed, so the key cannot be read out and the empty result signals
			// failure.
			if (pkcs8 == null)
			{
				return new ECCKeyData();
			}
			else
			{
				int iCount = 0;
				// iCount is the number of bytes consumed. A value of 0 means nothing was decoded,
				// and the empty result tells the caller the import failed.
				// Only the encrypted export is decrypted; the plaintext one is decoded as it is.
				Pkcs8PrivateKeyInfo decodedpkcs8 = encrypted
					? System.Security.Cryptography.Pkcs.Pkcs8PrivateKeyInfo.DecryptAndDecode(password.ToCharArray(), pkcs8, out iCount)
					: System.Security.Cryptography.Pkcs.Pkcs8PrivateKeyInfo.Decode(pkcs8, out iCount);
				if (iCount == 0)
				{
					return new ECCKeyData();
				}

				// The private key bytes inside PKCS#8 are an ECPrivateKey structure;
				// DecodePrivateKey unwraps it to the raw scalar, for example 32 bytes for a
				// 256-bit curve.
				ECCKeyData eCCKeyData = new ECCKeyData()
				{
					PrivateKey = DecodePrivateKey(decodedpkcs8.PrivateKeyBytes.ToArray()),
					PublicKey = keyBytes,
					KeySizeInBits = key.KeySize
				};

				// The curve comes from the certificate's key algorithm parameters as a hex string;
				// DetectECCCurve(string) falls back to nistP256 for anything it does not
				// recognise.
				eCCKeyData.Curve = DetectECCCurve(cert.GetKeyAlgorithmParametersString());

				return eCCKeyData;
			}
		}

		/// <summary>
		/// Reads an ECPrivateKey DER structure, SEQUENCE { version INTEGER, privateKey OCTET
		/// STRING, ... }, and returns the OCTET STRING content, the private scalar. Trailing
		/// optional fields are not read, and malformed input throws from AsnReader.
		/// </summary>
		private static byte[] DecodePrivateKey(byte[] encodedPrivateKey)
		{
			AsnReader reader = new AsnReader(encodedPrivateKey, AsnEncodingRules.DER);
			AsnReader sequenceReader = reader.ReadSequence();
			sequenceReader.ReadInteger();
			return sequenceReader.ReadOctetString();
		}

		/// <summary>
		/// Passes the certificate's private key to GetSecretfromPrivateKey, which reads it as an
		/// RSA key.
		/// </summary>
		public static RSAKeyData GetSecretfromCertificate(X509Certificate2 cert)
		{
			return GetSecretfromPrivateKey(cert.PrivateKey);
		}

		/// <summary>
		/// Reads every RSA CRT component from the key's XML export, where ToXmlString(true)
		/// includes the private parameters, and Base64-decodes each into a big-endian byte array.
		/// The key must allow private export, otherwise ToXmlString throws.
		/// </summary>
		public static RSAKeyData GetSecretfromPrivateKey(AsymmetricAlgorithm privateKey)
		{
			RSAKeyData data = new RSAKeyData();

			XmlDocument xmldoc = new XmlDocument();
			xmldoc.LoadXml(privateKey.ToXmlString(true));

			XmlNodeList xmlnodes = xmldoc.GetElementsByTagName("Modulus");
			// The key size follows from the modulus byte count: a 256-byte modulus gives 2048
			// bits.
			data.KeySizeInBits = Convert.FromBase64String((xmlnodes.Item(0) as XmlElement).InnerText).Length * 8;

			data.M = Convert.FromBase64String((xmlnodes.Item(0) as XmlElement).InnerText);

			xmlnodes = xmldoc.GetElementsByTagName("Exponent");
			data.PubExponent = Convert.FromBase64String((xmlnodes.Item(0) as XmlElement).InnerText);

			xmlnodes = xmldoc.GetElementsByTagName("P");
			data.P = Convert.FromBase64String((xmlnodes.Item(0) as XmlElement).InnerText);

			xmlnodes = xmldoc.GetElementsByTagName("Q");
			data.Q = Convert.FromBase64String((xmlnodes.Item(0) as XmlElement).InnerText);

			xmlnodes = xmldoc.GetElementsByTagName("DP");
			data.DP = Convert.FromBase64String((xmlnodes.Item(0) as XmlElement).InnerText);

			xmlnodes = xmldoc.GetElementsByTagName("DQ");
			data.DQ = Convert.FromBase64String((xmlnodes.Item(0) as XmlElement).InnerText);

			xmlnodes = xmldoc.GetElementsByTagName("InverseQ");
			data.InvQ = Convert.FromBase64String((xmlnodes.Item(0) as XmlElement).InnerText);
			return data;
		}

		/// <summary>
		/// The curve parameters of the key templates: nistP256, or brainpoolP256r1 for anything else.
		/// </summary>
		private static ECParams CurveParams(ECCurve curve)
		{
			return (curve.Oid.Value == ECCurve.NamedCurves.nistP256.Oid.Value) ? ECParams.secp256r1 : ECParams.brainpoolP256r1;
		}

		/// <summary>
		/// Writes an EC certificate, public key and private key into the application described by
		/// myKeyInfo inside one transaction. It stops at the first failing card command and returns
		/// false. bOID is the curve identifier handed to the card; when it is null it is read from
		/// the card's current public key, and failing that it is chosen from eCCAlgo.
		/// </summary>
		public bool ImportECC(KeyInfo myKeyInfo, ECCBundle pKeyData, ECCurve eCCAlgo, byte[] bOID = null, bool bV3 = false)
		{
			bool bRet = false;

			if (pKeyData == null)
				return bRet;

			// Get Curve OID
			if (bOID == null)
			{
				try
				{
					// Any failure while reading the current key, exceptions included, just leaves
					// bOID null for the name-based fallback below.
					bOID = GetCurveIDTCOSPublicKey(pKeyData.bPublicKey, myKeyInfo, MyCard);
				}
				catch (Exception)
				{
				}
			}

			if (bOID == null)
			{
				// Only the friendly name nistP256 selects the secp256r1 OID; every other curve,
				// other sizes included, gets brainpoolP256r1.
				if (eCCAlgo.Oid.FriendlyName == "nistP256")
					bOID = ECParams.secp256r1.OID;
				else
					bOID = ECParams.brainpoolP256r1.OID;
			}

			CardResponse Res;

			// Each early return below ends the transaction before leaving, and the normal path
			// ends it at the bottom.
			MyCard.BeginTransaction();
			if ((Res = MyCard.SelectApplicationbyAppID(myKeyInfo.Aid)).Success == false)
			{
				MyCard.EndTransaction();
				return bRet;
			}

			// Certificate muss als erstes geschrieben werden, da sonst die Daten in der Applikation verloren gehen.
			if (pKeyData.CertThere)
			{
				if ((Res = MyCard.SelectFilebyID(myKeyInfo.CertificateFileBytes)).Success == false)
				{
					MyCard.EndTransaction();
					return bRet;
				}

				// The certificate goes into a fixed 2048-byte buffer whose unused tail stays zero;
				// a certificate longer than 2048 bytes makes CopyTo throw.
				byte[] bCert = new byte[2048];
				pKeyData.bCertificate.CopyTo(bCert, 0);
				if ((Res = MyCard.writeBinaryFile(bCert)).Success == false)
				{
					MyCard.EndTransaction();
					return bRet;
				}
			}

			if ((Res = MyCard.SelectFilebyID(myKeyInfo.PublicKeyFileBytes)).Success == false)
			{
				MyCard.EndTransaction();
				return bRet;
			}

			// The curve parameters of both keys are the same.
			ECParams curve = CurveParams(eCCAlgo);
			if ((Res = MyCard.ImportPublicKeyData(bOID, pKeyData.bPublicKey, curve, myKeyInfo.PublicKeyRecord)).Success == false)
			{
				MyCard.EndTransaction();
				return bRet;
			}

			// The private key uses the same curve OID and parameters as the public key and goes to
			// the record offset given by myKeyInfo.
			if ((Res = MyCard.ImportKeyData(myKeyInfo.IdByte, bOID, pKeyData.bPrivateKey, curve, myKeyInfo.PrivateKeyRecordOffset)).Success == false)
			{
				MyCard.EndTransaction();
				return bRet;
			}

			bRet = true;
			// Signature cards of generation 2 and 3 get no KeyD record from this method; on other
			// cards the result depends on SetKeyDRecordECC.
			if (!MyCard.IsSignatureCard2 && !MyCard.IsSignatureCard3)
			{
				if (SetKeyDRecordECC(myKeyInfo, eCCAlgo))
					bRet = true;
				else
					bRet = false;
			}
			MyCard.EndTransaction();

			return bRet;
		}

		/// <summary>
		/// Writes only the certificate, padded into the same 2048-byte buffer as ImportECC, without
		/// a transaction of its own. A null certificate or any failed select or write gives false.
		/// </summary>
		public bool ImportCertificateECC(KeyInfo myKeyInfo, X509Certificate2 pCertData)
		{
			if (pCertData != null)
			{
				if (MyCard.SelectApplicationbyAppID(myKeyInfo.Aid).Success)
				{
					if (MyCard.SelectFilebyID(myKeyInfo.CertificateFileBytes).Success)
					{
						byte[] bCert = new byte[2048];
						pCertData.RawData.CopyTo(bCert, 0);
						if (MyCard.writeBinaryFile(bCert).Success)
						{
							return true;
						}
					}
				}
			}

			return false;
		}

		/// <summary>
		/// Writes the certificate in one of three ways chosen by KeyInfo. A deletable certificate
		/// slot gets a newly created binary file sized to the certificate; otherwise the
		/// certificate goes into an existing record for record-oriented slots or into an existing
		/// file. The result is true only when CertificateManager reports success.
		/// </summary>
		private bool WriteCertificate(KeyInfo k, X509Certificate2 myP12)
		{
			bool bRet = false;
			// Zertifikatsfile einmalig erzeugen bzw. anlegen, wenn erlaubt
			if (k.CertDeletable)
			{
				// The access rule set depends on the card's major version: version 2 gets the
				// TCOS2 set and every other version the TCOS3 set.
				FCP fcpCert = MyCard.createBinaryFCP((short)myP12.RawData.Length, (ushort)SBConvert.HexStringToInt(k.CertificateFile), 0x0, LifeCycleStatus.Activated, InternalFileType.EF, false, false, ((MyCard.getMajorVersion() == 2) ? ACL.TCOS2_ALL : ACL.TCOS3_ALL));
				if ((CertificateManager.WriteCertificateToNewFile(myP12, MyCard, k.Aid, k.CertificateFile, fcpCert)).Success)
				{
					MyLogger.Log("Writing Certificate successful.", LogLevel.Verbose);

					bRet = true;
				}
				else
				{
					MyLogger.Log("Wrinting Certificate failed.", LogLevel.Error);
				}
			}
			else
			{
				CardResponse rCert;

				if (k.RecordOriented)
				{
					rCert = CertificateManager.WriteCertificateToExistingRecord(myP12, MyCard, k.Aid, k.CertificateFile, k.CertificateRecord);
				}
				else
				{
					rCert = CertificateManager.WriteCertificateToExistingFile(myP12, MyCard, k.Aid, k.CertificateFile);
				}

				if (rCert.Success)
				{
					MyLogger.Log("Writing Certificate successful.", LogLevel.Verbose);
					bRet = true;
				}
				else
				{
					MyLogger.Log("Wrinting Certificate failed.", LogLevel.Error);
				}
			}

			return bRet;
		}
		/// <summary>
		/// Writes the key material of the P12 after WriteCertificate has succeeded. RSA keys go
		/// into a record-oriented or new-file layout, and EC keys take one of four routes chosen by
		/// the card and slot type. On the RSA path and on the last EC route, a failed write also
		/// deletes the certificate just written.
		/// </summary>
		private bool WriteKeyData(KeyInfo k, X509Certificate2 myP12, String password)
		{
			bool bRet = false;
			CardResponse rKeys;
			if (k.IsRSA)
			{
				RSAKeyData rsaKeyData = GetSecretfromCertificate(myP12);

				if (k.RecordOriented)
				{
					rKeys = WriteKeysStructuredFile(k, rsaKeyData, new ECCKeyData(), myP12.PublicKey);
				}
				else
				{
					rKeys = WriteKeysNewFile(k, rsaKeyData);
				}

				if (rKeys.Success)
				{
					MyLogger.Log("Writing Keys successful.", LogLevel.Verbose);

					bRet = true;
				}
				else
				{
					MyLogger.Log("Writing Keys failed.", LogLevel.Error);
					// The certificate was written first, so it is removed again to keep a
					// certificate from staying on the card without its keys.
					DeleteCertificate(k);
				}
			}
			else
			{
				ECCKeyData eccKeyData = GetSecretfromCertificateECC(myP12, password);
				// KeySizeInBits 0 marks the empty result of a failed extraction.
				if (eccKeyData.KeySizeInBits == 0)
					return false;

				if (!MyCard.IsTCOS4Card)
				{
					// Cards other than TCOS4 take the bare public point, so the
					// SubjectPublicKeyInfo is reduced to its BIT STRING content.
					eccKeyData.PublicKey = DecodePublicKey(eccKeyData.PublicKey, k, eccKeyData.Curve);
				}

				ECCBundle b = new ECCBundle(eccKeyData.PrivateKey, eccKeyData.PublicKey);

				if (k.RecordOriented)
				{
					rKeys = WriteKeysStructuredFile(k, new RSAKeyData(), eccKeyData, null);
					if (rKeys.Success)
					{
						MyLogger.Log("Writing Keys successful.", LogLevel.Verbose);
						bRet = true;
					}
				}
				else if (MyCard.IsSignatureCard2)	// TCOS2-Signaturkarte
				{
					// Signature card 2 gets a fixed OID byte string instead of one taken from the
					// certificate.
					if (ImportECC(k, b, eccKeyData.Curve, SBConvert.HexStringToByte("04007F00070101020201"), false))
					{
						bRet = true;
					}
				}
				else if (MyCard.IsSignatureCard3)	// TCOS3-Signaturkarte
				{
					// Signature card 3 takes the OID from the certificate's key algorithm
					// parameters, converted from hex to bytes.
					if (ImportECC(k, b, eccKeyData.Curve, HelperClass.HexStringToByte(myP12.GetKeyAlgorithmParametersString()), true))
					{
						bRet = true;
					}
				}
				else
				{
					// The remaining cards keep the private key in a binary file and the point in
					// the public key template.
					rKeys = WriteKeysStructuredFileECC(k, eccKeyData);
					if (!rKeys.Success)
					{
						MyLogger.Log("Writing Keys failed.", LogLevel.Error);
						DeleteCertificate(k);
						bRet = false;
					}
					else
					{
						bRet = true;
					}
				}
			}

			return bRet;
		}

		/// <summary>
		/// Entry point for a PKCS#12 import. Inside one transaction it checks KeyInfo.Importable,
		/// writes the certificate, and writes the keys only if the certificate write worked.
		/// Exceptions are logged and turned into false, and the finally block ends the transaction
		/// on every path.
		/// </summary>
		public bool ImportP12(KeyInfo k, X509Certificate2 myP12, String password)
		{
			if ((k == null) || (myP12 == null))
			{
				MyLogger.Log("KeyInfo/myP12 to import is NULL", LogLevel.Warning);
				return false;
			}


			bool bRet = false;

			try
			{
				MyCard.BeginTransaction();

				// Version 3.4 only changes the log message; the import path stays the same.
				if ((MyCard.getMajorVersion() == 3) && (MyCard.getMinorVersion() == 4))
					MyLogger.Log("TCOS Signature Card detected.", LogLevel.Information);
				else
					MyLogger.Log("Compatible TCOS Card detected.", LogLevel.Verbose);

				MyLogger.Log("Starting import.", LogLevel.Verbose);

				// Check RSA or ECC
				if (k.Importable(myP12))
				{
					bRet = WriteCertificate(k, myP12);

					if (bRet)
					{
						bRet = WriteKeyData(k, myP12, password);
					}
				}
			}
			catch (Exception exc)
			{
				MyLogger.Log("Exception while importing P12: " + exc.Message, LogLevel.Error);
				bRet = false;
			}
			finally
			{
				MyCard.EndTransaction();
			}

			return bRet;
		}

		public static byte[] GenerateKeyPair(int length)
		{
			CspParameters cspParams = new CspParameters(1)
			{
				KeyContainerName = "KeyContainer",
				Flags = CspProviderFlags.UseMachineKeyStore,
				ProviderName = "Microsoft Strong Cryptographic Provider"
			};
			RSACryptoServiceProvider rSACryptoServiceProvider = new RSACryptoServiceProvider(cspParams);

			string pub = rSACryptoServiceProvider.ToXmlString(true);
			string priv = rSACryptoServiceProvider.ToXmlString(false);

			return null;
		}

		/// <summary>
		/// Creates a new RSA key in software and writes its private and public parts to the card;
		/// keySize 0 means the slot's configured RSA size. Record-oriented slots get updates of
		/// existing records, other slots get newly created files.
		/// </summary>
		public bool GenerateAndInsertRSA(KeyInfo kTarget, int keySize = 0)
		{
			RSACryptoServiceProvider rSACryptoServiceProvider = new RSACryptoServiceProvider((keySize == 0) ? kTarget.KeysizeinBitsRSA : keySize);

			RSAKeyData keyData = GetSecretfromPrivateKey(rSACryptoServiceProvider);

			bool bRet = false;
			CardResponse rKeys;
			if (kTarget.RecordOriented)
			{
				rKeys = WriteKeysStructuredFileNEW(kTarget, keyData);
			}
			else
			{
				rKeys = WriteKeysNewFile(kTarget, keyData);
			}

			if (rKeys.Success)
			{
				MyLogger.Log("Writing Keys successful.", LogLevel.Verbose);
				bRet = true;
			}
			else
			{
				MyLogger.Log("Writing Keys failed.", LogLevel.Error);
			}

			return bRet;
		}

		/// <summary>
		/// Reorders the public key bytes for the structured EC public record. It drops the first 8
		/// bytes, appends 0x04 and reverses the whole array, so 0x04 comes first and the remaining
		/// bytes follow in reverse order. For example, a 20-byte input gives 13 bytes: 0x04, then
		/// bytes 19 down to 8.
		/// </summary>
		byte[] MakeTCOSKeyFormat(byte[] rawBytes)
		{
			byte[] bRet = rawBytes;
			List<byte> bl = new List<byte>();
			bl.AddRange(bRet.Skip(0x08).ToArray());
			bl.Add(0x04);	// Uncompressed
			bRet = bl.ToArray();

			Array.Reverse(bRet);

			return bRet;
		}

		/// <summary>
		/// Identifies a curve from explicit domain parameters in a TLV (tags 81 to 85 and 87). Only
		/// secp256r1 and brainpoolP256r1 are recognised; a missing tag or unknown parameters give
		/// nistP256.
		/// </summary>
		public static ECCurve DetectECCCurve(byte[] bKeyData)
		{
			ECCurve eCCurve = ECCurve.NamedCurves.nistP256;

			TLVObject t = new TLVObject(bKeyData);
			if (t == null)
				return eCCurve;

			byte[] P, A, B, Fp, G, N;
			if (t.hasSubObject(0x81) && t.hasSubObject(0x82) && t.hasSubObject(0x83) && t.hasSubObject(0x84) && t.hasSubObject(0x85) && t.hasSubObject(0x87))
			{
				P = t.getSubObject(0x81).Value;
				A = t.getSubObject(0x82).Value;
				B = t.getSubObject(0x83).Value;
				Fp = t.getSubObject(0x84).Value;
				G = t.getSubObject(0x85).Value;
				N = t.getSubObject(0x87).Value;

				if (ECParams.secp256r1.EqualCurve(P, A, B, Fp, G, N))
					return ECCurve.NamedCurves.nistP256;
				else if (ECParams.brainpoolP256r1.EqualCurve(P, A, B, Fp, G, N))
					return ECCurve.NamedCurves.brainpoolP256r1;
			}

			return eCCurve;
		}

		/// <summary>
		/// Maps a hex string of curve parameters to a named curve by exact match after lower-casing
		/// both sides, so the case of the input does not matter. Two different strings map to
		/// nistP256, and anything not listed also yields nistP256.
		/// </summary>
		public static ECCurve DetectECCCurve(string parameterString)
		{
			parameterString = parameterString.ToLower();
			string secp256r1_p = "06082A8648CE3D030107".ToLower();
			string secp256r1 = "060904007F000701010401".ToLower();
			string brainpoolP256r1 = "06092b2403030208010107".ToLower();
			string brainpoolP320r1 = "06092B2403030208010109".ToLower();
			string brainpoolP384r1 = "06092B240303020801010B".ToLower();
			string brainpoolP512r1 = "06092B240303020801010D".ToLower();

			if (parameterString == secp256r1_p)
				return ECCurve.NamedCurves.nistP256;
			else if (parameterString == secp256r1)
				return ECCurve.NamedCurves.nistP256;
			else if (parameterString == brainpoolP256r1)
				return ECCurve.NamedCurves.brainpoolP256r1;
			else if (parameterString == brainpoolP320r1)
				return ECCurve.NamedCurves.brainpoolP320r1;
			else if (parameterString == brainpoolP384r1)
				return ECCurve.NamedCurves.brainpoolP384r1;
			else if (parameterString == brainpoolP512r1)
				return ECCurve.NamedCurves.brainpoolP512r1;

			return ECCurve.NamedCurves.nistP256;	// default
		}
		/// <summary>
		/// Generates an EC key pair in software on the requested curve and imports it through
		/// ImportECC. Any exception, from key generation or from the card, becomes false.
		/// </summary>
		public bool GenerateAndInsertECC(KeyInfo kTarget, ECCurve eCCAlgo)
		{
			try
			{
				ECDsa eCDsa = ECDsa.Create();
				// The curve passed to GenerateKey decides the key's size, so this setting does not
				// limit which curves can be used.
				eCDsa.KeySize = 256;
				eCDsa.GenerateKey(eCCAlgo);
				// The card takes the private key's scalar, as the PKCS#12 import hands it on.
				byte[] privateKey = DecodePrivateKey(eCDsa.ExportECPrivateKey());
				byte[] publicKey = eCDsa.ExportSubjectPublicKeyInfo();
				// The SubjectPublicKeyInfo is reduced to the bare point, as WriteKeyData does for
				// cards other than TCOS4.
				publicKey = DecodePublicKey(publicKey, kTarget, eCCAlgo);
				ECCBundle b = new ECCBundle(privateKey, publicKey);

				// EncodeOID returns a full DER OID: tag 06, one length byte, then the content.
				// Skipping two bytes leaves the content, the form ImportECC passes to the card,
				// provided the content is shorter than 128 bytes so that its length fits in one
				// byte.
				return ImportECC(kTarget, b, eCCAlgo, CryptoConfig.EncodeOID(eCCAlgo.Oid.Value).Skip(2).ToArray());
			}
			catch (Exception)
			{
				return false;
			}
		}

		/// <summary>
		/// Returns the content of the second element of a SubjectPublicKeyInfo, the BIT STRING,
		/// dropping its leading unused-bits byte when that byte is 0. For an uncompressed 256-bit
		/// point, the 66-byte BIT STRING content becomes the 65-byte point starting with 0x04.
		/// </summary>
		private byte[] DecodePublicKey(byte[] bKeyData, KeyInfo kInfo, ECCurve eCCAlgo)
		{
			List<byte> b = new List<byte>();

			TLVObject t = new TLVObject(bKeyData);
			TLVObject[] subs = t.getSubObjects();
			if (subs[1].Value[0] == 0)
			{
				b.AddRange(subs[1].Value.Skip(1).ToArray());
			}
			else
			{
				b.AddRange(subs[1].Value);
			}

			return b.ToArray();
		}

		/// <summary>
		/// Deletes the public key, private key and certificate files in that order and returns a
		/// user message. A failed delete counts as an error only when the file can still be
		/// selected afterwards, so a file that does not exist is treated as already deleted. The
		/// first file that stays selectable stops the run and leaves the later files in place.
		/// </summary>
		public string DeleteComplete(KeyInfo k)
		{
			if (k == null)
				return "Kein Schlüsselbund ausgewählt!";

			MyCard.BeginTransaction();
			if (!MyCard.SelectApplicationbyAppID(k.Aid).Success)
			{
				MyCard.EndTransaction();
				return "Konnte die Applikation " + k.Aid + " nicht selektieren!";
			}
			if (!MyCard.deleteFile(k.PublicKeyFile).Success)
			{
				if (MyCard.SelectFilebyID(k.PublicKeyFile).Success)
				{
					MyCard.EndTransaction();
					return "Konnte das KeyFile " + k.PublicKeyFile + " nicht löschen!";
				}
			}

			if (!MyCard.deleteFile(k.PrivateKeyFile).Success)
			{
				if (MyCard.SelectFilebyID(k.PrivateKeyFile).Success)
				{
					MyCard.EndTransaction();
					return "Konnte das KeyFile " + k.PrivateKeyFile + " nicht löschen!";
				}
			}

			if (!MyCard.deleteFile(k.CertificateFile).Success)
			{
				if (MyCard.SelectFilebyID(k.CertificateFile).Success)
				{
					MyCard.EndTransaction();
					return "Konnte das Zertifikatsfile " + k.CertificateFile + " nicht löschen!";
				}
			}

			MyCard.EndTransaction();

			return "Schlüsselbund erfolgreich gelöscht!";
		}
		/// <summary>
		/// Applies the delete rule of DeleteComplete to the certificate file alone.
		/// </summary>
		public string DeleteCertificate(KeyInfo k)
		{
			if (k == null)
				return "Kein Schlüsselbund ausgewählt!";

			MyCard.BeginTransaction();
			if (!MyCard.SelectApplicationbyAppID(k.Aid).Success)
			{
				MyCard.EndTransaction();
				return "Konnte die Applikation " + k.Aid + " nicht selektieren!";
			}

			if (!MyCard.deleteFile(k.CertificateFile).Success)
			{
				if (MyCard.SelectFilebyID(k.CertificateFile).Success)
				{
					MyCard.EndTransaction();
					return "Konnte das Zertifikatsfile " + k.CertificateFile + " nicht löschen!";
				}
			}

			MyCard.EndTransaction();

			return "Zertifikat erfolgreich gelöscht!";
		}
		/// <summary>
		/// Removes a key pair without needing an instance. It first retires the KeyD record, then
		/// blanks or deletes the key files depending on the slot layout. The result of
		/// DeleteKeyDRecord does not affect the steps that follow.
		/// </summary>
		public static string DeleteKeys(SmartCard myCard, KeyInfo k)
		{
			if (k == null)
				return "Kein Schlüsselbund ausgewählt!";

			// A single zero byte is written over each record in place of the key value.
			byte[] uD = new byte[1];
			// The private key records start at this offset; the six updates below blank six
			// consecutive records, the count the RSA writers fill (Q, P, InvQ, DQ, DP, exponent).
			int offsecPriv = Convert.ToInt32(k.PrivateKeyRecordOffset);
			myCard.BeginTransaction();
			DeleteKeyDRecord(myCard, k);

			if (!myCard.SelectApplicationbyAppID(k.Aid).Success)
			{
				myCard.EndTransaction();
				return "Konnte die Applikation " + k.Aid + " nicht selektieren!";
			}

			if (k.RecordOriented)
			{
				if (myCard.SelectFilebyID(k.PublicKeyFile).Success && myCard.updateRecordIntNr(k.PublicKeyRecord, uD).Success)
				{
					if (myCard.SelectFilebyID(k.PrivateKeyFile).Success)
					{
						if (myCard.updateRecord(offsecPriv++, uD).Success)
						{
							if (myCard.updateRecord(offsecPriv++, uD).Success)
							{
								if (myCard.updateRecord(offsecPriv++, uD).Success)
								{
									if (myCard.updateRecord(offsecPriv++, uD).Success)
									{
										if (myCard.updateRecord(offsecPriv++, uD).Success)
										{
											if (myCard.updateRecord(offsecPriv++, uD).Success)
											{
												myCard.EndTransaction();
												return "Schlüsseldateien erfolgreich gelöscht!";
											}
										}
									}
								}
							}
						}
					}
				}

				myCard.EndTransaction();
				return "Fehler beim Löschen der Schlüssel!";
			}
			else
			{
				// Slots that are not record-oriented delete their files. If the public key file
				// cannot be deleted it is emptied instead, which counts as success only on
				// signature card 2, and the private key file is then not touched.
				if (!myCard.deleteFile(k.PublicKeyFile).Success)
				{
					if (myCard.emptyFile(k.PublicKeyFile).Success && myCard.IsSignatureCard2)
					{
						myCard.EndTransaction();
						return "Schlüsseldateien erfolgreich gelöscht!";
					}

					myCard.EndTransaction();
					return "Konnte das KeyFile " + k.PublicKeyFile + " nicht löschen!";
				}

				// Same rule as in DeleteComplete: an error is reported only if the file still
				// exists.
				if (!myCard.deleteFile(k.PrivateKeyFile).Success)
				{
					if (myCard.SelectFilebyID(k.PrivateKeyFile).Success)
					{
						myCard.EndTransaction();
						return "Konnte das KeyFile " + k.PrivateKeyFile + " nicht löschen!";
					}
				}
			}

			myCard.EndTransaction();

			return "Schlüsseldateien erfolgreich gelöscht!";
		}
		public string DeleteKeys(KeyInfo k)
		{
			return DeleteKeys(MyCard, k);
		}
		/// <summary>
		/// Finds the KeyD record whose tag 83 holds this key's id and replaces it with the
		/// placeholder record A0 03 83 01 FE, which SetKeyDRecord later looks for and reuses. The
		/// first response byte is taken as the number of the matching record. The result is false
		/// if the KeyD file cannot be selected, the search fails or no record matches.
		/// </summary>
		private static bool DeleteKeyDRecord(SmartCard myCard, KeyInfo k)
		{
			myCard.BeginTransaction();
			if (!myCard.SelectFilebyID(k.KeyDFile).Success)
			{
				myCard.EndTransaction();
				return false;
			}

			byte bID = SBConvert.HexStringToByte(k.Id)[0];
			byte[] bSID = new byte[] { 0x83, 0x01, bID };
			CardResponse r = myCard.searchRecord(bSID);

			if (!r.Success)
			{
				myCard.EndTransaction();
				return false;
			}

			if (r.Response != null)
			{
				bool b = myCard.updateRecord(r.Response[0], new byte[] { 0xA0, 0x03, 0x83, 0x01, 0xFE }).Success;
				myCard.EndTransaction();
				return b;
			}

			myCard.EndTransaction();
			return false;
		}
		/// <summary>
		/// Writes the KeyD record for an RSA or EC slot. It first stores the key size on k, because
		/// KeyDRecord builds the record from k, so the caller's KeyInfo changes too. A record with
		/// the same id is overwritten; otherwise a placeholder left by DeleteKeyDRecord is reused,
		/// and a new record is appended only when neither exists.
		/// </summary>
		private bool SetKeyDRecord(KeyInfo k, int iLenExp, int keySizeinBits)
		{
			MyCard.BeginTransaction();
			if (!MyCard.SelectFilebyID(k.KeyDFile).Success)
			{
				MyCard.EndTransaction();
				return false;
			}

			byte bID = SBConvert.HexStringToByte(k.Id)[0];

			if (k.IsRSA)
			{
				k.KeysizeinBitsRSA = keySizeinBits;
			}
			else
			{
				k.KeysizeinBitsECC = keySizeinBits;
			}

			// iLenExp is the exponent length the record announces; callers pass at least 8, so a
			// 3-byte exponent gives 8, matching the exponent records left-padded to 8 bytes.
			byte[] keyDRecord = k.KeyDRecord(iLenExp);
			byte[] bRSID = new byte[] { 0x83, 0x01, bID };  // Search existing record id
			CardResponse r = MyCard.searchRecord(bRSID);
			if (!r.Success)
			{
				MyCard.EndTransaction();
				return false;
			}
			if (r.Response == null)
			{
				bRSID = new byte[] { 0xA0, 0x03, 0x83, 0x01, 0xFE };
				r = MyCard.searchRecord(bRSID);
				// The placeholder is reused only on status 9000 with at least one response byte,
				// the record number.
				if ((r.Success) && ((r.SW & 0xFFFF) == 0x9000) && (r.Response?.Length >= 1))
				{
					bool b = MyCard.updateRecord(r.Response[0], keyDRecord).Success; // write over template record
					MyCard.EndTransaction();
					return b;
				}
				else
				{
					bool b = MyCard.appendRecord(keyDRecord).Success;      // append keyD-record
					MyCard.EndTransaction();
					return b;
				}
			}
			else
			{
				bool b = MyCard.updateRecord(r.Response[0], keyDRecord).Success;
				MyCard.EndTransaction();
				return b;
			}
		}

		/// <summary>
		/// Writes the EC KeyD record after selecting the application and the KeyD file itself, so
		/// it can be called with any file selected. Bytes 12 and 13 of the template depend on the
		/// curve: nistP256 sets byte 12 to 0, brainpoolP256r1 sets byte 12 to 0 and byte 13 to 4,
		/// and other curves keep the template unchanged. Unlike SetKeyDRecord, it never reuses a
		/// placeholder; a record with the same id is updated, otherwise one is appended.
		/// </summary>
		public bool SetKeyDRecordECC(KeyInfo k, ECCurve eCCAlgo)
		{
			MyCard.BeginTransaction();

			if (MyCard.SelectApplicationbyAppID(k.Aid).Success == false)
			{
				MyCard.EndTransaction();
				return false;
			}

			if (MyCard.SelectFilebyID(k.KeyDFile).Success == false)
			{
				MyCard.EndTransaction();
				return false;
			}

			byte bID = k.IdByte;

			byte[] keyDRecord = k.KeyDRecordECC;
			if (eCCAlgo.Oid.Value == ECCurve.NamedCurves.nistP256.Oid.Value)
			{
				keyDRecord[12] = 0x00;
			}
			else if (eCCAlgo.Oid.Value == ECCurve.NamedCurves.brainpoolP256r1.Oid.Value)
			{
				keyDRecord[12] = 0x00;
				keyDRecord[13] = 0x04;
			}

			byte[] bRSID = new byte[] { 0x83, 0x01, bID };  // Search existing record id
			CardResponse r = MyCard.searchRecord(bRSID);
			if (!r.Success)
			{
				MyCard.EndTransaction();
				return false;
			}
			if (r.Response == null)
			{
				bool b = MyCard.appendRecord(keyDRecord).Success;      // append keyD-record
				MyCard.EndTransaction();
				return b;
			}
			else
			{
				bool b = MyCard.updateRecord(r.Response[0], keyDRecord).Success;
				MyCard.EndTransaction();
				return b;
			}
		}

		/// <summary>
		/// Appends a full RSA key to the key files inside one transaction and returns the first
		/// failing card response. Private components are appended as Q, P, InvQ, DQ, DP and the
		/// exponent left-padded to 8 bytes, then the private file is activated. The public part
		/// goes either as one binary write of PublicTLV or as two appended records, the modulus and
		/// the unpadded exponent, and the response to the last write is the result.
		/// </summary>
		public CardResponse UpdateKeys(KeyInfo k, RSAKeyData r, bool bPublicTransparent)
		{
			MyCard.BeginTransaction();

			CardResponse retVal;
			if ((retVal = MyCard.SelectApplicationbyAppID(k.Aid)).Success == false)
			{
				MyCard.EndTransaction();
				return retVal;
			}

			if ((retVal = MyCard.SelectFilebyID(k.PublicKeyFile)).Success == false)
			{
				MyCard.EndTransaction();
				return retVal;
			}

			if ((retVal = MyCard.SelectFilebyID(k.PrivateKeyFile)).Success == false)
			{
				MyCard.EndTransaction();
				return retVal;
			}

			if ((retVal = MyCard.SelectFilebyID(k.PrivateKeyFile)).Success == false)
			{
				MyCard.EndTransaction();
				return retVal;
			}

			if ((retVal = MyCard.appendRecord(r.Q)).Success == false)
			{
				MyCard.EndTransaction();
				return retVal;
			}

			if ((retVal = MyCard.appendRecord(r.P)).Success == false)
			{
				MyCard.EndTransaction();
				return retVal;
			}

			if ((retVal = MyCard.appendRecord(r.InvQ)).Success == false)
			{
				MyCard.EndTransaction();
				return retVal;
			}

			if ((retVal = MyCard.appendRecord(r.DQ)).Success == false)
			{
				MyCard.EndTransaction();
				return retVal;
			}

			if ((retVal = MyCard.appendRecord(r.DP)).Success == false)
			{
				MyCard.EndTransaction();
				return retVal;
			}

			if ((retVal = MyCard.appendRecord(r.PubExponent.LeftPad(8, 0x00))).Success == false)
			{
				MyCard.EndTransaction();
				return retVal;
			}

			if ((retVal = MyCard.activateFile()).Success == false)
			{
				MyCard.EndTransaction();
				return retVal;
			}

			if ((retVal = MyCard.SelectFilebyID(k.PublicKeyFile)).Success == false)
			{
				MyCard.EndTransaction();
				return retVal;
			}

			if (bPublicTransparent)
			{
				retVal = MyCard.writeBinaryFile(r.PublicTLV);
			}
			else
			{
				if ((retVal = MyCard.appendRecord(r.M)).Success == false)
				{
					MyCard.EndTransaction();
					return retVal;
				}

				retVal = MyCard.appendRecord(r.PubExponent);
			}

			MyCard.EndTransaction();

			return retVal;
		}

		/// <summary>
		/// Replaces the RSA key files with new ones. It deletes the files that exist, writes the
		/// KeyD record, creates and fills the private record file, then creates and fills the
		/// public one, activating each file after filling it. It returns the first failing response
		/// or, at the end, the activation response of the public file.
		/// </summary>
		private CardResponse WriteKeysNewFile(KeyInfo k, RSAKeyData r)
		{
			if (k == null)
				return new CardResponse(0x00, 0x0000, null, "Invalid parameters!", "writeCertificateToNewFile");

			MyCard.BeginTransaction();

			CardResponse retVal;
			if ((retVal = MyCard.SelectApplicationbyAppID(k.Aid)).Success == false)
			{
				MyCard.EndTransaction();
				return retVal;
			}

			// A failed select means the file is absent and the delete is skipped; only a file that
			// exists but cannot be deleted aborts.
			if ((retVal = MyCard.SelectFilebyID(k.PublicKeyFile)).Success && !(retVal = MyCard.deleteFile()).Success)
			{
				MyCard.EndTransaction();
				return retVal;
			}

			if ((retVal = MyCard.SelectFilebyID(k.PrivateKeyFile)).Success && !(retVal = MyCard.deleteFile()).Success)
			{
				MyCard.EndTransaction();
				return retVal;
			}


			if (!SetKeyDRecord(k,Math.Max(r.PubExponent.Length,8), r.KeySizeInBits))
			{
				CardResponse l = new CardResponse(0x00, 0x0000, null, "Konnte KeyD-Record nicht anlegen !", "writeKeys");
				MyCard.EndTransaction();

				return l;
			}

			// The private file is created in the initialisation state, so records can be appended
			// before activateFile switches it to active.
			FCP fcpPrivate = MyCard.createRecordFCP(1552, (ushort)SBConvert.HexStringToInt(k.PrivateKeyFile), 128, 6, 0x00, (FileDescriptor)0x14, LifeCycleStatus.Initialisation, InternalFileType.EF, true, false, new ACL(new byte[] { 0x84, 0x01, 0xE4, 0x90, 0x00 }));
			if ((retVal = MyCard.createFile(fcpPrivate)).Success == false)
			{
				MyCard.EndTransaction();
				return retVal;
			}
			if ((retVal = MyCard.SelectFilebyID(k.PrivateKeyFile)).Success == false)
			{
				MyCard.EndTransaction();
				return retVal;
			}
			// Records are appended in the same order that UpdateKeys and WriteKeysStructuredFile
			// use: Q, P, InvQ, DQ, DP, then the exponent.
			if ((retVal = MyCard.appendRecord(r.Q)).Success == false)
			{
				MyCard.EndTransaction();
				return retVal;
			}
			if ((retVal = MyCard.appendRecord(r.P)).Success == false)
			{
				MyCard.EndTransaction();
				return retVal;
			}
			if ((retVal = MyCard.appendRecord(r.InvQ)).Success == false)
			{
				MyCard.EndTransaction();
				return retVal;
			}
			if ((retVal = MyCard.appendRecord(r.DQ)).Success == false)
			{
				MyCard.EndTransaction();
				return retVal;
			}
			if ((retVal = MyCard.appendRecord(r.DP)).Success == false)
			{
				MyCard.EndTransaction();
				return retVal;
			}
			if ((retVal = MyCard.appendRecord(r.PubExponent.LeftPad(8, 0x00))).Success == false)
			{
				MyCard.EndTransaction();
				return retVal;
			}

			if ((retVal = MyCard.activateFile()).Success == false)
			{
				MyCard.EndTransaction();
				return retVal;
			}

			// The public file receives two records: the modulus, then the exponent padded to 8
			// bytes.
			FCP fcpPublic = MyCard.createRecordFCP(8 * 66, (ushort)SBConvert.HexStringToInt(k.PublicKeyFile), 0x0102, 6, 0x00, (FileDescriptor)0x14, LifeCycleStatus.Initialisation, InternalFileType.EF, false, false, new ACL(new byte[] { 0x84, 0x01, 0xB2, 0x84, 0x01, 0xB3, 0x84, 0x01, 0xE4, 0x90, 0x00 }));
			if ((retVal = MyCard.createFile(fcpPublic)).Success == false)
			{
				MyCard.EndTransaction();
				return retVal;
			}
			if ((retVal = MyCard.SelectFilebyID(k.PublicKeyFile)).Success == false)
			{
				MyCard.EndTransaction();
				return retVal;
			}

			if ((retVal = MyCard.appendRecord(r.M)).Success == false)
			{
				MyCard.EndTransaction();
				return retVal;
			}
			if ((retVal = MyCard.appendRecord(r.PubExponent.LeftPad(8, 0x00))).Success == false)
			{
				MyCard.EndTransaction();
				return retVal;
			}

			CardResponse retValActivateFile = MyCard.activateFile();

			MyCard.EndTransaction();

			return retValActivateFile;
		}
		/// <summary>
		/// Converts a .NET RSA PublicKey to the card's 7F49 public key template; a null key or key
		/// value gives null.
		/// </summary>
		public static byte[] GetTCOSPublicFromPublicKey(PublicKey keyPublic)
		{
			if ((keyPublic != null) && (keyPublic.EncodedKeyValue != null))
				return GetTCOSPublicFromPublicKey(keyPublic.EncodedKeyValue.RawData);

			return null;
		}
		/// <summary>
		/// Expects a DER RSAPublicKey, SEQUENCE { modulus INTEGER, exponent INTEGER }, and copies
		/// each INTEGER TLV into the template with its tag changed to 81 for the modulus or 82 for
		/// the exponent, keeping the length and value bytes. The outer length is the sum of both
		/// TLV sizes; a 261-byte modulus TLV and a 5-byte exponent TLV give 266. Any element count
		/// other than two gives null.
		/// </summary>
		public static byte[] GetTCOSPublicFromPublicKey(byte[] bKeyPublicRawData)
		{
			if (bKeyPublicRawData != null)
			{
				List<byte> bl = new List<byte>();
				TLVObject t = new TLVObject(bKeyPublicRawData);
				TLVObject[] subs = t.getSubObjects();
				if (subs.Length == 2)
				{
					bl.Add(0x7F);
					bl.Add(0x49);
					bl.AddRange(TLVObject.generateTLVLength(subs[0].LenTLV + subs[1].LenTLV));

					// The byte arrays are cloned so that overwriting the tag byte leaves the
					// parsed TLVs unchanged.
					byte[] bP1 = (byte[])subs[0].TLV.Clone();
					bP1[0] = 0x81;
					bl.AddRange(bP1);

					bP1 = (byte[])subs[1].TLV.Clone();
					bP1[0] = 0x82;
					bl.AddRange(bP1);

					return bl.ToArray();
				}
			}

			return null;
		}

		/// <summary>
		/// Builds DER SEQUENCE { INTEGER modulus, INTEGER exponent } from raw bytes, with the
		/// modulus first; this is the public record WriteKeysStructuredFile writes for RSA.
		/// </summary>
		public static byte[] GetTCOS4PublicFromPublicKey(byte[] pubExpo, byte[] pubModulus)
		{
			byte[] tlvexpo = TLVObject.generateTLVObject(0x02, pubExpo);
			byte[] tlvmod = TLVObject.generateTLVObject(0x02, pubModulus);

			return TLVObject.generateTLVObject(0x30, tlvmod.Concat(tlvexpo).ToArray());
		}

		/// <summary>
		/// Turns stored public key bytes into the form callers use: the EC point, or DER SEQUENCE {
		/// modulus, exponent } for RSA. Input beginning 30 xx 30 is treated as a SEQUENCE whose
		/// first element is a SEQUENCE; EC slots return its BIT STRING content, while RSA slots
		/// parse past the two outer header bytes. Other input is parsed directly as a TLV, and
		/// content that matches no case is returned unchanged without a padding byte.
		/// </summary>
		public static byte[] GetPublicFromTCOSPublicKey(byte[] bKeyData, KeyInfo kInfo, bool bWithPaddingIndikator, bool isTCOS4)
		{
			byte[] key = (byte[])bKeyData.Clone();

			TLVObject t;
			if ((key[0] == 0x30) && (key[2] == 0x30))
			{
				if (kInfo.CanECC)   // ECC (Signaturkarte)
				{

					t = new TLVObject(key);
					if (t.hasSubObject(0x03))
					{
						byte[] bitString = t.getSubObject(0x03).Value;
						// A leading unused-bits byte of 0 is dropped; this early return adds no
						// padding byte.
						if (bitString[0] == 0)
							return bitString.Skip(1).ToArray();

						return bitString;
					}
				}
				else
					t = new TLVObject(key.Skip(2).ToArray());
			}
			else
			{
				t = new TLVObject(key);
			}

			if (t == null)
				return null;

			// Tag 86 holds the EC point directly.
			if (kInfo.CanECC && t.hasSubObject(0x86))   // ECC (neuere Signaturkarte)
			{
				key = t.getSubObject(0x86).Value;
			}
			else if (t.hasSubObject(0x81) && t.hasSubObject(0x82))
			{
				byte[] bMod = t.getSubObject(0x81).Value;
				byte[] bExpo = t.getSubObject(0x82).Value;

				asn1Sequence s = new asn1Sequence(new asn1[] { new asn1Integer(bMod), new asn1Integer(bExpo) });
				key = (byte[])s.asArray.Clone();
			}
			else
			{
				return key;
			}

			if (!bWithPaddingIndikator)
				return key;

			if (key == null)
				throw new Exception("Fehler beim Lesen des Public Key");

			// The padding indicator is one 0 byte in front, so a 65-byte point becomes 66 bytes.
			byte[] keyWithWPaddingIndikator = new byte[key.Length + 1];
			key.CopyTo(keyWithWPaddingIndikator, 1);

			return keyWithWPaddingIndikator;
		}

		/// <summary>
		/// Finds the curve OID of a key in three steps. First, explicit domain parameters (tags 81
		/// to 85 and 87) are matched against the two known curves. Next come the OID elements (tag
		/// 06) of the SubjectPublicKeyInfo-like keys of newer EC cards. Last, the parameters of the
		/// certificate in the slot are compared with two hex strings. The result is null when none
		/// applies.
		/// </summary>
		public static byte[] GetCurveIDTCOSPublicKey(byte[] bKeyData, KeyInfo kInfo, SmartCard myCard)
		{
			TLVObject t = new TLVObject(bKeyData);
			if (t == null)
				return null;

			if (kInfo.CanECC && t.hasSubObject(0x81) && t.hasSubObject(0x82) && t.hasSubObject(0x83) && t.hasSubObject(0x84) && t.hasSubObject(0x85) && t.hasSubObject(0x87))  // Check: of every ECC-Key -> no, New SigCard Key contains 0x86 only
			{
				byte[] P = t.getSubObject(0x81).Value;
				byte[] A = t.getSubObject(0x82).Value;
				byte[] B = t.getSubObject(0x83).Value;
				byte[] Fp = t.getSubObject(0x84).Value;
				byte[] G = t.getSubObject(0x85).Value;
				byte[] N = t.getSubObject(0x87).Value;

				if (ECParams.secp256r1.EqualCurve(P, A, B, Fp, G, N))
					return ECParams.secp256r1.OID;
				else if (ECParams.brainpoolP256r1.EqualCurve(P, A, B, Fp, G, N))
					return ECParams.brainpoolP256r1.OID;
			}
			else if (kInfo.CanECC) // ECC Card (new)
			{
				TLVObject[] keySubs = t.getSubObjects();
				if (keySubs != null)
				{
					if ((keySubs.Count() == 2) && (keySubs[1].Tag == 0x03))
					{
						// With two OIDs in the algorithm identifier the second one is the curve;
						// with one OID, that one is taken.
						if (keySubs[0].getSubObjects(0x06).Count() == 2)
						{
							return keySubs[0].getSubObjects(0x06)[1].Value;
						}
						else
						{
							return keySubs[0].getSubObject(0x06).Value;
						}
					}
					else if (t.hasSubObject(0x06))
						return t.getSubObject(0x06).Value;
				}
			}

			X509Certificate2 x = CertificateManager.LoadCert(myCard, kInfo.Aid, kInfo.CertificateFile, kInfo.CertificateRecord);
			if (x == null)
				return null;

			// Both comparisons are exact and case-sensitive against the parameter string of the
			// certificate.
			if (x.GetKeyAlgorithmParametersString() == "06092B2403030208010107") // check for brainpool256r1 curve OID
				return ECParams.brainpoolP256r1.OID;
			if (x.GetKeyAlgorithmParametersString() == "06082A8648CE3D030107")   // check for nist2561 curve OID
				return ECParams.secp256r1.OID;

			return null;
		}

		/// <summary>
		/// Reads a slot's public key and normalises it. The slot named EF.C.ICC.QES is read from
		/// its certificate instead of its key file, and fewer than 2 bytes read counts as no key.
		/// TCOS4 cards and RSA slots go through GetPublicFromTCOSPublicKey, while EC slots on other
		/// cards go through the 7F49 template parser.
		/// </summary>
		public static byte[] GetPublicKeyData(SmartCard myCard, KeyInfo kInfo, bool bWithPaddingIndikator = true)
		{
			if (kInfo.Name == "EF.C.ICC.QES")   // add Inhalt von Card Management-File, wenn nicht vorhanden hole aus Zertifikat
			{
				return ReadPublicKeyFromCert(myCard, kInfo);
			}

			byte[] bPublicKey = ReadPublicKeyData(myCard, kInfo);
			if ((bPublicKey == null) || (bPublicKey.Length < 2))
				return null;

			if (myCard.IsTCOS4Card)
			{
				return GetPublicFromTCOSPublicKey(bPublicKey, kInfo, bWithPaddingIndikator, myCard.IsTCOS4Card);
			}
			else
			{
				if (kInfo.CanECC)
					return GetPublicKeyData(bPublicKey, kInfo.CanECC, bWithPaddingIndikator);
				else
					return GetPublicFromTCOSPublicKey(bPublicKey, kInfo, bWithPaddingIndikator, myCard.IsTCOS4Card);
			}
		}

		/// <summary>
		/// Walks a 7F49 template element by element in a fixed order and returns null at the first
		/// unexpected tag. For EC the order is OID 06, p 81, a 82, b 83, Fp 84, G 85, then the
		/// point 86, whose value is returned. For RSA the modulus 81 and exponent 82 are copied out
		/// and re-encoded as DER SEQUENCE { INTEGER, INTEGER }.
		/// </summary>
		private static byte[] GetPublicKeyData(byte[] bPublic, bool isECC, bool bWithPaddingIndikator = true)
		{
			if (isECC)
			{
				int i = 0;
				if ((bPublic[i] != 0x7F) || (bPublic[i + 1] != 0x49))
					return null;
				i += 2;

				int iLenLength, iLenValue;
				iLenValue = asn1Utilities.DerLengthDecode(bPublic, i);
				iLenLength = asn1Utilities.DerLenLengthDecode(bPublic, i);
				// Only the length field of 7F49 is skipped, which moves i to the first element
				// inside the template.
				i += iLenLength;

				if (bPublic[i++] != 0x06)   // Discretionary OID
					return null;

				iLenValue = asn1Utilities.DerLengthDecode(bPublic, i);
				iLenLength = asn1Utilities.DerLenLengthDecode(bPublic, i);
				// Each skipped element moves past its length field and value; its tag byte was
				// already consumed by i++.
				i += iLenValue + iLenLength;

				if (bPublic[i++] != 0x81)   // p
					return null;
				iLenValue = asn1Utilities.DerLengthDecode(bPublic, i);
				iLenLength = asn1Utilities.DerLenLengthDecode(bPublic, i);
				i += iLenValue + iLenLength;

				if (bPublic[i++] != 0x82)   // a
					return null;
				iLenValue = asn1Utilities.DerLengthDecode(bPublic, i);
				iLenLength = asn1Utilities.DerLenLengthDecode(bPublic, i);
				i += iLenValue + iLenLength;

				if (bPublic[i++] != 0x83)   // b
					return null;
				iLenValue = asn1Utilities.DerLengthDecode(bPublic, i);
				iLenLength = asn1Utilities.DerLenLengthDecode(bPublic, i);
				i += iLenValue + iLenLength;

				if (bPublic[i++] != 0x84)   // Fp
					return null;
				iLenValue = asn1Utilities.DerLengthDecode(bPublic, i);
				iLenLength = asn1Utilities.DerLenLengthDecode(bPublic, i);
				i += iLenValue + iLenLength;

				if (bPublic[i++] != 0x85)   // G
					return null;
				iLenValue = asn1Utilities.DerLengthDecode(bPublic, i);
				iLenLength = asn1Utilities.DerLenLengthDecode(bPublic, i);
				i += iLenValue + iLenLength;

				if (bPublic[i++] != 0x86)   // Public point
					return null;
				iLenValue = asn1Utilities.DerLengthDecode(bPublic, i);
				iLenLength = asn1Utilities.DerLenLengthDecode(bPublic, i);
				// For the point only the length field is skipped, leaving i at the value, which
				// Take cuts to iLenValue bytes.
				i += iLenLength;

				bPublic = bPublic.Skip(i).ToArray().Take(iLenValue).ToArray();
			}
			else
			{
				byte[] bM, bE;

				int i = 0;
				if ((bPublic[i] != 0x7F) || (bPublic[i + 1] != 0x49))
					return null;
				i += 2;

				int iLenLength, iLenValue;
				iLenValue = asn1Utilities.DerLengthDecode(bPublic, i);
				iLenLength = asn1Utilities.DerLenLengthDecode(bPublic, i);
				i += iLenLength;
				if (bPublic[i++] != 0x81)
					return null;
				iLenValue = asn1Utilities.DerLengthDecode(bPublic, i);
				iLenLength = asn1Utilities.DerLenLengthDecode(bPublic, i);
				// The modulus and exponent copies take their values, without tag and length bytes.
				bM = new byte[iLenValue];
				Array.ConstrainedCopy(bPublic, i + iLenLength, bM, 0, iLenValue);
				i += iLenValue + iLenLength;

				if (bPublic[i++] != 0x82)
					return null;
				iLenValue = asn1Utilities.DerLengthDecode(bPublic, i);
				iLenLength = asn1Utilities.DerLenLengthDecode(bPublic, i);
				bE = new byte[iLenValue];
				Array.ConstrainedCopy(bPublic, i + iLenLength, bE, 0, iLenValue);
				i += iLenValue + iLenLength;

				asn1Sequence a = new asn1Sequence(new asn1[] { new asn1Integer(bM), new asn1Integer(bE) });
				bPublic = (byte[])a.asArray.Clone();
			}

			if (!bWithPaddingIndikator)
				return bPublic;

			if (bPublic == null)
				throw new Exception("Fehler beim Lesen des Public Key");

			// Same padding indicator as GetPublicFromTCOSPublicKey: one leading 0 byte.
			byte[] keyWithWPaddingIndikator = new byte[bPublic.Length + 1];
			bPublic.CopyTo(keyWithWPaddingIndikator, 1);

			return keyWithWPaddingIndikator;
		}

		/// <summary>
		/// Reads the slot's public key and resolves its curve OID, or returns null.
		/// </summary>
		public static byte[] GetCurveOID(SmartCard myCard, KeyInfo kInfo)
		{
			byte[] bPublicKey = ReadPublicKeyData(myCard, kInfo);
			if ((bPublicKey == null) || (bPublicKey.Length < 2))
				return null;

			return GetCurveIDTCOSPublicKey(bPublicKey, kInfo, myCard);
		}

		/// <summary>
		/// The answer comes only from the EC key size stored in KeyInfo; the card is not queried.
		/// </summary>
		public static bool IsECCKey(SmartCard myCard, KeyInfo kInfo)
		{
			return kInfo.KeysizeinBitsECC > 0;
		}
		/// <summary>
		/// A key counts as EC here when the slot allows EC and its TLV holds a tag 86 point.
		/// </summary>
		public static bool IsECCKey(SmartCard myCard, KeyInfo kInfo, byte[] bPublicKeyData)
		{
			if (bPublicKeyData == null)
				return false;
			if (bPublicKeyData.Length < 2)
				return false;

			TLVObject t = new TLVObject(bPublicKeyData);
			if (t == null)
				return false;

			return (kInfo.CanECC && t.hasSubObject(0x86));    // The ECC-Key in tcos 2 has not subobject for modulus (0x81)
		}

		/// <summary>
		/// Recovers an EC public point from the certificate file by scanning its bytes for a BIT
		/// STRING header 03 42, that is 66 content bytes: the unused-bits byte plus an uncompressed
		/// point. It returns X followed by Y without the 0x04 marker, (KeysizeinBitsECC / 8) * 2
		/// bytes, for example 64 for 256 bits, or null if no header is found. Exceptions are
		/// rethrown after the finally block has ended the transaction.
		/// </summary>
		public static byte[] ReadPublicKeyFromCert(SmartCard myCard, KeyInfo kInfo)
		{
			myCard.BeginTransaction();
			CardResponse r = CardResponse.Empty;

			try
			{
				// check for ECC-Key
				r = myCard.SelectMF();		// Select MF
				r = myCard.SelectApplicationbyAppID(kInfo.Aid);	// Select Appl

				if (r.Success)
				{
					r = myCard.SelectFilebyID(kInfo.CertificateFile, eFileInfo.FileCharacteristics);  // Cert
					if (r.Success)
					{
						myCard.getFCPFromData(r.Response);
						r = myCard.readBinaryFile();  // readKey

						//EC-Public-Key
						bool bStart = false;
						byte[] bKeyData = r.Response;
						int iStart = 0;
						// bStart stays false while positions match 30 xx 30; the first position
						// that does not match turns the search on from the next index.
						for (int i = 0; i < bKeyData.Length; i++)    // PublicKey of ECC
						{
							if (!bStart)
							{
								if ((bKeyData[i] != 0x30) || (bKeyData[i + 2] != 0x30))
								{
									bStart = true;
								}
							}
							else
							{
								// Two layouts are accepted: 03 42 04 ... and 03 42 00 04 ....
								// iStart is set so that iStart + 3 is the byte after 04 in both;
								// for example, 03 42 00 04 at i gives iStart = i + 1 and copying
								// starts at i + 4.
								if ((bKeyData[i] == 0x03) && (bKeyData[i + 1] == 0x42))
								{
									if (bKeyData[i + 2] == 0x04)
									{
										iStart = i;
										break;
									}
									else if (bKeyData[i + 3] == 0x04)
									{
										iStart = i + 1;
										break;
									}
									else
										iStart = 0;
								}
							}
						}
						
						// iStart 0 means no header was found; index 0 itself is never tested as a
						// header because the search starts later.
						if (iStart > 0)
						{

							byte[] bPublicKey = new byte[(kInfo.KeysizeinBitsECC / 8) * 2];
							for (int i = 0; i < bPublicKey.Length; i++)
							{
								bPublicKey[i] = bKeyData[iStart + 3 + i];
							}

							return bPublicKey;
						}
					}
				}
			}
			catch (Exception)
			{
				throw;
			}
			finally
			{
				myCard.EndTransaction();
			}
			return null;
		}

		/// <summary>
		/// Reads the public key without selecting the application, so the caller must have selected
		/// it already; a non-zero length limits the binary read.
		/// </summary>
		public static byte[] ReadPublicKeyDataCurrent(SmartCard myCard, KeyInfo kInfo, int length)
		{
			return ReadPublicKeyData(myCard, kInfo.PublicKeyFile, kInfo.KeyType, kInfo.Aid, (kInfo.RecordOriented) ? kInfo.PublicKeyRecord : "", false, length);
		}

		/// <summary>
		/// Record-oriented slots read their numbered public record; other slots pass an empty
		/// record number.
		/// </summary>
		public static byte[] ReadPublicKeyData(SmartCard myCard, KeyInfo kInfo, bool bSelectAID = true)
		{
			return ReadPublicKeyData(myCard, kInfo.PublicKeyFile, kInfo.KeyType, kInfo.Aid, (kInfo.RecordOriented) ? kInfo.PublicKeyRecord : "", bSelectAID);
		}
		/// <summary>
		/// Returns the raw content of binary files. For record files, a given record number returns
		/// that record raw; an empty one reads record 1 as the modulus and record 2 as the exponent
		/// and builds a 7F49 template with tags 81 and 82. Any exception gives null, and the
		/// finally block ends the transaction on every return.
		/// </summary>
		public static byte[] ReadPublicKeyData(SmartCard myCard, string publicKeyFile, string keyType, string aID, string rNR, bool bSelectAID = true, int length = 0)
		{
			try
			{
				myCard.BeginTransaction();
				CardResponse r = CardResponse.Empty;

				if (bSelectAID)    // Ja wenn Inhalt von Card Management-File, wenn nicht vorhanden hole aus Zertifikat
				{
					r = myCard.SelectApplicationbyAppID(aID);	// Select Appl
				}

				if (!bSelectAID || r.Success)
				{
					r = myCard.SelectFilebyID(publicKeyFile, eFileInfo.FileCharacteristics);
					if (r.Success)
					{
						FCP f = myCard.getFCPFromData(r.Response);
						if (f.isBinaryFile)
						{
							if(length == 0)
								r = myCard.readBinaryFile();
							else
								r = myCard.readBinaryFile(length);


							if (r.Success == false)
								return null;

							return r.Response;
						}

						byte[] bM = null;
						byte[] bE = null;
						// An empty record number reads record 1; otherwise the text is parsed, and
						// non-numeric text throws and so returns null.
						r = myCard.readRecord(rNR == "" ? 1 : Convert.ToInt32(rNR));
						if (r.Success)
						{
							if (rNR != "")
							{
								if (r.Response == null)
									return null;

								return r.Response;
							}

							// A value with its top bit set gets a leading 0 so the INTEGER stays
							// positive; a 256-byte modulus starting with 0xC3 becomes 257 bytes.
							if (asn1.CheckBitSet(r.Response[0], 7))
							{
								bM = new byte[r.Response.Length + 1];
								r.Response.CopyTo(bM, 1);
							}
							else
								bM = (byte[])r.Response.Clone();

							r = myCard.readRecord(2);
							if (r.Success)
							{
								// The exponent record is stored padded with 0x00 bytes (to 8 bytes
								// when written), so it is trimmed before use.
								byte[] bData = HelperClass.Trim(0x00, r.Response);
								if (asn1.CheckBitSet(bData[0], 7))
								{
									bE = new byte[bData.Length + 1];
									bData.CopyTo(bE, 1);
								}
								else
									bE = (byte[])bData.Clone();
							}
						}

						if ((bM == null) || (bE == null))
							return null;

						List<byte> bl = new List<byte>();

						asn1Integer aM = new asn1Integer(bM);
						asn1Integer aE = new asn1Integer(bE);
						bl.Add(0x7F);
						bl.Add(0x49);
						bl.AddRange(TLVObject.generateTLVLength(aM.Length + aE.Length));
						byte[] a = aM.asArray;
						// The INTEGER tag 02 is replaced by 81 and then by 82, keeping each
						// encoded length and value.
						a[0] = 0x81;
						bl.AddRange(a);
						a = aE.asArray;
						a[0] = 0x82;
						bl.AddRange(a);

						return bl.ToArray();
					}
				}
			}
			catch (Exception)
			{
				return null;
			}
			finally
			{
				myCard.EndTransaction();
			}

			return null;
		}

		/// <summary>
		/// Writes keys into existing record-oriented files with one WriteToRecord call per record.
		/// RSA writes six private records from PrivateKeyRecordOffset, then the SEQUENCE public
		/// record, then the KeyD record. EC writes one private record, then the public record,
		/// reformatted by MakeTCOSKeyFormat on cards other than TCOS4, then the EC KeyD record.
		/// Failures return a response with status 0, success one with 9000.
		/// </summary>
		private CardResponse WriteKeysStructuredFile(KeyInfo k, RSAKeyData r, ECCKeyData o, PublicKey keyPublic)
		{
			int iIdPrivate, iIdPublic;
			byte[] bBKeyPublic = null;
			byte[] bPrivate = null;

			try
			{
				// Record numbers come from KeyInfo strings; a non-numeric value is caught and
				// reported as invalid parameters.
				iIdPrivate = Convert.ToInt32(k.PrivateKeyRecordOffset);
				iIdPublic = Convert.ToInt32(k.PublicKeyRecord);
				if (k.IsRSA)
					bBKeyPublic = GetTCOS4PublicFromPublicKey(r.PubExponent, r.M);
				else
					bBKeyPublic = o.PublicKey;
			}
			catch (Exception)
			{
				return new CardResponse(0x00, 0x0000, null, "Invalid parameters!", "writeKeysStructuredFile");
			}

			if (bBKeyPublic == null)
				return new CardResponse(0x00, 0x0000, null, "Invalid parameters!", "writeKeysStructuredFile");

			if (k == null)
				return new CardResponse(0x00, 0x0000, null, "Invalid parameters!", "writeKeysStructuredFile");

			if (k.IsRSA)
			{
				if (!WriteToRecord(r.Q, iIdPrivate++, k.PrivateKeyFile, k.Aid))
					return new CardResponse(0x00, 0x0000, null, "Konnte PrivateKey nicht schreiben!", "writeKeys");

				if (!WriteToRecord(r.P, iIdPrivate++, k.PrivateKeyFile, k.Aid))
					return new CardResponse(0x00, 0x0000, null, "Konnte PrivateKey nicht schreiben!", "writeKeys");

				if (!WriteToRecord(r.InvQ, iIdPrivate++, k.PrivateKeyFile, k.Aid))
					return new CardResponse(0x00, 0x0000, null, "Konnte PrivateKey nicht schreiben!", "writeKeys");

				if (!WriteToRecord(r.DQ, iIdPrivate++, k.PrivateKeyFile, k.Aid))
					return new CardResponse(0x00, 0x0000, null, "Konnte PrivateKey nicht schreiben!", "writeKeys");

				if (!WriteToRecord(r.DP, iIdPrivate++, k.PrivateKeyFile, k.Aid))
					return new CardResponse(0x00, 0x0000, null, "Konnte PrivateKey nicht schreiben!", "writeKeys");

				// The exponent is left-padded to 8 bytes, so 01 00 01 becomes five zero bytes
				// followed by 01 00 01.
				if (!WriteToRecord(r.PubExponent.LeftPad(8, 0x00), iIdPrivate++, k.PrivateKeyFile, k.Aid))
					return new CardResponse(0x00, 0x0000, null, "Konnte PrivateKey nicht schreiben!", "writeKeys");

				if (!WriteToRecord(bBKeyPublic, iIdPublic, k.PublicKeyFile, k.Aid))
					return new CardResponse(0x00, 0x0000, null, "Konnte PublicKey nicht schreiben!", "writeKeys");

				if (!SetKeyDRecord(k, Math.Max(r.PubExponent.Length, 8), r.KeySizeInBits))
				{
					return new CardResponse(0x00, 0x0000, null, "Konnte KeyD-Record nicht anlegen !", "writeKeys");
				}
				return new CardResponse(0x00, unchecked((short)0x9000), null, "writeKeysStructured rsa");
			}
			else
			{
				bPrivate = o.PrivateKey;
				ECCurve curve = o.Curve;

				if (!MyCard.IsTCOS4Card)
				{
					bBKeyPublic = MakeTCOSKeyFormat(o.PublicKey);
				}
				else
				{
					bBKeyPublic = o.PublicKey;
				}

				if (!WriteToRecord(bPrivate, iIdPrivate, k.PrivateKeyFile, k.Aid))
					return new CardResponse(0x00, 0x0000, null, "Konnte PrivateKey nicht schreiben!", "writeKeys");

				if (!WriteToRecord(bBKeyPublic, iIdPublic, k.PublicKeyFile, k.Aid))
					return new CardResponse(0x00, 0x0000, null, "Konnte PublicKey nicht schreiben!", "writeKeys");

				if (!SetKeyDRecordECC(k, curve))
				{
					return new CardResponse(0x00, 0x0000, null, "Konnte KeyD-Record nicht anlegen !", "writeKeys");
				}

				return new CardResponse(0x00, unchecked((short)0x9000), null, "writeKeysStructured ecc");
			}
		}
		/// <summary>
		/// Writes one record in its own transaction, selecting the application and the file each
		/// time so the write does not depend on what was selected before. It returns false at the
		/// first failing step.
		/// </summary>
		private bool WriteToRecord(byte[] Data, int iRecordNr, string FID, string AID)
		{
			MyCard.BeginTransaction();
			bool bRet = false;

			bRet = MyCard.SelectApplicationbyAppID(AID).Success;
			if (!bRet)
			{
				MyCard.EndTransaction();
				return bRet;
			}
			bRet = MyCard.SelectFilebyID(FID).Success;
			if (!bRet)
			{
				MyCard.EndTransaction();
				return bRet;
			}
			bRet = MyCard.updateRecord(iRecordNr, Data).Success;
			MyCard.EndTransaction();
			return bRet;
		}

		/// <summary>
		/// Works like the RSA branch of WriteKeysStructuredFile but updates records on the selected
		/// file directly and opens no transaction of its own. The public file is selected only to
		/// confirm it exists before the private file is selected.
		/// </summary>
		private CardResponse WriteKeysStructuredFileNEW(KeyInfo k, RSAKeyData r)
		{
			CardResponse retVal;

			int iIdPrivate, iIdPublic;
			byte[] bkeyPublic = null;

			try
			{
				iIdPrivate = Convert.ToInt32(k.PrivateKeyRecordOffset);
				iIdPublic = Convert.ToInt32(k.PublicKeyRecord);
				bkeyPublic = r.PublicTLVTCOS4;
			}
			catch (Exception)
			{
				return new CardResponse(0x00, 0x0000, null, "Invalid parameters!", "writeKeysStructuredFile");
			}

			if (bkeyPublic == null)
				return new CardResponse(0x00, 0x0000, null, "Invalid parameters!", "writeKeysStructuredFile");

			if (k == null)
				return new CardResponse(0x00, 0x0000, null, "Invalid parameters!", "writeKeysStructuredFile");

			if ((retVal = MyCard.SelectApplicationbyAppID(k.Aid)).Success == false)
				return retVal;

			// Select files
			if ((retVal = MyCard.SelectFilebyID(k.PublicKeyFile)).Success == false)
				return retVal;

			if ((retVal = MyCard.SelectFilebyID(k.PrivateKeyFile)).Success == false)
				return retVal;

			if ((retVal = MyCard.updateRecord(iIdPrivate++, r.Q)).Success == false)
				return retVal;

			if ((retVal = MyCard.updateRecord(iIdPrivate++, r.P)).Success == false)
				return retVal;

			if ((retVal = MyCard.updateRecord(iIdPrivate++, r.InvQ)).Success == false)
				return retVal;

			if ((retVal = MyCard.updateRecord(iIdPrivate++, r.DQ)).Success == false)
				return retVal;

			if ((retVal = MyCard.updateRecord(iIdPrivate++, r.DP)).Success == false)
				return retVal;

			if ((retVal = MyCard.updateRecord(iIdPrivate++, r.PubExponent.LeftPad(8, 0x00))).Success == false)
				return retVal;

			if (!SetKeyDRecord(k, Math.Max(r.PubExponent.Length, 8), r.KeySizeInBits))
				return new CardResponse(0x00, 0x0000, null, "Konnte KeyD-Record nicht anlegen!", "writeKeys");

			// SetKeyDRecord left the KeyD file selected, so the public file must be selected again
			// before its record is written.
			if ((retVal = MyCard.SelectFilebyID(k.PublicKeyFile)).Success == false)
				return retVal;

			return MyCard.updateRecord(iIdPublic, bkeyPublic);
		}
		/// <summary>
		/// Writes an EC key on cards that keep the private key in a binary file: the private key
		/// first, then the KeyD record, then the public point.
		/// </summary>
		private CardResponse WriteKeysStructuredFileECC(KeyInfo k, ECCKeyData r)
		{
			if (r.PublicKey == null)
				return new CardResponse(0x00, 0x0000, null, "Invalid parameters!", "writeKeysStructuredFileECC");

			if (r.PrivateKey == null)
				return new CardResponse(0x00, 0x0000, null, "Invalid parameters!", "writeKeysStructuredFileECC");

			if (k == null)
				return new CardResponse(0x00, 0x0000, null, "Invalid parameters!", "writeKeysStructuredFileECC");

			CardResponse retVal;
			if ((retVal = MyCard.SelectApplicationbyAppID(k.Aid)).Success == false)
				return retVal;

			// Select files
			if ((retVal = MyCard.SelectFilebyID(k.PublicKeyFile)).Success == false)
				return retVal;

			if ((retVal = MyCard.SelectFilebyID(k.PrivateKeyFile)).Success == false)
				return retVal;

			if ((retVal = MyCard.writeBinaryFile(r.PrivateKey)).Success == false)
				return retVal;

			if (!SetKeyDRecordECC(k, r.Curve))
			{
				return new CardResponse(0x00, 0x0000, null, "Konnte KeyD-Record nicht anlegen!", "writeKeys");
			}

			// SetKeyDRecordECC selected the application and the KeyD file, so the public file is
			// selected again.
			if ((retVal = MyCard.SelectFilebyID(k.PublicKeyFile)).Success == false)
				return retVal;

			// The point goes into the key template (7F49) that GetPublicKeyData reads, as ImportECC writes it.
			ECParams curve = CurveParams(r.Curve);
			return MyCard.ImportPublicKeyData(curve.OID, r.PublicKey, curve, k.PublicKeyRecord);
		}

		/// <summary>
		/// Parses a short 7F49 template. For EC it expects only an OID (06) followed directly by
		/// the point (86), as on newer signature cards. For RSA it re-encodes modulus 81 and
		/// exponent 82 as a DER SEQUENCE. No padding byte is added to the result.
		/// </summary>
		public static byte[] getPublicKeyFrom7F49(byte[] bPublic, bool isECC, bool bWithPaddingIndikator = true)
		{
			byte[] key;
			if (isECC)
			{
				int i = 0;
				if ((bPublic[i] != 0x7F) || (bPublic[i + 1] != 0x49))
					return null;
				i += 2;

				int iLenLength, iLenValue;
				iLenValue = asn1Utilities.DerLengthDecode(bPublic, i);
				iLenLength = asn1Utilities.DerLenLengthDecode(bPublic, i);
				i += iLenLength;
				if (bPublic[i++] != 0x06)   // Discretionary OID
					return null;

				iLenValue = asn1Utilities.DerLengthDecode(bPublic, i);
				iLenLength = asn1Utilities.DerLenLengthDecode(bPublic, i);
				i += iLenValue + iLenLength;

				if (bPublic[i++] != 0x86)   // Public point
					return null;
				iLenValue = asn1Utilities.DerLengthDecode(bPublic, i);
				iLenLength = asn1Utilities.DerLenLengthDecode(bPublic, i);
				i += iLenLength;

				key = bPublic.Skip(i).ToArray().Take(iLenValue).ToArray();
			}
			else
			{
				byte[] bM, bE;

				int i = 0;
				if ((bPublic[i] != 0x7F) || (bPublic[i + 1] != 0x49))
					return null;
				i += 2;

				int iLenLength, iLenValue;
				iLenValue = asn1Utilities.DerLengthDecode(bPublic, i);
				iLenLength = asn1Utilities.DerLenLengthDecode(bPublic, i);
				i += iLenLength;
				if (bPublic[i++] != 0x81)
					return null;
				iLenValue = asn1Utilities.DerLengthDecode(bPublic, i);
				iLenLength = asn1Utilities.DerLenLengthDecode(bPublic, i);
				bM = new byte[iLenValue];
				Array.ConstrainedCopy(bPublic, i + iLenLength, bM, 0, iLenValue);
				i += iLenValue + iLenLength;

				if (bPublic[i++] != 0x82)
					return null;
				iLenValue = asn1Utilities.DerLengthDecode(bPublic, i);
				iLenLength = asn1Utilities.DerLenLengthDecode(bPublic, i);
				bE = new byte[iLenValue];
				Array.ConstrainedCopy(bPublic, i + iLenLength, bE, 0, iLenValue);
				i += iLenValue + iLenLength;

				asn1Sequence a = new asn1Sequence(new asn1[] { new asn1Integer(bM), new asn1Integer(bE) });
				key = (byte[])a.asArray.Clone();
			}

			return key;
		}

		/// <summary>
		/// Decodes a BER length at the start of bValue and reports how many bytes it took. 81 xx
		/// gives xx with 2 bytes, and 82 hh ll gives hh*256+ll with 3 bytes, so 82 01 0A is 266.
		/// Any other first byte is returned as the length itself with 1 byte.
		/// </summary>
		public static int EncodeLength(byte[] bValue, out int iLenLength)
		{
			if (bValue[0] == 0x81)   // Special ASN.1
			{
				iLenLength = 2;
				return bValue[1];
			}
			else if (bValue[0] == 0x82)   // Special ASN.1
			{
				iLenLength = 3;
				return (bValue[1] * 256) + bValue[2];
			}
			else
			{
				iLenLength = 1;
				return bValue[0];
			}
		}

		internal enum KeyBlobMagicNumber
		{
			BCRYPT_ECDH_PUBLIC_P256_MAGIC = 827016005,
			BCRYPT_ECDH_PRIVATE_P256_MAGIC = 843793221,
			BCRYPT_ECDH_PUBLIC_P384_MAGIC = 860570437,
			BCRYPT_ECDH_PRIVATE_P384_MAGIC = 877347653,
			BCRYPT_ECDH_PUBLIC_P521_MAGIC = 894124869,
			BCRYPT_ECDH_PRIVATE_P521_MAGIC = 910902085,

			BCRYPT_ECDSA_PUBLIC_P256_MAGIC = 827540293,
			BCRYPT_ECDSA_PRIVATE_P256_MAGIC = 844317509,
			BCRYPT_ECDSA_PUBLIC_P384_MAGIC = 861094725,
			BCRYPT_ECDSA_PRIVATE_P384_MAGIC = 877871941,
			BCRYPT_ECDSA_PUBLIC_P521_MAGIC = 894649157,
			BCRYPT_ECDSA_PRIVATE_P521_MAGIC = 911426373,
		}
	}
}
