/*
 * Shows a PIN prompt for the model's selected PIN, sends the typed PIN to the connected card and
 * closes with a PinPopupReturn of LoggedIn, WrongTry, ConnError or Cancelled. The constructor
 * sizes the entry from the PIN's length limits and hooks Opened to focus it. The shared
 * GlobalIni.LoggedInPinID is cleared before each attempt and set only on success.
 */
using CardManager.Classes;
using CardManager.ViewModels;
using CardManager.Views.Popups;
using CommunityToolkit.Maui.Core;

namespace CardManager.Views.Popups;

public partial class LoginPopup : BasePopup
{
    public PinHandlingViewModel Model { get; set; }

    public LoginPopup(PinHandlingViewModel m)
	{
        InitializeComponent();
        Opened += Loaded;
        Model = m;
        // For Name "User", MinLen 4 and MaxLen 8 this gives "User (4 - 8)".
        PinEntry.Placeholder = Model.SelectedPin.Name + " (" + Model.SelectedPin.MinLen + " - " + Model.SelectedPin.MaxLen + ")";
        PinEntry.MaxLength = Model.SelectedPin.MaxLen;
        BindingContext = this;
    }

    private void ButtonOk_Clicked(object sender, EventArgs e)
    {
        PinPopupReturn result = new();
        if (Model.GlobalIni.MyCard != null && Model.GlobalIni.MyCard.Connected)
        {
            string pin = PinEntry.Text;
            // An empty or too-short PIN just returns, so the popup stays open for another try.
            if (pin == null || pin.Length < Model.SelectedPin.MinLen)
            {
                return;
            }
            // Clearing first means a failed login leaves no earlier PIN recorded as logged in.
            Model.GlobalIni.LoggedInPinID = null;
            var response = Model.GlobalIni.MyCard.Login(Model.SelectedPin.IDAsByte, libPCSC.HelperClass.StringToHexValues(pin));
            // The status word becomes four hex digits, e.g. 0x63C2 gives "63C2".
            result.Message = response.SW.ToString("X4");
            if (response.Success)
            {
                result.Login = LoginReturn.LoggedIn;
                Model.GlobalIni.LoggedInPinID = Model.SelectedPin.IDAsByte;
            }
            else
            {
                result.Login = LoginReturn.WrongTry;
            }
        }
        else
        {
            result.Login = LoginReturn.ConnError;
        } 
        Close(result);
    }
    private void ButtonCancel_Clicked(object sender, EventArgs e)
    {
        PinPopupReturn result = new();
        result.Login = LoginReturn.Cancelled;
        Close(result);
    }

    /// <summary>
    /// The entry must sit directly inside a Border or this cast throws; a missing style resource
    /// sets the style to null.
    /// </summary>
    private void Entry_Focused(object sender, FocusEventArgs e)
    {
        ((Border)e.VisualElement.Parent).Style = Application.Current.Resources.TryGetValue("EntryBorderFocused", out var st) ? st as Style : null;
    }

    private void Entry_Unfocused(object sender, FocusEventArgs e)
    {
        ((Border)e.VisualElement.Parent).Style = Application.Current.Resources.TryGetValue("EntryBorder", out var st) ? st as Style : null;
    }

    private void Loaded(object sender, EventArgs e)
    {
        PinEntry.Focus();
    }
}
