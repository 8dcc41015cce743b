/*
 * Resets the selected PIN through the reader's PIN pad on the connected card and turns the card's
 * status word into a login result.
 */
using CardManager.Classes;
using CardManager.ViewModels;
using libSmartCard;

namespace CardManager.Views.Popups;

public partial class ResetPinPinPadPopup : BasePopup
{
    public PinHandlingViewModel Model { get; set; }
    public ResetPinPinPadPopup(PinHandlingViewModel m)
    {
        InitializeComponent();
        Model = m;
        BindingContext = this;
    }

    public PinPopupReturn ResetPinPinPad()
    {
        PinPopupReturn PPR = new PinPopupReturn();
		if (Model.GlobalIni.MyCard != null && Model.GlobalIni.MyCard.Connected) {
			{
                // Stays WrongTry for any failed status word not matched below.
                PPR.Login = LoginReturn.WrongTry;
				CardResponse R = Model.GlobalIni.MyCard.resetPinPinPad(Model.SelectedPin.IDAsByte, Model.SelectedPin.MinLen, Model.SelectedPin.MaxLen);
				// For example, status word 0x6401 becomes the message "6401".
				PPR.Message = R.SW.ToString("X4");
				if (R.Success) {
					PPR.Login = LoginReturn.LoggedIn;
				} else if (R.SW == 0x6401) {
					PPR.Login = LoginReturn.Cancelled;
				} else if ((R.SW | 0x0FF) == 0x64FF) {
					PPR.Login = LoginReturn.ConnError;
				} else if (R.SW == 0) {
					PPR.Login = LoginReturn.CardRemoved;
				}
			}
            return PPR;
		}
        else { PPR.Login = LoginReturn.ConnError; return PPR; }
    }

}
