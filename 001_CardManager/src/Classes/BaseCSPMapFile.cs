using CardManager.ViewModels;
using libPCSC;
using libSmartCard;
using libSmartCard.Utility;

namespace CardManager.Classes
{
  /// <summary>
  /// Handle die Map Datei
  /// </summary>
  public class BaseCSPMapFile
  {
    /// <summary>
    /// Connection to Card
    /// </summary>
    public SmartCard MyCard { get; set; }

    /// <summary>
    /// Mini Driver Versionen
    /// </summary>
    public VersionInformation MyVersion { get; set; }

    /// <summary>
    /// Alle vorhandenen Container
    /// </summary>
    public ContainerInfo[] MyContainer { get; set; }

    /// <summary>
    /// Enthält die Daten für die Anzeige in der Gridview
    /// </summary>
    public List<BaseCSPViewModel.ContainerData> ContainerData { get; set; }

    /// <summary>
    /// Initialisiert eine neue Instanz von BaseCSPMapFile
    /// </summary>
    /// <param name="myCard">Smartcard</param>
    /// <param name="myVersion">Versionsinformationen</param>
    /// <param name="myContainer">Container</param>
    public BaseCSPMapFile(SmartCard myCard, VersionInformation myVersion, ContainerInfo[] myContainer)
    {
      MyCard = myCard;
      MyVersion = myVersion;
      MyContainer = myContainer;
      ContainerData = new List<BaseCSPViewModel.ContainerData>();
      LoadData();
    }

    /// <summary>
    /// Lädt alle Daten des MAP Files
    /// </summary>
    public void LoadData()
    {
      // The containers are read from the card again, so the rows show what create, delete and
      // mark as default changed. If they cannot be read, the last ones stay.
      MyContainer = ContainerInfo.readContainerInfo(MyCard) ?? MyContainer;
      ContainerData.Clear();
      // Null entries are skipped, so the grid may have fewer rows than the array.
      foreach (ContainerInfo ci in MyContainer)
      {
        if (ci == null)
        {
          continue;
        }

        BaseCSPViewModel.ContainerData ocd = new BaseCSPViewModel.ContainerData();
        string idStr = ci.Id.ToString();
        // Id 255 means no container ID, shown as "--".
        if (ci.Id == 255)
        {
          idStr = "--";
        }

        // The select result is ignored, so a failed select just makes the later file checks fail.
        MyCard.SelectApplicationbyAppID(ci.AID);
        bool hasValidCertificate = MyCard.SelectFilebyID(ci.FileIDCert).Success;

        bool hasValidPrivateKey = true;
        if (ci.ExternalKey)
        {
          // Only external keys are checked for a private key file; for all others the key is
          // assumed present.
          hasValidPrivateKey = MyCard.SelectFilebyID(ci.FileIDPrivate).Success && MyCard.SelectFilebyID(ci.FileIDCert).Success;
        }

        ocd.CertCheckIcon = GetCheckIcon(hasValidCertificate);
        ocd.KeyCheckIcon = GetCheckIcon(hasValidPrivateKey);
        ocd.ValidCheckIcon = GetCheckIcon(ci.Valid);
        ocd.DefaultCheckIcon = GetCheckIcon(ci.Default);


        ocd.Id = idStr;
        ocd.Usage = ci.KeyUsageAsString;
        ocd.Application = ci.AIDAsString;
        ocd.KeyId = "0x" + ci.KeyID.ToString("X");
        ocd.AlgoId = "0x" + ci.AlgoID.ToString("X");
        ocd.Size = ci.KeySize;
        ocd.KeyType = ci.KeyType;
        ocd.CertFile = ci.FileIDCert.ToString("X");
        ocd.GUID = ci.GuidAsString;
        ocd.ZENREREXId = ci.ZENREREXIndex;
        ocd.ContainerInfo = ci;
        // A container can be created only if the slot is not valid yet and its certificate file
        // exists.
        ocd.IsEnabledCreateContainer = !ci.Valid& hasValidCertificate;
        ocd.IsEnabledMarkDefault = ci.Valid && !ci.Default;
        ocd.IsEnabledDeleteContainer = ci.Valid;
        ocd.IsEnabledViewCertificate = hasValidCertificate;
        ocd.IsEnabledPrivateStorage = ci.Valid & hasValidCertificate;
        ocd.IsEnabledMachineStorage = ci.Valid & hasValidCertificate;
        ocd.IsEnabledRenewCertificate = hasValidCertificate;
        ContainerData.Add(ocd);
      }
    }


    /// <summary>
    /// Gets a GridView Icon
    /// </summary>
    /// <param name="isChecked">true if check mark should shown</param>
    /// <returns>Icon glyph</returns>
    private string GetCheckIcon(bool isChecked)
    {
      if (isChecked)
      {
        return "\uF00C";
      }
      return "";
    }

    


    /// <summary>
    /// Löscht einen Container
    /// </summary>
    /// <param name="id">Der zu löschende Indentifier</param>
    public bool Delete(int id)
    {
      if (!CSP.invalidateContainer(id, MyCard))
      {
        return false;
      }
      LoadData();
      return true;
    }

    /// <summary>
    /// Markiert einen Eintrag als Default
    /// </summary>
    /// <param name="id">Der zu setztende Indentifier</param>
    public bool MarkDefault(int id)
    {
      if (!CSP.setDefaultContainer(id, MyCard))
      {
        return false;
      }
      LoadData();
      return true;
    }

    /// <summary>
    /// Erstellt einen Container
    /// </summary>
    /// <param name="myInfo">Container Informationen</param>
    public bool Create(ContainerInfo myInfo)
    {
      int iActivateResult = -1; // keine gültige ID

      // A negative result is a failure; otherwise it is the new container ID, which must fit in a
      // byte.
      if ((iActivateResult = CSP.activateContainer(myInfo.ZENREREXIndex, MyCard, (short)myInfo.KeySize, myInfo.SignatureKey)) < 0)
      {
        return false;
      }
      myInfo.Id = (byte)iActivateResult;

      // If the link file fails, the container is already active and stays so, and the rows show
      // it.
      bool linked = CSP.createLinkFile(MyCard, myInfo.FileIDLink, myInfo.AID, myInfo.FileIDCert);

      LoadData();
      return linked;
    }
  }
}
