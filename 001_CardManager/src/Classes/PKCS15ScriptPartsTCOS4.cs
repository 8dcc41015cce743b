/*
 * Rewrites the PKCS#15 structures of one card type using content built with ASN.1 and TLV
 * encoders, partly from two XML configuration files. ApplikationAktualisieren builds the bytes for
 * TokenInfo, the PIN list, the key list and the certificate list, in that order, and hands each to
 * UpdateFile. UpdateFile selects MF and DF15 inside a card transaction, empties the target file
 * and writes the new bytes. Key and certificate entries come from XML rows resolved against the
 * assembly location and are numbered from 0 in row order. Nothing is kept between calls, and each
 * file is written in its own transaction.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using libASN1;
using libPCSC;
using libSmartCard;
using System.Data;
using System.IO;
using System.Reflection;


namespace CardManager.Classes
{
    /// <summary>
    /// Has no fields; every member is static and receives the card or values it needs as arguments.
    /// </summary>
    public class PKCS15ScriptPartsTCOS4
    {
         /// <summary>
         /// Stops at the first file that cannot be written and returns false. Files already written
         /// stay updated, because each UpdateFile call runs its own transaction.
         /// CreateCertificateInfo reads its XML outside any try, so a missing or unreadable
         /// certificate file throws out of this method instead of returning false.
         /// </summary>
         public static bool ApplikationAktualisieren(SmartCard myCard)
        {
            byte[] bFileData = CreateTokenInfo(myCard.getCardNumber());
            if (!UpdateFile(myCard, "5032", bFileData)) return false;
            bFileData = CreatePinInfo();
            if (!UpdateFile(myCard, "4404", bFileData)) return false;
            // CreateKeyInfo returns null when anything in its body throws; UpdateFile then leaves
            // the file as it is.
            bFileData = CreateKeyInfo(myCard);
            if (!UpdateFile(myCard, "4401", bFileData)) return false;
            bFileData = CreateCertificateInfo(myCard);
            if (!UpdateFile(myCard, "4402", bFileData)) return false;
            return true;
        }
        /// <summary>
        /// Returns true only when the card reports 'TCOS 4 IDLM' and the MF select, the DF15
        /// select, emptying, selecting and writing the file all succeed. The same file ID string is
        /// used both to empty the file and to select it.
        /// </summary>
        private static bool UpdateFile(SmartCard myCard, string fileID, byte[] bFileData)
        {
            // Content that could not be built is not written, so the file is not emptied.
            if (bFileData == null) return false;
            // Any other card type never touches the card and returns false at the end.
            if (myCard.getCardType() == "TCOS 4 IDLM")
            {
                try
                {
                    myCard.BeginTransaction();
                    if (myCard.SelectMF().Success)
                    {
                        // A failed DF15 select has no else branch, so control leaves the try and
                        // reaches the final return false.
                        if (myCard.SelectApplicationbyFileID(new byte[] {
                            0xdf,
                            0x15}).Success)
                        {
                            // The file is emptied before the new bytes are written, so if the
                            // write then fails, false is returned with the file already emptied.
                            if (myCard.emptyFile(fileID).Success)
                            {
                                if (myCard.SelectFilebyID(fileID).Success)
                                {

                                    if (myCard.writeBinaryFile(bFileData).Success)
                                    {
                                        // The activation result is not checked; success depends
                                        // only on the write.
                                        myCard.activateFile();
                                        return true;
                                    }
                                    else
                                    {
                                        return false;
                                    }
                                }
                                else
                                {
                                    return false;
                                }
                            }
                            else
                            {
                                return false;
                            }
                        }
                    }
                    else return false;
                }
                catch (System.Exception)
                {

                }
                finally
                {
                    // EndTransaction is called on every exit from the try, including the early
                    // returns and the exceptions swallowed by the empty catch.
                    myCard.EndTransaction();
                }
            }
            // Reached for a non-matching card type, a failed DF15 select, or any exception.
            return false;

        }
        /// <summary>
        /// Encodes five elements in this order: the library's v1 integer, the serial number as an
        /// octet string from its hex form, a fixed UTF-8 manufacturer text, a label under context
        /// tag 0x80, and one flag bit string. The order follows PKCS#15 TokenInfo, so reordering
        /// the Add calls changes the structure readers parse.
        /// </summary>
        public static byte[] CreateTokenInfo(string CardSerialNumber)
        {
            asn1Sequence seq = new asn1Sequence();
            asn1Integer ver = asn1Integer.v1();
            seq.Add(ver);
            asn1Octetstring SN = new asn1Octetstring(HelperClass.HexStringToByte(CardSerialNumber));
            seq.Add(SN);
            asn1UTF8string man = new asn1UTF8string(System.Text.Encoding.UTF8.GetBytes("EXAMPLE CARD VENDOR"));
            seq.Add(man);
            asn1Unspecific lab = new asn1Unspecific(0x80);
            // The same serial feeds the octet string and the label: serial '0123' gives the label
            // 'TCOS4 IDLM Card 0123'.
            lab.setData(System.Text.Encoding.UTF8.GetBytes("TCOS4 IDLM Card " + CardSerialNumber));
            seq.Add(lab);
            BitString bs = new BitString(8);
            bs.Set(0);
            asn1BitString flags = new asn1BitString(bs.GetBytes(), 4);
            seq.Add(flags);
            return seq.asArray;
        }
        /// <summary>
        /// Builds one outer sequence holding an entry per 'Cert' row. Each entry nests a sequence
        /// of the row's name and a flag bit string made from an empty BitString, then a sequence
        /// with the position-based id, then a doubly nested path element.
        /// </summary>
        public static byte[] CreateCertificateInfo(SmartCard myCard)
        {
            DataSet ds = new DataSet();
            string filePath = Util.GetResourcesPath() + "/config/libPKCS15TCOS4IDLMCerts.xml";
            // Path.Combine returns the second path unchanged when it is rooted; otherwise that
            // path is appended to the assembly file's location, and GetFullPath normalises the
            // result.
            filePath = System.IO.Path.GetFullPath(System.IO.Path.Combine(System.Reflection.Assembly.GetExecutingAssembly().Location, filePath));
            // ReadXml sits outside the try, so a missing or malformed file throws to the caller
            // instead of yielding an empty list.
            ds.ReadXml(filePath);
            int i = 0;

            asn1Sequence asn1CertInfos = new asn1Sequence();

            // An exception in any row ends the loop, but the sequence with the rows already added
            // is still returned, so a partial list can be written to the card. The failing row is
            // left out because it is only added at the end of its iteration. A missing 'Cert'
            // table gives an empty sequence.
            try
            {
                foreach (DataRow dr in ds.Tables["Cert"].Rows)
                {
                    asn1Sequence asn1CertInfos2 = new asn1Sequence();


                    PKCS15KeyInfo ki;

                    // A 'certificate' value containing '-' selects the two-argument PKCS15KeyInfo
                    // constructor; the same split is repeated below to fill the fields.
                    if (((string)dr["certificate"]).Split("-".ToCharArray()).Length > 1)
                    {
                        ki = new PKCS15KeyInfo(true, myCard);
                    }
                    else
                    {
                        ki = new PKCS15KeyInfo(myCard);
                    }
                    ki.Application = "PKCS15";

                    // Ids are row positions counted from 0 ('0', '1', ...) regardless of the XML
                    // content, the same numbering CreateKeyInfo uses, so reordering rows changes
                    // every later id.
                    ki.Id = (i++).ToString();
                    ki.Name = (string)dr["name"];
                    ki.TCOSId = (string)dr["id"];
                    // Example: 'C000-03' gives CertificateFile 'C000' and CertificateRecord '03'.
                    // A value without '-' leaves the record empty, and any part after a second '-'
                    // is ignored.
                    string[] certificateStuff = ((string)dr["certificate"]).Split("-".ToCharArray());
                    ki.CertificateFile = certificateStuff[0];
                    if (certificateStuff.Length > 1)
                    {
                        ki.CertificateRecord = certificateStuff[1];
                    }
                    else
                    {
                        ki.CertificateRecord = "";
                    }
                    // apppath is hex that becomes bytes here and is turned back into hex when the
                    // path element is built.
                    ki.ApplicationPathBytes = HelperClass.HexStringToByte((string)dr["apppath"]);


                    asn1Sequence asn1typeCertAttr = new asn1Sequence();

                    asn1UTF8string asn1cn = new asn1UTF8string(ki.Name);
                    asn1BitString asn1flags = new asn1BitString(new BitString("").GetBytes());

                    asn1typeCertAttr.Add(asn1cn);
                    asn1typeCertAttr.Add(asn1flags);

                    asn1CertInfos2.Add(asn1typeCertAttr);




                    asn1Sequence asn1Cert = new asn1Sequence();
                    asn1Octetstring asn1id = new asn1Octetstring(ki.Id);
                    asn1Cert.Add(asn1id);

                    asn1CertInfos2.Add(asn1Cert);
                    asn1Sequence asn1typeCertPath3 = new asn1Sequence();

                    asn1Sequence asn1typeCertPath2 = new asn1Sequence();
                    // The path octet string is '3F00' + the application path hex + the file id;
                    // for example, apppath bytes DF01 and file C000 give 3F00DF01C000. When a
                    // record is set, a 0x02 element with the record bytes follows the path inside
                    // the same 0x30 element.
                    if (ki.CertificateRecord != "")
                    {
                        byte[] tlvRecord = TLVObject.generateTLVObject(0x02, SBConvert.HexStringToByte(ki.CertificateRecord));
                        asn1Unspecific asn1CertPath = new asn1Unspecific(0x30,
                            SBConvert.Combine(
                            TLVObject.generateTLVObject(0x04, SBConvert.HexStringToByte("3F00" + SBConvert.HexValuesToHexString(ki.ApplicationPathBytes) + ki.CertificateFile)),
                                tlvRecord));
                        asn1typeCertPath2.Add(asn1CertPath);
                    }
                    else
                    {
                        asn1Unspecific asn1CertPath = new asn1Unspecific(0x30,
                            TLVObject.generateTLVObject(0x04, SBConvert.HexStringToByte("3F00" + SBConvert.HexValuesToHexString(ki.ApplicationPathBytes) + ki.CertificateFile)));
                        asn1typeCertPath2.Add(asn1CertPath);
                    }

                    asn1typeCertPath3.Add(asn1typeCertPath2);
                    asn1CertInfos2.Add(asn1typeCertPath3);

                    asn1CertInfos.Add(asn1CertInfos2);
                }
            }
            catch (Exception) { }


            // Zero rows yield an empty outer sequence, not null, so UpdateFile still proceeds with
            // it.
            return asn1CertInfos.asArray;
        }
        /// <summary>
        /// Works in two passes. It first turns each 'Key' row of libPKCS15TCOS4IDLM.xml into a
        /// PKCS15KeyInfo, then encodes each one by hand as TLV bytes. The entries are concatenated
        /// with no enclosing element, unlike CreateCertificateInfo, which wraps its entries in one
        /// sequence. The XML read is inside the try here.
        /// </summary>
        public static byte[] CreateKeyInfo(SmartCard myCard)
        {
            List<PKCS15KeyInfo> list = new List<PKCS15KeyInfo>() { };
            try
            {
                list.Clear();
                DataSet ds = new DataSet();
                string filePath = Util.GetResourcesPath() + "/config/libPKCS15TCOS4IDLM.xml";
                filePath = System.IO.Path.GetFullPath(System.IO.Path.Combine(System.Reflection.Assembly.GetExecutingAssembly().Location, filePath));
                ds.ReadXml(filePath);
                int i = 0;
                foreach (DataRow dr in ds.Tables["Key"].Rows)
                {
                    //read Privatekeyinformation
                    string[] privateKeyStuff = ((string)dr["private"]).Split("-".ToCharArray());
                    PKCS15KeyInfo ki;

                    // A 'private' value of the form 'file-offset' selects the two-argument
                    // constructor, mirroring the certificate rows.
                    if (privateKeyStuff.Length > 1)
                    {
                        ki = new PKCS15KeyInfo(true, myCard);
                    }
                    else
                    {
                        ki = new PKCS15KeyInfo(myCard);
                    }
                    ki.Application = "PKCS15";

                    ki.Id = (i++).ToString();
                    ki.Name = (string)dr["name"];
                    ki.TCOSId = (string)dr["tcosid"];
                    string[] publicKeyStuff = ((string)dr["public"]).Split("-".ToCharArray());
                    ki.PublicKeyFile = publicKeyStuff[0];
                    // Sizes below 1024 are taken as ECC and all others as RSA: 256 sets
                    // KeysizeinBitsECC, while 2048 sets KeysizeinBitsRSA. A non-numeric value
                    // throws, which abandons every row.
                    int x = int.Parse((string)dr["keysize"]);
                    if (x < 1024)
                    {
                        ki.KeysizeinBitsECC = x;
                    }
                    else
                    {
                        ki.KeysizeinBitsRSA = x;
                    }
                    if (publicKeyStuff.Length > 1)
                    {
                        ki.PublicKeyRecord = publicKeyStuff[1];
                    }
                    else
                    {
                        ki.PublicKeyRecord = "";
                    }
                    ki.PrivateKeyFile = privateKeyStuff[0];
                    if (privateKeyStuff.Length > 1)
                    {
                        ki.PrivateKeyRecordOffset = privateKeyStuff[1];
                    }
                    else
                    {
                        ki.PrivateKeyRecordOffset = "";
                    }
                    ki.PintoUse = (string)dr["pinid"];
                    ki.ApplicationPathBytes = HelperClass.HexStringToByte((string)dr["apppath"]);
                    list.Add(ki);
                }
                //end of lines from file

                List<byte[]> addbytes = new List<byte[]>() { };
                // Each key becomes 0x30 { 0x30 {name 0x0C, objFlags 0x03, pin id 0x04}, 0x30 {id
                // 0x04, objusage 0x03, tcosid 0x02}, 0xA0 {0x30 {0xA0 {0x30 {objversion1 0x02,
                // hash 0x04}}}}, 0xA1 {0x30 {path 0x30, key size 0x02}} }, assembled from the
                // inside out in the statements below.
                foreach (PKCS15KeyInfo keyinfo in list.ToArray())
                {
                    byte[] obj = TLVObject.generateTLVObject(0x0C, SBConvert.StringToHexValues(keyinfo.Name));

                    byte[] objFlags = TLVObject.generateTLVObject(0x03, SBConvert.HexStringToByte("0080"));

                    byte[] objuserpin = TLVObject.generateTLVObject(0x04, SBConvert.HexStringToByte(keyinfo.PintoUse));

                    byte[] objid = TLVObject.generateTLVObject(0x04, SBConvert.HexStringToByte(keyinfo.Id));

                    byte[] objusage = TLVObject.generateTLVObject(0x03, SBConvert.HexStringToByte("0070"));

                    byte[] objtcosid = TLVObject.generateTLVObject(0x02, SBConvert.HexStringToByte(keyinfo.TCOSId));

                    byte[] objversion1 = TLVObject.generateTLVObject(0x02, 4);
                    // A key without SubjectKeyHash gets an empty octet string in place of the hash
                    // instead of failing.
                    byte[] subjectkeyhash = keyinfo.SubjectKeyHash == null ? new byte[] { } : keyinfo.SubjectKeyHash;
                    byte[] objhash = TLVObject.generateTLVObject(0x04, subjectkeyhash);


                    byte[] objApplinformation;
                    // Uses the same path rule as CreateCertificateInfo: '3F00' + application path
                    // + public key file. A 0x02 record element follows only when 'public' had a
                    // part after '-'.
                    if (keyinfo.PublicKeyRecord != "")
                    {
                        byte[] tlvRecord = TLVObject.generateTLVObject(0x02, SBConvert.HexStringToByte(keyinfo.PublicKeyRecord));
                        objApplinformation = TLVObject.generateTLVObject(0x30,
                            SBConvert.Combine(
                            TLVObject.generateTLVObject(0x04, SBConvert.HexStringToByte("3F00" + SBConvert.HexValuesToHexString(keyinfo.ApplicationPathBytes) + keyinfo.PublicKeyFile)),
                                tlvRecord));
                    }
                    else
                    {

                        objApplinformation = TLVObject.generateTLVObject(0x30,
                            TLVObject.generateTLVObject(0x04, SBConvert.HexStringToByte("3F00" + SBConvert.HexValuesToHexString(keyinfo.ApplicationPathBytes) + keyinfo.PublicKeyFile)));
                    }

                    // IsRSA decides which of the two size fields is encoded. The chosen size is
                    // formatted as uppercase hex of at least two digits (X2) before it is turned
                    // into bytes.
                    byte[] objKeysize = TLVObject.generateTLVObject(0x02, SBConvert.HexStringToByte(keyinfo.IsRSA == true ? keyinfo.KeysizeinBitsRSA.ToString("X2") : keyinfo.KeysizeinBitsECC.ToString("X2")));


                    byte[] objCommon = TLVObject.generateTLVObject(0x30, SBConvert.Combine(obj, objFlags, objuserpin));
                    byte[] objCommonKey = TLVObject.generateTLVObject(0x30, SBConvert.Combine(objid, objusage, objtcosid));

                    byte[] objPrivate = TLVObject.generateTLVObject(0xA0, TLVObject.generateTLVObject(0x30, TLVObject.generateTLVObject(0xA0, TLVObject.generateTLVObject(0x30, SBConvert.Combine(objversion1, objhash)))));
                    byte[] objPublic = TLVObject.generateTLVObject(0xA1, TLVObject.generateTLVObject(0x30, SBConvert.Combine(objApplinformation, objKeysize)));

                    byte[] single = TLVObject.generateTLVObject(0x30, SBConvert.Combine(objCommon, objCommonKey, objPrivate, objPublic));

                    addbytes.Add(single);

                }
                // With no rows the result is an empty array rather than null, so UpdateFile still
                // empties the file and writes.
                return SBConvert.Combine(addbytes.ToArray()); ;
            }
            catch (Exception) { }
            return null;
        }
        /// <summary>
        /// Encodes a fixed list of four PIN entries with no outside input, so every call returns
        /// the same bytes. Each entry is a sequence of a UTF-8 label, a bit string with bit 0 set,
        /// a sequence holding one id byte, and a 0x01 choice. The choice wraps flags, an enumerated
        /// value, three integers, a second enumerated value and a path sequence.
        /// </summary>
        public static byte[] CreatePinInfo()
        {
            asn1Sequence asn1PinInfos = new asn1Sequence();

            asn1Sequence pin = new asn1Sequence();
            asn1UTF8string Label = new asn1UTF8string("PW1.CH");
            pin.Add(Label);
            BitString bsgp = new BitString(8);
            bsgp.Set(0);
            asn1BitString flagsgp = new asn1BitString(bsgp.GetBytes(), 7);
            pin.Add(flagsgp);

            asn1Sequence pinPath = new asn1Sequence();
            asn1Octetstring id = new asn1Octetstring(HelperClass.HexStringToByte("01"));
            pinPath.Add(id);
            pin.Add(pinPath);
            asn1Choice typeattr = new asn1Choice(0x01);
            asn1Sequence pintypeattr = new asn1Sequence();
            BitString bs1 = new BitString(8);
            bs1.Set(0);
            bs1.Set(4);
            asn1BitString flags = new asn1BitString(bs1.GetBytes(), 3);
            pintypeattr.Add(flags);
            asn1Enumerated enc = new asn1Enumerated(new byte[] { 0x01 });
            pintypeattr.Add(enc);
            // The three integers here are 6, 0 and 10; entries 2 and 4 use 8 in place of 6.
            asn1Integer minLength = new asn1Integer(6);
            pintypeattr.Add(minLength);
            asn1Integer storedLength = new asn1Integer(0);
            pintypeattr.Add(storedLength);
            asn1Integer mLength = new asn1Integer(10);
            pintypeattr.Add(mLength);
            asn1Enumerated padchar = new asn1Enumerated(new byte[] { 0x00 });
            pintypeattr.Add(padchar);
            asn1Sequence pinpath = new asn1Sequence();
            asn1Octetstring dummy = new asn1Octetstring("3F00");
            pinpath.Add(dummy);
            pintypeattr.Add(pinpath);
            typeattr.Add(pintypeattr);
            pin.Add(typeattr);
            asn1PinInfos.Add(pin);

            // The second entry differs from the first in its label, id 02, flag bits 0, 4, 6 and 7
            // with argument 0 instead of 3, first integer 8, and final enumerated value 01.
            asn1Sequence pin2 = new asn1Sequence();
            asn1UTF8string Label2 = new asn1UTF8string("PW2.CH");
            pin2.Add(Label2);
            BitString bs2 = new BitString(8);
            bs2.Set(0);
            asn1BitString flags2 = new asn1BitString(bs2.GetBytes(), 7);
            pin2.Add(flags2);
            asn1Sequence pinPath2 = new asn1Sequence();
            id = new asn1Octetstring(HelperClass.HexStringToByte("02"));
            pinPath2.Add(id);
            pin2.Add(pinPath2);
            typeattr = new asn1Choice(0x01);
            pintypeattr = new asn1Sequence();
            BitString bs3 = new BitString(8);
            bs3.Set(0);
            bs3.Set(4);
            bs3.Set(6);
            bs3.Set(7);
            asn1BitString flags3 = new asn1BitString(bs3.GetBytes(), 0);
            pintypeattr.Add(flags3);
            enc = new asn1Enumerated(new byte[] { 0x01 });
            pintypeattr.Add(enc);
            minLength = new asn1Integer(8);
            pintypeattr.Add(minLength);
            storedLength = new asn1Integer(0);
            pintypeattr.Add(storedLength);
            mLength = new asn1Integer(10);
            pintypeattr.Add(mLength);
            padchar = new asn1Enumerated(new byte[] { 0x01 });
            pintypeattr.Add(padchar);
            pinpath = new asn1Sequence();
            dummy = new asn1Octetstring("3F00");
            pinpath.Add(dummy);
            pintypeattr.Add(pinpath);
            typeattr.Add(pintypeattr);
            pin2.Add(typeattr);
            asn1PinInfos.Add(pin2);

            // The third entry repeats the first entry's settings apart from its label, id 03 and a
            // final enumerated value of 03.
            asn1Sequence pin3 = new asn1Sequence();
            asn1UTF8string Label3 = new asn1UTF8string("Pin NetKeyPlus");
            pin3.Add(Label3);
            BitString bs4 = new BitString(8);
            bs4.Set(0);
            asn1BitString flags4 = new asn1BitString(bs4.GetBytes(), 7);
            pin3.Add(flags4);
            asn1Sequence pinPath3 = new asn1Sequence();
            id = new asn1Octetstring(HelperClass.HexStringToByte("03"));
            pinPath3.Add(id);
            pin3.Add(pinPath3);
            typeattr = new asn1Choice(0x01);
            pintypeattr = new asn1Sequence();
            BitString bs5 = new BitString(8);
            bs5.Set(0);
            bs5.Set(4);
            flags = new asn1BitString(bs5.GetBytes(), 3);
            pintypeattr.Add(flags);
            enc = new asn1Enumerated(new byte[] { 0x01 });
            pintypeattr.Add(enc);
            minLength = new asn1Integer(6);
            pintypeattr.Add(minLength);
            storedLength = new asn1Integer(0);
            pintypeattr.Add(storedLength);
            mLength = new asn1Integer(10);
            pintypeattr.Add(mLength);
            padchar = new asn1Enumerated(new byte[] { 0x03 });
            pintypeattr.Add(padchar);
            pinpath = new asn1Sequence();
            dummy = new asn1Octetstring("3F00");
            pinpath.Add(dummy);
            pintypeattr.Add(pinpath);
            typeattr.Add(pintypeattr);
            pin3.Add(typeattr);
            asn1PinInfos.Add(pin3);

            // The fourth entry matches the second apart from its label and id 04.
            asn1Sequence pin4 = new asn1Sequence();
            asn1UTF8string Label4 = new asn1UTF8string("Puk NetKeyPlus");
            pin4.Add(Label4);
            BitString bs6 = new BitString(8);
            bs6.Set(0);
            asn1BitString flags6 = new asn1BitString(bs6.GetBytes(), 7);
            pin4.Add(flags6);
            asn1Sequence pinPath4 = new asn1Sequence();
            id = new asn1Octetstring(HelperClass.HexStringToByte("04"));
            pinPath4.Add(id);
            pin4.Add(pinPath4);
            typeattr = new asn1Choice(0x01);
            pintypeattr = new asn1Sequence();
            BitString bs7 = new BitString(8);
            bs7.Set(0);
            bs7.Set(4);
            bs7.Set(6);
            bs7.Set(7);
            asn1BitString flags7 = new asn1BitString(bs7.GetBytes(), 0);
            pintypeattr.Add(flags7);
            enc = new asn1Enumerated(new byte[] { 0x01 });
            pintypeattr.Add(enc);
            minLength = new asn1Integer(8);
            pintypeattr.Add(minLength);
            storedLength = new asn1Integer(0);
            pintypeattr.Add(storedLength);
            mLength = new asn1Integer(10);
            pintypeattr.Add(mLength);
            padchar = new asn1Enumerated(new byte[] { 0x01 });
            pintypeattr.Add(padchar);
            pinpath = new asn1Sequence();
            dummy = new asn1Octetstring("3F00");
            pinpath.Add(dummy);
            pintypeattr.Add(pinpath);
            typeattr.Add(pintypeattr);
            pin4.Add(typeattr);
            asn1PinInfos.Add(pin4);

            // All four entries sit in one outer sequence, ordered by id 01 to 04.
            return asn1PinInfos.asArray;
        }
    }
}
