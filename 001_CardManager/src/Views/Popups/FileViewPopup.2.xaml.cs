using CardManager.Data.Result;
using CardManager.ViewModels;

namespace CardManager.Views.Popups;

[XamlCompilation(XamlCompilationOptions.Compile)]
public partial class FileViewPopup : BasePopup
{
    public FileViewPopup()
    {
        InitializeComponent();
    }

    private void ButtonOk_Clicked(object sender, EventArgs e)
    {
        // Tapping outside cannot dismiss this popup, so this button is its only way to close.
        Close();
    }

    private void DismissNotification_Clicked(object sender, EventArgs e)
    {
        // Setting null lets the banner's not-null binding hide it.
        ViewModel.Notification = null;
    }
}
