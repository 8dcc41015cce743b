/*
 * Gathers the smart card minidriver's configuration into label and value rows and changes that
 * configuration. Refresh rebuilds MyValues from scratch. On Windows it first reads the driver's
 * native and WOW6432 registry keys, the Calais card registrations and the driver DLL versions. On
 * any platform it then reads the cache and id files and the key generation config from the card.
 * Reading also sets the Reg* and KeyGen properties, which some setters compare against before
 * writing; after a write, each setter calls Refresh so rows and properties follow what was stored.
 * CreateProtocol and ReadKey build a separate XML report from the same registry trees and DLL
 * paths.
 */
using libPCSC;
using libSmartCard;
using libSmartCard.Utility;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security.AccessControl;
using System.Xml;

namespace CardManager.Classes
{
    public class BaseCSP4Config
    {
        /// <summary>
        /// Receives the error notifications from registry writes and the info notifications from
        /// the cache mode setters.
        /// </summary>
        public NotificationView NotificationView { get; set; }

        /// <summary>
        /// Card read by CheckCardCF and CheckGAKPcfg on every Refresh, and written by UpdateCardCF
        /// and SetGAKP.
        /// </summary>
        public SmartCard MyCard { get; set; }
        public VersionInformation MyVersion { get; set; }
        /// <summary>
        /// Rows shown to the user; their order follows the order of the reads in Refresh.
        /// </summary>
        public List<KeyValuePair<string,string>> MyValues { get; set; }

        /// <summary>
        /// True only when the native key's MSCP usePinPad value equals TRUE ignoring case; the
        /// WOW6432 value never changes it.
        /// </summary>
        public bool RegPinPad { get; set; }
        /// <summary>
        /// True when LogLevel is "2"; when both keys hold LogLevel, the WOW6432 one is read second
        /// and decides.
        /// </summary>
        public bool RegLogLevel { get; set; }
        /// <summary>
        /// True when CardCache parses to 1 or more; it has no row of its own in MyValues.
        /// </summary>
        public bool RegTCOSCacheMode { get; set; }
        /// <summary>
        /// Driver cache mode 1 to 3; ReadRegistry resets it to 3 and keeps 3 for missing,
        /// non-numeric or out-of-range values.
        /// </summary>
        public int RegCacheMode { get; set; }
        /// <summary>
        /// Set by CheckGAKPcfg from byte 6 of the card config file, only when that file's XOR check
        /// passes; otherwise it keeps its last value.
        /// </summary>
        public bool KeyGen { get; set; }
        /// <summary>
        /// Pin cache mode 0 to 3; 0 also stands for a missing, non-numeric or out-of-range UserPCP
        /// value.
        /// </summary>
        public int RegPinCacheMode { get; set; }

        /// <summary>
        /// The 64 bit driver DLL lives in System32 and the 32 bit one in SysWOW64;
        /// AddDriverFileInfo reports both.
        /// </summary>
        string FileNamex64 = @"C:\Windows\System32\minidrivertcos64.dll";
        string FileNamex86 = @"C:\Windows\SysWOW64\minidrivertcos.dll";
        /// <summary>
        /// Native driver key under HKLM; writes go here and, on a 64 bit system with a Wow6432Node
        /// key, also to the WOW6432 path with the same suffix.
        /// </summary>
        string CyteNoReg = @"Software\CyteNo\MiniDriverTCOS";
        string CyteNoRegWOW = @"Software\Wow6432Node\CyteNo\MiniDriverTCOS";
        /// <summary>
        /// Ends with a backslash so a card name from the fields below can be appended to test that
        /// card's registration.
        /// </summary>
        string SmartCardsReg = @"SOFTWARE\Microsoft\Cryptography\Calais\SmartCards\";
        /// <summary>
        /// Calais cache key whose Cache value ClearGlobalCache deletes.
        /// </summary>
        string CacheReg = @"SOFTWARE\Microsoft\Cryptography\Calais\Cache\";
        string Tcos23 = @"T-PritaZo TCOS 2.3";
        string Tcos23d = @"T-PritaZo TCOS 2.3 DI";
        string Tcos3 = @"T-PritaZo TCOS 3";

        /// <summary>
        /// Defaults are set before Refresh, which overwrites only those properties whose registry
        /// values it finds; KeyGen stays false until the card config is read successfully.
        /// </summary>
        public BaseCSP4Config(NotificationView notificationView, SmartCard myCard, VersionInformation myVersion)
        {
            this.NotificationView = notificationView;
            this.MyCard = myCard;
            this.MyVersion = myVersion;
            this.MyValues = new List<KeyValuePair<string,string>>();
            this.RegPinPad = false;
            this.RegLogLevel = false;
            // 3 is the same fallback ReadRegistry uses for a missing or invalid cacheMode.
            this.RegCacheMode = 3;
            this.RegPinCacheMode = 0;
            this.RegTCOSCacheMode = false;
            this.Refresh();
        }

        /// <summary>
        /// Refresh data from registry, file system and card
        /// </summary>
        public void Refresh()
        {
            // Cleared first so repeated calls don't duplicate rows.
            MyValues.Clear();
            // The driver's registry values and files exist only on Windows.
            if (Util.IsWindows())
            {
                ReadRegistry();
                AddDriverFileInfo();
            }
            // The card checks sit outside the Windows test, so card rows appear on every platform.
            CheckCardCF();
            CheckGAKPcfg();
        }

        /// <summary>
        /// Read the MiniDriver registry keys
        /// </summary>
        private void ReadRegistry()
        {
            // Both views are opened independently; a null key is skipped below and its presence
            // row shows False.
            RegistryKey RegCyteNo = Registry.LocalMachine.OpenSubKey(CyteNoReg);
            RegistryKey RegCyteNoWow = Registry.LocalMachine.OpenSubKey(CyteNoRegWOW);
            MyValues.Add(new KeyValuePair<string, string>("T-System Registry Pfad vorhanden", (RegCyteNo != null).ToString()));
            MyValues.Add(new KeyValuePair<string, string>("T-System Registry Pfad WOW6432 vorhanden", (RegCyteNoWow != null).ToString()));

            if (RegCyteNo != null)
            {
                // A missing LogLevel adds no row and leaves RegLogLevel as it was; any value other
                // than "2" clears it.
                string sLogLevel = (string)RegCyteNo.GetValue("LogLevel");
                if (sLogLevel != null)
                {
                    MyValues.Add(new KeyValuePair<string, string>("LogLevel", sLogLevel));

                    if (sLogLevel == "2")
                    {
                        RegLogLevel = true;
                    }
                    else
                    {
                        RegLogLevel = false;
                    }
                }

                // Reset before parsing so each Refresh starts from 3. Example: "2" gives 2, while
                // "0", "7" or "abc" (FormatException swallowed) all leave 3.
                RegCacheMode = 3;
                string cache = (string)RegCyteNo.GetValue("cacheMode");
                if (cache != null)
                {
                    int cacheint = 0;
                    try
                    {
                        cacheint = Convert.ToInt32(cache);
                        if ((cacheint > 0) && (cacheint <= 3))
                        {
                            RegCacheMode = cacheint;
                        }
                    }
                    catch(Exception) { }
                }
                // Mode 3 and any other value fall to the default label, so the native key always
                // gets a Cache Mode row.
                switch (RegCacheMode)
                {
                    case 1:
                        MyValues.Add(new KeyValuePair<string, string>("Cache Mode", "CACHE_MODE_GLOBAL_CACHE"));
                        break;
                    case 2:
                        MyValues.Add(new KeyValuePair<string, string>("Cache Mode", "CACHE_MODE_SESSION_ONLY"));
                        break;
                    default:
                        MyValues.Add(new KeyValuePair<string, string>("Cache Mode", "CACHE_MODE_NO_CACHE"));
                        break;
                }

                string user = (string)RegCyteNo.GetValue("UserPCP");
                // Reset before reading, so that a missing value shows and counts as mode 0.
                RegPinCacheMode = 0;
                if (user != null)
                {
                    int pincachemode = 0;
                    try
                    {
                        pincachemode = Convert.ToInt32(user);
                        if ((pincachemode > 0) && (pincachemode <= 3))
                        {
                            RegPinCacheMode = pincachemode;
                        }
                    }
                    catch(Exception) { }
                }
                // Example: UserPCP "3" shows AlwaysPrompt; "9" keeps 0 and shows Normal.
                switch (RegPinCacheMode)
                {
                    case 1:
                        MyValues.Add(new KeyValuePair<string, string>("Pin Cache Mode", "Timed"));
                        break;
                    case 2:
                        MyValues.Add(new KeyValuePair<string, string>("Pin Cache Mode", "None"));
                        break;
                    case 3:
                        MyValues.Add(new KeyValuePair<string, string>("Pin Cache Mode", "AlwaysPrompt"));
                        break;
                    case 0:
                    default:
                        MyValues.Add(new KeyValuePair<string, string>("Pin Cache Mode", "Normal"));
                        break;
                }

                // A missing CardCache leaves RegTCOSCacheMode unchanged; a non-numeric one clears
                // it, and "2" sets it.
                string cachecard = (string)RegCyteNo.GetValue("CardCache");
                if (cachecard != null)
                {
                    int cachecardmode = 0;
                    RegTCOSCacheMode = false;
                    try
                    {
                        cachecardmode = Convert.ToInt32(cachecard);
                        RegTCOSCacheMode = (cachecardmode >= 1);
                    }
                    catch (Exception) { }
                }

                // Without an MSCP subkey there is no PinPad row and RegPinPad keeps its previous
                // value.
                RegistryKey MSCP = RegCyteNo.OpenSubKey("MSCP");
                if (MSCP != null)
                {
                    string usepinpad = (string)MSCP.GetValue("usePinPad");
                    if (usepinpad != null)
                    {
                        MyValues.Add(new KeyValuePair<string, string>("PinPad-Unterstützung", usepinpad));
                        // ToUpper makes "true", "True" and "TRUE" all count as on.
                        RegPinPad = (usepinpad.ToUpper() == "TRUE");
                    }
                    else
                    {
                        MyValues.Add(new KeyValuePair<string, string>("PinPad-Unterstützung", "-"));
                        RegPinPad = false;
                    }
                    MSCP.Close();
                }
                RegCyteNo.Close();
            }

            // The WOW6432 branch mostly adds display rows suffixed WOW6432; only LogLevel also
            // updates a property.
            if (RegCyteNoWow != null)
            {
                string sLogLevel = (string)RegCyteNoWow.GetValue("LogLevel");
                if (sLogLevel != null)
                {
                    MyValues.Add(new KeyValuePair<string, string>("LogLevel WOW6432", sLogLevel));

                    if (sLogLevel == "2")
                    {
                        RegLogLevel = true;
                    }
                    else
                    {
                        RegLogLevel = false;
                    }
                }

                // A missing value becomes "3" and shows no cache. Unlike the native branch, an
                // out-of-range number shows UNKNOWN!, and non-numeric text throws in Convert and
                // adds no row at all.
                string cache = (string)RegCyteNoWow.GetValue("cacheMode");
                if (cache == null)
                {
                    cache = "3";
                }
                try
                {
                    int cachemode = Convert.ToInt32(cache);
                    switch (cachemode)
                    {
                        case 1:
                            MyValues.Add(new KeyValuePair<string, string>("Cache Mode WOW6432", "CACHE_MODE_GLOBAL_CACHE"));
                            break;
                        case 2:
                            MyValues.Add(new KeyValuePair<string, string>("Cache Mode WOW6432", "CACHE_MODE_SESSION_ONLY"));
                            break;
                        case 3:
                            MyValues.Add(new KeyValuePair<string, string>("Cache Mode WOW6432", "CACHE_MODE_NO_CACHE"));
                            break;
                        default:
                            MyValues.Add(new KeyValuePair<string, string>("Cache Mode WOW6432", "UNKNOWN!"));
                            break;
                    }
                }
                catch(Exception) { };

                // A missing UserPCP becomes "0" and shows Normal; other values follow the same
                // rules as cacheMode above.
                string user = (string)RegCyteNoWow.GetValue("UserPCP");
                if (user == null)
                {
                    user = "0";
                }
                try
                {
                    int pincachemode = Convert.ToInt32(user);
                    switch (pincachemode)
                    {
                        case 0:
                            MyValues.Add(new KeyValuePair<string, string>("Pin Cache Mode WOW6432", "Normal"));
                            break;
                        case 1:
                            MyValues.Add(new KeyValuePair<string, string>("Pin Cache Mode WOW6432", "Timed"));
                            break;
                        case 2:
                            MyValues.Add(new KeyValuePair<string, string>("Pin Cache Mode WOW6432", "None"));
                            break;
                        case 3:
                            MyValues.Add(new KeyValuePair<string, string>("Pin Cache Mode WOW6432", "AlwaysPrompt"));
                            break;
                        default:
                            MyValues.Add(new KeyValuePair<string, string>("Pin Cache Mode WOW6432", "Unknown!"));
                            break;
                    }
                }
                catch (Exception) { };

                RegistryKey MSCP = RegCyteNoWow.OpenSubKey("MSCP");
                if (MSCP != null)
                {
                    string usepinpad = (string)MSCP.GetValue("usePinPad");
                    // Shows "-" when usePinPad is missing; RegPinPad is not touched here.
                    MyValues.Add(new KeyValuePair<string, string>("PinPad-Unterstützung WOW6432", (usepinpad != null) ? usepinpad : "-"));
                    MSCP.Close();
                }
                RegCyteNoWow.Close();
            }

            // A using block accepts a null key, so an unregistered card name simply shows False.
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(SmartCardsReg + Tcos23))
                MyValues.Add(new KeyValuePair<string, string>(Tcos23 + " Registrierung", (key != null).ToString()));
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(SmartCardsReg + Tcos23d))
                MyValues.Add(new KeyValuePair<string, string>(Tcos23d + " Registrierung", (key != null).ToString()));
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(SmartCardsReg + Tcos3))
                MyValues.Add(new KeyValuePair<string, string>(Tcos3 + " Registrierung", (key != null).ToString()));
        }

        /// <summary>
        /// Add all file information to list
        /// </summary>
        private void AddDriverFileInfo()
        {
            // Each existing DLL adds four rows (presence, path, file version and debug flag); a
            // missing one adds only the presence row with Nein.
            if (File.Exists(FileNamex86))
            {
                MyValues.Add(new KeyValuePair<string, string>("32bit Treiber vorhanden", "Ja"));
                MyValues.Add(new KeyValuePair<string, string>("32bit Treiber Datei", FileNamex86));
                FileVersionInfo FileVersionx86 = FileVersionInfo.GetVersionInfo(FileNamex86);
                MyValues.Add(new KeyValuePair<string, string>("32bit Treiber Dateiversion", FileVersionx86.FileVersion));
                MyValues.Add(new KeyValuePair<string, string>("32bit Datei enthält Debug - Informationen", FileVersionx86.IsDebug.ToString()));
            }
            else
            {
                MyValues.Add(new KeyValuePair<string, string>("32bit Treiber vorhanden", "Nein"));
            }
            if (File.Exists(FileNamex64))
            {
                MyValues.Add(new KeyValuePair<string, string>("64bit Treiber vorhanden", "Ja"));
                MyValues.Add(new KeyValuePair<string, string>("64bit Treiber Datei", FileNamex64));
                FileVersionInfo FileVersionx64 = FileVersionInfo.GetVersionInfo(FileNamex64);
                MyValues.Add(new KeyValuePair<string, string>("64bit Treiber Dateiversion", FileVersionx64.FileVersion));
                MyValues.Add(new KeyValuePair<string, string>("64bit Datei enthält Debug - Informationen", FileVersionx64.IsDebug.ToString()));
            }
            else
            {
                MyValues.Add(new KeyValuePair<string, string>("64bit Treiber vorhanden", "Nein"));
            }

        }

        /// <summary>
        /// Write the driver registry key (32bit and if necessary 64bit as well)
        /// </summary>
        private bool WriteRegStringCyteNo(string ValueName, string Value)
        {
            // An empty suffix targets the driver key itself rather than a subkey.
            return WriteRegStringCyteNo("", ValueName, Value);
        }

        /// <summary>
        /// Key is appended as is, so a subkey suffix must start with a backslash, as SetPinPad's
        /// "\MSCP" does.
        /// </summary>
        private bool WriteRegStringCyteNo(string Key, string ValueName, string Value)
        {
            bool bSuccess = WriteRegString(CyteNoReg + Key, ValueName, Value);

            // Opened only to test that the Wow6432Node key exists, then closed right away.
            RegistryKey OWow6432 = Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node");
            if (Environment.Is64BitOperatingSystem && (OWow6432 != null))
            {
                OWow6432.Close();
                // The non-short-circuiting &= still runs the WOW6432 write when the native one
                // failed; the result is true only if both writes succeeded.
                bSuccess &= WriteRegString(CyteNoRegWOW + Key, ValueName, Value);
            }
            return bSuccess;
        }

        /// <summary>
        /// Write a registry key
        /// </summary>
        private bool WriteRegString(string Key, string ValueName, string Value)
        {
            try
            {
                string s = Environment.UserDomainName + @"\" + Environment.UserName;

                RegistrySecurity regSecurity = new RegistrySecurity();
                regSecurity.AddAccessRule(new RegistryAccessRule(s, RegistryRights.SetValue | RegistryRights.CreateSubKey | RegistryRights.ReadPermissions | RegistryRights.ChangePermissions, AccessControlType.Deny));

                // OpenSubKey never creates keys, so a missing key leads to the error notification
                // and false; if the process lacks the requested rights, the open throws and the
                // catch below reports it.
                RegistryKey registryKey = Registry.LocalMachine.OpenSubKey(Key, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree, RegistryRights.SetValue | RegistryRights.CreateSubKey | RegistryRights.ReadPermissions | RegistryRights.ChangePermissions);
                if (registryKey != null)
                {
                    // Stored as a string value, the form ReadRegistry casts back to string.
                    registryKey.SetValue(ValueName, Value, RegistryValueKind.String);
                }
                else
                {
                    Notification error = new Notification(LocalizationResourceManager.Instance["RegistryKeyOpenError_Message"].ToString(), true, NotificationType.Fail);
                    this.NotificationView.Show(error);
                    return false;
                }
                registryKey.Close();

                return true;
            }
            catch (Exception)
            {
                Notification error = new Notification(LocalizationResourceManager.Instance["RegistryError_Message"].ToString(), true, NotificationType.Fail);
                this.NotificationView.Show(error);
                return false;
            }
        }

        public void CheckCardCF()
        {

            // Only TCOS4 cards are read here; other cards add no CardCF or CardId rows.
            if (this.MyCard.IsTCOS4Card)
            {
                // The empty directory name addresses the root of the card's virtual file system.
                byte[] cardcf = tcosVFS.readFile(MyCard, "", "cardcf");
                string d = HelperClass.HexValuesToHexString(cardcf);
                // Taking two hex characters per byte, byte 0 is the version and byte 1 the pin
                // freshness, while bytes 2-3 and 4-5 are shown high byte first. Example: bytes 01
                // 05 34 12 78 56 give version 01, pin 05, container 1234 and file 5678.
                if (cardcf.Length >= 6)
                {
                    MyValues.Add(new KeyValuePair<string, string>("CardCF Version", d.Substring(0, 2)));
                    MyValues.Add(new KeyValuePair<string, string>("CardCF Pin Freshness", d.Substring(2, 2)));
                    MyValues.Add(new KeyValuePair<string, string>("CardCF Container Freshness", d.Substring(6, 2) + d.Substring(4, 2)));
                    MyValues.Add(new KeyValuePair<string, string>("CardCF File Freshness", d.Substring(10, 2) + d.Substring(8, 2)));
                }

                byte[] cardid = tcosVFS.readFile(MyCard, "", "cardid");
                d = HelperClass.HexValuesToHexString(cardid);
                // The whole cardid file is shown as one hex string.
                if (cardid.Length >= 0)
                {
                    MyValues.Add(new KeyValuePair<string, string>("CardId", d));
                }
            }
        }

        /// <summary>
        /// Check the GAKP configuration (if the on card key creation option is used)
        /// </summary>
        public void CheckGAKPcfg()
        {
            // The three selects must succeed in this order to reach the config file; any failure
            // returns without rows and leaves KeyGen unchanged.
            if (!MyCard.SelectMF().Success)
                return;

            if (!MyCard.SelectApplicationbyAppID(CSP.AIDCSP11).Success)
                return;

            if (!MyCard.SelectFilebyID(CSPUniCard.TSECCFG).Success)
                return;

            CardResponse response = MyCard.readBinaryFile();
            if (response.Success)
            {
                byte[] result = response.Response;

                // Byte 6 equal to 2 marks on-card key generation as active; any other value counts
                // as inactive.
                bool KeyGenactive = (result[6] == 2);
                // On a failed XOR check only the Nein row is added, and KeyGen keeps its last
                // value.
                if (!CSPUniCard.checkXOR(result))
                {
                    MyValues.Add(new KeyValuePair<string, string>("GAKP config ok", "Nein"));
                    return;
                }
                else
                {
                    MyValues.Add(new KeyValuePair<string, string>("GAKP config ok", "Ja"));

                    if (KeyGenactive)
                    {
                        MyValues.Add(new KeyValuePair<string, string>("GAKP Setting", "KeyGen aktiv"));
                        KeyGen = true;
                    }
                    else
                    {
                        MyValues.Add(new KeyValuePair<string, string>("GAKP Setting", "KeyGen nicht aktiv"));
                        KeyGen = false;
                    }
                }
            }
        }

        /// <summary>
        /// Set use PinPad
        /// </summary>
        /// <param name="bActivate"></param>
        public void SetPinPad(bool bActivate)
        {
            // The write result is not checked; Refresh rereads the registry, so RegPinPad shows
            // what was actually stored.
            if (bActivate)
            {
                // Writes the MSCP subkey of the driver key; "true" and "false" match the
                // case-insensitive check in ReadRegistry.
                WriteRegStringCyteNo(@"\MSCP", "usePinPad", "true");
            }
            else
            {
                WriteRegStringCyteNo("\\MSCP", "usePinPad", "false");
            }
            Refresh();
        }

        public void SetLogLevel(bool bActivate)
        {
            if (bActivate)
            {
                // Enabling writes level 2, the only value ReadRegistry treats as on, plus a fixed
                // log directory; disabling writes 0 and leaves LogPath in place.
                WriteRegStringCyteNo("LogLevel", "2");
                WriteRegStringCyteNo("LogPath", @"c:\temp\minidrivertcos");
            }
            else
            {
                WriteRegStringCyteNo("LogLevel", "0");
            }
            Refresh();
        }

        public void SetTCOSCacheMode(bool bActivate)
        {
            if (bActivate)
            {
                // The info notification appears only when all views were written; a failed write
                // has already shown its own error.
                if (WriteRegStringCyteNo("CardCache", "1"))
                {
                    Notification bar = new Notification(LocalizationResourceManager.Instance["ChangeTCOSCacheModeInfo_Message"].ToString(), true, NotificationType.Info);
                    this.NotificationView.Show(bar);
                }
            }
            else
            {
                if (WriteRegStringCyteNo("CardCache", "0"))
                {
                    Notification bar = new Notification(LocalizationResourceManager.Instance["ChangeTCOSCacheModeInfo_Message"].ToString(), true, NotificationType.Info);
                    this.NotificationView.Show(bar);
                }
            }
            Refresh();
        }

        public void SetCacheMode(int Mode)
        {
            // ReadRegistry also reports 3 for a missing or invalid value, so an equal 3 doesn't
            // show that 3 is stored, and mode 3 is written every time; any other equal mode
            // returns without writing or refreshing.
            if ((RegCacheMode == Mode) && (Mode != 3))
            {
                return;
            }
            // Stored as decimal text, for example 2 becomes "2", which Convert.ToInt32 reads back.
            if (WriteRegStringCyteNo("cacheMode", Mode.ToString()))
            {
                Notification bar = new Notification(LocalizationResourceManager.Instance["ChangePinChacheModeInfo_Message"].ToString(), true, NotificationType.Info);
                this.NotificationView.Show(bar);
            }
            Refresh();
        }

        public void UpdateCardCF()
        {
            // TCOS4 cards and cards whose type string is "IDKey 1.0" use different updaters; any
            // other card is left unchanged, but Refresh still runs.
            if (MyCard.IsTCOS4Card)
            {
                CSPUniCard.updateCacheFile(MyCard);
            }
            else if (MyCard.getCardType() == "IDKey 1.0")
            {
                CSP.updateCacheFile(MyCard);
            }
            Refresh();
        }

        public bool ClearGlobalCache()
        {
            // Opened writable because deleting a value needs write access; the method returns true
            // whenever it returns, and any error leaves it as an exception.
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(CacheReg, true))
                key.DeleteValue("Cache");
            return true;
        }

        /// <summary>
        /// Follows the same selection path as CheckGAKPcfg, then refreshes like every setter, so
        /// KeyGen shows the state just written.
        /// </summary>
        public void SetGAKP(bool bActive)
        {
            // Same three-step select as CheckGAKPcfg; if any step fails, nothing is written and
            // there is no refresh.
            if (!MyCard.SelectMF().Success)
                return;

            if (!MyCard.SelectApplicationbyAppID(CSP.AIDCSP11).Success)
                return;

            if (!MyCard.SelectFilebyID(CSPUniCard.TSECCFG).Success)
                return;

            if (bActive)
            {
                // Writes into the file left selected above; the write result is not checked, and
                // Refresh reads the state back through CheckGAKPcfg.
                MyCard.writeBinaryFile(CSPUniCard.ActivateGAKP());
            }
            else
            {
                MyCard.writeBinaryFile(CSPUniCard.DeactivateGAKP());
            }
            Refresh();
        }

        public void SetPinCacheMode(int Mode)
        {
            // Returns without writing when Mode equals the last read value, which is 0 also when
            // UserPCP is missing or invalid.
            if (RegPinCacheMode == Mode)
            {
                return;
            }
            // Stored as decimal text, so 3 becomes "3".
            if (WriteRegStringCyteNo("UserPCP", Mode.ToString()))
            {
                Notification bar = new Notification(LocalizationResourceManager.Instance["ChangePinChacheModeInfo_Message"].ToString(), true, NotificationType.Info);
                this.NotificationView.Show(bar);
            }
            Refresh();
        }

        /// <summary>
        /// Builds an XML report with one element per driver DLL path, plus recursive dumps of the
        /// CyteNo and Calais SmartCards registry trees. The returned node belongs to a document
        /// that is local to this method.
        /// </summary>
        public System.Xml.XmlNode CreateProtocol()
        {
            try
            {
                // Three DLL paths are checked here, one more than AddDriverFileInfo; each becomes
                // an element named by its encoded path.
                string[] DLLs = new string[] { @"C:\Windows\System32\minidrivertcos.dll", @"C:\Windows\SysWoW64\minidrivertcos.dll", @"C:\Windows\System32\minidrivertcos64.dll" };
                XmlNode root, Child, Driver;
                XmlAttribute Att;
                string tsys = @"Software\CyteNo\";
                string microsoft = @"SOFTWARE\Microsoft\Cryptography\Calais\SmartCards\";

                using RegistryKey KeyTsys = Registry.LocalMachine.OpenSubKey(tsys);
                using RegistryKey KeyMicrosoft = Registry.LocalMachine.OpenSubKey(microsoft);

                XmlDocument doc = new XmlDocument();
                root = doc.CreateElement(XmlConvert.EncodeName("InstallationProtocol"));

                Driver = doc.CreateElement(XmlConvert.EncodeName("DriverFiles"));

                foreach (string file in DLLs)
                {
                    // EncodeName escapes characters such as the colon and backslashes in the path,
                    // so the result is a legal element name.
                    Child = doc.CreateElement(XmlConvert.EncodeName(file));

                    // Exists is set for every path; the version and debug attributes are added
                    // only for files that are present.
                    Att = doc.CreateAttribute("Exists");
                    Att.InnerText = File.Exists(file).ToString();
                    Child.Attributes.Append(Att);

                    if (File.Exists(file))
                    {
                        FileVersionInfo FileVersion = FileVersionInfo.GetVersionInfo(file);

                        Att = doc.CreateAttribute("FileVersion");
                        Att.InnerText = FileVersion.FileVersion;
                        Child.Attributes.Append(Att);

                        Att = doc.CreateAttribute("ProductVersion");
                        Att.InnerText = FileVersion.ProductVersion;
                        Child.Attributes.Append(Att);

                        Att = doc.CreateAttribute("Debug");
                        Att.InnerText = FileVersion.IsDebug.ToString();
                        Child.Attributes.Append(Att);

                    }
                    Driver.AppendChild(Child);
                }
                root.AppendChild(Driver);

                Child = doc.CreateElement(XmlConvert.EncodeName("CyteNoRegistry"));
                // ReadKey returns null for a missing key, which AppendChild rejects, so a missing key
                // leaves its element empty.
                if (KeyTsys != null) Child.AppendChild(ReadKey(KeyTsys, doc));
                root.AppendChild(Child);

                Child = doc.CreateElement(XmlConvert.EncodeName("MicrosoftRegistry"));
                if (KeyMicrosoft != null) Child.AppendChild(ReadKey(KeyMicrosoft, doc));
                root.AppendChild(Child);
                // The using declarations dispose both registry keys when the method returns, after
                // ReadKey has walked them.
                return root;
            }
            catch
            {
                // The rethrow keeps the original stack, so a failure reaches the caller unchanged
                // and no partial report is returned.
                throw;
            }
        }

        public System.Xml.XmlNode ReadKey(RegistryKey k, XmlDocument doc)
        {
            // Null input gives null output, so a caller appending the result must test its input
            // first, as CreateProtocol does.
            if ((k == null) || (doc == null))
                return null;

            XmlNode root;

            // Name holds the full key path starting at the hive, and EncodeName escapes its
            // backslashes so it can be used as an element name.
            root = doc.CreateElement(XmlConvert.EncodeName(k.Name));

            foreach (string val in k.GetValueNames())
            {
                // The unnamed default value is skipped, since an empty string is not a valid
                // attribute name.
                if (val != "")
                {
                    XmlAttribute att = doc.CreateAttribute(XmlConvert.EncodeName(val));
                    // String values are copied as text and binary values as hex; other kinds, such
                    // as DWORD, produce an attribute with empty text.
                    if (k.GetValueKind(val) == RegistryValueKind.String)
                    {
                        att.InnerText += (string)k.GetValue(val);
                    }
                    else if (k.GetValueKind(val) == RegistryValueKind.Binary)
                    {
                        att.InnerText += SBConvert.HexValuesToHexString((byte[])k.GetValue(val));
                    }
                    root.Attributes.Append(att);
                }
            }

            // Each subkey recurses depth first and becomes a child element, so the XML mirrors the
            // registry tree; each subkey is disposed once its subtree is built.
            foreach (string subkey in k.GetSubKeyNames())
            {
                using RegistryKey sub = k.OpenSubKey(subkey);
                root.AppendChild(ReadKey(sub, doc));
            }
            return root;
        }
    }
}
