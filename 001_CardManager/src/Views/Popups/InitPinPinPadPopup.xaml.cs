/*
 * Sets a PIN on the card through the reader's pin pad and maps the card's status word to a login
 * result. The constructor keeps the view model and fills the warning text. InitPinPinPad needs the
 * model's card to be present and connected.
 */
using CardManager.Classes;
using CardManager.ViewModels;
using libPCSC;

namespace CardManager.Views.Popups;

public partial class InitPinPinPadPopup : BasePopup
{
    public PinHandlingViewModel Model { get; set; }

    public InitPinPinPadPopup(PinHandlingViewModel m)
    {
        InitializeComponent();

        Model = m;

        BindingContext = this;

        // The localized format string gets MinLen as its only argument.
        MaxPinLenWarning.Text = string.Format(LocalizationResourceManager.Instance["PinPadInitMaxLenWarning_Message"].ToString(), Model.SelectedPin.MinLen);
    }

    public PinPopupReturn InitPinPinPad()
    {
        var ret = new PinPopupReturn();

        if (Model.GlobalIni.MyCard is not null && Model.GlobalIni.MyCard.Connected)
        {
            // Stays WrongTry when a failing status word matches none of the branches below.
            ret.Login = LoginReturn.WrongTry;

            var p = Model.IsHBA() ? "transport" : Model.SelectedPin.NullPin;

            var cardResponse = Model.GlobalIni.MyCard.initPinPinPad(Model.SelectedPin.IDAsByte, HelperClass.HexStringToByte(p), Model.SelectedPin.MinLen, Model.SelectedPin.MaxLen);

            // For example, status 0x6401 becomes "6401".
            ret.Message = cardResponse.SW.ToString("X4");

            if (cardResponse.Success)
            {
                ret.Login = LoginReturn.LoggedIn;
            }
            else
            {
                if (cardResponse.SW == 0x6401)
                {
                    ret.Login = LoginReturn.Cancelled;
                }
                else if ((cardResponse.SW | 0xFF) == 0x64FF)
                {
                    ret.Login = LoginReturn.ConnError;
                }
                else if (cardResponse.SW == 0)
                {
                    ret.Login = LoginReturn.CardRemoved;
                }
            }
        }
        else
        {
            ret.Login = LoginReturn.ConnError;
        }

        return ret;
    }
}
