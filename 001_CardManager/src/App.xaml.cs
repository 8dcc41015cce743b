/*
 * Starts the app and applies the culture saved under the "Culture" preference before the first
 * window opens with the shell.
 */
using System.Globalization;

namespace CardManager;

public partial class App : Application
{
    public App()
    {
        InitializeComponent();
        // The language chosen in Settings.
        string culture = Preferences.Get("Culture", "");
        // An empty preference, the default, keeps the current UI culture.
        if (culture != "")
            LocalizationResourceManager.Instance.SetCulture(new CultureInfo(culture));
    }

    protected override Window CreateWindow(IActivationState activationState) => new Window(new AppShell());
}
