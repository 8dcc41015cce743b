using System.ComponentModel;
using System.Globalization;
using System.Resources;

namespace CardManager;

/// <summary>
/// The app's texts (Resources/Strings/AppResources.resx) in the current culture; a culture change
/// refreshes every binding made by TranslateExtension.
/// </summary>
public class LocalizationResourceManager : INotifyPropertyChanged
{
    private static readonly ResourceManager Strings = new("CardManager.Resources.Strings.AppResources", typeof(LocalizationResourceManager).Assembly);

    public static LocalizationResourceManager Instance { get; } = new();

    /// <summary>
    /// The culture is kept here: the thread's culture flows with the execution context, so one set in an
    /// async handler is undone when the handler returns.
    /// </summary>
    private CultureInfo culture = CultureInfo.CurrentUICulture;

    public object this[string key] => Strings.GetString(key, culture) ?? key;

    public CultureInfo GetCulture() => culture;

    public void SetCulture(CultureInfo culture)
    {
        this.culture = CultureInfo.CurrentUICulture = CultureInfo.DefaultThreadCurrentUICulture = culture;
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(null));
    }

    public event PropertyChangedEventHandler? PropertyChanged;
}

/// <summary>{local:Translate Key}: a one-way binding to the key's text.</summary>
[ContentProperty(nameof(Name))]
public class TranslateExtension : IMarkupExtension<BindingBase>
{
    public string Name { get; set; } = "";

    public BindingBase ProvideValue(IServiceProvider serviceProvider) =>
        new Binding($"[{Name}]", BindingMode.OneWay, source: LocalizationResourceManager.Instance);

    object IMarkupExtension.ProvideValue(IServiceProvider serviceProvider) => ProvideValue(serviceProvider);
}
