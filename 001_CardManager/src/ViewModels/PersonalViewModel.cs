/*
 * Builds the certificate-and-key table for the card held in GlobalIni and decides which actions
 * each row offers. Init creates the lists, reads the container map and the maintenance flag, loads
 * the key configuration through ReadConfig and may show a warning. RefreshData then reads
 * certificates and key files for the configured keys into MyCerts and converts them into CertData
 * rows, taking a TCOS4 or a TCOS3 path depending on the card. Rows take their text and icon from
 * the certificate or key and from the matching container entry, and SetCertDataOptions sets their
 * action flags. Properties notify bound views through SetProperty, and when MyCerts exists
 * CertsData is replaced by a sorted copy at the end of each conversion, which is what raises its
 * change event.
 */
using System;
using CardManager.Classes;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using libPCSC;
using libSmartCard;
using libSmartCard.Utility;
using CardManager.Views;
using System.ComponentModel;
using CertCache = CardManager.Classes.CertHelper.CertCache;

namespace CardManager.ViewModels
{
    /// <summary>
    /// Expects GlobalIni, and NotificationView when Init may warn, to be assigned before Init runs.
    /// Init must run before RefreshData, because RefreshData calls MyCerts.Clear() and reads
    /// MyKeys, both of which Init prepares.
    /// </summary>
    public class PersonalViewModel : INotifyPropertyChanged
    {
        /// <summary>
        /// Shared holder of the current card (MyCard) and its version data (MyVersion); the card
        /// reads here all go through it. Init and RefreshData check MyCard for null before using
        /// it.
        /// </summary>
        public Global GlobalIni;

        /// <summary>
        /// Created in Init only when a card is present; RefreshData loads certificates through it,
        /// so it stays null if Init ran without a card.
        /// </summary>
        private CertificateManager myCertMan;
        /// <summary>
        /// Pairs an application ID with a key ID read from a key record. As a struct without its
        /// own Equals it compares field by field, so List.IndexOf finds a stored entry with the
        /// same aid and keyid even when the search value is a new instance.
        /// </summary>
        public struct KeyIdAndAID
        {
            public string aid;
            public byte keyid;
        }

        /// <summary>
        /// Used by Init to show the missing-default warning; it must be set before Init whenever
        /// valid containers without a default can occur.
        /// </summary>
        public NotificationView NotificationView;

        /// <summary>
        /// Setting it through SetProperty notifies the view only when a different manager instance
        /// is assigned.
        /// </summary>
        public CertificateManager MyCertMan
        {
            get => myCertMan;
            set => SetProperty(ref myCertMan, value);
        }

        /// <summary>
        /// Container map read from TCOS4 cards through tcosVFS; the TCOS4 conversion and
        /// SetCertDataOptions look up each certificate's container entry in it.
        /// </summary>
        private MiniDriverContainerInfo[] myZENREREXContainer;
        public MiniDriverContainerInfo[] MyZENREREXContainer
        {
            get => myZENREREXContainer;
            set => SetProperty(ref myZENREREXContainer, value);
        }

        /// <summary>
        /// Container map for cards that are not TCOS4, read by ContainerInfo.readContainerInfo and
        /// used by the TCOS3 conversion.
        /// </summary>
        private ContainerInfo[] myContainer;
        public ContainerInfo[] MyContainer
        {
            get => myContainer;
            set => SetProperty(ref myContainer, value);
        }

        /// <summary>
        /// One entry per configured key that RefreshData decided to show, pairing the KeyInfo with
        /// its certificate or with null.
        /// </summary>
        private List<CertCache> myCerts;
        public List<CertCache> MyCerts
        {
            get => myCerts;
            set => SetProperty(ref myCerts, value);
        }

        /// <summary>
        /// Key configuration from the card version; RefreshData iterates it and ReadConfig takes
        /// PinID from its first element.
        /// </summary>
        private KeyInfo[] myKeys;
        public KeyInfo[] MyKeys
        {
            get => myKeys;
            set => SetProperty(ref myKeys, value);
        }

        /// <summary>
        /// Rows shown to the user, rebuilt from MyCerts. List&lt;T&gt; raises no change events
        /// itself, so a bound view learns of a new set only when the sorted copy is assigned.
        /// </summary>
        private List<CertData> certsData;
        public List<CertData> CertsData
        {
            get => certsData;
            set => SetProperty(ref certsData, value);
        }

        private bool certsDataSortAscending = true;
        public bool CertsDataSortAscending
        {
            get => certsDataSortAscending;
            // Assigned directly, so a change here raises no PropertyChanged.
            internal set => certsDataSortAscending = value;
        }

        /// <summary>
        /// Filled by ReadConfig from the first key of the configuration.
        /// </summary>
        private byte pinID;
        public byte PinID
        {
            get => pinID;
            set => SetProperty(ref pinID, value);
        }

        /// <summary>
        /// True when reading the container map for this card returned a non-null array.
        /// </summary>
        private bool useCSP;
        public bool UseCSP
        {
            get => useCSP;
            set => SetProperty(ref useCSP, value);
        }

        /// <summary>
        /// Cached result of CheckGAKP. Null means the card has not been read yet; once true or
        /// false is stored, the card is not read again until this is set back to null.
        /// </summary>
        private bool? gAKP = null;
        public bool? GAKP
        {
            get => gAKP;
            set => SetProperty(ref gAKP, value);
        }

        /// <summary>
        /// True when the version data lists the application name "MSCP V1.1".
        /// </summary>
        private bool useCSP11;
        public bool UseCSP11
        {
            get => useCSP11;
            set => SetProperty(ref useCSP11, value);
        }

        /// <summary>
        /// Computed in Init from the card type, the CSP flags, the platform and process elevation.
        /// </summary>
        private bool isEnabledWartung;
        public bool IsEnabledWartung
        {
            get => isEnabledWartung;
            set => SetProperty(ref isEnabledWartung, value);
        }

        /// <summary>
        /// Sets the view model up for the current card. Both lists are created first so that later
        /// Clear and Add calls have a target; container maps are read only when the version lists
        /// one of the three AIDs, while the container scan and ReadConfig run even without a card.
        /// </summary>
        public void Init()
        {
            MyCerts = new List<CertCache>();
            CertsData = new List<CertData>();

            // Reset on every Init so the flags come only from the card read now.
            UseCSP = false;
            UseCSP11 = false;
            bool isMsMiniDriver = false;
            if (GlobalIni.MyVersion != null)
            {
                // True when any one of the three application IDs is present; with MyVersion null
                // it stays false and no container map is read.
                isMsMiniDriver = GlobalIni.MyVersion.ContainsAID(CSP.AIDCSP) || GlobalIni.MyVersion.ContainsAID(CSP.AIDCSP11) || GlobalIni.MyVersion.ContainsAID("D2760000030C01");
            }
            // Without a card no CertificateManager is made, UseCSP and UseCSP11 stay false and
            // IsEnabledWartung keeps its previous value.
            if (GlobalIni.MyCard != null)
            {
                MyCertMan = new CertificateManager(GlobalIni.MyCard);

                if (isMsMiniDriver)
                {
                    // TCOS4 cards use the MiniDriverContainerInfo map and other cards the
                    // ContainerInfo map; UseCSP reflects only whether reading that map returned
                    // non-null.
                    if (GlobalIni.MyCard.IsTCOS4Card)
                    {
                        MyZENREREXContainer = tcosVFS.readContainerInfo(GlobalIni.MyCard);
                        UseCSP = (MyZENREREXContainer != null);
                        UseCSP11 = GlobalIni.MyVersion.ContainsApplicationName("MSCP V1.1");
                    }
                    else
                    {
                        MyContainer = ContainerInfo.readContainerInfo(GlobalIni.MyCard);
                        UseCSP = (MyContainer != null);
                        UseCSP11 = GlobalIni.MyVersion.ContainsApplicationName("MSCP V1.1");
                    }
                }
                // The flag goes through a chain of overrides where the last matching rule wins.
                // Example: a TCOS4 card in an elevated Windows process with no container map ends
                // true, the same card with IsSignatureCard2 ends false, and any card ends false
                // when the process is not elevated or not running on Windows.
                IsEnabledWartung = UseCSP || UseCSP11;

                if (GlobalIni.MyCard.IsTCOS4Card)
                {
                    IsEnabledWartung = true;
                }
                if (GlobalIni.MyCard.IsSignatureCard2)
                {
                    IsEnabledWartung = false;
                }
                if (!Util.IsWindows() || !Util.IsProcessElevated())
                {
                    IsEnabledWartung = false;
                }
            }
            // Only container entries that are both Valid and not Empty count. The ZENREREX map is
            // scanned when present, and the ContainerInfo map only when it is null.
            bool hasAnyDefault = false;
            // Collects the GUIDs of usable containers; only its count is read below.
            List<string> containerContainerInternalIDs = new List<string>();
            if (MyZENREREXContainer != null)
            {
                for (int i = 0; i < MyZENREREXContainer.Length; i++)
                {
                    if (MyZENREREXContainer[i] != null)
                    {
                        // Null slots in the array are skipped before the CMAP flags are read.
                        if (MyZENREREXContainer[i].myCMAP.Valid && !MyZENREREXContainer[i].myCMAP.Empty)
                        {
                            containerContainerInternalIDs.Add(MyZENREREXContainer[i].myCMAP.GuidAsString);
                            if (MyZENREREXContainer[i].myCMAP.Default)
                            {
                                hasAnyDefault = true;
                            }
                        }
                    }
                }
            }
            else if (MyContainer != null && MyContainer != null)
            {
                for (int i = 0; i < MyContainer.Length; i++)
                {
                    if (MyContainer[i] != null)
                    {
                        if (MyContainer[i].Valid && !myContainer[i].Empty)
                        {
                            containerContainerInternalIDs.Add(MyContainer[i].GuidAsString);
                            if (MyContainer[i].Default)
                            {
                                hasAnyDefault = true;
                            }
                        }
                    }
                }
            }
            
            // ReadConfig runs before the warning, so MyKeys and PinID are ready whether or not a
            // notification is shown.
            ReadConfig();

            // Example: two valid, non-empty containers, neither marked Default, give Count 2 and
            // hasAnyDefault false, so the warning appears; with no usable containers nothing is
            // shown.
            if (!hasAnyDefault && containerContainerInternalIDs.Count > 0)
            {
                Notification notification = new(LocalizationResourceManager.Instance["NoDefaultContainer_Message"].ToString(), true, NotificationType.Warning);
                NotificationView.Show(notification);
            }
        }

        /// <summary>
        /// Loads the key configuration from the version data. When MyVersion is null MyKeys keeps
        /// whatever it held before, and PinID is updated only when at least one key exists.
        /// </summary>
        public void ReadConfig()
        {
            if (GlobalIni.MyVersion != null)
            {
                MyKeys = KeyInfo.GetKeyConfiguration(GlobalIni.MyVersion);
            }

            if (MyKeys != null && MyKeys.Length > 0)
            {
                // PinID comes from the first key only: its PintoUse is converted to int and passed
                // through HelperClass.LoByte to fit the byte property.
                PinID = HelperClass.LoByte(Convert.ToInt32(MyKeys[0].PintoUse));
            }
        }

        /// <summary>
        /// Lists the key IDs that have a record in file 5349 of the given application. Returns an
        /// empty list when selecting the application or the file fails; records that fail to read
        /// or lack tag 0x83 are skipped.
        /// </summary>
        private List<KeyIdAndAID> ReadKeyD(string Aid)
        {
            List<KeyIdAndAID> ret = new List<KeyIdAndAID>();
            if (GlobalIni.MyCard.SelectApplicationbyAppID(Aid).Success && GlobalIni.MyCard.SelectFilebyID("5349").Success)
            {
                // Tries record numbers 0 through 31 one by one; a failed read does not end the
                // loop, so gaps between records are tolerated.
                for (int i = 0; i < 32; i++)
                {
                    CardResponse recordCr = GlobalIni.MyCard.readRecord(i);
                    if (recordCr.Success)
                    {
                        // The key ID is the first byte of the value under tag 0x83. Example: a
                        // record whose 0x83 value starts with 0x05 adds keyid 5 for this Aid.
                        TLVObject tlvKeyRecord = new TLVObject(recordCr.Response);
                        if (tlvKeyRecord.hasSubObject(0x83))
                        {
                            // check allready in the list
                            byte id = tlvKeyRecord.getSubObject(0x83).Value[0];
                            // Value comparison of the struct keeps each (aid, keyid) pair once,
                            // even when several records carry the same ID.
                            if (ret.IndexOf(new KeyIdAndAID { aid = Aid, keyid = id }) == -1)
                            {
                                // add into list
                                ret.Add(new KeyIdAndAID { aid = Aid, keyid = id });
                            }
                        }
                    }
                }
            }

            return ret;
        }

        /// <summary>
        /// Rebuilds MyCerts from the card and then the CertsData rows. MyCerts is cleared first, so
        /// with no card the list stays empty and the rows are not rebuilt; a failure on one key is
        /// logged and only that key is dropped.
        /// </summary>
        public void RefreshData()
        {
            MyCerts.Clear();

            SmartCard card = GlobalIni.MyCard;
            if (card == null)
            {
                return;
            }

            if (card.IsTCOS4Card)
            {
                // The container map is re-read on each TCOS4 refresh, so container status in the
                // rows comes from the card as read now.
                MyZENREREXContainer = tcosVFS.readContainerInfo(card);

                List<KeyIdAndAID> AllReadableKeyDRecords = new List<KeyIdAndAID>();
                if (MyKeys != null)
                {
                    // Distinct AIDs of the configured keys, leaving out D2760000030102, whose keys
                    // are later processed without a key-record check.
                    List<string> aids = new List<string>();
                    foreach (var key in MyKeys)
                    {
                        if (aids.IndexOf(key.Aid) == -1 && key.Aid != "D2760000030102")
                        {
                            aids.Add(key.Aid);
                        }
                    }

                    foreach (var aid in aids)
                    {
                        // The pairs from all AIDs go into one list that is searched for each key
                        // below.
                        AllReadableKeyDRecords.AddRange(ReadKeyD(aid));
                    }

                    // Keyreading ends here
                    foreach (KeyInfo k in MyKeys)
                    {
                        // Each key is handled inside its own try, so one unreadable key does not
                        // stop the loop.
                        try
                        {
                            X509Certificate2 cert = null;
                            // A key is read only when its (Aid, IdByte) pair was found in a key
                            // record, or when it belongs to D2760000030102; otherwise cert stays
                            // null and the key's file flags keep the values they already had.
                            if ((AllReadableKeyDRecords.IndexOf(new KeyIdAndAID { aid = k.Aid, keyid = k.IdByte }) != -1) || (k.Aid == "D2760000030102"))
                            {
                                // On major version 4, a record-oriented key with a certificate
                                // file other than 0000 is read straight from its record; any other
                                // key goes through MyCertMan.LoadCert(k).
                                if ((card.getMajorVersion() == 4) && (k.CertificateFile != "0000") && k.RecordOriented)
                                {
                                    if (card.SelectApplicationbyAppID(k.Aid).Success && card.SelectFilebyID(k.CertificateFile).Success)
                                    {
                                        CardResponse crCerRecord = card.readRecord(Convert.ToInt32(k.CertificateRecord));
                                        // The record is accepted only if it starts with 0x30, the
                                        // DER SEQUENCE tag that an encoded X.509 certificate
                                        // begins with; the null test comes first so Response[0] is
                                        // not read on a null response.
                                        if (crCerRecord.Success && (crCerRecord.Response != null) && (crCerRecord.Response[0] == 0x30))
                                        {
                                            cert = MyCertMan.LoadCert(k, crCerRecord.Response);
                                        }
                                    }
                                }
                                else
                                {
                                    cert = MyCertMan.LoadCert(k);
                                }
                                // Key file flags are computed only for keys that are not
                                // certificate-only.
                                if (!k.OnlyCertificate)
                                {
                                    // On major version 4 a public key file other than 0000 is
                                    // taken as present without selecting it; otherwise presence is
                                    // decided by a select.
                                    if ((card.getMajorVersion() == 4) && (k.PublicKeyFile != "0000"))
                                    {
                                        k.PublicFileThere = true;
                                    }
                                    else
                                    {
                                        k.PublicFileThere = card.SelectFilebyID(k.PublicKeyFile).Success;
                                    }

                                    if (k.PublicFileThere)
                                    {
                                        // Both a null result and data of at most one byte mark the
                                        // key file empty.
                                        byte[] keyfileByte = KeyManager.GetPublicKeyData(card, k);
                                        if (keyfileByte != null)
                                        {
                                            // Example: a one-byte answer sets KeyfileEmpty true, a
                                            // two-byte answer sets it false.
                                            k.KeyfileEmpty = keyfileByte.Length <= 1;
                                        }
                                        else
                                        {
                                            k.KeyfileEmpty = true;
                                        }
                                    }
                                    else
                                    {
                                        k.KeyfileEmpty = true;
                                    }
                                    // Private key presence is decided by the select alone.
                                    k.PrivateFileThere = card.SelectFilebyID(k.PrivateKeyFile).Success;
                                }
                            }

                            if (cert != null)
                            {
                                // Key sizes are taken from the certificate's public key, so keys
                                // without a certificate keep whatever sizes their KeyInfo already
                                // holds.
                                if (k.IsRSA)
                                {
                                    RSA rsa = cert.GetRSAPublicKey();
                                    if (rsa != null)
                                    {
                                        k.KeysizeinBitsRSA = rsa.KeySize;
                                    }
                                }
                                else if (k.CanECC)
                                {
                                    // For ECC the Diffie-Hellman view of the key is tried first,
                                    // and ECDsa only when that yields null.
                                    var publicKey = cert.GetECDiffieHellmanPublicKey();
                                    if (publicKey != null)
                                    {
                                        k.KeysizeinBitsECC = publicKey.KeySize;
                                    }
                                    else
                                    {
                                        ECDsa ecdsa = cert.GetECDsaPublicKey();
                                        if (ecdsa != null)
                                        {
                                            k.KeysizeinBitsECC = ecdsa.KeySize;
                                        }
                                    }
                                }

                                // Conversions later use Cert != null to choose the certificate
                                // branch for this entry.
                                MyCerts.Add(new CertCache(k, cert));
                            }
                            else
                            {
                                // Without a certificate a key is still listed when it has a
                                // non-empty key file, is one of the named signature-card entries,
                                // is certificate-only, or belongs to one of three AIDs; a key
                                // matching none of these gets no row.
                                if ((k.PrivateFileThere || k.PublicFileThere) && !k.KeyfileEmpty)
                                {
                                    MyCerts.Add(new CertCache(k, null));
                                }
                                else if (card.IsSignatureCard2 && k.Id == "85" && k.Name == "EF.C.ICC.ENC2")
                                {
                                    MyCerts.Add(new CertCache(k, null));
                                }
                                else if (card.IsSignatureCard2 && k.Name == "EF.C.ICC.QES")
                                {
                                    MyCerts.Add(new CertCache(k, null));
                                }
                                else if (k.OnlyCertificate)
                                {
                                    MyCerts.Add(new CertCache(k, null));
                                }
                                else if (k.Aid == "D2760000030D01" || k.Aid == "D2760000030C01" || k.Aid == "D2760001050002")
                                {
                                    MyCerts.Add(new CertCache(k, null));
                                }
                            }
                        }
                        catch (System.Exception e)
                        {
                            // The key is skipped and the loop goes on with the next one; fields
                            // already set on k before the exception remain.
                            System.Console.WriteLine("Exception: {0}", e.Message);
                        }
                    }
                    // Resets the selection with SelectMF after the per-key application and file
                    // selects.
                    card.SelectMF();
                    // The return keeps the key-less fallback below from running a second
                    // conversion.
                    CertCacheToCertDataTCOS4();
                    return;
                }
                // Without a key configuration the rows are rebuilt empty.
                CertCacheToCertDataTCOS4();
            }
            else
            {
                // Non-TCOS4 path: each configured key is read with no key-record filter, and key
                // sizes are not taken from certificates here, so KeyType text uses the sizes the
                // KeyInfo already holds.
                if (MyKeys != null)
                    foreach (KeyInfo k in MyKeys)
                    {
                        try
                        {
                            X509Certificate2 cert = null;
                            // Same certificate source rule as the TCOS4 path: record read on major
                            // version 4 for record-oriented keys with a certificate file other
                            // than 0000, LoadCert otherwise.
                            if ((card.getMajorVersion() == 4) && (k.CertificateFile != "0000") && k.RecordOriented)
                            {
                                if (card.SelectApplicationbyAppID(k.Aid).Success && card.SelectFilebyID(k.CertificateFile).Success)
                                {
                                    CardResponse crCerRecord = card.readRecord(Convert.ToInt32(k.CertificateRecord));
                                    if (crCerRecord.Success && (crCerRecord.Response != null) && (crCerRecord.Response[0] == 0x30))
                                    {
                                        cert = myCertMan.LoadCert(k, crCerRecord.Response);
                                    }
                                }
                            }
                            else
                            {
                                cert = myCertMan.LoadCert(k);
                            }
                            if (!k.OnlyCertificate)
                            {
                                if ((card.getMajorVersion() == 4) && (k.PublicKeyFile != "0000"))
                                {
                                    k.PublicFileThere = true;
                                }
                                else
                                {
                                    k.PublicFileThere = card.SelectFilebyID(k.PublicKeyFile).Success;
                                }
                                if (k.PublicFileThere)
                                {
                                    byte[] keyfileByte = KeyManager.GetPublicKeyData(card, k);
                                    if (keyfileByte != null)
                                    {
                                        k.KeyfileEmpty = keyfileByte.Length <= 1;
                                    }
                                    else
                                    {
                                        k.KeyfileEmpty = true;
                                    }
                                }
                                else if (k.Name == "EF.C.ICC.QES")
                                {
                                    // A QES key with no public key file takes its key data from
                                    // the certificate instead, with the same one-byte emptiness
                                    // rule.
                                    byte[] keyfileByte = KeyManager.ReadPublicKeyFromCert(card, k);
                                    if (keyfileByte != null)
                                    {
                                        k.KeyfileEmpty = keyfileByte.Length <= 1;
                                    }
                                    else
                                    {
                                        k.KeyfileEmpty = true;
                                    }
                                }
                                else
                                {
                                    k.KeyfileEmpty = true;
                                }
                                k.PrivateFileThere = card.SelectFilebyID(k.PrivateKeyFile).Success;
                            }

                            if (cert != null)
                            {
                                MyCerts.Add(new CertCache(k, cert));
                            }
                            else
                            {
                                if ((k.PrivateFileThere || k.PublicFileThere) && !k.KeyfileEmpty)
                                {
                                    MyCerts.Add(new CertCache(k, null));
                                }
                                else if (card.IsSignatureCard2 && k.Id == "85" && k.Name == "EF.C.ICC.ENC2")
                                {
                                    MyCerts.Add(new CertCache(k, null));
                                }
                                else if (card.IsSignatureCard2 && k.Name == "EF.C.ICC.QES")
                                {
                                    MyCerts.Add(new CertCache(k, null));
                                }
                                else if (k.OnlyCertificate)
                                {
                                    MyCerts.Add(new CertCache(k, null));
                                }
                                else if (k.Aid == "D2760000030D01" || k.Aid == "D2760001050002")
                                {
                                    MyCerts.Add(new CertCache(k, null));
                                }
                            }
                        }
                        catch (System.Exception e)
                        {
                            System.Console.WriteLine("Exception: {0}", e.Message);
                        }
                    }

                // SelectMF and the conversion also run when MyKeys is null, giving an empty table.
                card.SelectMF();
                CertCacheToCertDataTCOS3();
            }
        }

        /// <summary>
        /// Returns an empty string for cards that are not TCOS4 and otherwise the fixed type part
        /// followed by the fixed ID part, "0000"; nothing in k or read from the card changes the
        /// result.
        /// </summary>
        string GetSecretID(KeyInfo k, SmartCard myCard)
        {
            if (!myCard.IsTCOS4Card)
            {
                return "";
            }
            string secrettype = "00";
            string secretID = "00";

            return secrettype + secretID;
        }

        /// <summary>
        /// Rebuilds the rows from the current MyCerts without reading certificates again, choosing
        /// the conversion by card type; does nothing when no card is present.
        /// </summary>
        public void CertCacheToCertData()
        {
            SmartCard mycard = GlobalIni.MyCard;
            if (mycard == null)
            {
                return;
            }
            if (mycard.IsTCOS4Card)
            {
                CertCacheToCertDataTCOS4();
                return;
            }

            CertCacheToCertDataTCOS3();

        }

        /// <summary>
        /// Turns each MyCerts entry into a CertData row for TCOS4 cards. A row whose case matches
        /// no branch keeps Icon and Subject null and gets black from GetIconColor.
        /// </summary>
        void CertCacheToCertDataTCOS4()
        {
            CertsData.Clear(); 
            if ((UseCSP) || (UseCSP11))
            {
                // The map is re-read only when CSP use is on and the map is missing or empty;
                // after RefreshData it is normally already filled.
                if (MyZENREREXContainer == null || MyZENREREXContainer.Length == 0)
                {
                    MyZENREREXContainer = tcosVFS.readContainerInfo(GlobalIni.MyCard);
                }
            }

            if (MyCerts != null)
            {
                foreach (CertCache cert in MyCerts)
                {
                    CertData certData = new CertData();
                    // The row keeps no reference to its CertCache; only this hash code ties the
                    // two together.
                    certData.HashCode = cert.GetHashCode();
                    if ((cert.Cert != null) && (cert.K != null))
                    {
                        // KeyType text joins the type with the stored bit size, for example "RSA
                        // 2048" when KeysizeinBitsRSA is 2048; any other type gives an empty
                        // string.
                        if (cert.K.KeyType == "RSA")
                        {
                            certData.KeyType = "RSA " + cert.K.KeysizeinBitsRSA.ToString();
                        }
                        else if (cert.K.KeyType == "ECC")
                        {
                            certData.KeyType = "ECC " + cert.K.KeysizeinBitsECC.ToString();
                        }
                        else
                        {
                            certData.KeyType = "";
                        }

                        if (cert.K.OnlyCertificate)
                        {
                            // A certificate-only entry skips the container lookup and gets the
                            // glyph GetIconColor colours blue, with subject, issuer and NotAfter
                            // date taken from the certificate.
                            certData.Icon = "\uF0AC";
                            certData.Subject = CertificateManager.GetCNFromSubject(cert.Cert.Subject);
                            certData.IssuedBy = CertificateManager.GetCNFromSubject(cert.Cert.Issuer);
                            certData.Expires = cert.Cert.NotAfter.ToShortDateString();

                        }
                        else
                        {
                            MiniDriverContainerInfo container = null;
                            if (MyZENREREXContainer != null)
                            {
                                // Non-record-oriented keys are looked up with 0xFF in place of a
                                // record number and record-oriented ones with their record byte;
                                // SetCertDataOptions uses the same rule, so both find the same
                                // container.
                                if (!cert.K.RecordOriented)
                                {
                                    container = MiniDriverContainerInfo.getContainerByCertFile(cert.K.Aid, cert.K.CertificateFile, 0xFF, MyZENREREXContainer.ToArray());
                                }
                                else
                                {
                                    container = MiniDriverContainerInfo.getContainerByCertFile(cert.K.Aid, cert.K.CertificateFile, cert.K.CertificateRecordByte, MyZENREREXContainer.ToArray());
                                }
                            }
                            // The icon reflects container status: no container or an invalid one
                            // gives the glyph GetIconColor shows orange, a valid default container
                            // dark green, any other valid container green.
                            if (container == null)
                            {
                                certData.Icon = "\uF15B";
                                certData.Subject = CertificateManager.GetCNFromSubject(cert.Cert.Subject);
                                certData.IssuedBy = CertificateManager.GetCNFromSubject(cert.Cert.Issuer);
                                certData.Expires = cert.Cert.NotAfter.ToShortDateString();

                            }
                            else
                            {
                                if (!container.myCMAP.Valid)
                                {
                                    certData.Icon = "\uF15B";
                                    certData.Subject = CertificateManager.GetCNFromSubject(cert.Cert.Subject);
                                    certData.IssuedBy = CertificateManager.GetCNFromSubject(cert.Cert.Issuer);
                                    certData.Expires = cert.Cert.NotAfter.ToShortDateString();

                                }
                                else
                                {
                                    if (container.myCMAP.Default)
                                    {
                                        certData.Icon = "\uF505";
                                        certData.Subject = CertificateManager.GetCNFromSubject(cert.Cert.Subject);
                                        certData.IssuedBy = CertificateManager.GetCNFromSubject(cert.Cert.Issuer);
                                        certData.Expires = cert.Cert.NotAfter.ToShortDateString();

                                    }
                                    else
                                    {
                                        certData.Icon = "\uF5AB";
                                        certData.Subject = CertificateManager.GetCNFromSubject(cert.Cert.Subject);
                                        certData.IssuedBy = CertificateManager.GetCNFromSubject(cert.Cert.Issuer);
                                        certData.Expires = cert.Cert.NotAfter.ToShortDateString();
                                    }
                                }
                            }
                        }
                    }
                    else // cert == null
                    {
                        // Entries without a certificate were admitted by RefreshData under similar
                        // rules; those with a present, non-empty key file get the key glyph,
                        // coloured gray, the key's Name as subject, "--" for issuer and expiry,
                        // and a KeyType.
                        if ((cert.K.PrivateFileThere || cert.K.PublicFileThere) && !cert.K.KeyfileEmpty)
                        {
                            certData.Icon = "\uF084";
                            certData.Subject = cert.K.Name;
                            certData.IssuedBy = "--";
                            certData.Expires = "--";

                            if (cert.K.KeyType == "RSA")
                            {
                                certData.KeyType = "RSA " + cert.K.KeysizeinBitsRSA.ToString();
                            }
                            else if (cert.K.KeyType == "ECC")
                            {
                                certData.KeyType = "ECC " + cert.K.KeysizeinBitsECC.ToString();
                            }
                            else
                            {
                                certData.KeyType = "";
                            }
                        }
                        else if (cert.K.Id == "85" && cert.K.Name == "EF.C.ICC.ENC2")
                        {
                            // These special cases show a blank icon, which GetIconColor colours
                            // gray.
                            certData.Icon = "";
                            certData.Subject = cert.K.Name;
                            certData.IssuedBy = "--";
                            certData.Expires = "--";
                        }
                        else if (cert.K.OnlyCertificate)
                        {
                            certData.Icon = "";
                            certData.Subject = cert.K.Name;
                            certData.IssuedBy = "--";
                            certData.Expires = "--";
                        }
                        else if (cert.K != null && cert.K.Aid == "D2760000030D01" ||
                            cert.K != null && cert.K.Aid == "D2760001050002" ||
                            cert.K != null && cert.K.Aid == "D2760000030C01")
                        {
                            certData.Icon = "";
                            certData.Subject = cert.K.Name;
                            certData.IssuedBy = "--";
                            certData.Expires = "--";
                        }
                    }

                    // AID, FID and RNR are upper-cased copies, each left null when the key's value
                    // is null.
                    if (cert.K != null)
                    {
                        if (cert.K.Aid != null)
                        {
                            certData.AID = cert.K.Aid.ToUpper();
                        }
                        if (cert.K.CertificateFile != null)
                        {
                            certData.FID = cert.K.CertificateFile.ToUpper();
                        }
                        if (cert.K.CertificateRecord != null)
                        {
                            certData.RNR = cert.K.CertificateRecord.ToUpper();
                        }
                        // Rank is the only sort key for the table.
                        certData.Rank = cert.K.Rank;
                    }

                    // The colour is derived from the glyph chosen above, so it must be set after
                    // Icon.
                    certData.IconColor = GetIconColor(certData.Icon);

                    // Action flags depend on the CertCache entry and the view model's state, not
                    // on the row text just set.
                    SetCertDataOptions(certData, cert);

                    // Rows are added in MyCerts order; the sort after the loop orders them by Rank
                    // and keeps this order among equal ranks because OrderBy is stable, and
                    // assigning the new list raises PropertyChanged.
                    CertsData.Add(certData);
                }
                // Sort
                CertsData = CertsData.OrderBy(o => o.Rank).ToList();
            }
        }

        /// <summary>
        /// Same row building as the TCOS4 conversion, but against the ContainerInfo map: the record
        /// byte is passed to every lookup, a QES entry with Id 04 has its own blank-icon case, and
        /// D2760000030C01 is not among the listed AIDs.
        /// </summary>
        void CertCacheToCertDataTCOS3()
        {
            CertsData.Clear();
            // The ContainerInfo map is re-read only when CSP use is on and the map is missing or
            // empty.
            if ((UseCSP) || (UseCSP11))
            {
                if (MyContainer == null || MyContainer.Length == 0)
                {
                    MyContainer = ContainerInfo.readContainerInfo(GlobalIni.MyCard);
                }
            }

            if (MyCerts != null)
            {
                foreach (CertCache cert in MyCerts)
                {
                    CertData certData = new CertData();

                    certData.HashCode = cert.GetHashCode();
                    if ((cert.Cert != null) && (cert.K != null))
                    {
                        if (cert.K.KeyType == "RSA")
                        {
                            certData.KeyType = "RSA " + cert.K.KeysizeinBitsRSA.ToString();
                        }
                        else if (cert.K.KeyType == "ECC")
                        {
                            certData.KeyType = "ECC " + cert.K.KeysizeinBitsECC.ToString();
                        }
                        else
                        {
                            certData.KeyType = "";
                        }

                        if (cert.K.OnlyCertificate)
                        {
                            certData.Icon = "\uF0AC";
                            certData.Subject = CertificateManager.GetCNFromSubject(cert.Cert.Subject);
                            certData.IssuedBy = CertificateManager.GetCNFromSubject(cert.Cert.Issuer);
                            certData.Expires = cert.Cert.NotAfter.ToShortDateString();

                        }
                        else
                        {
                            ContainerInfo container = null;
                            if (MyContainer != null)
                            {
                                // The lookup uses CertificateRecordByte for all keys here, with no
                                // 0xFF case for non-record-oriented ones.
                                container = ContainerInfo.getContainerByCertFile(cert.K.Aid, cert.K.CertificateFile, cert.K.CertificateRecordByte, MyContainer.ToArray());

                            }
                            if (container == null)
                            {
                                certData.Icon = "\uF15B";
                                certData.Subject = CertificateManager.GetCNFromSubject(cert.Cert.Subject);
                                certData.IssuedBy = CertificateManager.GetCNFromSubject(cert.Cert.Issuer);
                                certData.Expires = cert.Cert.NotAfter.ToShortDateString();

                            }
                            else
                            {
                                // An entry whose container is not Valid is shown like a
                                // certificate with no container.
                                if (!container.Valid)
                                {
                                    certData.Icon = "\uF15B";
                                    certData.Subject = CertificateManager.GetCNFromSubject(cert.Cert.Subject);
                                    certData.IssuedBy = CertificateManager.GetCNFromSubject(cert.Cert.Issuer);
                                    certData.Expires = cert.Cert.NotAfter.ToShortDateString();

                                }
                                else
                                {
                                    if (container.Default)
                                    {
                                        certData.Icon = "\uF505";
                                        certData.Subject = CertificateManager.GetCNFromSubject(cert.Cert.Subject);
                                        certData.IssuedBy = CertificateManager.GetCNFromSubject(cert.Cert.Issuer);
                                        certData.Expires = cert.Cert.NotAfter.ToShortDateString();

                                    }
                                    else
                                    {
                                        certData.Icon = "\uF5AB";
                                        certData.Subject = CertificateManager.GetCNFromSubject(cert.Cert.Subject);
                                        certData.IssuedBy = CertificateManager.GetCNFromSubject(cert.Cert.Issuer);
                                        certData.Expires = cert.Cert.NotAfter.ToShortDateString();
                                    }
                                }
                            }
                        }
                    }
                    else // cert == null
                    {
                        // A present, non-empty key file gives the gray key glyph and a KeyType, as
                        // in the TCOS4 conversion.
                        if ((cert.K.PrivateFileThere || cert.K.PublicFileThere) && !cert.K.KeyfileEmpty)
                        {
                            certData.Icon = "\uF084";
                            certData.Subject = cert.K.Name;
                            certData.IssuedBy = "--";
                            certData.Expires = "--";
                            if (cert.K.KeyType == "RSA")
                            {
                                certData.KeyType = "RSA " + cert.K.KeysizeinBitsRSA.ToString();
                            }
                            else if (cert.K.KeyType == "ECC")
                            {
                                certData.KeyType = "ECC " + cert.K.KeysizeinBitsECC.ToString();
                            }
                            else
                            {
                                certData.KeyType = "";
                            }
                        }
                        else if (cert.K.Id == "85" && cert.K.Name == "EF.C.ICC.ENC2")
                        {
                            certData.Icon = "";
                            certData.Subject = cert.K.Name;
                            certData.IssuedBy = "--";
                            certData.Expires = "--";
                        }
                        else if (cert.K.Id == "04" && cert.K.Name == "EF.C.ICC.QES")
                        {
                            certData.Icon = "";
                            certData.Subject = cert.K.Name;
                            certData.IssuedBy = "--";
                            certData.Expires = "--";
                        }
                        else if (cert.K.OnlyCertificate)
                        {
                            certData.Icon = "";
                            certData.Subject = cert.K.Name;
                            certData.IssuedBy = "--";
                            certData.Expires = "--";
                        }
                        else if (cert.K != null && cert.K.Aid == "D2760000030D01" || (cert.K != null && cert.K.Aid == "D2760001050002"))
                        {
                            certData.Icon = "";
                            certData.Subject = cert.K.Name;
                            certData.IssuedBy = "--";
                            certData.Expires = "--";
                        }
                    }

                    if (cert.K != null)
                    {
                        if (cert.K.Aid != null)
                        {
                            certData.AID = cert.K.Aid.ToUpper();
                        }
                        if (cert.K.CertificateFile != null)
                        {
                            certData.FID = cert.K.CertificateFile.ToUpper();
                        }
                        if (cert.K.CertificateRecord != null)
                        {
                            certData.RNR = cert.K.CertificateRecord.ToUpper();
                        }
                        certData.Rank = cert.K.Rank;
                    }

                    certData.IconColor = GetIconColor(certData.Icon);

                    SetCertDataOptions(certData, cert);

                    // As in the TCOS4 conversion, the Rank sort after the loop replaces the list
                    // and notifies the view.
                    CertsData.Add(certData);
                }
                // Sort
                CertsData = CertsData.OrderBy(o => o.Rank).ToList();
            }
        }

        #region Icon

        /// <summary>
        /// Maps each icon glyph used by the conversions to its colour. The blank icon gives gray,
        /// while a null Icon, which matches no case label, or any other text gives black.
        /// </summary>
        Microsoft.Maui.Graphics.Color GetIconColor(string text)
        {
            switch (text)
            {
                case "\uF15B": return Microsoft.Maui.Graphics.Colors.Orange;
                case "\uF505": return Microsoft.Maui.Graphics.Colors.DarkGreen;
                case "\uF5AB": return Microsoft.Maui.Graphics.Colors.Green;
                case "\uF084": return Microsoft.Maui.Graphics.Colors.Gray;
                case "\uF0AC": return Microsoft.Maui.Graphics.Colors.Blue;
                case "": return Microsoft.Maui.Graphics.Colors.Gray;
                default: return Microsoft.Maui.Graphics.Colors.Black;
            }
        }

        #endregion

        /// <summary>
        /// Sets each action flag of a row from the entry, the card type, the container map and
        /// whether the process is elevated. Every flag starts false and is turned on only by the
        /// rules below, so a row for which nothing applies offers no action.
        /// </summary>
        void SetCertDataOptions(CertData certData, CertCache c)
        {
            bool entryShowCert = false;
            bool entryImport = false;
            bool entryRegistrieren = false;
            bool entryDeregistrieren = false;
            bool entrySetDefault = false;
            bool entryRefresh = false;
            bool entrySave = false;
            bool entryRenew = false;
            bool entryGenerate = false;
            bool entryRequest = false;
            bool entryDelete = false;

            bool entryCreateRSA2048 = false;
            bool entryCreateRSA3072 = false;
            bool entryCreateECCNist = false;
            bool entryCreateECCBrainpool = false;
            bool entryGAKP = false;
            bool entryDeleteKey = false;


            // Local function that writes the key-creation flags straight into the enclosing
            // method's locals.
            void SetKeyCreationUI(CertCache cert)
            {
                // Signature card 2 entries get no key-creation or key-deletion option, since the
                // return comes before the delete check too.
                if (GlobalIni.MyCard.IsSignatureCard2)
                {
                    return;
                }

                // ToUpper throws on a null KeyType; the caller's catch then keeps the flags set so
                // far and skips the rest.
                if (cert.K.KeyType.ToUpper() == "RSA" && cert.K.Deletable)
                {
                    entryCreateRSA2048 = Util.IsProcessElevated();

                    // The 3072 option is offered only for a key whose current size is already
                    // 3072, while 2048 is offered for each deletable RSA key when elevated.
                    if (cert.K.KeysizeinBitsRSA == 3072)
                    {
                        entryCreateRSA3072 = Util.IsProcessElevated();
                    }
                }
                else if (cert.K.KeyType.ToUpper() == "ECC" && cert.K.Deletable)
                {
                    entryCreateECCNist = Util.IsProcessElevated();
                    entryCreateECCBrainpool = Util.IsProcessElevated();
                }
                else if (GlobalIni.MyCard.IsTCOS4Card)
                {
                    // Reaching this branch needs a key that is neither deletable RSA nor deletable
                    // ECC; GAKP is then consulted only for keys under D2760000030C01 that have no
                    // certificate.
                    if (cert.K.Aid == "D2760000030C01")
                    {
                        if (cert.Cert == null)
                        {
                            entryGAKP = CheckGAKP();
                        }
                    }
                    else
                    {
                        entryGAKP = false;
                    }
                }

                // Key deletion needs no certificate, a deletable key, a non-empty key file and
                // elevation; K?.Deletable == true makes a null key count as not deletable.
                if (cert.Cert == null && cert.K?.Deletable == true && cert.K.KeyfileEmpty == false && Util.IsProcessElevated())
                {
                    entryDeleteKey = true;
                }
            }

            // Key-creation flags are skipped entirely for entries without a KeyInfo.
            if (c.K != null)
            {
                try
                {
                    SetKeyCreationUI(c);
                }
                // If no valid values are set the initialisation of K ist not correct
                catch (System.Exception)
                {
                }
            }


            bool hasCert = c.Cert != null;
            bool hasKey = c.K != null;
            // Request and Generate start from key presence and are then narrowed by the two checks
            // below.
            entryRequest = entryGenerate = hasKey;

            if (c.K.Name == "EF.C.ICC.QES")
            {
                entryRequest = entryGenerate = false;
            }

            // Example: an ECC key without the Signature flag loses both options, while an RSA key
            // keeps them.
            if (c.K != null && c.K.IsRSA == false && c.K.Signature == false)
            {
                entryRequest = entryGenerate = false;
            }

            // Saving the certificate needs both a certificate and an elevated process.
            if (Util.IsProcessElevated())
            {
                entrySave = hasCert;
            }
            else
            {
                entrySave = false;
            }

            // Show and Check depend only on a certificate being present, with no elevation needed.
            entryShowCert = entryRefresh = hasCert;

            // Import depends on a key being present, with no elevation check.
            entryImport = hasKey;


            if (hasCert || hasKey)
            {

                // Delete and Renew need a certificate, elevation and a key that is not
                // certificate-only.
                entryDelete = entryRenew = (!c.K.OnlyCertificate && Util.IsProcessElevated()) && hasCert;
                // An entry whose IdByte is 0xFF can still be deleted when it has a certificate and
                // the process is elevated, even if it is certificate-only.
                if (c.K.IdByte == 0xFF && Util.IsProcessElevated() && hasCert)
                {
                    entryDelete = true;
                }

                // Only the MiniDriverContainerInfo map is consulted here, so while MyZENREREXContainer
                // is null no register, deregister or set-default option is offered, even with
                // UseCSP set.
                if ((UseCSP) || (UseCSP11))
                {
                    if (MyZENREREXContainer != null && c.K != null)
                    {
                        MiniDriverContainerInfo container = null;
                        // Uses the same lookup key as the TCOS4 conversion: the record byte for
                        // record-oriented keys and 0xff otherwise.
                        if (c.K.RecordOriented)
                        {
                            container = MiniDriverContainerInfo.getContainerByCertFile(c.K.Aid, c.K.CertificateFile, c.K.CertificateRecordByte, MyZENREREXContainer);
                        }
                        else
                        {
                            container = MiniDriverContainerInfo.getContainerByCertFile(c.K.Aid, c.K.CertificateFile, 0xff, MyZENREREXContainer);
                        }
                        // Example, elevated: no container entry for a key with a certificate
                        // offers only Register; a valid, non-default container offers Set Default
                        // and Deregister but not Register.
                        if (container == null)
                        {
                            entryRegistrieren = hasCert && Util.IsProcessElevated();
                            entryDeregistrieren = false;
                        }
                        else
                        {
                            // Set Default is offered for any container not yet marked Default,
                            // even an invalid one.
                            entrySetDefault = !container.myCMAP.Default && Util.IsProcessElevated();
                            entryRegistrieren = !container.myCMAP.Valid && Util.IsProcessElevated();
                            entryDeregistrieren = container.myCMAP.Valid && Util.IsProcessElevated();
                        }
                    }
                }

                // For signature cards 2 and 3 all container options are turned off afterwards,
                // whatever the map says.
                if (GlobalIni.MyCard.IsSignatureCard2 || GlobalIni.MyCard.IsSignatureCard3)
                {
                    entrySetDefault = false;
                    entryDeregistrieren = false;
                    entryRegistrieren = false;
                }
            }

            // All flags are written to the row at once, after every rule has run.
            certData.IsEnabledShowCert = entryShowCert;
            certData.IsEnabledImport = entryImport;
            certData.IsEnabledRegistrieren = entryRegistrieren;
            certData.IsEnabledDeregistrieren = entryDeregistrieren;
            certData.IsEnabledMarkDefault = entrySetDefault;
            certData.IsEnabledCheck = entryRefresh;
            certData.IsEnabledSave = entrySave;
            certData.IsEnabledRenew = entryRenew;
            certData.IsEnabledGenerate = entryGenerate;
            certData.IsEnabledRequest = entryRequest;
            certData.IsEnabledDelete = entryDelete;

            certData.IsEnabledCreateRSA2048 = entryCreateRSA2048;
            certData.IsEnabledCreateRSA3072 = entryCreateRSA3072;
            certData.IsEnabledCreateECCNist = entryCreateECCNist;
            certData.IsEnabledCreateECCBrainpool = entryCreateECCBrainpool;
            certData.IsEnabledGAKP = entryGAKP;
            certData.IsEnabledDeleteKey = entryDeleteKey;
        }

        /// <summary>
        /// Reads the GAKP setting from file CSPUniCard.TSECCFG of the CSP.AIDCSP11 application and
        /// caches it in GAKP. A failed XOR check caches false; a failed select or read returns
        /// false without caching, so the next call tries the card again.
        /// </summary>
        private bool CheckGAKP()
        {
            if (GAKP.HasValue)
            {
                return GAKP.Value;
            }
            // SelectMF, the application select and the file select must succeed in this order
            // before the binary read, since each select builds on the one before.
            if (GlobalIni.MyCard.SelectMF().Success && GlobalIni.MyCard.SelectApplicationbyAppID(CSP.AIDCSP11).Success && GlobalIni.MyCard.SelectFilebyID(CSPUniCard.TSECCFG).Success)
            {
                CardResponse crBin = GlobalIni.MyCard.readBinaryFile();
                if (crBin.Success)
                {
                    byte[] buffer = crBin.Response;
                    // The setting counts as enabled when the byte at index 6 equals 2; that value
                    // is stored only after the XOR check passes.
                    bool gakpEnabled = buffer[6] == 2;

                    // On a failed check GAKP is cached as false regardless of the byte read.
                    if (!CSPUniCard.checkXOR(buffer))
                    {
                        GAKP = false;
                        return false;
                    }
                    GAKP = gakpEnabled;
                    return gakpEnabled;
                }
            }

            return false;
        }

        #region PropertyChanged
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Assigns and raises PropertyChanged only when the value differs by object.Equals. Arrays
        /// and lists compare by reference, so assigning a new instance notifies while changing the
        /// contents of the current one does not.
        /// </summary>
        private bool SetProperty<T>(ref T storage, T value, [CallerMemberName] string propertyName = null)
        {
            if (object.Equals(storage, value))
            {
                return false;
            }

            storage = value;
            this.OnPropertyChanged(propertyName);
            return true;
        }

        /// <summary>
        /// The property name defaults to the calling member's name through CallerMemberName.
        /// </summary>
        protected void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
        #endregion

        /// <summary>
        /// One table row. Only RowColor raises PropertyChanged; the other properties are plain
        /// auto-properties filled before the row is added to CertsData, so later changes to them
        /// are not seen by a bound view.
        /// </summary>
        public class CertData : INotifyPropertyChanged
        {
            public int Rank { get; set; }
            /// <summary>
            /// Hash code of the CertCache entry the row was built from.
            /// </summary>
            public int HashCode { get; set; }

            public string Icon { get; set; }
            public Microsoft.Maui.Graphics.Color IconColor { get; set; }
            public string Subject { get; set; }
            public string IssuedBy { get; set; }
            public string Expires { get; set; }
            public string AID { get; set; }
            public string FID { get; set; }
            /// <summary>
            /// Upper-cased certificate record of the key, null when the key has none.
            /// </summary>
            public string RNR { get; set; }

            public bool IsEnabledRegistrieren { get; set; }
            public bool IsEnabledDeregistrieren { get; set; }
            public bool IsEnabledMarkDefault { get; set; }
            public bool IsEnabledCheck { get; set; }
            public bool IsEnabledSave { get; set; }
            public bool IsEnabledRenew { get; set; }
            public bool IsEnabledGenerate { get; set; }
            public bool IsEnabledRequest { get; set; }
            public bool IsEnabledDelete { get; set; }

            public bool IsEnabledCreateRSA2048 { get; set; }
            public bool IsEnabledCreateRSA3072 { get; set; }
            public bool IsEnabledCreateECCNist { get; set; }
            public bool IsEnabledCreateECCBrainpool { get; set; }
            public bool IsEnabledGAKP { get; set; }
            public bool IsEnabledDeleteKey { get; set; }

            public bool IsEnabledShowCert { get; set; }
            public bool IsEnabledImport { get; set; }
            public string KeyType { get; set; }


            private Microsoft.Maui.Graphics.Color rowColor;
            public Microsoft.Maui.Graphics.Color RowColor
            {
                get => rowColor;
                set => SetProperty(ref rowColor, value);
            }

            /// <summary>
            /// Takes the initial row background from the background setter of the DataGrid style in
            /// the application resources, falling back to Transparent. Application.Current must
            /// exist and the DataGrid resource must be a Style, since it is cast directly.
            /// </summary>
            public CertData()
            {
                Microsoft.Maui.Graphics.Color color = Microsoft.Maui.Graphics.Colors.Transparent; // Default

                var dataGridStyle = (Microsoft.Maui.Controls.Style)Microsoft.Maui.Controls.Application.Current.Resources["DataGrid"];
                // Only a setter for BackgroundColorProperty is considered; with none, the row
                // stays Transparent.
                var backgroundSetter = dataGridStyle.Setters.FirstOrDefault(s => s.Property == Microsoft.Maui.Controls.VisualElement.BackgroundColorProperty);
                if (backgroundSetter != null)
                {
                    if (backgroundSetter.Value is Microsoft.Maui.Graphics.Color fixedColor)
                    {
                        color = fixedColor;
                    }
                    else if (backgroundSetter.Value is Microsoft.Maui.Controls.Xaml.AppThemeBindingExtension themeBinding)
                    {
                        // A theme binding is resolved once, for the theme active at construction,
                        // so a later theme change does not update RowColor.
                        var valueForTheme = Microsoft.Maui.Controls.Application.Current.RequestedTheme == Microsoft.Maui.ApplicationModel.AppTheme.Dark
                            ? themeBinding.Dark : themeBinding.Light;

                        if (valueForTheme is Microsoft.Maui.Graphics.Color themedColor)
                        {
                            color = themedColor;
                        }
                        else if (valueForTheme is Microsoft.Maui.Controls.Xaml.DynamicResourceExtension dynamicResource)
                        {
                            // A dynamic resource inside the binding is looked up by key in the
                            // application resources; a missing key or a value that is not a Color
                            // leaves Transparent.
                            if (Microsoft.Maui.Controls.Application.Current.Resources.TryGetValue(dynamicResource.Key, out var resourceValue) &&
                                resourceValue is Microsoft.Maui.Graphics.Color resolvedColor)
                            {
                                color = resolvedColor;
                            }
                        }
                    }
                }

                // No handler can be attached yet inside the constructor, so the event raised here
                // reaches no one and only the stored value matters.
                RowColor = color;
            }

            public event PropertyChangedEventHandler PropertyChanged;

            /// <summary>
            /// Same compare-then-notify pattern as the view model's SetProperty, used here only by
            /// RowColor.
            /// </summary>
            private bool SetProperty<T>(ref T storage, T value, [CallerMemberName] string propertyName = null)
            {
                if (object.Equals(storage, value))
                {
                    return false;
                }

                storage = value;
                this.OnPropertyChanged(propertyName);
                return true;
            }

            protected void OnPropertyChanged([CallerMemberName] string propertyName = null)
            {
                this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
            }
        }
    }
}
