/*
 * Shows a popup that resets the CSP data on a smart card and reports the outcome to whoever opened
 * it. The constructor sets default reset options by card type, lists the deletable CSP files, and
 * binds the popup to itself so the view can read those properties. The reset button runs either
 * the TCOS4 or the TCOS3 routine. Every exit path, including Cancel, closes the popup with a
 * ResetMscpPopupReturn.
 */
using CommunityToolkit.Maui.Views;

namespace CardManager.Views.Popups
{
    public partial class ResetMscpPopup : BasePopup
    {
        /// <summary>
        /// Card that every reset command is sent through.
        /// </summary>
        public libSmartCard.SmartCard MyCard { get; set; }
        /// <summary>
        /// These flags are read only by ResetTCOS3; ResetTCOS4 runs a single library clean-up and
        /// ignores them.
        /// </summary>
        public bool ResetCMAP { get; set; }
        public bool ResetTSECMAP { get; set; }
        public bool ResetCACHE { get; set; }
        public bool ResetCARDAPPS { get; set; }
        /// <summary>
        /// Files passed to DeleteCSPFiles at the end of a TCOS3 reset.
        /// </summary>
        public string[] DeleteableCSPFiles { get; set; }

        public ResetMscpPopup(libSmartCard.SmartCard s)
        {
            InitializeComponent();

            MyCard = s;

            // The two defaults differ only in ResetCARDAPPS, which is enabled just for non-TCOS4
            // cards.
            if (MyCard.IsTCOS4Card)
            {
                ResetCMAP = true;
                ResetTSECMAP = true;
                ResetCACHE = false;
                ResetCARDAPPS = false;
                DeleteableCSPFiles = libSmartCard.Utility.CSP.ListDeleteableCSPFiles(MyCard);
            }
            else
            {
                ResetCMAP = true;
                ResetTSECMAP = true;
                ResetCACHE = false;
                ResetCARDAPPS = true;
                DeleteableCSPFiles = libSmartCard.Utility.CSP.ListDeleteableCSPFiles(MyCard);
            }

            // Binding to itself lets the view bind directly to the flags and the file list above.
            BindingContext = this;
        }

        private void ButtonReset_Clicked(object sender, EventArgs e)
        {
            if (MyCard.IsTCOS4Card)
            {
                ResetTCOS4();
            }
            else
            {
                ResetTCOS3();
            }
        }

        /// <summary>
        /// Steps run in a fixed order: CMAP, container, cache, card apps, then file deletion. The
        /// first failed step closes the popup with its message, and writes already made stay on the
        /// card.
        /// </summary>
        private void ResetTCOS3()
        {
            CardManager.Classes.ResetMscpPopupReturn result = new();

            // One transaction spans all steps, which is why each early return calls EndTransaction
            // before Close.
            MyCard.BeginTransaction();
            // The master file is selected first so the application can then be selected by its
            // AID.
            MyCard.SelectMF();
            if (!MyCard.SelectApplicationbyAppID(libSmartCard.Utility.CSP.AIDCSP).Success)
            {
                result.Success = false;
                result.Message = LocalizationResourceManager.Instance["SelectApplicationFail_Message"].ToString();
                MyCard.EndTransaction();
                Close(result);
                return;
            }

            if (ResetCMAP)
            {
                // The FCP is requested so the file size is known; the buffer covers the whole
                // file, so everything after the five set bytes is rewritten as zeros. The file
                // must be at least five bytes long for these assignments to succeed.
                var cr = MyCard.SelectFilebyID(libSmartCard.Utility.CSP.CMAPFILE, libPCSC.eFileInfo.FCP);
                var fcp = MyCard.getFCPFromData(cr.Response);
                if (cr.Success)
                {
                    var data = new byte[fcp.FileSize];
                    data[0] = 0x4;
                    data[1] = 0x5E;
                    data[2] = 0x04;
                    data[3] = 0x3D;
                    data[4] = 0x00;

                    cr = MyCard.writeBinaryFile(data);
                    if (!cr.Success)
                    {
                        result.Success = false;
                        result.Message = LocalizationResourceManager.Instance["CleanCMAPFileFail_Message"].ToString();
                        MyCard.EndTransaction();
                        Close(result);
                        return;
                    }
                }
            }

            if (ResetTSECMAP)
            {
                // Container index 0 is the only one invalidated here.
                if (!libSmartCard.Utility.CSP.invalidateContainer(0, MyCard, true))
                {
                    result.Success = false;
                    result.Message = LocalizationResourceManager.Instance["InvalidateContainerFail_Message"].ToString();
                    MyCard.EndTransaction();
                    Close(result);
                    return;
                }
            }

            if (ResetCACHE)
            {
                // This 47-byte buffer is zero except for bytes 1 to 3.
                byte[] data = new byte[47];
                data[1] = 0x06;
                data[2] = 0x04;
                data[3] = 0x3D;

                // If the file cannot be selected, this step is skipped without error. Only a
                // failed write aborts the reset.
                if (MyCard.SelectFilebyID(libSmartCard.Utility.CSP.CARDCF).Success)
                {
                    if (!MyCard.writeBinaryFile(data).Success)
                    {
                        result.Success = false;
                        result.Message = LocalizationResourceManager.Instance["SelectFileFail_Message"].ToString();
                        MyCard.EndTransaction();
                        Close(result);
                        return;
                    }
                }
            }

            if (ResetCARDAPPS)
            {
                byte[] data = { 0, 8, 4, 53, 0x00, 109, 115, 99, 112, 0, 0, 0, 0 };

                if (MyCard.SelectFilebyID(libSmartCard.Utility.CSP.CARDAPPS).Success)
                {
                    if (!MyCard.writeBinaryFile(data).Success)
                    {
                        result.Success = false;
                        result.Message = LocalizationResourceManager.Instance["SelectFileFail_Message"].ToString();
                        MyCard.EndTransaction();
                        Close(result);
                        return;
                    }
                }
            }

            // Deletion runs last, after every write has succeeded. Its outcome does not change the
            // reported result.
            libSmartCard.Utility.CSP.DeleteCSPFiles(MyCard, DeleteableCSPFiles);
            MyCard.EndTransaction();

            result.Success = true;
            result.Message = LocalizationResourceManager.Instance["Success"].ToString();
            Close(result);
        }

        /// <summary>
        /// Unlike ResetTCOS3, this routine opens no transaction and selects a different AID. It
        /// leaves all of the reset work to cleanUp.
        /// </summary>
        private void ResetTCOS4()
        {
            CardManager.Classes.ResetMscpPopupReturn result = new();

            if (!MyCard.SelectApplicationbyAppID(libSmartCard.Utility.CSP.AIDCSP11).Success)
            {
                result.Success = false;
                result.Message = LocalizationResourceManager.Instance["SelectApplicationFail_Message"].ToString();
                Close(result);
                return;
            }

            if (!libSmartCard.Utility.CSP.cleanUp(MyCard))
            {
                result.Success = false;
                result.Message = LocalizationResourceManager.Instance["MSCPResetFail_Message"].ToString();
                Close(result);
                return;
            }

            result.Success = true;
            result.Message = LocalizationResourceManager.Instance["Success"].ToString();
            Close(result);
        }

        /// <summary>
        /// Message is never set here, so on Cancel the caller receives a failure result that
        /// carries no message text.
        /// </summary>
        private void ButtonCancel_Clicked(object sender, EventArgs e)
        {
            CardManager.Classes.ResetMscpPopupReturn result = new();
            result.Success = false;
            Close(result);
        }
    }
}
