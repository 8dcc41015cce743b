using CardManager.Classes;
using libSmartCard;
using libSmartCard.Utility;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace CardManager.ViewModels
{
    /// <summary>
    /// View model of the PKCS#15 page: finds the PKCS#15 application (DF15) on the card, lists the
    /// objects of its directory files, and creates or deletes it with the scripts of
    /// PKCS15ScriptPartsTCOS3 (the TCOS 4 IDLM rewrite on TCOS4 cards). GlobalIni is a public field
    /// that the caller must assign.
    /// </summary>
    public class PKCS15ViewModel : INotifyPropertyChanged
    {
        public const string AID = "A000000063504B43532D3135";

        /// <summary>EF(ODF) lists the directory files; EF(TokenInfo) describes the token.</summary>
        private const string ODF = "5031", TokenInfo = "5032";

        /// <summary>Names of the ODF's choices by their tag.</summary>
        private static readonly Dictionary<int, string> DirectoryNames = new()
        {
            [0xA0] = "PrKDF", [0xA1] = "PuKDF", [0xA2] = "PuKDF (trusted)", [0xA3] = "SKDF", [0xA4] = "CDF",
            [0xA5] = "CDF (trusted)", [0xA6] = "CDF (useful)", [0xA7] = "DODF", [0xA8] = "AODF",
        };

        public Global GlobalIni;

        private bool installed;
        private byte[] odf;

        #region properties

        private List<SubmenuItem> submenu;
        private SubmenuItem selectedSubmenu;
        private byte pinID;

        public List<SubmenuItem> Submenu
        {
            get => submenu;
            set => SetProperty(ref submenu, value);
        }

        public SubmenuItem SelectedSubmenu
        {
            get => selectedSubmenu;
            set => SetProperty(ref selectedSubmenu, value);
        }

        public byte PinID
        {
            get => pinID;
            set => SetProperty(ref pinID, value);
        }

        public CertificateManager MyCertMan { get; set; }

        public browserCache MyCache { get; set; }

        public List<PKCS15KeyListItem> PKCS15KeyListItems { get; private set; }

        public List<PKCS15CertificateListItem> PKCS15CertificateListItems { get; private set; }

        public List<PKCS15PinListItem> PKCS15PinListItems { get; private set; }

        public List<PKCS15TokenInfoListItem> PKCS15TokenInfoListItems { get; private set; }
        #endregion

        #region public classes
        public class SubmenuItem
        {
            /// <summary>The file id of the directory file in DF15.</summary>
            public string Sd { get; set; }
            public string Name { get; set; }
        }

        public class PKCS15KeyListItem
        {
            public string Icon { get; set; }
            public string Label { get; set; }
            public string Flags { get; set; }
            public string AuthId { get; set; }
            public string KeyId { get; set; }
            public string Usage { get; set; }
            public string IdType { get; set; }
            public string IdValue { get; set; }
            public string Path { get; set; }
            public string Length { get; set; }
            public string TCOSId { get; set; }
        }

        public class PKCS15CertificateListItem
        {
            public string Icon { get; set; }
            public string Label { get; set; }
            public string Flags { get; set; }
            public string Id { get; set; }
            public string Path { get; set; }
            /// <summary>The certificate's path from the MF, which the page loads it by.</summary>
            public string Tag { get; set; }
        }

        public class PKCS15PinListItem
        {
            public string Label { get; set; }
            public string Flags { get; set; }
            public string Id { get; set; }
            public string PinFlags { get; set; }
            public string PinType { get; set; }
            public string MinLength { get; set; }
            public string MaxLength { get; set; }
            public string TCOSPinRef { get; set; }
            public string RetryCount { get; set; }
            public bool Found { get; set; }
            public bool Locked { get; set; }
            public bool NullPin { get; set; }
        }

        public class PKCS15TokenInfoListItem
        {
            public string Version { get; set; }
            public string SerialNumber { get; set; }
            public string Manufacturer { get; set; }
            public string Label { get; set; }
            public string Flags { get; set; }
        }
        #endregion

        #region public functions

        /// <summary>
        /// Reads from the card whether it holds the PKCS#15 application and, if so, its ODF. Runs off
        /// the UI thread.
        /// </summary>
        public void ReadConfig()
        {
            odf = null;
            installed = GlobalIni.MyCard.SelectApplicationbyAppID(AID).Success;
            if (installed)
            {
                odf = ReadFile(ODF);
            }
        }

        /// <summary>
        /// Builds the submenu from the directory files that the ODF lists, followed by the token info.
        /// </summary>
        public void DF15init()
        {
            var items = new List<SubmenuItem>();
            foreach (TLVObject entry in Objects(odf))
            {
                // ODF entry: [n] { Path { OCTET STRING path } }; the file id is the path's last two bytes.
                string path = Hex(entry.getSubObject(0x30)?.getSubObject(0x04));
                string sd = path.Length >= 4 ? path[^4..] : path;
                items.Add(new SubmenuItem { Sd = sd, Name = $"{DirectoryNames.GetValueOrDefault(entry.Tag, entry.Tag.ToString("X2"))} {sd}" });
            }
            if (installed)
            {
                items.Add(new SubmenuItem { Sd = TokenInfo, Name = "TokenInfo " + TokenInfo });
            }
            Submenu = items;
        }

        public bool IsInstalled() => installed;

        /// <summary>
        /// Creates the application with the TCOS 3 script, its token info filled in from the card. On a
        /// TCOS4 card the TCOS 4 IDLM rewrite of the existing application runs instead.
        /// </summary>
        public bool InstallApp()
        {
            SmartCard card = GlobalIni.MyCard;
            if (card.IsTCOS4Card)
            {
                return PKCS15ScriptPartsTCOS4.ApplikationAktualisieren(card);
            }
            string number = card.getCardNumber();
            return Run(PKCS15ScriptPartsTCOS3.ApplikationAnlegen().Select(line => FillTokenInfo(line, number)).ToArray());
        }

        /// <summary>Deletes DF15 with everything in it.</summary>
        public bool UninstallApp() => Run(PKCS15ScriptPartsTCOS3.ApplikationLoeschen());

        /// <summary>
        /// PrKDF: each private key object is SEQUENCE { CommonObjectAttributes, CommonKeyAttributes,
        /// [0] CommonPrivateKeyAttributes, [1] { type attributes { Path, modulus length } } }.
        /// </summary>
        public void ListPKCS15Keys(string sd)
        {
            PKCS15KeyListItems = Objects(ReadDirectory(sd)).Select(key =>
            {
                TLVObject common = key.getSubObjects().ElementAtOrDefault(0), keyAttributes = key.getSubObjects().ElementAtOrDefault(1);
                // keyIdentifiers [0] { CredentialIdentifier { idType, idValue } }
                TLVObject identifier = key.getSubObject(0xA0)?.getSubObject(0x30)?.getSubObject(0xA0)?.getSubObject(0x30);
                TLVObject type = key.getSubObject(0xA1)?.getSubObject(0x30);
                return new PKCS15KeyListItem
                {
                    Icon = "\uF084",
                    Label = Text(common?.getSubObject(0x0C)),
                    Flags = Hex(common?.getSubObject(0x03)),
                    AuthId = Hex(common?.getSubObject(0x04)),
                    KeyId = Hex(keyAttributes?.getSubObject(0x04)),
                    Usage = Hex(keyAttributes?.getSubObject(0x03)),
                    TCOSId = Hex(keyAttributes?.getSubObject(0x02)),
                    IdType = Number(identifier?.getSubObject(0x02)),
                    IdValue = Hex(identifier?.getSubObjects().ElementAtOrDefault(1)),
                    Path = Hex(type?.getSubObject(0x30)?.getSubObject(0x04)),
                    Length = Number(type?.getSubObject(0x02)),
                };
            }).ToList();
        }

        /// <summary>
        /// CDF: each certificate object is SEQUENCE { CommonObjectAttributes, CommonCertificateAttributes
        /// { id }, [1] { X509CertificateAttributes { Path } } }.
        /// </summary>
        public void ListPKCS15Certificates(string sd)
        {
            PKCS15CertificateListItems = Objects(ReadDirectory(sd)).Select(cert =>
            {
                TLVObject common = cert.getSubObjects().ElementAtOrDefault(0);
                string path = Hex(cert.getSubObject(0xA1)?.getSubObject(0x30)?.getSubObject(0x30)?.getSubObject(0x04));
                return new PKCS15CertificateListItem
                {
                    Icon = "\uF0AC",
                    Label = Text(common?.getSubObject(0x0C)),
                    Flags = Hex(common?.getSubObject(0x03)),
                    Id = Hex(cert.getSubObjects().ElementAtOrDefault(1)?.getSubObject(0x04)),
                    Path = path,
                    Tag = path,
                };
            }).ToList();
        }

        /// <summary>
        /// AODF: each PIN object is SEQUENCE { CommonObjectAttributes, { authId }, [1] { PinAttributes } };
        /// the status columns come from the card's PIN with the object's reference.
        /// </summary>
        public void ListPKCS15Pins(string sd)
        {
            PKCS15PinListItems = Objects(ReadDirectory(sd)).Select(pin =>
            {
                TLVObject common = pin.getSubObjects().ElementAtOrDefault(0);
                TLVObject attributes = pin.getSubObject(0xA1)?.getSubObject(0x30);
                // pinReference [0]: written primitive (80) or, by the TCOS 3 script, constructed (A0).
                TLVObject reference = attributes?.getSubObject(0x80) ?? attributes?.getSubObject(0xA0);
                var item = new PKCS15PinListItem
                {
                    Label = Text(common?.getSubObject(0x0C)),
                    Flags = Hex(common?.getSubObject(0x03)),
                    Id = Hex(pin.getSubObjects().ElementAtOrDefault(1)?.getSubObject(0x04)),
                    PinFlags = Hex(attributes?.getSubObject(0x03)),
                    PinType = Number(attributes?.getSubObject(0x0A)),
                    MinLength = Number(attributes?.getSubObjects(0x02).ElementAtOrDefault(0)),
                    MaxLength = Number(attributes?.getSubObjects(0x02).ElementAtOrDefault(2)),
                    TCOSPinRef = Hex(reference),
                };
                try
                {
                    var status = GlobalIni.MyCard.getPinStatus(reference.Value.Last());
                    item.RetryCount = status.RetryCount.ToString();
                    item.Locked = status.Locked;
                    item.NullPin = status.NullPin;
                    item.Found = true;
                }
                catch (Exception)
                {
                    item.Found = false;
                }
                return item;
            }).ToList();
        }

        /// <summary>
        /// TokenInfo: SEQUENCE { version, serialNumber, manufacturerID, label (80, or a second
        /// UTF8String as the TCOS 3 script writes it), tokenflags }.
        /// </summary>
        public void ListPKCS15TokenInfo(string sd)
        {
            PKCS15TokenInfoListItems = Objects(ReadDirectory(sd)).Select(info => new PKCS15TokenInfoListItem
            {
                Version = Number(info.getSubObject(0x02)),
                SerialNumber = Hex(info.getSubObject(0x04)),
                Manufacturer = Text(info.getSubObject(0x0C)),
                Label = Text(info.getSubObject(0x80) ?? info.getSubObjects(0x0C).ElementAtOrDefault(1)),
                Flags = Hex(info.getSubObject(0x03)),
            }).ToList();
        }
        #endregion

        #region private functions

        /// <summary>
        /// The content of a file of DF15, the submenu entry of that file being selected; null when the
        /// file cannot be read.
        /// </summary>
        private byte[] ReadDirectory(string sd)
        {
            SelectedSubmenu = Submenu?.FirstOrDefault(item => item.Sd == sd) ?? SelectedSubmenu;
            return ReadFile(sd);
        }

        private byte[] ReadFile(string fid)
        {
            SmartCard card = GlobalIni.MyCard;
            try
            {
                card.BeginTransaction();
                if (!card.SelectApplicationbyAppID(AID).Success || !card.SelectFilebyID(fid).Success)
                {
                    return null;
                }
                CardResponse content = card.readBinaryFile();
                return content.Success ? content.Response : null;
            }
            finally
            {
                card.EndTransaction();
            }
        }

        /// <summary>
        /// The objects of a directory file, one after the other up to the padding (00 or FF) or a
        /// damaged object.
        /// </summary>
        private static List<TLVObject> Objects(byte[] data)
        {
            var objects = new List<TLVObject>();
            try
            {
                for (int i = 0; data != null && i < data.Length && data[i] != 0x00 && data[i] != 0xFF; i += objects[^1].LenTLV)
                {
                    objects.Add(new TLVObject(data[i..]));
                }
            }
            catch (IndexOutOfRangeException)
            {
            }
            return objects;
        }

        private static string Hex(TLVObject o) => o == null ? "" : SBConvert.HexValuesToHexString(o.Value);

        private static string Text(TLVObject o) => o == null ? "" : Encoding.UTF8.GetString(o.Value);

        private static string Number(TLVObject o) => o == null ? "" : new System.Numerics.BigInteger(o.Value, false, true).ToString();

        /// <summary>
        /// Fills the placeholders of the TokenInfo write: !! and $$ the serial number's length and bytes
        /// (the card number), ?? and )) the label's, §§ the SEQUENCE's length and (( the command's Lc.
        /// </summary>
        private static string FillTokenInfo(string line, string number)
        {
            if (!line.Contains("(("))
            {
                return line;
            }
            string label = SBConvert.HexValuesToHexString(SBConvert.StringToHexValues("TCOS3 Card " + number));
            line = line.Replace("!!", (number.Length / 2).ToString("X2")).Replace("$$", number)
                .Replace("??", (label.Length / 2).ToString("X2")).Replace("))", label);
            int sequence = line[(line.IndexOf("§§") + 2)..line.LastIndexOf(',')].Replace(" ", "").Length / 2;
            return line.Replace("§§", sequence.ToString("X2")).Replace("((", (sequence + 2).ToString("X2"));
        }

        /// <summary>
        /// Sends a script; it has failed when the interpreter reported an error (a status word other than
        /// the expected one).
        /// </summary>
        private bool Run(string[] script)
        {
            bool failed = false;
            var apdu = new SmartAPDU(script, GlobalIni.MyCard);
            apdu.OutputAdd += (sender, e) => failed |= e.OutputType == OutputType.Error;
            apdu.SendCommands();
            return !failed;
        }
        #endregion

        #region INotifyPropertyChanged

        public event PropertyChangedEventHandler PropertyChanged;

        private bool SetProperty<T>(ref T storage, T value, [CallerMemberName] string propertyName = null)
        {
            if (Equals(storage, value))
                return false;

            storage = value;
            OnPropertyChanged(propertyName);
            return true;
        }

        protected void OnPropertyChanged([CallerMemberName] string? propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
        #endregion
    }
}
