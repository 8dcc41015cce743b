/*
 * Builds the page from its XAML, then binds it to the injected view model.
 */
using CardManager.ViewModels;

namespace CardManager.Views;

public partial class OptionsView : ContentPage
{
    public OptionsView(OptionsViewModel viewModel)
    {
        InitializeComponent();
        BindingContext = viewModel;
    }
}
