using libSmartCard;
using libSmartCard.UI;
using libSmartCard.Utility;

#if WINDOWS
using Microsoft.Maui.Platform;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.Windows.AppNotifications.Builder;
using Microsoft.Windows.AppNotifications;
#endif
namespace CardManager.Classes;



public class Global
{

    private static Global? instance = null;

    /// <summary>
    /// Returns the Instance for the class Global
    /// </summary>
    public static Global? Instance
    {
        get
        {
            CheckInstance();

            return instance;
        }
    }

    private static void CheckInstance()
    {
        try
        {
            if (instance == null)
            {
                ReInit();
            }
            else if (instance.MyFactory == null)
            {
                ReInit();
            }
            else if (!instance.MyFactory.validContext)
            {
                ReInit();
            }
            else if (!instance.MyFactory.ReaderExists(instance.CurrentSReader))
            {
                ReInit();
            }
            else if (!instance.MyFactory.ReaderValidCard(instance.CurrentSReader))
            {
                ReInit();
            }
            else if (instance.MyCard == null)
            {
                ReInit();
            }
            else if (!instance.MyCard.Connected)
            {
                ReInit();
            }
            else
            {
                try
                {
                    instance.MyCard.getCardNumber();
                }
                catch
                {
                    ReInit();
                    return;
                }

                foreach (ReaderListItem item in instance.MyFactory.ListReaders())
                {

                    if (item.ReaderName == instance.CurrentSReader && !item.IsAvailable)
                    {
                        ReInit();
                        break;
                    }

                }
            }
        }
        catch (Exception) { ReInit(); }
    }

    public static void ReInit()
    {
        Global? oldGlobal = instance;
        instance = new Global();
        if (oldGlobal != null)
        {
            instance.MyVersion.CopySettings(oldGlobal.MyVersion);
            instance.CurrentPageActivityIndicator = oldGlobal.CurrentPageActivityIndicator;
            if (oldGlobal.MyFactory != null)
                oldGlobal.MyFactory.StopThread();
        }


        if (AppShell.Instance != null)
        {
            AppShell.Instance.GlobalIni = instance;
            AppShell.Instance.UpdateMenu(true);
        }


    }


    private libSmartCard.CardFactory myFactory;

    public libSmartCard.CardFactory MyFactory
    {
        get { return myFactory; }
    }

    private libSmartCard.SmartCard myCard;

    public libSmartCard.SmartCard MyCard
    {
        get { return myCard; }
    }

    private VersionInformation myVersion;

    public VersionInformation MyVersion
    {
        get { return myVersion; }
    }

    private libSmartCard.Utility.GlobalPins myGlobals;

    public libSmartCard.Utility.GlobalPins MyGlobals
    {
        get { return myGlobals; }
    }

    private byte? loggedInPinID;

    public byte? LoggedInPinID
    {
        get { return loggedInPinID; }
        set { loggedInPinID = value; }
    }



    public PageActivityIndicator? CurrentPageActivityIndicator;


    private string CurrentSReader;
    private Global()
    {

        myFactory = new libSmartCard.CardFactory(Util.IsWindows());
        MyFactory.ReaderChanged += OnReaderChange;

        myCard = null;
        try
        {
            foreach (ReaderListItem item in MyFactory.ListReaders())
            {
                if (item.IsAvailable)
                {
                    myCard = MyFactory.Connect(item.ReaderName);
                    CurrentSReader = item.ReaderName;
                    break;
                }

            }
        }
        catch (Exception ex) { Console.WriteLine("Exception: {0}", ex.Message); }

        MakeMyVersionAndGlobals();
    }

    private void MakeMyVersionAndGlobals()
    {
        myVersion = new VersionInformation("TCOS CardManager", 1, 3);
        myVersion.Versiontype = VersionType.Standard;
        if (MyCard != null && MyCard.Connected)
        {
            if (MyCard.getATRAsString().ToLower() == "3b1096")
            {
                myVersion.TcosMajorVersion = 4;
                myVersion.TcosMinorVersion = 1;
            }
            else
            {
                Applications[] apps = MyCard.ListApplications();
                if (apps != null)
                {
                    myVersion.Applications.AddRange(apps);
                }
                apps = MyCard.getAdditionalApplications();
                if (apps != null)
                {
                    myVersion.Applications.AddRange(apps);
                }
                myVersion.TcosMajorVersion = MyCard.getMajorVersion();
                myVersion.TcosMinorVersion = MyCard.getMinorVersion();
            }

            myVersion.UsePinPad = false;

            if (MyCard.PaceTunnel || MyCard.SupportsVerifyPinPad)
            {
                myVersion.UsePinPad = true;
            }

            myVersion.OnlineCertCheck = true;



            ReloadPins();
        }
        LoadSettings();
    }

    /// <summary>
    /// Reload Pinconfiguration from File
    /// </summary>
    public void ReloadPins()
    {

        string? location = System.Reflection.Assembly.GetExecutingAssembly().Location;
        System.Data.DataSet dataSet = new System.Data.DataSet();
        string path = System.IO.Path.GetFullPath(System.IO.Path.Combine(location, Util.GetResourcesPath() + "/config/libPinHandling.xml"));
        dataSet.ReadXml(path);
        myGlobals = new GlobalPins(dataSet, MyVersion.Applications.ToArray(), MyVersion.TcosMajorVersion, MyVersion.TcosMinorVersion);
    }

    /// <summary>
    /// Write all settings to myVersion
    /// </summary>
    private void LoadSettings()
    {
        if (myVersion != null)
        {
            var usePadPinSetting = Microsoft.Maui.Storage.Preferences.Get("UsePinPad", myVersion.UsePinPad);
            var onlineCertCheckSetting = Microsoft.Maui.Storage.Preferences.Get("OnlineCertCheck", myVersion.OnlineCertCheck);

            myVersion.UsePinPad = usePadPinSetting;
            myVersion.OnlineCertCheck = onlineCertCheckSetting;
        }
    }

    /// <summary>
    /// Changes the current Reader
    /// </summary>
    /// <param name="sReader"></param>
    public void ChangeReader(string sReader)
    {
        if (CurrentSReader == sReader)
            return;
        if (myCard != null && myCard.Connected)
        {
            myCard.DisConnect();
        }
        CurrentSReader = sReader;
        if (String.IsNullOrEmpty(CurrentSReader))
            return;
        myCard = MyFactory.Connect(CurrentSReader);
        MakeMyVersionAndGlobals();

        if (AppShell.Instance != null)
        {
            AppShell.Instance.GlobalIni = instance;
            AppShell.Instance.UpdateMenu(true);
        }

    }


    private void OnReaderChange(object sender, libPCSC.ReaderChangedArgs e)
    {
        Application.Current.Dispatcher.Dispatch(() =>
        {
            if (CurrentPageActivityIndicator != null)
                CurrentPageActivityIndicator.On();

        });
        try
        {
            if (e.Reader == CurrentSReader || String.IsNullOrEmpty(CurrentSReader))
            {
                if (e.CardRemoved)
                {
                    ChangeReader("");
                }
                else
                {
                    ChangeReader(e.Reader);
                }

                if (AppShell.Instance != null)
                {
                    var currentpage = AppShell.Instance.CurrentPage;
                    if (currentpage == null || currentpage.GetType() != typeof(global::CardManager.Views.MainPage))
                    {
                        MauiProgram.ShellNavigationTo("MainPage");
                        return;
                    }
                }

            }

            if (AppShell.Instance != null)
            {
                var currentpage = AppShell.Instance.CurrentPage;
                if (currentpage != null && currentpage.GetType() == typeof(global::CardManager.Views.MainPage))
                {
                    ((global::CardManager.Views.MainPage)currentpage).ReInit();
                }
            }
        }
        finally
        {
            Application.Current.Dispatcher.Dispatch(() =>
            {
                if (CurrentPageActivityIndicator != null)
                    CurrentPageActivityIndicator.Off();
            });
        }

        // resize trigger
        
        MainThread.BeginInvokeOnMainThread(async () =>
        {
            try {
#if WINDOWS
                await Task.Delay(50);
                var window = Application.Current?.Windows.FirstOrDefault()?.Handler?.PlatformView as Microsoft.UI.Xaml.Window;
                if (window != null)
                {
                    AppWindow appWindow = window.GetAppWindow();
                    if (appWindow != null)
                    {
                        var size = appWindow.Size;
                        appWindow.Resize(new Windows.Graphics.SizeInt32(size.Width + 1, size.Height + 1));
                        await Task.Delay(50);
                        appWindow.Resize(size);
                    }
                }
#endif
            } catch { }
        });

    }
}
