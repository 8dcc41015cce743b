/*
 * Reads the ZENREREX system file from the card's CSP application, turns each entry into a grid
 * row, and changes the file when an entry is deleted or an associated-key byte is set. LoadData
 * runs from the constructor and again after each completed change, so ContainerData shows the card
 * as it was last read. Any failed select or read leaves the list empty. The associated-key choices
 * for ECDH rows come from the MyContainer array passed in, filtered by key spec 6. Delete parses
 * the whole file and writes it back.
 */
using CardManager.ViewModels;
using libPCSC;
using libSmartCard;
using libSmartCard.Utility;
using System.IO;
using SysException = System.Exception;

namespace CardManager.Classes
{
  /// <summary>
  /// Builds the grid rows for the key containers stored in the ZENREREX system file of the card's CSP
  /// application.
  /// </summary>
  public class BaseCSP4ZENREREXFileView
  {
    // Connection to Card
    public SmartCard MyCard { get; set; }

    /// <summary>
    /// Mini Driver Versionen
    /// </summary>
    public VersionInformation MyVersion { get; set; }

    /// <summary>
    /// Alle vorhandenen Container
    /// </summary>
    public MiniDriverContainerInfo[] MyContainer { get; set; }

    /// <summary>
    /// Enthält die Daten für die Anzeige in der Gridview
    /// </summary>
    public List<BaseCSP4ViewModel.ContainerData> ContainerData { get; set; }

    /// <summary>
    /// Initialisiert eine neue Instanz von BaseCSP4ZENREREXFileView
    /// </summary>
    /// <param name="myCard">Smartcard</param>
    /// <param name="myVersion">Versionsinformationen</param>
    public BaseCSP4ZENREREXFileView(SmartCard myCard, VersionInformation myVersion,
      MiniDriverContainerInfo[] myContainer)
    {
      MyCard = myCard;
      MyVersion = myVersion;
      MyContainer = myContainer;
      ContainerData = new List<BaseCSP4ViewModel.ContainerData>();
      LoadData();
    }

    /// <summary>
    /// Lädt alle Daten für das ZENREREX File
    /// </summary>
    public void LoadData()
    {
      // Cleared first, so a failed select or read below leaves an empty grid rather than stale
      // rows.
      ContainerData.Clear();
      if (!MyCard.SelectApplicationbyAppID(tcosVFS.AIDCSP).Success)
      {
        return;
      }
      if (!MyCard.SelectFilebyID(tcosVFS.ZENREREX_System).Success)
      {
        return;
      }
      byte[] bResponse = MyCard.readBinaryFile().Response;
      if (bResponse == null)
      {
        return;
      }
      // Each entry becomes one row; the row Index is its position in the ZENREREX file and is the
      // index Delete expects.
      serializedCardCSPData s = new(bResponse, MyCard);
      int i = 0;
      foreach (var ci in s.cci)
      {
        CardContainerInfo cci = ci;

        BaseCSP4ViewModel.ContainerData ocd = new()
        {
          Index = i,
          ShowButtons = false
        };


        // A secret ID of 0 marks an unused slot: the row keeps only its Index, with ShowButtons
        // false and every other column unset.
        if (cci.wTcosSecretID != 0)
        {
          ocd.SecretId = cci.wTcosSecretID.ToString("X4");
          ocd.Application = GetAppString(cci.wTcosSecretID);
          ocd.PinId = cci.bPinID;
          ocd.KeyType = GetKeySpecString(cci.bKeySpec);
          ocd.CertFile = GetCertFile(cci.wTcosSecretID);
          // 0xFF is shown as an empty cell and any other value as its decimal number, e.g. 4 gives
          // "4".
          ocd.AssociatedKeyContainer = cci.bAssociated == 0xFF ? "" : cci.bAssociated.ToString();
          ocd.ShowButtons = true;

          if (cci.bKeySpec == 3) //ECDH
          {
            ocd.ShowSelectAssociatedKey = true;
            
            int[] iniECDHKey = GetECDHKeys();

            // With no container of key spec 6 the selector is hidden and AssociatedKeyList stays
            // unset.
            if (iniECDHKey.Length != 0)
            {
              var keyDict = new Dictionary<string, byte>();
              // The localized prompt maps to 0, then each container maps to its index, e.g.
              // indexes 2 and 5 give (prompt, 0), ("Container 2", 2), ("Container 5", 5).
              keyDict.Add(LocalizationResourceManager.Instance["SelectAssociatedKey"].ToString(),0);
              foreach (var iKey in iniECDHKey)
              {
                keyDict.Add("Container " + iKey.ToString(), (byte)iKey);
              }
              ocd.AssociatedKeyList = keyDict.ToList();
            }
            else
            {
              ocd.ShowSelectAssociatedKey = false;
            }

          } else
          {
            ocd.ShowSelectAssociatedKey = false;
          }

        }
        ContainerData.Add(ocd);
        i++;
      }

    }

    private string GetKeySpecString(byte bKeySpec)
    {
      return CertHelper.GetKeySpecString(bKeySpec);
    }

    private string GetAppString(ushort wTcosSecretID)
    {
      // Classifies by the first two hex digits of the four-digit ID, e.g. 0x0903 formats as "0903"
      // and yields TCKey, while 0x1203 yields "Unknown AppID 12".
      if (wTcosSecretID.ToString("X4").StartsWith("09"))
      {
        return "TCKey";
      }
      if (wTcosSecretID.ToString("X4").StartsWith("06"))
      {
        return "ExternalKey";
      }
      if (wTcosSecretID.ToString("X4").StartsWith("08"))
      {
        return "NetkeyPlus";
      }
      return "Unknown AppID " + wTcosSecretID.ToString("X4").Substring(0, 2);
    }

    private string GetCertFile(ushort wTcosSecretID)
    { 
      // The last two hex digits form the certificate index, e.g. 0x0903 gives "03". They are
      // returned only for the three prefixes that GetAppString recognises.
      string sCertFile = wTcosSecretID.ToString("X4").Substring(2, 2);

      if (wTcosSecretID.ToString("X4").StartsWith("09") ||
        wTcosSecretID.ToString("X4").StartsWith("06") || 
        wTcosSecretID.ToString("X4").StartsWith("08"))
      {
        return sCertFile;
      }

      return "Unknown Certificate index";
    }

    private MiniDriverContainerInfo getContainerbyZENREREXIndex(SecretID secretID)
    {
      if (MyContainer==null)
      {
        return null;
      }
      // Linear search that returns the first container whose secret ID matches, or null when none
      // matches.
      foreach (MiniDriverContainerInfo ci in MyContainer)
      {
        if (ci.myInfo.wTcosSecretID == secretID.getSecretID())
        {
          return ci;
        }
      }
      return null;
    }

    private MiniDriverContainerInfo getSelectedContainer(string secretId)
    {
      // Any exception while parsing the ID string is swallowed and reported as null, the same as
      // no match.
      try
      {
        if (secretId == null)
        {
          return null;
        }
        SecretID sID = new SecretID(secretId);
        return getContainerbyZENREREXIndex(sID);
      }
      catch ( SysException)
      {

      }
      return null;
    }

    private int[] GetECDHKeys()
    {
      List<int> iList = new List<int>();
      // A null array lists no keys.
      foreach (MiniDriverContainerInfo ci in MyContainer ?? Array.Empty<MiniDriverContainerInfo>())
      {
        if (ci.myInfo.bKeySpec == 6)
        {
          iList.Add(ci.iIndex);
        }
      }
      return iList.ToArray();
    }

    /// <summary>
    /// Löscht einen Eintrag im ZENREREX File
    /// </summary>
    /// <param name="index">Der zu löschende Index</param>
    public void Delete(int index)
    {
      try
      {
        // The transaction spans the read, the removal and the write-back. The finally block ends
        // it on every path, including the early returns, which also skip the reload.
        MyCard.BeginTransaction();
        if (!MyCard.SelectApplicationbyAppID(tcosVFS.AIDCSP).Success)
        {
          return;
        }
        if (!MyCard.SelectFilebyID(tcosVFS.ZENREREX_System).Success)
        {
          return;
        }
        byte[] bResponse = MyCard.readBinaryFile().Response;
        if (bResponse == null)
        {
          return;
        }
        // The entry at the grid's Index is removed and the full reserialized content is written
        // back in one write.
        serializedCardCSPData oscci = new(bResponse, MyCard);
        oscci.DeleteEntry(index);
        MyCard.writeBinaryFile(oscci.Serialize());
      }
      catch (SysException )
      {
        throw;
      }
      finally
      {
        MyCard.EndTransaction();
      }
      LoadData();
    }

    public void ChangeAssociatedKey(string secretId, byte tag)
    {
      // Null when the ID matches no container; nothing is written then.
      MiniDriverContainerInfo mDriverInfo = this.getSelectedContainer(secretId);
      if (mDriverInfo == null)
      {
        return;
      }
      try
      {
        if (!MyCard.SelectApplicationbyAppID(tcosVFS.AIDCSP).Success)
        {
          return;
        }
        if (!MyCard.SelectFilebyID(tcosVFS.ZENREREX_System).Success)
        {
          return;
        }

        // The offset is 0x19 plus six bytes per container Id, e.g. Id 2 gives 0x19 + 12 = 0x25.
        // Only that one byte is updated, and no transaction is opened.
        int iNewOffset = 0x19 + (mDriverInfo.Id * 6);
        // A failed update returns before LoadData, so the grid keeps the old value.
        if (!MyCard.updateBinaryFile( new byte[]{tag}, iNewOffset).Success)
        {
          return;
        }

      }
      catch (SysException )
      {
        throw;
      }
      LoadData();
    }



  }
}
