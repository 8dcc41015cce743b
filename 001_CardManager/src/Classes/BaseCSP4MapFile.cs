using libPCSC;
using libSmartCard;
using libSmartCard.Utility;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Security.AccessControl;

namespace CardManager.Classes
{
    /// <summary>
    /// Implements basic methods for CSP4 cards
    /// </summary>
    public class BaseCSP4MapFile
    {
        /// <summary>
        /// Card object
        /// </summary>
        public SmartCard MyCard { get; set; }

        /// <summary>
        /// Version and product information about the actual card
        /// </summary>
        public VersionInformation MyVersion { get; set; }

        /// <summary>
        /// Container information structure including CMAPFILE based elements
        /// </summary>
        public MiniDriverContainerInfo[] MyContainer { get; set; }

        /// <summary>
        /// List of container CMAPFILE based data elements
        /// </summary>
        public List<CardManager.ViewModels.BaseCSP4ViewModel.ContainerData> ContainerData { get; set; }

        /// <summary>
        /// Constructor, gets the pointer to the transaction based card object, the version information about the card and initiates the container information structure
        /// </summary>
        /// <param name="myCard">Card object</param>
        /// <param name="myVersion">Version and product information about the actual card</param>
        /// <param name="myContainer">Container information structure including CMAPFILE based elements</param>
        public BaseCSP4MapFile(SmartCard myCard, VersionInformation myVersion, MiniDriverContainerInfo[] myContainer)
        {
            this.MyCard = myCard;
            this.MyVersion = myVersion;
            this.MyContainer = myContainer;
            ContainerData = new List<CardManager.ViewModels.BaseCSP4ViewModel.ContainerData>();
            LoadData();
        }

        /// <summary>
        /// Load all data and structure all data in ContainerData element
        /// </summary>
        public void LoadData()
        {
            // The containers are read from the card again, so the rows show what delete and mark as
            // default changed. If they cannot be read, the last ones stay.
            MyContainer = tcosVFS.readContainerInfo(MyCard) ?? MyContainer;
            // ContainerData gets one entry per slot of MyContainer, including empty ones, so an
            // entry's Index equals its container index, which Delete and MarkDefault expect.
            ContainerData.Clear();
            for (int i = 0; i < MyContainer.Length; i++)
            {
                CardManager.ViewModels.BaseCSP4ViewModel.ContainerData dataitem = new CardManager.ViewModels.BaseCSP4ViewModel.ContainerData();
                dataitem.Index = i;
                dataitem.ShowButtons = false;
                // A slot counts as used only if it is non-null, has nonzero CMAP flags and a
                // nonzero info version. Other slots stay as placeholders with their buttons
                // hidden.
                if ((MyContainer[i] != null) && (MyContainer[i].myCMAP.Flags != 0) && (MyContainer[i].myInfo.bVersion != 0))
                {
                    dataitem.Name = MyContainer[i].myCMAP.ContainerName;
                    dataitem.SecretId = MyContainer[i].myInfo.wTcosSecretID.ToString("X4");
                    dataitem.Application = GetAppString(MyContainer[i].myInfo.wTcosSecretID);
                    dataitem.PinId = MyContainer[i].myInfo.bPinID;
                    dataitem.AlgoId = GetKeySpecString(MyContainer[i].myInfo.bKeySpec);
                    // Shows the signature key size if it is nonzero, otherwise the key exchange
                    // size.
                    dataitem.Size = (MyContainer[i].myCMAP.SigKeySizeBits > 0) ? MyContainer[i].myCMAP.SigKeySizeBits : MyContainer[i].myCMAP.KeyExKeySizeBits;
                    dataitem.CertFile = GetCertFile(MyContainer[i].myInfo.wTcosSecretID);
                    dataitem.Flags = MyContainer[i].myCMAP.Flags;
                    dataitem.ShowButtons = true;
                }
                ContainerData.Add(dataitem);
            }
        }

        /// <summary>
        /// Convert the KeySpec byte to its string representation
        /// </summary>
        /// <param name="bKeySpec">Byte based KeySpec</param>
        /// <returns>string</returns>
        private string GetKeySpecString(byte bKeySpec)
        {
            return CertHelper.GetKeySpecString(bKeySpec);
        }

        /// <summary>
        /// Get the application string depending on the given application id
        /// </summary>
        /// <param name="wTcosSecretID">Application id (element of the key id)</param>
        /// <returns>Application id as string</returns>
        private string GetAppString(ushort wTcosSecretID)
        {

            // The application is taken from the high byte of the secret id as four hex digits. For
            // example, 0x0903 is "0903" and gives TCKey.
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

        /// <summary>
        /// Get the certificate file id as a string
        /// </summary>
        /// <param name="wTcosSecretID">Application id (element of the key id)</param>
        /// <returns>Certificate filename as string</returns>
        private string GetCertFile(ushort wTcosSecretID)
        {
            // The low byte names the certificate file. For example, 0x0903 gives "03". It is
            // returned only for the three known application prefixes.
            string sFile = wTcosSecretID.ToString("X4").Substring(2, 2);
            if (wTcosSecretID.ToString("X4").StartsWith("09") || wTcosSecretID.ToString("X4").StartsWith("06") || wTcosSecretID.ToString("X4").StartsWith("08"))
            {
                return sFile;
            }
            else
            {
                return "Unknown Certificate index";
            }
        }

        /// <summary>
        /// Delete a container with certificate and all files from the card
        /// </summary>
        /// <param name="index">Container index</param>
        public bool Delete(int index)
        {
            // The reload happens only after a successful invalidation. On failure, ContainerData
            // keeps its previous state.
            if (!CSPUniCard.invalidateContainer(index, this.MyCard, false))
            {
                return false;
            }

            LoadData();
            return true;
        }

        /// <summary>
        /// Mark the container depending on the given index as default container
        /// </summary>
        /// <param name="index">Container index</param>
        public bool MarkDefault(int index)
        {
            // As with Delete, ContainerData is reloaded only when the card call succeeds.
            if (!CSPUniCard.setDefaultContainer(index, this.MyCard))            
            {
                return false;
            }
            LoadData();
            return true;
        }
    }
}
