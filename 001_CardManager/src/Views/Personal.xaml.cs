/*
 * Shows the card's key slots and certificates through PersonalViewModel and runs the action chosen
 * for the selected row. The constructor builds the view model with the page's GlobalIni and
 * banner, then Load reads the card on a worker thread while the activity indicator runs. Each
 * card-changing handler ends in Done, which reports success or failure in the banner and reloads,
 * clearing the selection. Rows are matched back to their CertCache by hash code. DoLogin runs the
 * PIN popup on the UI thread and lets its caller await the outcome.
 */
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using CardManager.Classes;
using CardManager.ViewModels;
using CardManager.Views.Popups;
using CommunityToolkit.Maui.Storage;
using CommunityToolkit.Maui.Views;
using libSmartCard;
using libSmartCard.Utility;
using CertCache = CardManager.Classes.CertHelper.CertCache;

namespace CardManager.Views;

/// <summary>
/// The keys and certificates of the card (PersonalViewModel): a list of the key slots and certificates, and the
/// actions that the view model allows for the selected row.
/// </summary>
public partial class Personal : BasePage
{
    private PersonalViewModel.CertData selectedCert;

    public PersonalViewModel Model { get; set; }

    /// <summary>
    /// Raises PropertyChanged on every set, even with an equal value, so bindings to the selection
    /// refresh.
    /// </summary>
    public PersonalViewModel.CertData SelectedCert
    {
        get => selectedCert;
        set
        {
            selectedCert = value;
            OnPropertyChanged();
        }
    }

    public Personal()
    {
        // Any failure while building the page, for example GlobalIni.MyCard being null, sends the
        // user back to MainPage instead of showing a half-built page.
        try
        {
            InitializeComponent();
            LoadBaseLayout(Content);
            Model = new PersonalViewModel { GlobalIni = GlobalIni, NotificationView = NotificationView };
            // The minidriver application of a TCOS 4 card, as the Base CSP 4 page sets it (BaseCSP4ViewModel.RefreshData).
            if (GlobalIni.MyCard.IsTCOS4Card)
            {
                tcosVFS.AIDCSP = CSP.AIDCSP11;
            }
            Model.Init();
            BindingContext = this;
            Load();
        }
        catch
        {
            // Navigation needs the shell; without it nothing further happens.
            if (AppShell.Instance != null)
            {
                MauiProgram.ShellNavigationTo("MainPage");
            }
        }
    }

    /// <summary>
    /// Reads the keys and certificates off the UI thread; the list shows them when done.
    /// </summary>
    private void Load()
    {
        // The indicator is switched on here on the UI thread; the worker only reads the card.
        PageActivityIndicator.On();
        Task.Run(() =>
        {
            try
            {
                Model.RefreshData();
            }
            finally
            {
                // This runs in finally, so the indicator stops and the selection clears even when
                // RefreshData throws.
                Application.Current.Dispatcher.Dispatch(() =>
                {
                    // The rows are rebuilt, so a kept selection could name a CertCache that no
                    // longer exists and make Selected throw.
                    SelectedCert = null;
                    PageActivityIndicator.Off();
                });
            }
        });
    }

    /// <summary>
    /// Verifies the PIN with this reference (hex) in the login popup, unless it is the one verified last.
    /// </summary>
    public static async Task<bool> DoLogin(string pin, Global globalIni, Personal parent)
    {
        // Only the first byte of the hex reference counts: "0312" gives 0x03.
        byte pinId = SBConvert.HexStringToByte(pin)[0];
        if (globalIni.LoggedInPinID == pinId)
        {
            return true;
        }
        // The lookup key is the byte written as two decimal digits, not hex: reference "12" is
        // 0x12 = 18 and is looked up as "18".
        var info = globalIni.MyGlobals.getPinInfoByPinId(pinId.ToString("00"));
        if (info == null)
        {
            return false;
        }
        // The popup must be shown on the UI thread; the completion source hands its outcome back
        // to the caller, which may be on any thread.
        var result = new TaskCompletionSource<bool>();
        Application.Current.Dispatcher.Dispatch(async () =>
        {
            var popup = new LoginPopup(new PinHandlingViewModel { GlobalIni = globalIni, SelectedPin = info });
            var response = (PinPopupReturn)await (Task<object>)parent.ShowPopupAsync<LoginPopup>(popup);
            // A cancelled popup or a removed card gives no notification and so false, the same as
            // a failed PIN.
            Notification notification = Util.CheckLoginResponse(response);
            if (notification != null)
            {
                parent.NotificationView.Show(notification);
            }
            result.SetResult(notification?.Type == NotificationType.Success);
        });
        return await result.Task;
    }

    /// <summary>
    /// Finds the CertCache whose hash code the selected row stored; it throws when no row is
    /// selected or none matches.
    /// </summary>
    private CertCache Selected => Model.MyCerts.First(c => c.GetHashCode() == SelectedCert.HashCode);

    private void Show(string key, NotificationType type)
    {
        NotificationView.Show(new Notification(LocalizationResourceManager.Instance[key].ToString(), true, type));
    }

    /// <summary>
    /// Tells the outcome of a card action and reads the card again.
    /// </summary>
    private void Done(bool success)
    {
        Show(success ? "Success" : "ProcessingError_Message", success ? NotificationType.Success : NotificationType.Fail);
        // Reloading after the message makes the list show the card as the action left it.
        Load();
    }

    private void ShowCert_Clicked(object sender, EventArgs e)
    {
        this.ShowPopup(new CertPopup(new CertInfo(Selected.Cert)));
    }

    private void Check_Clicked(object sender, EventArgs e)
    {
        this.ShowPopup(new CertCheckPopup(Selected.Cert, GlobalIni.MyVersion.OnlineCertCheck));
    }

    private void PublicKey_Clicked(object sender, EventArgs e)
    {
        // A null result means the slot's public key file could not be read, and the file's name
        // goes into the message.
        byte[] key = KeyManager.GetPublicKeyData(GlobalIni.MyCard, Selected.K, false);
        if (key == null)
        {
            NotificationView.Show(new Notification(string.Format(LocalizationResourceManager.Instance["ReadFileError_Message"].ToString(), Selected.K.PublicKeyFile), true, NotificationType.Fail));
            return;
        }
        this.ShowPopup(new PublicKeyPopup(Selected.K.Name, key));
    }

    private async Task<string> PickFile(string title)
    {
        var file = await FilePicker.Default.PickAsync(new PickOptions { PickerTitle = title });
        return file?.FullPath;
    }

    private async void Import_Clicked(object sender, EventArgs e)
    {
        // The slot is fixed before the file and password dialogs, so the import targets the row
        // selected when the button was pressed.
        KeyInfo k = Selected.K;
        string path = await PickFile("PKCS#12");
        if (path == null)
        {
            return;
        }
        var password = (string)await (Task<object>)this.ShowPopupAsync<PasswordEnterPopup>(new PasswordEnterPopup("PKCS#12"));
        // A null password ends the import without a message.
        if (password == null)
        {
            return;
        }
        X509Certificate2 p12;
        try
        {
            // A wrong password or an unreadable file raises CryptographicException, whose text is
            // shown in the banner.
            p12 = X509CertificateLoader.LoadPkcs12FromFile(path, password, X509KeyStorageFlags.Exportable);
        }
        catch (CryptographicException exc)
        {
            NotificationView.Show(new Notification(exc.Message, true, NotificationType.Fail));
            return;
        }
        Done(new KeyManager(GlobalIni.MyCard).ImportP12(k, p12, password));
    }

    private async Task<RequestPopupReturn> Request(bool createCSR)
    {
        // The request template is read from Resources/config beside the program.
        string config = Path.Combine(Util.GetResourcesPath(), "config", "libRequestTemplate.xml");
        var popup = new RequestPopup(GlobalIni.MyCard, Selected.K, config, createCSR, this);
        return (RequestPopupReturn)await (Task<object>)this.ShowPopupAsync<RequestPopup>(popup);
    }

    private async void Generate_Clicked(object sender, EventArgs e)
    {
        KeyInfo k = Selected.K;
        // With createCSR false the popup hands back a certificate, which is written to the slot's
        // certificate file, or to its record when the slot is record-oriented; without a
        // certificate nothing happens.
        RequestPopupReturn result = await Request(false);
        if (result?.Cert == null)
        {
            return;
        }
        Done(Model.MyCertMan.ImportCert(result.Cert, k.Aid, k.CertificateFile, k.PublicKeyFile, k.RecordOriented ? k.CertificateRecord : "", k.CertDeletable, k));
    }

    private async void Request_Clicked(object sender, EventArgs e)
    {
        RequestPopupReturn result = await Request(true);
        if (result?.Csr == null)
        {
            return;
        }
        // The file name follows the encoding the popup chose: request.pem or request.der.
        await Save(result.IsPem ? "request.pem" : "request.der", result.Csr);
    }

    private async Task Save(string name, byte[] data)
    {
        using var stream = new MemoryStream(data);
        // The data goes to the file chosen in the platform's save dialog, and the outcome is
        // reported either way.
        var saved = await FileSaver.Default.SaveAsync(name, stream, CancellationToken.None);
        string message = LocalizationResourceManager.Instance[saved.IsSuccessful ? "SaveFileSuccess_Message" : "SaveFileFail_Message"].ToString();
        // The message's placeholder gets the saved path on success and the exception text on
        // failure, or nothing when there is no exception.
        NotificationView.Show(new Notification(string.Format(message, saved.IsSuccessful ? saved.FilePath : saved.Exception?.Message), true, saved.IsSuccessful ? NotificationType.Success : NotificationType.Fail));
    }

    private async void Renew_Clicked(object sender, EventArgs e)
    {
        CertCache c = Selected;
        string path = await PickFile(LocalizationResourceManager.Instance["SelectCertificate"].ToString());
        if (path == null)
        {
            return;
        }
        X509Certificate2 newCert = X509CertificateLoader.LoadCertificateFromFile(path);
        // When OverwriteCertCheckKey rejects the pair of public keys, the user must answer Yes
        // before anything is written; No ends the renewal here.
        if (!CertificateManager.OverwriteCertCheckKey(newCert.PublicKey.EncodedKeyValue.RawData, c.Cert.PublicKey.EncodedKeyValue.RawData)
            && !await DisplayAlert(LocalizationResourceManager.Instance["CertificateMismatch_Message"].ToString(), LocalizationResourceManager.Instance["RenewAnyway_Question"].ToString(), LocalizationResourceManager.Instance["Yes"].ToString(), LocalizationResourceManager.Instance["No"].ToString()))
        {
            return;
        }
        // A certificate record is written as it is; a certificate file is resized to the new one.
        Done((c.K.RecordOriented
            ? CertificateManager.WriteCertificateToExistingRecord(newCert, GlobalIni.MyCard, c.K.Aid, c.K.CertificateFile, c.K.CertificateRecord)
            : CertificateManager.Overwrite(newCert, c.Cert, GlobalIni.MyCard, c.K.Aid, c.K.CertificateFile)).Success);
    }

    private void Delete_Clicked(object sender, EventArgs e)
    {
        Done(CertificateManager.DeleteCert(GlobalIni.MyCard, Selected.K));
    }

    private async void Save_Clicked(object sender, EventArgs e)
    {
        // The file is named after the certificate's CN and holds its DER bytes.
        await Save(CertificateManager.GetCNFromSubject(Selected.Cert.Subject) + ".cer", Selected.Cert.RawData);
    }

    private MiniDriverContainerInfo Container(KeyInfo k)
    {
        // A slot that is not record-oriented passes 0xFF in place of a record number.
        return MiniDriverContainerInfo.getContainerByCertFile(k.Aid, k.CertificateFile, k.RecordOriented ? k.CertificateRecordByte : (byte)0xFF, Model.MyZENREREXContainer);
    }

    private void Register_Clicked(object sender, EventArgs e)
    {
        CertCache c = Selected;
        // The size comes from the RSA or the ECC field by key type, for example 2048 for an RSA
        // 2048 slot, and is narrowed to short.
        short keySize = (short)(c.K.IsRSA ? c.K.KeysizeinBitsRSA : c.K.KeysizeinBitsECC);
        // The PIN is the first byte of the slot's hex PintoUse; a negative result from
        // activateContainer counts as failure.
        Done(CSPUniCard.activateContainer(GlobalIni.MyCard, CertHelper.SetTcosSecretID(c), SBConvert.HexStringToByte(c.K.PintoUse)[0], CertHelper.SetKeySpec(c.K), keySize) >= 0);
    }

    private void Deregister_Clicked(object sender, EventArgs e)
    {
        // Deregister and MarkDefault act on the container index that Container finds for the
        // slot's certificate.
        Done(CSPUniCard.invalidateContainer(Container(Selected.K).iIndex, GlobalIni.MyCard, false));
    }

    private void MarkDefault_Clicked(object sender, EventArgs e)
    {
        Done(CSPUniCard.setDefaultContainer(Container(Selected.K).iIndex, GlobalIni.MyCard));
    }

    private void CreateRSA2048_Clicked(object sender, EventArgs e)
    {
        // The four Create handlers differ only in key type: RSA with 2048 or 3072 bits, or ECC on
        // the NIST P-256 or brainpoolP256r1 curve.
        Done(new KeyManager(GlobalIni.MyCard).GenerateAndInsertRSA(Selected.K, 2048));
    }

    private void CreateRSA3072_Clicked(object sender, EventArgs e)
    {
        Done(new KeyManager(GlobalIni.MyCard).GenerateAndInsertRSA(Selected.K, 3072));
    }

    private void CreateECCNist_Clicked(object sender, EventArgs e)
    {
        Done(new KeyManager(GlobalIni.MyCard).GenerateAndInsertECC(Selected.K, ECCurve.NamedCurves.nistP256));
    }

    private void CreateECCBrainpool_Clicked(object sender, EventArgs e)
    {
        Done(new KeyManager(GlobalIni.MyCard).GenerateAndInsertECC(Selected.K, ECCurve.NamedCurves.brainpoolP256r1));
    }

    private void GAKP_Clicked(object sender, EventArgs e)
    {
        KeyInfo k = Selected.K;
        // The key's application is selected first; the && skips key generation when that fails,
        // and either failure is reported.
        Done(GlobalIni.MyCard.SelectApplicationbyAppID(k.Aid).Success && GlobalIni.MyCard.GenerateKeyPair(k.IdByte).Success);
    }

    private void DeleteKey_Clicked(object sender, EventArgs e)
    {
        // DeleteKeys frees the keyD record in the current DF before it selects the key's application.
        GlobalIni.MyCard.SelectApplicationbyAppID(Selected.K.Aid);
        // DeleteKeys reports in text, so its message is shown as Info whatever happened, and the
        // list is reloaded without Done.
        string message = KeyManager.DeleteKeys(GlobalIni.MyCard, Selected.K);
        NotificationView.Show(new Notification(message, true, NotificationType.Info));
        Load();
    }
}
