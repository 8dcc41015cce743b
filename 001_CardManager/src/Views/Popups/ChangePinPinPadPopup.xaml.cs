/*
 * Changes a PIN through the card reader's PIN pad and turns the card's status word into a login
 * outcome for the caller, using the card and selected PIN from the view model.
 */
using CardManager.Classes;
using CardManager.ViewModels;
using libSmartCard;

namespace CardManager.Views.Popups;

[XamlCompilation(XamlCompilationOptions.Compile)]
public partial class ChangePinPinPadPopup
{
    public PinHandlingViewModel Model { get; set; }

    public ChangePinPinPadPopup(PinHandlingViewModel m)
    {
        InitializeComponent();
        Model = m;
        BindingContext = this;
    }

    public PinPopupReturn ChangePinPinPad()
    {
        var ret = new PinPopupReturn();

        if (Model.GlobalIni.MyCard != null && Model.GlobalIni.MyCard.Connected)
        {
            // Defaults to WrongTry, so any failing status word not matched below reports a wrong
            // attempt.
            ret.Login = LoginReturn.WrongTry;
            var resp = Model.GlobalIni.MyCard.ChangePinPinPad(Model.SelectedPin.IDAsByte, Model.SelectedPin.MinLen, Model.SelectedPin.MaxLen);
            // Status word as four hex digits, e.g. 0x6401 gives "6401".
            ret.Message = resp.SW.ToString("X4");
            if (resp.Success)
            {
                ret.Login = LoginReturn.LoggedIn;
            }
            else if (resp.SW == 0x6401)
            {
                ret.Login = LoginReturn.Cancelled;
            }
            else if ((resp.SW | 0x00FF) == 0x64FF)
            {
                // Any other 0x64xx word lands here, since OR-ing with 0x00FF gives 0x64FF.
                ret.Login = LoginReturn.ConnError;
            }
            else if (resp.SW == 0)
            {
                ret.Login = LoginReturn.CardRemoved;
            }
        }
        else
        {
            // No card, or card not connected.
            ret.Login = LoginReturn.ConnError;
        }
        return ret;
    }
}
