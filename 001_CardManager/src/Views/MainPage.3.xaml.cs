using CardManager.Integration.Apdu;
using CardManager.Integration.Readers;
using CardManager.Integration.Models;
using CommunityToolkit.Maui.Views;
using CardManager.Views.Popups;

namespace CardManager.Views;

public partial class MainPage : BasePage
{
    private sealed partial class de
    {
        internal object LoadDataTemplate()
        {
            VerticalStackLayout stack = new VerticalStackLayout();
            // Dynamic lookup, so the row follows a style resource replaced at runtime instead of
            // keeping the one found at creation.
            stack.SetDynamicResource(VisualElement.StyleProperty, "CollectionViewMenuStack");
            stack.IsEnabled = false;

            Label l = new Label();
            // Resolved against each item's BindingContext; an item without ReaderName shows no
            // text.
            l.SetBinding(Label.TextProperty, new Binding("ReaderName"));
            l.SetDynamicResource(VisualElement.StyleProperty, "CollectionViewMenuItemLabel");
            l.IsEnabled = false;

            stack.Children.Add(l);
            return stack;
        }
    }
}
