using CardManager.Helpers;
using CardManager.Models;
using CardManager.Service;
using CardManager.Views.Popups;
using CommunityToolkit.Maui.Views;
using CommunityToolkit.Mvvm.Messaging;
using libPCSC;
using libPCSC.Exceptions;
using System.Reflection;

namespace CardManager.Views;

public partial class MainPage : BasePage
{
    public MainPage()
    {
        InitializeComponent();
    }


    protected override bool OnBackButtonPressed()
    {
        // Avoid Disconnect on Back Buttom
        ExitRequest();
        // Returning true consumes the back press so the page is not popped; leaving is left to
        // ExitRequest.
        return true;
    }

    private void ContentPage_NavigatedTo(object sender, NavigatedToEventArgs e)
    {
        Log.Information("{Class} {Function}", GetType().Name, MethodBase.GetCurrentMethod().Name);
    }

    private DataTemplate CreateReaderItemTemplate()
    {
        return new DataTemplate(() =>
        {
            var stack = new VerticalStackLayout
            {
                Style = FindStyle("CollectionViewMenuStack")
            };
            // Binding IsTCOS on both stack and label greys out the whole entry.
            stack.SetBinding(VisualElement.IsEnabledProperty, "IsTCOS");

            var label = new Label();
            label.SetBinding(Label.TextProperty, "ReaderName");
            label.Style = FindStyle("CollectionViewMenuItemLabel");
            label.SetBinding(VisualElement.IsEnabledProperty, "IsTCOS");

            stack.Children.Add(label);
            return stack;
        });
    }

    private Style FindStyle(string key)
    {
        // Page resources take precedence over application resources. Returns null when neither has
        // the key or the value is not a Style.
        if (Resources.TryGetValue(key, out var value) || Application.Current?.Resources.TryGetValue(key, out value) == true)
            return value as Style;
        return null;
    }
}
