/*
 * Reads, writes, imports and deletes X.509 certificates on a smart card through SmartCard calls:
 * select an application by AID, select a file by ID, then read or write the file as binary data or
 * by record. Most card sequences sit between BeginTransaction and EndTransaction, with
 * EndTransaction in a finally block. Raw bytes read from the card pass through CertGenerator,
 * which trims them to the outer DER SEQUENCE length before building an X509Certificate2. Import
 * paths take the key bytes stored on the card from a TLV structure (tag 0x86 for ECC, 0x81
 * otherwise) and check them against the certificate's encoded key. CertHelper holds byte-array and
 * key-spec helpers; CertInfo, CertStore and Container cover display text, the OS certificate store
 * and a plain data record.
 */
using System;
using System.Collections.Generic;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography;
using System.Security.Cryptography.Pkcs;
using libSmartCard;
using libSmartCard.Types;
using libPCSC;
using System.Formats.Asn1;
using System.Xml.Serialization;

namespace CardManager.Classes
{
    /// <summary>
    /// Stateless helpers used by the certificate code below: byte-array copying, comparison and
    /// search, key-spec codes, and the CertCache ranking pair.
    /// </summary>
    public class CertHelper
    {

        /// <summary>
        /// Returns a copy of at most iCount bytes starting at iStart, clipped at the end of the
        /// array. Example: a 10-byte array with iStart 8 and iCount 5 gives iLength 2, the bytes at
        /// indexes 8 and 9.
        /// </summary>
        public static byte[] GetLastBytes(byte[] bData, int iStart, int iCount)
        {
            // A start at or past the end returns the input array itself, not a copy and not an
            // empty array.
            if (bData.Length<=iStart)
            {
                return bData;
            }
            int iLength = iCount;
            if (iStart+iCount>bData.Length)
            {
                iLength = bData.Length- iStart;
            }
            byte[] bData2 = new byte[iLength];
            for (int i = 0; i < iLength; i++)
            {
                bData2[i] = bData[iStart+i];
            }
            return bData2;
        }

        /// <summary>
        /// Two nulls count as equal and exactly one null as unequal; otherwise the lengths must
        /// match and every byte must match in order.
        /// </summary>
        public static bool EqualByteArray(byte[] first, byte[] second)
        {
            if (first == null)
            {
                if (second == null)
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
            else
            {
                if (second==null)
                {
                    return false;
                }
            }

            if (first.Length!=second.Length)
            {
                return false;
            }

            for (var i = 0; i < first.Length; i++)
            {
                if (first[i]!=second[i])
                {
                    return false;
                }
            }
            return true;
        }
        /// <summary>
        /// Naive substring search: true when Search occurs as one contiguous run anywhere in
        /// container. Example: {1,2,3,4} contains {3,4} at offset 2. An empty Search matches at
        /// offset 0, and a null on either side gives false.
        /// </summary>
        public static bool ContainsByteArray(byte[] container, byte[] Search)
        {
            if (container == null)
            {
                return false;
            }
            else
            {
                if (Search == null)
                {
                    return false;
                }
            }
             if (Search.Length>container.Length )
            {
                return false;
            }
            // Holds the offset being tested; it is reset to -1 on the first mismatch, so after the
            // loop it is -1 only if no offset matched completely.
            int iIndex = -1;
             for (int i = 0; i <= container.Length - Search.Length; i++)
            {
                iIndex = i;
                for (int j = 0; j < Search.Length; j++)
                {
                    if (container[i + j] != Search[j])
                    {
                        iIndex = -1;
                        break;
                    }
                }
                if (iIndex != -1)
                {
                    break;
                }

            }
             return (iIndex != -1);
        }
        /// <summary>
        /// Turns the codes produced by SetKeySpec into names for display; 0, which SetKeySpec uses
        /// for an unknown key, and any other value fall to the default text with the number
        /// appended.
        /// </summary>
        public static string GetKeySpecString(int keyspec)
        {

            switch (keyspec)
            {
                case 0x01: return "AT_KEYEXCHANGE";
      
                case 0x02: return "AT_SIGNATURE";

                case 0x03: return "AT_ECDSA_P256";

                case 0x04: return "AT_ECDSA_P384";

                case 0x05: return "AT_ECDSA_P521";

                case 0x06: return "AT_ECDHE_P256";

                case 0x07: return "AT_ECDHE_P384";

                case 0x08: return "AT_ECDHE_P521";
                default:
                    return "unknown KeySpec: " + keyspec.ToString();

            }

        }


        /// <summary>
        /// The RSA test comes first, so an RSA key never reaches the ECC size checks. RSA uses
        /// Decrypt to pick key exchange (1) or signature (2); ECC keys of 256, 384 or 521 bits map
        /// to 6/3, 7/4 or 8/5 depending on Decrypt; every other case returns 0.
        /// </summary>
        public static byte SetKeySpec(KeyInfo k)
        {

            if (k.IsRSA)
            {
                if (k.Decrypt)
                {
                    return 0x01; //AT_KEYEXCHANGE
                }
                else
                {
                    return 0x02; //AT_SIGNATURE
                }
            }

            if (k.KeysizeinBitsECC > 0)
            {
                if (k.KeysizeinBitsECC == 256)
                {
                    if (k.Decrypt)
                    {
                        return 0x06; //AT_ECDHE
                    }
                    else
                    {
                        return 0x03; //AT_ECDSA
                    }
                }
                if (k.KeysizeinBitsECC == 384)
                {
                    if (k.Decrypt)
                    {
                        return 0x07; //AT_ECDHE
                    }
                    else
                    {
                        return 0x04; //AT_ECDSA
                    }

                }
                if (k.KeysizeinBitsECC == 521)
                {
                    if (k.Decrypt)
                    {
                        return 0x08; //AT_ECDHE
                    }
                    else
                    {
                        return 0x05; //AT_ECDSA
                    }
                }
            }

            return 0x00; //unknown

        }

        /// <summary>
        /// Builds a 16-bit ID whose high byte is an application code and whose low byte comes from
        /// the key. The Application name is tested for "Ex", then "TC", then "Plus", and the first
        /// match wins; no match returns 0. Example: "Ex" with CertificateRecordByte 0x03 gives
        /// 0x603.
        /// </summary>
        public static ushort SetTcosSecretID(CertCache c)
        {
            ushort iSID = 0;
            if (c.K.Application.IndexOf("Ex") != -1)
            {
                iSID = 0x600; //Application-Code
                iSID |= c.K.CertificateRecordByte;
            }
            else
                if (c.K.Application.IndexOf("TC") != -1)
            {
                iSID = 0x900;  //Application-Code
                iSID |= c.K.CertificateRecordByte;
            }
            else
                    if (c.K.Application.IndexOf("Plus")!=-1)
            {
                iSID = 0x800; //Application-Code
                // The low byte is IdByte minus 0x7f, cast to a byte. Example: IdByte 0x81 gives
                // 0x02, so the ID is 0x802.
                iSID |= (byte)(c.K.IdByte-0x7f);
            }
            return iSID;
        }

        /// <summary>
        /// Always returns true.
        /// </summary>
        public static bool GAKPEnabled()
        {
			return true;
        }

        /// <summary>
        /// Pairs a key slot with its certificate. The constructor lowers the Rank of the KeyInfo
        /// object passed in, so the change is seen by every holder of that object, and building two
        /// CertCache values from the same key lowers it twice.
        /// </summary>
        public struct CertCache
        {
            public KeyInfo K;
            public X509Certificate2 Cert;
            public CertCache(KeyInfo k , X509Certificate2 cert)
            {
                K = k;
                Cert = cert;
                // A present certificate lowers the rank by 1000. Without one, the rank drops by
                // 100 only when a private or public key file exists and is not empty. Example:
                // starting at 0, a slot with a certificate ends at -1000, and a slot with only a
                // non-empty key file ends at -100.
                if (Cert != null)
                {
                    k.Rank -= 1000;
                }
                else
                {
                    if (k != null)
                    {
                        if ((k.PrivateFileThere || k.PublicFileThere) && (!k.KeyfileEmpty))
                        { 
                          k.Rank -= 100;
                        }
                    }
                }
            }
            /// <summary>
            /// Equality needs both fields to be equal under their types' default comparers, so two
            /// entries for the same key with different certificates are different.
            /// </summary>
            public override bool Equals(Object obj)
            {
                return obj is CertCache other && EqualityComparer<KeyInfo>.Default.Equals(K, other.K) && EqualityComparer<X509Certificate2>.Default.Equals(Cert, other.Cert);
            }
            /// <summary>
            /// Reads through to the key's Rank, which already includes the adjustment made in the
            /// constructor.
            /// </summary>
            public int Rank
            {
                get
                {
                    return K.Rank;
                }
            }
            public override int GetHashCode()
            {
                // Combines hashes with the usual multiply-and-add pattern so that K and Cert both
                // affect the result.
                int hashCode = -1284898915;
                hashCode = hashCode * -1521134295 + base.GetHashCode();
                hashCode = hashCode * -1521134295 + EqualityComparer<KeyInfo>.Default.GetHashCode(K);
                hashCode = hashCode * -1521134295 + EqualityComparer<X509Certificate2>.Default.GetHashCode(Cert);
                return hashCode;
            }
        }
    }

    /// <summary>
    /// Binds one SmartCard; each instance method passes that card to the static overload of the
    /// same operation.
    /// </summary>
    public class CertificateManager
    {
        private SmartCard MyCard;

        public CertificateManager(SmartCard card)
        {
            MyCard = card;
        }

        public X509Certificate2 LoadCert(KeyInfo k, byte[] cert = null)
        {
            // A record-oriented key passes its record number; otherwise the empty string makes
            // LoadCert read the whole binary file. When cert bytes are supplied, no data is read
            // from the card.
            return LoadCert(MyCard, k.Aid, k.CertificateFile, k.RecordOriented ? k.CertificateRecord : "", cert);
        }

        public X509Certificate2 LoadCert(string aID, string fID)
        {
            return LoadCert(MyCard, aID, fID);
        }

        public X509Certificate2 LoadCert(string path)
        {
            return LoadCert(MyCard, path);
        }

        public CardResponse Overwrite(X509Certificate2 cert, X509Certificate2 cardCert, string aID, string fID)
        {
            return Overwrite(cert, cardCert, MyCard, aID, fID);
        }

        public CardResponse WriteCertificateToExistingFile(X509Certificate2 cert, string aID, string fID)
        {
            return WriteCertificateToExistingFile(cert, MyCard, aID, fID);
        }

        public CardResponse WriteCertificateToNewFile(X509Certificate2 cert, string aID, string fID, FCP fileFCP)
        {
            return WriteCertificateToNewFile(cert, MyCard, aID, fID, fileFCP);
        }
        public bool ImportCert(X509Certificate2 cert, string aID, string fID, string fIDPublic, string rNR, bool deletable, KeyInfo kInfo)
        {
            return ImportCert(cert, MyCard, aID, fID, fIDPublic, rNR, deletable, kInfo);
        }
        public bool ImportCert(X509Certificate2 cert, string aID, string fID, string fIDPublic, string rNR, bool deletable)
        {
            return ImportCert(cert, MyCard, aID, fID, fIDPublic, rNR, deletable);
        }

        public bool DeleteCert(string aID, string fID, string rNR, bool certDeletable)
        {
            return DeleteCert(MyCard, aID, fID, rNR, certDeletable);
        }

        /// <summary>
        /// Returns the text after the first "CN=". A quoted value ends at the closing quote and an
        /// unquoted one at the first comma. Example: "CN=Test User, O=Example" gives "Test User". A
        /// null subject, a subject with no "CN=", or any exception returns the input unchanged.
        /// </summary>
        public static string GetCNFromSubject(string subject)
        {
            try
            {
                if (subject != null)
                {
                    if (subject.Contains("CN="))
                    {

                        string res;
                        int i = subject.IndexOf("CN=");

                        res = subject.Substring(i + "CN=".Length);

                        if (res.StartsWith("\""))
                        {
                            res = res.Substring(1);
                            // With no closing quote, j is -1 and Substring throws; the catch then
                            // returns the whole subject.
                            int j = res.IndexOf("\"");

                            res = res.Substring(0, j);

                            return res;
                        }

                        if (res.Contains(","))
                        {
                            int j = res.IndexOf(",");

                            res = res.Substring(0, j);

                            return res;
                        }

                        return res;
                    }
                }
            }
            catch (Exception)
            {
            }
            return subject;
        }

        /// <summary>
        /// Always takes the recreate path, which writes the raw certificate with a resize.
        /// </summary>
        public static CardResponse Overwrite(X509Certificate2 newCert, X509Certificate2 cardCert, SmartCard myCard, string aID, string fID)
        {
            return OverwriteEx(newCert, cardCert, myCard, aID, fID, true);
        }

        /// <summary>
        /// Returns null unless both certificates are non-null. cardCert is used only for that
        /// presence check. bReCreate chooses between a write with resize and an overwrite padded to
        /// 4095 bytes.
        /// </summary>
        public static CardResponse OverwriteEx(X509Certificate2 newCert, X509Certificate2 cardCert, SmartCard myCard, string aID, string fID, bool bReCreate)
        {
            CardResponse resOverWrite = null;

            if (newCert != null)
            {
                if (cardCert != null)
                {
                    if (cardCert != null)
                    {
                        if (bReCreate)
                        {
                            resOverWrite = CertificateManager.WriteCertificateToExistingFile(newCert, myCard, aID, fID);
                        }
                        else
                        {
                            resOverWrite = OverwriteCertificateToExistingFile(newCert, myCard, aID, fID, 4095);
                        }
                    }
                }
            }

            return resOverWrite;
        }
    
        /// <summary>
        /// Reads the file at sPath and parses it. A null card or an empty path returns null before
        /// a transaction starts; every other early return still passes through the finally block,
        /// which ends the transaction.
        /// </summary>
        public static X509Certificate2 LoadCert(SmartCard myCard, string sPath)
        {
            if (myCard == null)
                return null;

            if (sPath == "")
                return null;

            try
            {
                myCard.BeginTransaction();

                // eFileInfo.None is passed because only the selection matters here; the content
                // comes from the read that follows.
                if (!myCard.SelectFilePath(sPath, eFileInfo.None).Success)
                    return null;

                CardResponse cr = myCard.readBinaryFile();
                if (!cr.Success)
                    return null;

                byte[] bCert;

                if (cr.Response == null)
                    bCert = null;
                else
                    bCert = cr.Response;

                // CertGenerator removes padding after the DER data and returns null for bytes it
                // cannot parse.
                return CertGenerator(bCert);
            }
            catch (Exception)
            {
                return null;
            }
            finally
            {
                myCard.EndTransaction();
            }
        }

        public static X509Certificate2 LoadCert(SmartCard myCard, string aID, string fID, byte[] cert)
        {
            return LoadCert(myCard, aID, fID, "", cert);
        }

        public static X509Certificate2 LoadCert(SmartCard myCard, string aID, string fID)
        {
            return LoadCert(myCard, aID, fID, "", null);
        }

        /// <summary>
        /// aID and fID are hex strings converted to bytes. When cert is given, it is parsed
        /// directly and nothing is selected or read on the card, though a transaction is still
        /// opened and closed.
        /// </summary>
        public static X509Certificate2 LoadCert(SmartCard myCard, string aID, string fID, string rNR, byte[] cert = null)
        {
            if (myCard == null)
                return null;

            if (aID == "" || fID == "")
                return null;

            try
            {
                myCard.BeginTransaction();
                if (cert == null)
                {
                    if (!myCard.SelectApplicationbyAppID(SBConvert.HexStringToByte(aID)).Success)
                        return null;

                    if (!myCard.SelectFilebyID(SBConvert.HexStringToByte(fID)).Success)
                        return null;

                    CardResponse cr;
                    // A null or empty rNR reads the whole transparent file. Otherwise rNR is
                    // parsed as a decimal integer and that one record is read; text that is not a
                    // number throws and the method returns null.
                    if (rNR == null || (rNR != null && rNR.Length == 0))
                        cr = myCard.readBinaryFile();
                    else
                        cr = myCard.readRecord(Convert.ToInt32(rNR));

                    if (!cr.Success)
                        return null;

                    byte[] bCert;

                    if (cr.Response == null)
                        bCert = null;
                    else
                        bCert = cr.Response;

                    return CertGenerator(bCert);
                }

                return CertGenerator(cert);
            }
            catch (Exception)
            {
                return null;
            }
            finally
            {
                myCard.EndTransaction();
            }

        }

        /// <summary>
        /// Selects the same way LoadCert does, but only reports whether the bytes look like a DER
        /// certificate header, without parsing a certificate.
        /// </summary>
        public static bool CertThere(SmartCard myCard, string aID, string fID)
        {
            if (myCard == null)
                return false;

            if (aID == "" || fID == "")
                return false;

            try
            {
                myCard.BeginTransaction();

                if (!myCard.SelectApplicationbyAppID(SBConvert.HexStringToByte(aID)).Success)
                    return false;

                if (!myCard.SelectFilebyID(SBConvert.HexStringToByte(fID)).Success)
                    return false;

                // The whole file is read, so CertOK sees the certificate's header and all its bytes.
                CardResponse cr = myCard.readBinaryFile();
                if (!cr.Success)
                    return false;

                byte[] bCert;

                if (cr.Response == null)
                    bCert = null;
                else
                    bCert = cr.Response;

                return CertOK(bCert);
            }
            catch (Exception)
            {
                return false;
            }
            finally
            {
                myCard.EndTransaction();
            }

        }
        /// <summary>
        /// Expects a SEQUENCE whose length sits in bytes 2 and 3, and takes the total size as that
        /// length plus the 4 header bytes. Example: 30 82 04 A1 gives 0x04A1 + 4 = 1189. A buffer
        /// shorter than that, or shorter than 4 bytes, throws while being read and returns false.
        /// The trimmed copy is never used outside this method.
        /// </summary>
        public static bool CertOK(byte[] bCert)
        {
            if (bCert == null)
                return false;

            try
            {
                int LenByte_ = 0;
                if (bCert[0] == 0x30) //0x30: type of Sequence
                {
                    LenByte_ += ((bCert[2] << 8) + bCert[3]) + 4;
                    if (bCert.Length != LenByte_)
                    {
                        byte[] bCert1_ = new byte[LenByte_];
                        for (int i = 0; i < bCert1_.Length; i++) bCert1_[i] = bCert[i];
                        bCert = bCert1_;
                    }
                }
                else
                {
                    return false;
                }

                return true;
            }
            catch (Exception)
            {
                return false;
            }

        }

        /// <summary>
        /// Cuts the buffer to the length given in bytes 2 and 3 plus 4, so padding after the DER
        /// data is dropped. Example: a 2048-byte file that starts 30 82 04 A1 is cut to 1189 bytes.
        /// Any first byte other than 0x30 returns null.
        /// </summary>
        public static X509Certificate2 CertGenerator(byte[] bCert)
        {
            if (bCert == null)
                return null;

            try
            {
                int LenByte_ = 0;

                if (bCert[0] == 0x30) //0x30: type of Sequence
                {
                    LenByte_ += ((bCert[2] << 8) + bCert[3]) + 4;
                    if (bCert.Length != LenByte_)
                    {
                        byte[] bCert1_ = new byte[LenByte_];
                        for (int i = 0; i < bCert1_.Length; i++) bCert1_[i] = bCert[i];
                        bCert = bCert1_;
                    }

                    // When an OBJECT IDENTIFIER (tag 06, length 03) with these content bytes
                    // directly follows the outer header, the certificate is taken to be the
                    // element starting at offset 9. Its length is in bytes 11 and 12, which are
                    // bytes 2 and 3 of that element, plus its 4 header bytes.
                    if (bCert[4] == 0x06 && bCert[5] == 0x03 && bCert[6] == 0x55 && bCert[7] == 0x04 && bCert[8] == 0x24)
                    {
                        LenByte_ = ((bCert[11] << 8) + bCert[12]) + 4;
                        byte[] bCert1_ = new byte[LenByte_];
                        for (int i = 0; i < bCert1_.Length; i++) bCert1_[i] = bCert[9 + i];
                        bCert = bCert1_;
                    }

                }
                else
                {
                    return null;
                }

                // Any data the X509Certificate2 constructor rejects throws here, and the catch
                // turns that into null.
                return new X509Certificate2(bCert);
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Writes the certificate zero-padded to exactly iLenBytes, so the file keeps its size and
        /// the leftover bytes are zero. CertGenerator later trims that padding. A certificate
        /// larger than iLenBytes returns an error response without touching the card.
        /// </summary>
        public static CardResponse OverwriteCertificateToExistingFile(X509Certificate2 cert, SmartCard myCard, string aID, string fID, int iLenBytes)
        {
            try
            {
                Byte[] bCert = new byte[iLenBytes];
                if (cert.RawData.Length <= iLenBytes)
                {
                    cert.RawData.CopyTo(bCert, 0);
                }
                else
                {
                    return new CardResponse(0, 0, null, "File too smal!", "OverwriteCertificateToExistingFile");
                }
                myCard.BeginTransaction();

                // These overloads take the AID and FID as strings, not as converted byte arrays.
                CardResponse cr = myCard.SelectApplicationbyAppID(aID);
                if (!cr.Success)
                    return cr;

                cr = myCard.SelectFilebyID(fID);
                if (!cr.Success)
                    return cr;
                                
                return myCard.writeBinaryFile(bCert);
            }
            catch (Exception)
            {
                return new CardResponse(0, 0, null, "An Exception occured!", "writeCertificateToExistingFile");
            }
            finally
            {
                myCard.EndTransaction();
            }
        }
        /// <summary>
        /// Selects the file, then writes the raw DER. Cards with IsSignatureCard2 set get a plain
        /// binary write; all others use writeBinaryFileResize, which also receives the file ID as
        /// bytes.
        /// </summary>
        public static CardResponse WriteCertificateToExistingFile(X509Certificate2 cert, SmartCard myCard, string aID, string fID)
        {
            try
            {
                myCard.BeginTransaction();

                CardResponse cr = myCard.SelectApplicationbyAppID(aID);
                if (!cr.Success)
                    return cr;

                cr = myCard.SelectFilebyID(fID);
                if (!cr.Success)
                    return cr;

                if (myCard.IsSignatureCard2)
                {
                    return myCard.writeBinaryFile(cert.RawData);
                }
                else
                {
                    return myCard.writeBinaryFileResize(cert.RawData, SBConvert.HexStringToByte(fID));
                }
            }
            catch (Exception)
            {
                return new CardResponse(0, 0, null, "An Exception occured!", "writeCertificateToExistingFile");
            }
            finally
            {
                myCard.EndTransaction();
            }
        }

        /// <summary>
        /// Creates the file from fileFCP and then writes the certificate into it. It refuses to run
        /// if the file can already be selected, so an existing file is never overwritten here.
        /// </summary>
        public static CardResponse WriteCertificateToNewFile(X509Certificate2 cert, SmartCard myCard, string aID, string fID, FCP fileFCP)
        {
            try
            {
                if (cert == null || myCard == null || fileFCP == null)
                    return new CardResponse(0, 0, null, "Invalid parameters!", "writeCertificateToNewFile");

                myCard.BeginTransaction();

                CardResponse cr;
                
                cr = myCard.SelectApplicationbyAppID(aID);
                if (!cr.Success)
                    return cr;

                cr = myCard.SelectFilebyID(fID);
                // Here a successful select means failure: the file exists, so the method returns
                // an error response instead of calling createFile.
                if (cr.Success)
                    return new CardResponse(0xA4, 0, null, "File exists!", "writeCertificateToNewFile");

                cr = myCard.createFile(fileFCP);
                if (!cr.Success)
                    return cr;

                return myCard.writeBinaryFileResize(cert.RawData, SBConvert.HexStringToByte(fID));
            }
            catch (Exception)
            {
                return new CardResponse(0, 0, null, "An Exception occured!", "writeCertificateToNewFile");
            }
            finally
            {
                myCard.EndTransaction();
            }
        }

        /// <summary>
        /// Replaces the content of record rNR in file fID with the raw certificate.
        /// </summary>
        public static CardResponse WriteCertificateToExistingRecord(X509Certificate2 cert, SmartCard myCard, string aID, string fID, string rNR)
        {
            try
            {
                myCard.BeginTransaction();

                CardResponse cr = myCard.SelectApplicationbyAppID(aID);
                if (!cr.Success)
                    return cr;

                cr = myCard.SelectFilebyID(fID);
                if (!cr.Success)
                    return cr;

                return myCard.updateRecord(rNR, cert.RawData);
            }
            catch (Exception)
            {
                return new CardResponse(0, 0, null, "An Exception occured!", "writeCertificateToExistingRecord");
            }
            finally
            {
                myCard.EndTransaction();
            }
        }

        /// <summary>
        /// Adds the certificate as a new record at the end of file fID.
        /// </summary>
        public static CardResponse WriteCertificateToNewRecord(X509Certificate2 cert, SmartCard myCard, string aID, string fID)
        {
            try
            {
                myCard.BeginTransaction();

                CardResponse cr = myCard.SelectApplicationbyAppID(aID);
                if (!cr.Success)
                    return cr;

                cr = myCard.SelectFilebyID(fID);
                if (!cr.Success)
                    return cr;

                return myCard.appendRecord(cert.RawData);
            }
            catch (Exception)
            {
                return new CardResponse(0, 0, null, "An Exception occured!", "writeCertificateToNewRecord");
            }
            finally
            {
                myCard.EndTransaction();
            }
        }

        /// <summary>
        /// Each fallback response replaces the earlier one, so the caller gets the result of the
        /// last card operation that ran. If the application cannot be selected, that failed
        /// selection is returned.
        /// </summary>
        public static CardResponse DeleteCertificate(SmartCard myCard, string aID, string fID, string rNR, bool certDeletable)
        {
            CardResponse cr;
            try
            {
                if (rNR == null)
                    rNR = "";

                myCard.BeginTransaction();

                cr = myCard.SelectApplicationbyAppID(aID);
                if (cr.Success)
                {
                    if (rNR.Length > 0)
                    {
                        cr = myCard.SelectFilebyID(fID);
                        if (cr.Success)
                        {
                            // A record is cleared by writing one 0x00 byte, which EmptyOrInvalid
                            // reads as an empty slot; erasing the record is tried only when that
                            // update fails.
                            cr = myCard.updateRecordIntNr(rNR, new byte[1] { 0x00 });
                            if (!cr.Success)
                            {
                                cr = myCard.eraseRecord(rNR);
                            }
                        }
                    }
                    else
                    {
                        // A transparent file is deleted by ID; if deletion fails, the file is
                        // emptied instead.
                        cr = myCard.deleteFile(fID);
                        if (!cr.Success)
                        {
                            cr = myCard.emptyFile(fID);
                        }
                    }
                }
            }
            catch (Exception)
            {
                cr = new CardResponse(0, 0, null, "An Exception occured!", "deleteCertificate");
            }
            finally
            {
                myCard.EndTransaction();
            }
            return cr;
        }

        private static bool EmptyOrInvalid(string fileID, SmartCard myCard)
        {
            return EmptyOrInvalid(fileID, "", myCard);
        }

        /// <summary>
        /// Decides whether a slot is free. The caller must already have selected the application. A
        /// slot counts as empty when the read fails or when its first byte is 0x00 or 0xFF.
        /// </summary>
        private static bool EmptyOrInvalid(string fileID, string rNR, SmartCard myCard)
        {
            CardResponse cr = null;
            if (rNR == null)
                rNR = "";

            if (rNR.Length > 0)
            {
                // In record mode, a file that cannot be selected makes the slot count as occupied.
                if (!myCard.SelectFilebyID(fileID).Success)
                    return false;

                cr = myCard.readRecordIntNr(rNR);
            }
            else
            {
                // In binary mode, a file that cannot be selected counts as free, so a missing file
                // is a usable slot.
                if (!myCard.SelectFilebyID(fileID).Success)
                    return true;

                // Only the first 5 bytes are read, because only the first byte is checked.
                cr = myCard.readBinaryFile(5);
            }

            if (cr == null)
                return true;

            if (!cr.Success || (cr.Response[0] == 0x00) || (cr.Response[0] == 0xFF))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Returns the first key whose ECC size equals the bundle's size and whose public key file
        /// or record reads as empty. Returns null if none is found or if anything throws.
        /// </summary>
        public static KeyInfo GetFreeKeySlot(ECCBundle ec, KeyInfo[] myKeys, SmartCard myCard)
        {
            string appID = "";

            try
            {
                myCard.BeginTransaction();

                foreach (KeyInfo kI in myKeys)
                {
                    if (kI.KeysizeinBitsECC == ec.KeySizeInBits)
                    {
                        // appID remembers the last application selected, so consecutive keys with
                        // the same AID do not select it again. The result of the selection is not
                        // checked.
                        if (appID != kI.Aid)
                        {
                            myCard.SelectApplicationbyAppID(kI.Aid);
                            appID = kI.Aid;
                        }
                        if (EmptyOrInvalid(kI.PublicKeyFile, kI.PublicKeyRecord, myCard))
                            return kI;
                    }
                }
            }
            catch (Exception)
            {
            }
            finally
            {
                myCard.EndTransaction();
            }

            return null;
        }

        /// <summary>
        /// Same walk as the ECC overload, but with no key-size filter: the first key of any type
        /// with an empty public key slot wins.
        /// </summary>
        public static KeyInfo GetFreeKeySlot(KeyInfo[] myKeys, SmartCard myCard)
        {
            string appID = "";

            try
            {
                myCard.BeginTransaction();

                foreach (KeyInfo kI in myKeys)
                {
                    if (appID != kI.Aid)
                    {
                        myCard.SelectApplicationbyAppID(kI.Aid);
                        appID = kI.Aid;
                    }
                    if (EmptyOrInvalid(kI.PublicKeyFile, kI.PublicKeyRecord, myCard))
                        return kI;
                }
            }
            catch (Exception)
            {
            }
            finally
            {
                myCard.EndTransaction();
            }
            return null;
        }

        /// <summary>
        /// Finds a key that has a public key but no certificate yet. The certificate slot must read
        /// as empty, and the public key bytes stored on the card must occur inside the bundle's
        /// public key.
        /// </summary>
        public static KeyInfo GetFreeCertSlot(ECCBundle ec, KeyInfo[] myKeys, SmartCard myCard)
        {
            string appID = "";
            try
            {
                myCard.BeginTransaction();

                foreach (KeyInfo kI in myKeys)
                {
                    if (appID != kI.Aid)
                    {
                        myCard.SelectApplicationbyAppID(kI.Aid);
                        appID = kI.Aid;
                    }
                    if (EmptyOrInvalid(kI.CertificateFile, kI.CertificateRecord, myCard))
                    {
                        // GetPublicKeyData is called with false for its last argument; a null
                        // result skips this key and the search moves on.
                        byte[] pkData = KeyManager.GetPublicKeyData(myCard, kI, false);

                        if (pkData != null)
                        {
                            if (CertHelper.ContainsByteArray(ec.bPublicKey, pkData))
                            {
                                return kI;
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
            finally
            {
                myCard.EndTransaction();
            }
            return null;
        }
        /// <summary>
        /// Same search as the ECC overload, but it matches the card key against the certificate's
        /// encoded public key bytes.
        /// </summary>
        public static KeyInfo GetFreeCertSlot(X509Certificate2 cert, KeyInfo[] myKeys, SmartCard myCard)
        {
            string appID = "";
            try
            {
                myCard.BeginTransaction();

                foreach (KeyInfo kI in myKeys)
                {
                    if (appID != kI.Aid)
                    {
                        myCard.SelectApplicationbyAppID(kI.Aid);
                        appID = kI.Aid;
                    }
                    if (EmptyOrInvalid(kI.CertificateFile, kI.CertificateRecord, myCard))
                    {
                        byte[] pkData = KeyManager.GetPublicKeyData(myCard, kI, false);

                        if (pkData != null)
                        {
                            if (CertHelper.ContainsByteArray(cert.PublicKey.EncodedKeyValue.RawData, pkData))
                            {
                                return kI;
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
            finally
            {
                myCard.EndTransaction();
            }
            return null;
        }
        /// <summary>
        /// Runs ImportCertEnveloped inside a transaction. No finally block is needed, because
        /// ImportCertEnveloped catches its own exceptions and always returns, so EndTransaction is
        /// reached.
        /// </summary>
        public static bool ImportCert(X509Certificate2 newCert, SmartCard myCard, string aID, string fID, string fIDPublic, string rNR, bool deletable, KeyInfo kInfo = null)
        {
            myCard.BeginTransaction();

            bool bRes = ImportCertEnveloped(newCert, myCard, aID, fID, fIDPublic, rNR, deletable, kInfo);

            myCard.EndTransaction();

            return bRes;
        }

        /// <summary>
        /// ImportCertOnly has no catch, so the try/finally here ends the transaction even when it
        /// throws.
        /// </summary>
        public static bool ImportCertOnlyInTransaction(X509Certificate2 newCert, SmartCard myCard, string aID, string fID, string rNR, bool deletable)
        {
            myCard.BeginTransaction();
            try
            {
                return ImportCertOnly(newCert, myCard, aID, fID, rNR, deletable);
            }
            finally
            {
                myCard.EndTransaction();
            }
        }

        /// <summary>
        /// Expects the caller to hold a transaction. It selects the application and the public key
        /// file, reads the key stored on the card and the certificate's key, then writes the
        /// certificate into fID. It returns false on any failed step or exception.
        /// </summary>
        public static bool ImportCertEnveloped(X509Certificate2 newCert, SmartCard myCard, string aID, string fID, string fIDPublic, string rNR, bool deletable, KeyInfo kInfo = null)
        {
            try
            {
                if (rNR == null)
                    rNR = "";

                if (newCert == null)
                    return false;

                if (!myCard.SelectApplicationbyAppID(aID).Success)
                    return false;

                // This select only confirms the public key file exists; the key itself is read
                // below by the KeyManager calls.
                CardResponse cr = myCard.SelectFilebyID(fIDPublic, eFileInfo.FCP);
                if (!cr.Success)
                    return false;

                string sPKAlgoCert = "";
                if (newCert != null)
                {
                    if (newCert.PublicKey != null)
                    {
                        if (newCert.PublicKey.Oid != null)
                        {
                            if (newCert.PublicKey.Oid.FriendlyName != null)
                            {
                                // The upper-cased friendly name of the key algorithm decides how
                                // the card's key TLV is unpacked below.
                                sPKAlgoCert = newCert.PublicKey.Oid.FriendlyName.ToUpper();
                            }
                        }
                    }
                }

                byte[] bPublicKey;

                if (kInfo != null)
                {
                    // With a KeyInfo, the key is read as that slot describes it; otherwise it is
                    // read from fIDPublic using the algorithm name, the AID and the record number.
                    bPublicKey = KeyManager.GetPublicKeyData(myCard, kInfo, false);
                }
                else
                {
                    bPublicKey = KeyManager.ReadPublicKeyData(myCard, fIDPublic, sPKAlgoCert, aID, rNR, true, 0);
                }

                bool bKeyComparePossible;
                byte[] bTestPublic;

                // An empty algorithm name goes down the ECC path too. If no 0x86 element is found,
                // bPublicKey keeps the whole TLV.
                if (sPKAlgoCert == KeyInfo.ECC || sPKAlgoCert == "")
                {
                    if (bPublicKey != null)
                    {
                        //TLV-Object is struct TAG + lenbyte(s) determining length of data Block + data
                        //we want early bytes for public key
                        TLVObject pkTLVO = new TLVObject(bPublicKey);
                        if (pkTLVO != null)
                        {
                            //0x86 is inside TAG 7F49 for Public key
                            pkTLVO = pkTLVO.getSubObject(0x86);

                            if (pkTLVO != null)
                            {
                                bPublicKey = pkTLVO.Value;
                            }
                        }
                    }
                }
                else
                {
                    //TLV-Object is struct TAG + lenbyte(s) determining length of data Block + data
                    //we want early bytes for public key modulus
                    TLVObject pkTLVO = new TLVObject(bPublicKey);
                    // The 0x81 element is looked up twice; if it is missing, bPublicKey stays the
                    // whole TLV.
                    if (pkTLVO.getSubObject(0x81) != null)
                    {
                        bPublicKey = pkTLVO.getSubObject(0x81).Value;
                    }
                }

                bKeyComparePossible = true;
                bTestPublic = null;

                if (newCert != null)
                {
                    if (newCert.PublicKey != null)
                    {
                        if (newCert.PublicKey.EncodedKeyValue != null)
                        {
                            if (newCert.PublicKey.EncodedKeyValue.RawData != null)
                            {
                                bTestPublic = newCert.PublicKey.EncodedKeyValue.RawData;
                            }
                        }
                    }
                }

                // Both keys only need to exist here; ImportCertCheckKey is the method that tests
                // whether the card key occurs inside the certificate key.
                if (bPublicKey == null || bTestPublic == null)
                {
                    return false;
                }

                if (bKeyComparePossible)
                {
                    bool bImported = false;

                    // A failed select is not returned here; only a null response or an FCP that
                    // cannot be parsed stops the import.
                    cr = myCard.SelectFilebyID(fID, eFileInfo.FCP);
                    if (cr == null)
                        return false;

                    FCP fcp = myCard.getFCPFromData(cr.Response);
                    if (fcp == null)
                    {
                        return false;
                    }

                    // The existing file's size limits a fixed-size overwrite in the non-deletable
                    // branch.
                    int size = fcp.FileSize;

                    // Three cases follow. A deletable binary slot is deleted and recreated at
                    // exactly the certificate's size. A non-deletable binary slot is overwritten
                    // with padding up to its current size. A record slot has its record updated.
                    if (deletable && rNR == "")
                    {
                        FCP fileFCP;

                        // The FCP for the new file depends on the card's major version, 3 or 2,
                        // and each version uses its own certificate ACL; any other version stops
                        // the import.
                        if (myCard.getMajorVersion() == 3)
                        {
                            fileFCP = myCard.createBinaryFCP((short)newCert.RawData.Length, (ushort)SBConvert.HexStringToInt(fID), 0x00, LifeCycleStatus.OperationalState_activated_or_deactivated, InternalFileType.Transparent, false, false, ACL.Certificate_TCOS3);
                        }
                        else if (myCard.getMajorVersion() == 2)
                        {
                            fileFCP = myCard.createBinaryFCP((short)newCert.RawData.Length, (ushort)SBConvert.HexStringToInt(fID), 0x00, LifeCycleStatus.OperationalState_activated_or_deactivated, InternalFileType.Transparent, false, false, ACL.Certificate_TCOS2);
                        }
                        else
                        {
                            return false;
                        }

                        // The old file is deleted only if the select above found it.
                        // WriteCertificateToNewFile reports "File exists!" if the file can still
                        // be selected.
                        if (cr.Success)
                            myCard.deleteFile();

                        bImported = (CertificateManager.WriteCertificateToNewFile(newCert, myCard, aID, fID, fileFCP).Success);
                    }
                    else if (rNR.Length <= 0)
                    {
                        if (size < newCert.RawData.Length)
                            return false; //certificate size too large

                        // Example: a 2048-byte file and a 1500-byte certificate give 1500
                        // certificate bytes followed by 548 zero bytes. CertGenerator later trims
                        // these by the DER length.
                        byte[] bCert = new byte[size];
                        Array.Copy(newCert.RawData, bCert, newCert.RawData.Length);
                        bImported = myCard.writeBinaryFile(bCert).Success;
                    }
                    else
                    {
                        // A record is replaced with the exact certificate bytes, with no padding.
                        bImported = myCard.updateRecordIntNr(rNR, newCert.RawData).Success;
                    }
                    return bImported;
                }
                else
                {
                    return false;
                }
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Reads and unpacks the card key the same way ImportCertEnveloped does, then reports
        /// whether it occurs within the certificate's encoded key. For RSA, the encoded key is the
        /// DER RSAPublicKey, which contains the modulus taken from tag 0x81. Nothing is written,
        /// and no transaction is opened here.
        /// </summary>
        public static bool ImportCertCheckKey(X509Certificate2 newCert, SmartCard myCard, string aID, string fIDPublic, string rNR, KeyInfo kInfo = null)
        {
            string sPKAlgoCert = "";
            if (newCert != null)
            {
                if (newCert.PublicKey != null)
                {
                    if (newCert.PublicKey.Oid != null)
                    {
                        if (newCert.PublicKey.Oid.FriendlyName != null)
                        {
                            sPKAlgoCert = newCert.PublicKey.Oid.FriendlyName.ToUpper();
                        }
                    }
                }
            }

            byte[] bPublicKey;

            if (kInfo != null)
            {
                bPublicKey = KeyManager.GetPublicKeyData(myCard, kInfo, false);
            }
            else
            {
                bPublicKey = KeyManager.ReadPublicKeyData(myCard, fIDPublic, sPKAlgoCert, aID, rNR, true, 0);
            }

            byte[] bTestPublic;

            if (sPKAlgoCert == KeyInfo.ECC || sPKAlgoCert == "")
            {
                if (bPublicKey != null)
                {
                    //TLV-Object is struct TAG + lenbyte(s) determining length of data Block + data
                    //we want early bytes for public key
                    TLVObject pkTLVO = new TLVObject(bPublicKey);
                    if (pkTLVO != null)
                    {
                        //0x86 is inside TAG 7F49 for Public key
                        pkTLVO = pkTLVO.getSubObject(0x86);

                        if (pkTLVO != null)
                        {
                            bPublicKey = pkTLVO.Value;
                        }
                    }
                }
            }
            else
            {
                //TLV-Object is struct TAG + lenbyte(s) determining length of data Block + data
                //we want early bytes for public key modulus
                TLVObject pkTLVO = new TLVObject(bPublicKey);
                // With a null bPublicKey, this TLVObject constructor call may throw, and this
                // method has no catch.
                if (pkTLVO.getSubObject(0x81) != null)
                {
                    bPublicKey = pkTLVO.getSubObject(0x81).Value;
                }
            }

            bTestPublic = null;

            if (newCert != null)
            {
                if (newCert.PublicKey != null)
                {
                    if (newCert.PublicKey.EncodedKeyValue != null)
                    {
                        if (newCert.PublicKey.EncodedKeyValue.RawData != null)
                        {
                            bTestPublic = newCert.PublicKey.EncodedKeyValue.RawData;
                        }
                    }
                }
            }

            if (bPublicKey == null || bTestPublic == null)
            {
                return false;
            }

            // The card key only has to appear somewhere inside the certificate key, not equal it.
            return CertHelper.ContainsByteArray(bTestPublic, bPublicKey);
        }
      
        /// <summary>
        /// True when bPublic occurs as a contiguous run inside bCertPublic.
        /// </summary>
        public static bool OverwriteCertCheckKey(byte[] bCertPublic, byte[] bPublic)
        {
            return CertHelper.ContainsByteArray(bCertPublic, bPublic);
        }

        /// <summary>
        /// Writes the certificate using the same three cases as ImportCertEnveloped, but never
        /// reads or checks the key stored on the card; the certificate only needs an encoded public
        /// key. It has no catch, so exceptions reach the caller.
        /// </summary>
        public static bool ImportCertOnly(X509Certificate2 newCert, SmartCard myCard, string aID, string fID, string rNR, bool deletable)
        {
            if (rNR == null)
                rNR = "";

            if (newCert == null)
                return false;

            if (!myCard.SelectApplicationbyAppID(aID).Success)
                return false;

            bool bKeyComparePossible = true;

            byte[] bTestPublic = null;

            if (newCert != null)
            {
                if (newCert.PublicKey != null)
                {
                    if (newCert.PublicKey.EncodedKeyValue != null)
                    {
                        if (newCert.PublicKey.EncodedKeyValue.RawData != null)
                        {
                            bTestPublic = newCert.PublicKey.EncodedKeyValue.RawData;
                        }
                    }
                }
            }

            if (bTestPublic == null)
            {
                return false;
            }

            if (bKeyComparePossible)
            {
                bool bImported = false;

                // As in ImportCertEnveloped, a failed select does not stop the import; only a null
                // response or an FCP that cannot be parsed does.
                CardResponse cr = myCard.SelectFilebyID(fID, eFileInfo.FCP);
                if (cr == null)
                    return false;

                FCP fcp = myCard.getFCPFromData(cr.Response);
                if (fcp == null)
                {
                    return false;
                }

                int size = fcp.FileSize;

                // As in ImportCertEnveloped, a record number writes its record, so only a deletable
                // slot without one has its file recreated.
                if (deletable && rNR == "")
                {
                    FCP fileFCP;

                    if (myCard.getMajorVersion() == 3)
                    {
                        fileFCP = myCard.createBinaryFCP((short)newCert.RawData.Length, (ushort)SBConvert.HexStringToInt(fID), 0x00, LifeCycleStatus.OperationalState_activated_or_deactivated, InternalFileType.Transparent, false, false, ACL.Certificate_TCOS3);
                    }
                    else if (myCard.getMajorVersion() == 2)
                    {
                        fileFCP = myCard.createBinaryFCP((short)newCert.RawData.Length, (ushort)SBConvert.HexStringToInt(fID), 0x00, LifeCycleStatus.OperationalState_activated_or_deactivated, InternalFileType.Transparent, false, false, ACL.Certificate_TCOS2);
                    }
                    else
                    {
                        return false;
                    }

                    if (cr.Success)
                        myCard.deleteFile();

                    bImported = (CertificateManager.WriteCertificateToNewFile(newCert, myCard, aID, fID, fileFCP).Success);
                }
                else if (rNR.Length <= 0)
                {
                    if (size < newCert.RawData.Length)
                        return false; //certificate size too large

                    byte[] bCert = new byte[size];
                    Array.Copy(newCert.RawData, bCert, newCert.RawData.Length);
                    bImported = myCard.writeBinaryFile(bCert).Success;
                }
                else
                {
                    bImported = myCard.updateRecordIntNr(rNR, newCert.RawData).Success;
                }
                return bImported;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Deletes the certificate by the slot's own AID, file, record and deletable flag.
        /// </summary>
        public static bool DeleteCert(SmartCard myCard, KeyInfo k)
        {
            return DeleteCert(myCard, k.Aid, k.CertificateFile, k.CertificateRecord, k.CertDeletable);
        }

        /// <summary>
        /// Turns DeleteCertificate's response into a bool: true only when its final card operation
        /// succeeded.
        /// </summary>
        public static bool DeleteCert(SmartCard myCard, string aID, string fID, string rNR, bool certDeletable)
        {
            if (DeleteCertificate(myCard, aID, fID, rNR, certDeletable).Success)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Looks in the current user's personal ("My") store.
        /// </summary>
        public static bool CertInPrivateStore(X509Certificate2 cert)
        {
            return CertInStore(cert, StoreLocation.CurrentUser, StoreName.My);
        }

        /// <summary>
        /// Looks in the local machine's personal ("My") store.
        /// </summary>
        public static bool CertInMachineStore(X509Certificate2 cert)
        {
            return CertInStore(cert, StoreLocation.LocalMachine, StoreName.My);
        }

        /// <summary>
        /// Opens the store read-only and compares each certificate's raw DER bytes with cert's. A
        /// match must be byte-for-byte; the same subject or thumbprint alone does not count.
        /// </summary>
        private static bool CertInStore(X509Certificate2 cert, StoreLocation location, StoreName name)
        {
            if (cert == null)
            {
                return false;
            }

            X509Store X509Store = new X509Store(name, location);
            if (X509Store == null)
            {
                return false;
            }

            X509Store.Open(OpenFlags.ReadOnly);

            foreach (X509Certificate2 cert2 in X509Store.Certificates)
            {
                if (CertHelper.EqualByteArray(cert2.RawData, cert.RawData))
                {
                    // The store is closed on both the found path and the not-found path before the
                    // method returns.
                    X509Store.Close();
                    return true;
                }
            }

            X509Store.Close();
            return false;
        }

    }

    /// <summary>
    /// Display values for a certificate: common names from the subject and issuer, and validity
    /// dates as short date strings in the current culture.
    /// </summary>
    public class CertInfo
    {
        public string Subject { get; set; }
        public string IssuedBy { get; set; }
        public string ValidFrom { get; set; }
        public string ValidTo { get; set; }

        public CertInfo(X509Certificate2 cert)
        {
            // GetCNFromSubject falls back to the full distinguished name when there is no CN.
            Subject = CertificateManager.GetCNFromSubject(cert.Subject);
            IssuedBy = CertificateManager.GetCNFromSubject(cert.Issuer);

            ValidFrom = cert.NotBefore.ToShortDateString();
            ValidTo = cert.NotAfter.ToShortDateString();
        }
    }

    /// <summary>
    /// Adds certificates to the OS certificate store, either the current user's or the local
    /// machine's personal store.
    /// </summary>
    public class CertStore
    {
        public static bool AddCertToPrivateStore(X509Certificate2 cert, string GUID, int keySpec)
        {
            return AddCertToStore(cert, GUID, keySpec, StoreLocation.CurrentUser, StoreName.My);
        }

        public static bool AddCertToMachineStore(X509Certificate2 cert, string GUID, int keySpec)
        {
            return AddCertToStore(cert, GUID, keySpec, StoreLocation.LocalMachine, StoreName.My);
        }

        /// <summary>
        /// Opens the store read-write, adds the certificate and closes it. It returns false only
        /// for a null certificate, and exceptions from Open or Add reach the caller.
        /// </summary>
        public static bool AddCertToStore(X509Certificate2 myX509Cert, string GUID, int KeySpec, StoreLocation location, StoreName name)
        {
            if (myX509Cert == null)
            {
                return false;
            }

            X509Store X509Store = new X509Store(name, location);
            if (X509Store == null)
            {
                return false;
            }

            X509Store.Open(OpenFlags.ReadWrite);

            X509Store.Add(myX509Cert);

            X509Store.Close();

            return true;
        }
    }

    /// <summary>
    /// Plain settable properties with no logic of their own.
    /// </summary>
    public class Container
    {
        public int Index { get; set; }
        public string Name { get; set; }

        public string SecretId { get; set; }
        public string Application { get; set; }

        public byte KeyId { get; set; }
        public byte AlgoId { get; set; }

        public int Size { get; set; }
        public byte KeyType { get; set; }
        public string CertFile { get; set; }

        public byte Flags { get; set; }

    }
}
