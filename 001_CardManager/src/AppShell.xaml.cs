using CardManager.Classes;
using CardManager.ViewModels;

namespace CardManager;

/// <summary>
/// The window's shell: one flyout item per page, shown as AppShellViewModel's flags allow for the card.
/// </summary>
public partial class AppShell : Shell
{
    public static AppShell Instance { get; private set; }

    public AppShellViewModel Model { get; } = new();

    public Global GlobalIni { get; set; }

    public AppShell()
    {
        Instance = this;
        Model.FlyoutMode = Preferences.Get("LockMenu", false) ? FlyoutBehavior.Locked : FlyoutBehavior.Flyout;
        InitializeComponent();
        // Each page comes from the app's services, so pages that take an IFileSaver get one, and is built anew
        // each time it is shown.
        foreach (ShellContent content in Items.SelectMany(item => item.Items).SelectMany(section => section.Items))
        {
            Type page = typeof(AppShell).Assembly.GetType("CardManager.Views." + content.Route);
            if (page != null)
                content.ContentTemplate = new DataTemplate(page);
        }
        BindingContext = this;
        UpdateMenu(true);
    }

    /// <summary>
    /// Shows the pages that the card in use allows: with no card only Home and Settings; BaseCSP for
    /// TCOS 3, BaseCSP4 for TCOS 4. Global calls it after every reload or reader change, from any thread;
    /// with updatePages false only the name and version are renewed.
    /// </summary>
    public void UpdateMenu(bool updatePages)
    {
        libSmartCard.SmartCard card = GlobalIni?.MyCard;
        bool hasCard = card != null && card.Connected;
        Model.AppName = GlobalIni?.MyVersion.VersionName;
        Model.AppVersion = GlobalIni == null ? "" : $"{GlobalIni.MyVersion.MajorVersion}.{GlobalIni.MyVersion.MinorVersion}";
        Model.IsElevated = Util.IsProcessElevated();
        if (!updatePages)
            return;
        Model.IsVisibleHome = true;
        Model.IsVisibleSettings = true;
        Model.IsVisiblePinHandling = hasCard;
        Model.IsVisiblePersonal = hasCard;
        Model.IsVisiblePKCS15 = hasCard;
        Model.IsVisibleSmartApdu = hasCard;
        Model.IsVisibleFileBrowser = hasCard;
        Model.IsVisibleBaseCSP = hasCard && !card.IsTCOS4Card;
        Model.IsVisibleBaseCSP4 = hasCard && card.IsTCOS4Card;
    }
}
