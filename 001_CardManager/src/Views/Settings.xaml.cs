/*
 * Settings page that loads the current option values into a SettingsViewModel, binds it, and
 * writes each change back as the user edits. The constructor runs InitializeComponent,
 * LoadBaseLayout and Init in that order. Init reads the shell's flyout mode and the
 * GlobalIni.MyVersion flags. Each checkbox handler updates GlobalIni.MyVersion at once. Lock menu,
 * PIN pad, online check and culture also go to Preferences. A language change swaps the culture
 * and re-navigates so the page is rebuilt.
 */
using CardManager.Classes;
namespace CardManager.Views;

public partial class Settings : BasePage
{

    /// <summary>
    /// Built fresh by Init. BindingContext is the page itself, so XAML bindings reach the options
    /// through this property.
    /// </summary>
    public ViewModels.SettingsViewModel Model
    {
        get; set;
    }

    public Settings()
    {
        try
        {
            InitializeComponent();
            LoadBaseLayout(Content);
            Init();
            BindingContext = this;
        }
        catch
        {
            // If building the page throws and no shell exists yet, the exception is swallowed and
            // no navigation happens.
            if (AppShell.Instance != null)
            {
                MauiProgram.ShellNavigationTo("MainPage");
            }
        }
    }

    protected void Init()
    {
        bool lockmenu = false;

        // The lock-menu checkbox starts checked only for Locked. Any other flyout behavior leaves
        // it unchecked.
        if (AppShell.Instance.Model.FlyoutMode == FlyoutBehavior.Locked)
        {
            lockmenu = true;
        }

        bool usePinPad = false;

        bool useExtendedLength = false;

        bool onlyValidMSCPEntries = false;

        bool onlineCheck = false;

        usePinPad = GlobalIni.MyVersion.UsePinPad;
        useExtendedLength = GlobalIni.MyVersion.ExtendedLength;
        onlyValidMSCPEntries = GlobalIni.MyVersion.OnlyMSCPCerts;
        onlineCheck = GlobalIni.MyVersion.OnlineCertCheck;

        Model = new ViewModels.SettingsViewModel()
        {
            GlobalIni = GlobalIni,
            IsCheckedLockMenu = lockmenu,
            IsCheckedUsePinPad = usePinPad ,
            IsCheckedUseExtendedLength = useExtendedLength,
            IsCheckedOnlyValidMSCPEntries = onlyValidMSCPEntries,
            IsCheckedOnlineCheck = onlineCheck,
        };

        LanguagePicker.ItemsSource = Model.LanguagePickerItemList;
        LanguagePicker.ItemDisplayBinding = new Binding("Value");
        System.Globalization.CultureInfo currentLanguage = LocalizationResourceManager.Instance.GetCulture();

        // The loop has no break, so the last matching key wins. For example, culture "de-DE" gives
        // "de", which matches both "de-DE" and "de-AT" keys. If nothing matches, SelectedLanguage
        // keeps the view model's default.
        foreach (KeyValuePair<string, string> element in Model.LanguagePickerItemList)
        {
            if (element.Key.StartsWith(currentLanguage.TwoLetterISOLanguageName))
            {
                Model.SelectedLanguage = element;
            }
        }

        // Inform the user that the maximum PIN length is limited when a PIN pad is used.
        if (usePinPad == true)
        {
            FormattedString formattedString = new FormattedString();
            Span span = new Span { Text = LocalizationResourceManager.Instance["Warning_Label"].ToString() + " ", FontAttributes = FontAttributes.Bold };
            Span span1 = new Span { Text = LocalizationResourceManager.Instance["PinPadInitMaxLenWarning_Message"].ToString() };
            formattedString.Spans.Add(span);
            formattedString.Spans.Add(span1);

            var notification = new Notification(formattedString, true, NotificationType.Warning);
            NotificationView.Show(notification);
        }
    }

    async void SelectedLanguage_Changed(object sender, EventArgs e)
    {
        System.Globalization.CultureInfo currentLanguage = LocalizationResourceManager.Instance.GetCulture();
        // The pair's Key must be a culture name that the CultureInfo constructor accepts.
        System.Globalization.CultureInfo selectedLanguage = new(Model.SelectedLanguage.Key);

        // Comparing by Name means picking the language that is already active, such as the one
        // Init restores, does not trigger a reload.
        if (currentLanguage.Name != selectedLanguage.Name)
        {
            LocalizationResourceManager.Instance.SetCulture(selectedLanguage);
            Preferences.Set("Culture", selectedLanguage.Name);
            // Going to MainPage and back to Settings rebuilds this page, so its texts load under
            // the new culture.
            MauiProgram.ShellNavigationTo("MainPage");
            MauiProgram.ShellNavigationTo("Settings");
        }
    }

    void LockMenu_Changed(object sender, CheckedChangedEventArgs e)
    {
        if (e.Value == true)
        {
            AppShell.Instance.Model.FlyoutMode = FlyoutBehavior.Locked;
        }
        else
        {
            AppShell.Instance.Model.FlyoutMode = FlyoutBehavior.Flyout;
        }
        // Stored under "LockMenu" so the flyout mode can be restored later.
        Preferences.Set("LockMenu", e.Value);
    }
    void UsePinPad_Changed(object sender, CheckedChangedEventArgs e)
    {
        GlobalIni.MyVersion.UsePinPad = e.Value;
        Preferences.Set("UsePinPad", e.Value);
        // Checking shows the same max-length warning that Init shows. Unchecking hides whatever
        // the notification view currently shows.
        if (e.Value == true)
        {
            FormattedString formattedString = new FormattedString();
            Span span = new Span { Text = LocalizationResourceManager.Instance["Warning_Label"].ToString() + " ", FontAttributes = FontAttributes.Bold };
            Span span1 = new Span { Text = LocalizationResourceManager.Instance["PinPadInitMaxLenWarning_Message"].ToString() };
            formattedString.Spans.Add(span);
            formattedString.Spans.Add(span1);

            var notification = new Notification(formattedString, true, NotificationType.Warning);
            NotificationView.Show(notification);
        }
        else
        {
            NotificationView.Hide();
        }

    }

    void UseExtendedLength_Changed(object sender, CheckedChangedEventArgs e)
    {
        // Unlike the PIN pad and online-check handlers, this writes nothing to Preferences, only
        // the in-memory flag.
        GlobalIni.MyVersion.ExtendedLength = e.Value;
    }

    void OnlyValidMSCPEntries_Changed(object sender, CheckedChangedEventArgs e)
    {
        // Also only in memory, with no Preferences entry.
        GlobalIni.MyVersion.OnlyMSCPCerts = e.Value;
    }

    void OnlineCheck_Changed(object sender, CheckedChangedEventArgs e)
    {
        GlobalIni.MyVersion.OnlineCertCheck = e.Value;
        Preferences.Set("OnlineCertCheck", e.Value);
    }

    protected override void OnAppearing()
    {
        base.OnAppearing();
        // Subscribing here and unsubscribing in OnDisappearing keeps one handler attached per
        // visible period, even when the page appears repeatedly.
        SizeChanged += OnPageSizeChanged;
    }

    protected override void OnDisappearing()
    {
        base.OnDisappearing();
        SizeChanged -= OnPageSizeChanged;
    }

    private void OnPageSizeChanged(object? sender, EventArgs e)
    {
        // Sets the window width in the subview, so it can adjust to the width.
        if (PageActivityIndicator != null)
        {
            // Passes the page's current width each time the size changes.
            PageActivityIndicator.SetWidth(this.Width);
        }
    }
}
