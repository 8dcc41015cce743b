/*
 * Runs a PIN-pad login on the connected card for the PIN selected in the view model, then turns
 * the card's status word into a LoginReturn and a hex message.
 */
using CardManager.Classes;
using CardManager.ViewModels;
using libSmartCard;

namespace CardManager.Views.Popups;

public partial class LoginPinPadPopup : BasePopup
{
    public PinHandlingViewModel Model { get; set; }
    public LoginPinPadPopup(PinHandlingViewModel m)
    {
        InitializeComponent();

        Model = m;
        BindingContext = this; // important otherwise BindsProps do not work
    }

    public PinPopupReturn LoginPinPad()
    {
        PinPopupReturn temp = new();

        if (Model.GlobalIni.MyCard != null && Model.GlobalIni.MyCard.Connected)
        {
            // Failure is assumed unless a later branch matches, so any status word not tested
            // below stays WrongTry; the previous login is cleared before trying.
            temp.Login = LoginReturn.WrongTry;
            Model.GlobalIni.LoggedInPinID = null;

            CardResponse cr = Model.GlobalIni.MyCard!.LoginPinPad(Model.SelectedPin!.IDAsByte, Model.SelectedPin.MinLen, Model.SelectedPin.MaxLen);

            // Four-digit uppercase hex, e.g. 0x6985 becomes "6985".
            temp.Message = cr.SW.ToString("X4");

            if (cr.Success == true)
            {
                temp.Login = LoginReturn.LoggedIn;
                Model.GlobalIni.LoggedInPinID = Model.SelectedPin.IDAsByte;
            }
            else if(cr.SW == 0x6401)
            {
                temp.Login = LoginReturn.Cancelled;
            }
            else if((cr.SW | 0x00FF) == 0x64FF)
            {
                // Any status with high byte 0x64 lands here, e.g. 0x6400 | 0x00FF = 0x64FF; 0x6401
                // was already taken as a cancel above.
                temp.Login = LoginReturn.ConnError;
            }
            else if (cr.SW == 0x0000)
            {
                temp.Login = LoginReturn.CardRemoved;
            }
            else if(cr.SW == 0x6985)
            {
                temp.Login = LoginReturn.PinVerifyError;
            }
        }
        else
        {
            temp.Login = LoginReturn.ConnError;
        }

        return temp;
    }
}
