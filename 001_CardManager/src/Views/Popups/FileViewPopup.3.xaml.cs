using System;
using System.Reflection;
using Microsoft.Maui.Controls;
using Microsoft.Maui.Controls.Xaml;

namespace CardManager.Views.Popups
{
    public partial class FileViewPopup : BasePopup
    {
        sealed partial class TabButtonTemplate
        {
            /// <summary>
            /// Builds one tab button bound to the tab's Title and Command, with IsSelected choosing
            /// between the selected and unselected theme colours.
            /// </summary>
            internal object LoadDataTemplate()
            {
                var button = new Button();
                button.SetBinding(Button.TextProperty, "Title");
                button.SetBinding(Button.CommandProperty, "Command");
                button.CornerRadius = 0;

                var selectedTrigger = new DataTrigger(typeof(Button))
                {
                    Binding = new Binding("IsSelected"),
                    Value = "True"
                };
                selectedTrigger.Setters.Add(CreateThemeSetter(VisualElement.BackgroundColorProperty, "TabViewButtonSelectedBackgroundColor", "TabViewButtonSelectedBackgroundColor_dark"));
                selectedTrigger.Setters.Add(CreateThemeSetter(Button.TextColorProperty, "Black", "White"));
                button.Triggers.Add(selectedTrigger);

                var unselectedTrigger = new DataTrigger(typeof(Button))
                {
                    Binding = new Binding("IsSelected"),
                    Value = "False"
                };
                unselectedTrigger.Setters.Add(CreateThemeSetter(VisualElement.BackgroundColorProperty, "TabViewButtonBackgroundColor", "TabViewButtonBackgroundColor_dark"));
                unselectedTrigger.Setters.Add(CreateThemeSetter(Button.TextColorProperty, "Black", "White"));
                button.Triggers.Add(unselectedTrigger);

                return button;
            }

            static Setter CreateThemeSetter(BindableProperty property, string lightKey, string darkKey)
            {
                var setter = new Setter { Property = property };
                var themeBinding = new AppThemeBindingExtension
                {
                    Light = FindResource(lightKey),
                    Dark = FindResource(darkKey)
                };
                // AppThemeBindingExtension needs a value target to build its binding, so
                // SetterValueTarget points it at Setter.Value. The binding goes into the setter so
                // the colour follows later theme changes.
                setter.Value = ((IMarkupExtension<BindingBase>)themeBinding).ProvideValue(new SetterValueTarget(setter));
                return setter;
            }

            static object FindResource(string key)
            {
                // A missing key, or no running Application, yields null for that theme.
                if (Application.Current != null && Application.Current.Resources.TryGetValue(key, out var value))
                    return value;
                return null;
            }

            sealed class SetterValueTarget : IServiceProvider, IProvideValueTarget
            {
                public SetterValueTarget(Setter setter)
                {
                    TargetObject = setter;
                }

                public object TargetObject { get; }

                /// <summary>
                /// Reports the PropertyInfo of Setter.Value as the property being set.
                /// </summary>
                public object TargetProperty => typeof(Setter).GetRuntimeProperty(nameof(Setter.Value));

                public object GetService(Type serviceType)
                {
                    // Only IProvideValueTarget is offered; any other requested service gets null.
                    return serviceType == typeof(IProvideValueTarget) ? this : null;
                }
            }
        }
    }
}
