/*
 * Collects the installed card mini driver's configuration for display and lets the user change it.
 * Refresh rebuilds MyValues as label/value pairs from the driver's registry keys, the SmartCards
 * registration keys and the driver DLL files, and sets the Reg* properties used for binding. Each
 * setter writes a string value to the native key and, on a 64-bit OS, to the Wow6432Node copy,
 * then calls Refresh so the display follows the registry. Registry write failures are reported
 * through NotificationView rather than thrown. CreateProtocol separately dumps the vendor and
 * SmartCards registry trees, plus the driver file versions, into an XML node.
 */
using libPCSC;
using libSmartCard;
using libSmartCard.Utility;
using Microsoft.Win32;
using System.Diagnostics;
using System.Security.AccessControl;
using System.Xml;
using static System.Net.Mime.MediaTypeNames;
using SysException = System.Exception;

namespace CardManager.Classes
{
  /// <summary>
  /// Mini Driver Konfiguration für TCOS 3.0
  /// </summary>
  public class BaseCSPConfig
  {
    /// <summary>
    /// Notification Control
    /// </summary>
    public NotificationView NotificationView { get; set; }

    /// <summary>
    /// Default driver file paths. Refresh replaces them with other DLL names for Signature Card 2.0
    /// and 3.0.
    /// </summary>
    private string FileNamex64 = "C:\\Windows\\System32\\tcos3cmd64.dll";
    private string FileNamex86 = "C:\\Windows\\System32\\tcos3cmd.dll";

    /// <summary>
    /// These are the driver key under HKLM and its Wow6432Node copy, and the setters append subkeys
    /// such as \MSCP to them. Refresh switches both for signature cards, and nothing in this class
    /// switches them back.
    /// </summary>
    private string CymeVosReg = "Software\\T-Systems\\CardMiniDriverTCOS3";
    private string CymeVosRegWOW = "Software\\Wow6432Node\\T-Systems\\CardMiniDriverTCOS3";

    /// <summary>
    /// Ends with a backslash so a card name can be appended directly to form its registration key.
    /// </summary>
    private string SmartCardsReg = "SOFTWARE\\Microsoft\\Cryptography\\Calais\\SmartCards\\";
    private string Tcos23 = "T-PritaZo TCOS 2.3";
    private string Tcos23d = "T-PritaZo TCOS 2.3 DI";
    private string Tcos3 = "T-PritaZo TCOS 3";
    private string SignatureCard = "T-PritaZo TCOS 3 Signature Card";

    /// <summary>
    /// Connection to Card
    /// </summary>
    public SmartCard MyCard { get; set; }

    /// <summary>
    /// Mini Driver Versionen
    /// </summary>
    public VersionInformation MyVersion { get; set; }

    /// <summary>
    /// Enthält alle Konfigurationswerte für den Binding
    /// </summary>
    public List<KeyValuePair<string, string>> MyValues { get; set; }
    
    /// <summary>
    /// Set by ReadRegistry. The setters compare RegCacheMode and RegPinCacheMode against the
    /// requested mode to skip writes that change nothing.
    /// </summary>
    public bool RegPinPad { get; set; }
    public bool RegLogLevel { get; set; }
    public int RegCacheMode { get; set; }
    public int RegPinCacheMode { get; set; }
 

    /// <summary>
    /// Initialisiert eine neue Instanz von BaseCSPConfig
    /// </summary>
    /// <param name="myCard">SmartCard</param>
    /// <param name="myVersion">Versionsinformationen</param>
    public BaseCSPConfig(NotificationView notificationView, SmartCard myCard, VersionInformation myVersion)
    {
      NotificationView = notificationView;
      MyCard = myCard;
      MyVersion = myVersion;
      MyValues = new List<KeyValuePair<string, string>>();
      RegPinPad = false;
      RegLogLevel = false;
      // Defaults kept until ReadRegistry finds a value: cache mode 3 and pin cache mode 0.
      RegCacheMode = 3;
      RegPinCacheMode = 0;

      Refresh();

    }

    /// <summary>
    /// Lädt alle Konfigurationswerte neu
    /// </summary>
    public void Refresh()
    {
      // Cleared first, so on a non-Windows system MyValues ends up empty.
      MyValues.Clear();
      if (MyCard.getCardType() == "Signature Card 2.0" || MyCard.getCardType() == "Signature Card 3.0")
      {
        FileNamex86 = "C:\\Windows\\System32\\tcos3ro.dll";
        FileNamex64 = "C:\\Windows\\System32\\tcos3ro64.dll";
        CymeVosReg = "Software\\T-Systems\\CardMiniDriverRO";
        CymeVosRegWOW = "Software\\Wow6432Node\\T-Systems\\CardMiniDriverRO";
      }
      // The driver's registry values and files exist only on Windows.
      if (!Util.IsWindows())
      {
        return;
      }
      // Registry rows come first and file rows after them, which fixes the order of rows in the
      // grid.
      ReadRegistry();
      AddDriverFileInfo();
    }

    /// <summary>
    /// Liest die Registry Informationen
    /// </summary>
    private void ReadRegistry()
    {
      RegistryKey? rk = Registry.LocalMachine.OpenSubKey(CymeVosReg);
      RegistryKey? rkWOW = Registry.LocalMachine.OpenSubKey(CymeVosRegWOW);

      MyValues.Add(new KeyValuePair<string, string>("CymeVo Registry Pfad vorhanden", (rk != null).ToString()));
      MyValues.Add(new KeyValuePair<string, string>("CymeVo Registry Pfad WOW6432 vorhanden", (rkWOW != null).ToString()));

      // Without the native key, no Reg* property is read from it and only the two presence rows
      // describe it.
      if (rk != null)
      {
        string? sLogLevel = (string?)rk.GetValue("LogLevel");
        if (sLogLevel != null)
        {
          MyValues.Add(new KeyValuePair<string, string>("LogLevel", sLogLevel));
          // Only the exact string "2" counts as enabled, so "1" or "02" reads as off.
          RegLogLevel = (sLogLevel == "2");
        }

        // Reset before parsing, so a missing or invalid value shows as mode 3. For example, "2"
        // gives CACHE_MODE_SESSION_ONLY. "7" is out of range and "x" makes Convert throw, and both
        // leave 3, shown as CACHE_MODE_NO_CACHE.
        RegCacheMode = 3;
        string? cacheMode = (string?)rk.GetValue("cacheMode");
        if (cacheMode != null)
        {
          int mode = 0;
          try
          {
            mode = Convert.ToInt32(cacheMode);
            if (mode > 0 && mode <= 3)
            {
              RegCacheMode = mode;
            }
          }
          catch (SysException)
          {
          }
        }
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

        string? sUserPCP = (string?)rk.GetValue("UserPCP");
        if (sUserPCP != null)
        {
          int userPCP = 0;
          // RegPinCacheMode is reset only when a UserPCP value exists; without one it keeps what
          // the constructor or the previous Refresh left. Values 1 to 3 are taken, and anything
          // else becomes 0, shown as Normal.
          RegPinCacheMode = 0;
          try
          {
            userPCP = Convert.ToInt32(sUserPCP);
            if (userPCP > 0 && userPCP <= 3)
            {
              RegPinCacheMode = userPCP;
            }
          }
          catch (SysException)
          {
          }
        }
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
          default:
            MyValues.Add(new KeyValuePair<string, string>("Pin Cache Mode", "Normal"));
            break;
        }

        // Signature cards keep usePinPad in the driver key itself, and other cards keep it in the
        // MSCP subkey, which matches where SetPinPad writes. "true" in any letter case enables it.
        if (MyCard.getCardType() == "Signature Card 2.0" || MyCard.getCardType() == "Signature Card 3.0")
        {
          string? usePinPad = (string?)rk.GetValue("usePinPad");
          if (usePinPad != null)
          {
            MyValues.Add(new KeyValuePair<string, string>("PinPad-Unterstützung", usePinPad));
            RegPinPad = (usePinPad.ToUpper() == "TRUE");
          }
          else
          {
            MyValues.Add(new KeyValuePair<string, string>("PinPad-Unterstützung", "-"));
            RegPinPad = false;
          }
        }
        else
        {
          // Without an MSCP subkey, no pin pad row is added and RegPinPad keeps its prior value.
          RegistryKey? rk2 = rk.OpenSubKey("MSCP");
          if (rk2 != null)
          {
            string? usePinPad = (string?)rk2.GetValue("usePinPad");
            if (usePinPad != null)
            {
              MyValues.Add(new KeyValuePair<string, string>("PinPad-Unterstützung", usePinPad));
              RegPinPad = (usePinPad.ToUpper() == "TRUE");
            }
            else
            {
              MyValues.Add(new KeyValuePair<string, string>("PinPad-Unterstützung", "-"));
              RegPinPad = false;
            }
            rk2.Close();
          }
        }

        rk.Close();
      }


      // The WOW6432 values are only displayed, under their own labels. The exception is
      // RegLogLevel: it is read last, so the WOW value overrides the native one when present.
      if (rkWOW != null)
      {
        string? sLogLevel = (string?)rkWOW.GetValue("LogLevel");
        if (sLogLevel != null)
        {
          MyValues.Add(new KeyValuePair<string, string>("LogLevel WOW6432", sLogLevel));
          RegLogLevel = (sLogLevel == "2");
        }

        // A missing value defaults to "3" here, and a missing UserPCP to "0" below. Absent entries
        // therefore read as no cache and Normal, out-of-range numbers show as unknown, and
        // unparsable text adds no row.
        string cacheMode = (string?)rkWOW.GetValue("cacheMode") ?? "3";
        try
        {
          switch (Convert.ToInt32(cacheMode))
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
        catch (SysException)
        {
        }

        string userPCP = (string?)rkWOW.GetValue("UserPCP") ?? "0";
        try
        {
          switch (Convert.ToInt32(userPCP))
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
        catch (SysException)
        {
        }

        RegistryKey? rk2 = rkWOW.OpenSubKey("MSCP");
        if (rk2 != null)
        {
          string? usePinPad = (string?)rk2.GetValue("usePinPad");
          MyValues.Add(new KeyValuePair<string, string>("PinPad-Unterstützung WOW6432", usePinPad ?? "-"));
          rk2.Close();
        }
        rkWOW.Close();
      }

      if (MyCard.IsSignatureCard2 || MyCard.IsSignatureCard3)
      {
        // Each registration row is True when HKLM has a SmartCards subkey with exactly that card
        // name.
        MyValues.Add(new KeyValuePair<string, string>(SignatureCard + " Registrierung", (Registry.LocalMachine.OpenSubKey(SmartCardsReg + SignatureCard) != null).ToString()));
      }
      else
      {
        MyValues.Add(new KeyValuePair<string, string>(Tcos23 + " Registrierung", (Registry.LocalMachine.OpenSubKey(SmartCardsReg + Tcos23) != null).ToString()));
        MyValues.Add(new KeyValuePair<string, string>(Tcos23d + " Registrierung", (Registry.LocalMachine.OpenSubKey(SmartCardsReg + Tcos23d) != null).ToString()));
        MyValues.Add(new KeyValuePair<string, string>(Tcos3 + " Registrierung", (Registry.LocalMachine.OpenSubKey(SmartCardsReg + Tcos3) != null).ToString()));
      }
    }

    /// <summary>
    /// Liest die Dateiinformationen der Treiberdateien
    /// </summary>
    private void AddDriverFileInfo()
    {
      // For each DLL that exists, its path, file version and debug flag are listed; otherwise a
      // single "Nein" row is added.
      if (File.Exists(FileNamex86))
      {
        MyValues.Add(new KeyValuePair<string, string>("32bit Treiber vorhanden", "Ja"));
        MyValues.Add(new KeyValuePair<string, string>("32bit Treiber Datei", FileNamex86));
        FileVersionInfo x86 = FileVersionInfo.GetVersionInfo(FileNamex86);
        MyValues.Add(new KeyValuePair<string, string>("32bit Treiber Dateiversion", x86.FileVersion));
        MyValues.Add(new KeyValuePair<string, string>("32bit Datei enthält Debug - Informationen", x86.IsDebug.ToString()));
      }
      else
      {
        MyValues.Add(new KeyValuePair<string, string>("32bit Treiber vorhanden", "Nein"));
      }

      if (File.Exists(FileNamex64))
      {
        MyValues.Add(new KeyValuePair<string, string>("64bit Treiber vorhanden", "Ja"));
        MyValues.Add(new KeyValuePair<string, string>("64bit Treiber Datei", FileNamex64));
        FileVersionInfo x64 = FileVersionInfo.GetVersionInfo(FileNamex64);
        MyValues.Add(new KeyValuePair<string, string>("64bit Treiber Dateiversion", x64.FileVersion));
        MyValues.Add(new KeyValuePair<string, string>("64bit Datei enthält Debug - Informationen", x64.IsDebug.ToString()));
      }
      else
      {
        MyValues.Add(new KeyValuePair<string, string>("64bit Treiber vorhanden", "Nein"));
      }
    }

    /// <summary>
    /// Einen String in der Registry schreiben
    /// </summary>
    /// <param name="ValueName">Wert Bezeichner</param>
    /// <param name="Value">Schreib Wert</param>
    /// <returns>TRUE bei erfolg</returns>
    private bool WriteRegStringCymeVos(string ValueName, string Value)
    {
      // An empty key writes straight into the driver key.
      return WriteRegStringCymeVos("", ValueName, Value);
    }

    /// <summary>
    /// Einen String in der Registry schreiben
    /// </summary>
    /// <param name="Key">Registry Schlüssel</param>
    /// <param name="ValueName">Wert Bezeichner</param>
    /// <param name="Value">Schreib Wert</param>
    /// <returns>TRUE bei erfolg</returns>
    private bool WriteRegStringCymeVos(string Key, string ValueName, string Value)
    {
      // The native key is written first, and if that write fails the WOW copy is not attempted.
      if (!WriteRegString(CymeVosReg + Key, ValueName, Value))
      {
        return false;
      }

      // The WOW copy is written only on a 64-bit OS that has a Wow6432Node key. This key is opened
      // only to check that it exists.
      RegistryKey? rkWOW = Registry.LocalMachine.OpenSubKey("Software\\Wow6432Node");
      if (Environment.Is64BitOperatingSystem && rkWOW != null)
      {
        rkWOW.Close();
        if (!WriteRegString( CymeVosRegWOW + Key, ValueName, Value))
        {
          return false;
        }
      }
      return true;
    }

    private bool WriteRegString(string Key, string ValueName, string Value)
    {
      try
      {
        string un = Environment.UserDomainName + "\\" + Environment.UserName;
        RegistrySecurity rs = new RegistrySecurity();
        rs.AddAccessRule(
            new RegistryAccessRule(
                un,
                RegistryRights.SetValue
                | RegistryRights.CreateSubKey
                | RegistryRights.ReadPermissions
                | RegistryRights.ChangePermissions,
                InheritanceFlags.None,
                PropagationFlags.None,
                AccessControlType.Deny));


        // Opens an existing key for writing. A missing key gives null and is reported, because
        // OpenSubKey does not create keys. Access errors land in the catch and are reported as
        // well, and every failure returns false.
        RegistryKey? rk = Registry.LocalMachine.OpenSubKey(Key,
            RegistryKeyPermissionCheck.ReadWriteSubTree,
            RegistryRights.SetValue
            | RegistryRights.CreateSubKey
            | RegistryRights.ReadPermissions
            | RegistryRights.ChangePermissions);
        if (rk != null)
        {
          rk.SetValue(ValueName, Value, RegistryValueKind.String);
        }
        else
        {
          Notification notification = new Notification(LocalizationResourceManager.Instance["RegistryKeyOpenError_Message"].ToString(), true, NotificationType.Fail);
          this.NotificationView.Show(notification);
          return false;
        }
        rk.Close();
        return true;
      }
      catch (SysException )
      {
        Notification notification = new Notification(LocalizationResourceManager.Instance["RegistryError_Message"].ToString(), true, NotificationType.Fail);
        this.NotificationView.Show(notification);
        return false;
      }
    }

    /// <summary>
    /// Aktiviert / Deaktiviert (Diagnose) Log
    /// </summary>
    /// <param name="bActivate">TRUE um das LOG zu aktiveren, ansonsten FALSE</param>
    public void SetLogLevel(bool bActivate)
    {
      if (bActivate)
      {
        WriteRegStringCymeVos("LogLevel", "2");
      }
      else if (bActivate == false)
      {
        WriteRegStringCymeVos("LogLevel", "0");
      }
      // Refresh runs even if the write failed, so the view shows what the registry actually holds.
      Refresh();
    }

    public void SetPinPad(bool bActivate)
    {
      // Appended to the driver key, so it starts with its separator.
      string key = "\\MSCP";
      // Signature cards take the value in the driver key itself, where ReadRegistry reads it for
      // them.
      if (MyCard.getCardType() == "Signature Card 2.0" || MyCard.getCardType() == "Signature Card 3.0")
      {
        key = "";
      }

      if (bActivate)
      {
        WriteRegStringCymeVos(key, "usePinPad", "true");
      }
      else
      {
        WriteRegStringCymeVos(key, "usePinPad", "false");
      }
      Refresh();
    }


    public void SetCacheMode(int Mode)
    {
      // Mode 3 is always written, because RegCacheMode is also 3 when the value is missing or
      // invalid, so an equal value there does not prove the registry holds it. For example, a
      // stored 2 with Mode 2 returns early.
      if (RegCacheMode == Mode && Mode != 3)
      {
        return;
      }
      // The info notice appears only when the native write and any WOW write both succeeded.
      if (WriteRegStringCymeVos("cacheMode", Mode.ToString()))
      {
        Notification notification = new Notification(LocalizationResourceManager.Instance["ChangePinChacheModeInfo_Message"].ToString(), true, NotificationType.Info);
        this.NotificationView.Show(notification);
      }
      Refresh();
    }

    public void SetPinCacheMode(int Mode)
    {
      // Unlike SetCacheMode there is no exception for the default: with no UserPCP value
      // RegPinCacheMode is 0, so setting 0 writes nothing.
      if (RegPinCacheMode == Mode)
      {
        return;
      }
      if (WriteRegStringCymeVos("UserPCP", Mode.ToString()))
      {
        Notification notification = new Notification(LocalizationResourceManager.Instance["ChangePinChacheModeInfo_Message"].ToString(), true, NotificationType.Info);
        this.NotificationView.Show(notification);
      }
      Refresh();
    }

    /// <summary>
    /// Erstellt die Registry Informationen
    /// </summary>
    /// <returns>XmlNode</returns>
    public XmlNode CreateProtocol()
    {
      // Diese Informationen werden zur Analyse benötigt
      try
      {
        // These fixed paths are checked whatever the card type, including the SysWoW64 copy.
        string[] sFilePaths = new string[] { @"C:\Windows\System32\tcos3cmd.dll", @"C:\Windows\SysWoW64\tcos3cmd.dll", @"C:\Windows\System32\tcos3cmd64.dll" };
        string sKeyT = @"Software\T-Systems\";
        string sKeyM = @"SOFTWARE\Microsoft\Cryptography\Calais\SmartCards\";

        using RegistryKey? rkT = Registry.LocalMachine.OpenSubKey(sKeyT);
        using RegistryKey? rkM = Registry.LocalMachine.OpenSubKey(sKeyM);

        XmlDocument xmlDoc = new XmlDocument();
        XmlNode xmlChild;
        // EncodeName escapes characters that XML names do not allow, so a file path such as
        // C:\Windows\... becomes a valid element name.
        XmlNode xmlDriverInfo = xmlDoc.CreateElement(XmlConvert.EncodeName("InstallationProtocol"));
        XmlNode xmlFile = xmlDoc.CreateElement(XmlConvert.EncodeName("DriverFiles"));
        foreach (string sFilePath in sFilePaths)
        {
          xmlChild = xmlDoc.CreateElement(XmlConvert.EncodeName(sFilePath));
          XmlAttribute at = xmlDoc.CreateAttribute("Exists");
          at.InnerText = File.Exists(sFilePath).ToString();
          xmlChild.Attributes.Append(at);
          if (File.Exists(sFilePath))
          {
            FileVersionInfo v = FileVersionInfo.GetVersionInfo(sFilePath);
            at = xmlDoc.CreateAttribute("FileVersion");
            at.InnerText = v.FileVersion;
            xmlChild.Attributes.Append(at);
            at = xmlDoc.CreateAttribute("ProductVersion");
            at.InnerText = v.ProductVersion;
            xmlChild.Attributes.Append(at);
            at = xmlDoc.CreateAttribute("Debug");
            at.InnerText = v.IsDebug.ToString();
            xmlChild.Attributes.Append(at);
          }
          xmlFile.AppendChild(xmlChild);
        }
        xmlDriverInfo.AppendChild(xmlFile);
        xmlChild = xmlDoc.CreateElement(XmlConvert.EncodeName("CymeVosRegistry"));
        // ReadKey gives null for a missing key, which AppendChild does not take, so a missing key
        // leaves its element empty.
        if (rkT != null) xmlChild.AppendChild(ReadKey(rkT, xmlDoc));
        xmlDriverInfo.AppendChild(xmlChild);
        xmlChild = xmlDoc.CreateElement(XmlConvert.EncodeName("MicrosoftRegistry"));
        if (rkM != null) xmlChild.AppendChild(ReadKey(rkM, xmlDoc));
        xmlDriverInfo.AppendChild(xmlChild);
        // The returned node is owned by xmlDoc but not attached to it. A caller that puts it in
        // another document must import it first.
        return xmlDriverInfo;

      }
      catch
      {
        throw;
      }
    }

    /// <summary>
    /// Erstellt eine XML Struktur aus allen Subkeys und Values eines Registry Key
    /// </summary>
    /// <param name="k">Übergabeknoten</param>
    /// <returns>XmlNode</returns>
    public XmlNode? ReadKey(RegistryKey? k, XmlDocument doc)
    {

      // Walks the whole subtree recursively, closing each subkey after it was read.
      if ((k == null) || (doc == null))
        return null;
      XmlNode n;
      // k.Name is the key's full path starting with the hive name, encoded into a valid element
      // name.
      n = doc.CreateElement(XmlConvert.EncodeName(k.Name));
      foreach (string s in k.GetValueNames())
      {
        // Values with an empty name, the key's default value, are skipped. String values become
        // text and binary values a hex string, while other kinds give an attribute with empty
        // text.
        if (s != "")
        {
          XmlAttribute at = doc.CreateAttribute(XmlConvert.EncodeName(s));
          if (k.GetValueKind(s) == RegistryValueKind.String)
          {
            at.InnerText += (string?)k.GetValue(s);
          }
          else if (k.GetValueKind(s) == RegistryValueKind.Binary)
          {
            at.InnerText += SBConvert.HexValuesToHexString((byte[]?)k.GetValue(s));
          }
          n.Attributes.Append(at);
        }
      }
      foreach (string sk in k.GetSubKeyNames())
      {
        using RegistryKey? sub = k.OpenSubKey(sk);
        n.AppendChild(ReadKey(sub, doc));
      }
      return n;
    }

  }
}
