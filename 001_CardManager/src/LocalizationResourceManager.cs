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

    public object this[string key] => Strings.GetString(key, CultureInfo.CurrentUICulture) ?? key;

    public CultureInfo GetCulture() => CultureInfo.CurrentUICulture;

    public void SetCulture(CultureInfo culture)
    {
        CultureInfo.CurrentUICulture = CultureInfo.DefaultThreadCurrentUICulture = culture;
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
