using CardManager.Services;
using CardManager.Views.Popups;
using CommunityToolkit.Maui.Core;
using CommunityToolkit.Maui.Views;

namespace CardManager.Views;

public partial class PinHandling : BasePage
{
    protected override void OnAppearing()
    {
        base.OnAppearing();
    }

    private DataTemplate CreatePinItemTemplate()
    {
        // The factory builds a new layout for each item, and its label shows that item's Name.
        return new DataTemplate(() =>
        {
            var layout = new VerticalStackLayout { Style = FindStyle("CollectionViewMenuStack") };
            var label = new Label();
            label.SetBinding(Label.TextProperty, "Name");
            label.Style = FindStyle("CollectionViewMenuItemLabel");
            layout.Children.Add(label);
            return layout;
        });
    }

    private Style FindStyle(string key)
    {
        // Page resources win over application resources with the same key; a missing key, or a
        // value that is not a Style, gives null.
        if (Resources.TryGetValue(key, out var value))
            return value as Style;
        if (Application.Current != null && Application.Current.Resources.TryGetValue(key, out value))
            return value as Style;
        return null;
    }
}
