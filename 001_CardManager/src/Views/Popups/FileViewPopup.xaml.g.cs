using Microsoft.Maui.Controls;
using Microsoft.Maui.Controls.Xaml;

namespace CardManager.Views.Popups
{
    public partial class FileViewPopup : BasePopup
    {
        private sealed partial class fl
        {
            internal object LoadDataTemplate()
            {
                Button button = new Button();
                button.SetBinding(Button.TextProperty, "Title");
                button.SetBinding(Button.CommandProperty, "Command");
                button.CornerRadius = 0;

                DataTrigger selectedTrigger = new DataTrigger(typeof(Button));
                selectedTrigger.Binding = new Binding("IsSelected");
                selectedTrigger.Value = "True";
                selectedTrigger.Setters.Add(new Setter
                {
                    Property = VisualElement.BackgroundColorProperty,
                    Value = ThemeBinding("TabViewButtonSelectedBackgroundColor", "TabViewButtonSelectedBackgroundColor_dark")
                });
                selectedTrigger.Setters.Add(new Setter
                {
                    Property = Button.TextColorProperty,
                    Value = ThemeBinding("Black", "White")
                });
                button.Triggers.Add(selectedTrigger);

                DataTrigger unselectedTrigger = new DataTrigger(typeof(Button));
                unselectedTrigger.Binding = new Binding("IsSelected");
                unselectedTrigger.Value = "False";
                unselectedTrigger.Setters.Add(new Setter
                {
                    Property = VisualElement.BackgroundColorProperty,
                    Value = ThemeBinding("TabViewButtonBackgroundColor", "TabViewButtonBackgroundColor_dark")
                });
                unselectedTrigger.Setters.Add(new Setter
                {
                    Property = Button.TextColorProperty,
                    Value = ThemeBinding("Black", "White")
                });
                button.Triggers.Add(unselectedTrigger);

                return button;
            }

            private static BindingBase ThemeBinding(string lightKey, string darkKey)
            {
                object light = FindResource(lightKey);
                AppThemeBindingExtension extension = new AppThemeBindingExtension();
                extension.Light = light;
                extension.Dark = FindResource(darkKey);
                extension.Default = light;
                return ((IMarkupExtension<BindingBase>)extension).ProvideValue(null);
            }

            private static object FindResource(string key)
            {
                object value = null;
                Application.Current?.Resources.TryGetValue(key, out value);
                return value;
            }
        }
    }
}
