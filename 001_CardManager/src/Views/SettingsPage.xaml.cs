/*
 * Loads the XAML layout first, then makes the supplied view model its binding source.
 */
using CardManager.ViewModels;

namespace CardManager.Views;

public partial class SettingsPage : ContentPage
{
    public SettingsPage(SettingsViewModel viewModel)
    {
        InitializeComponent();
        BindingContext = viewModel;
    }
}
