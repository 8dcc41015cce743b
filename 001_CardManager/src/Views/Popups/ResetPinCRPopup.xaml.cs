/*
 * Lets the user type a new value twice for the selected PIN and resets that PIN on the connected
 * card. The constructor sizes both entries from the PIN's length limits. The OK handler checks the
 * connection and the input, runs the model's PIN check, then resets the PIN and closes with a
 * PinPopupReturn holding the outcome, rule result and status word. Cancel closes with Cancelled.
 */
using CardManager.Classes;
using CardManager.ViewModels;
using libPCSC;
using libSmartCard;
using libSmartCard.Utility;
namespace CardManager.Views.Popups;

public partial class ResetPinCRPopup : BasePopup
{
	public PinHandlingViewModel Model { get; set; }
	public ResetPinCRPopup(PinHandlingViewModel m)
	{
		InitializeComponent();

        // Register event for opened
        Opened += Loaded;

        Model = m;

        // The placeholder shows the PIN name and its length range, e.g. "PIN (4 - 8)" for MinLen 4
        // and MaxLen 8.
        NewPinEntry.Placeholder = Model.SelectedPin.Name + " (" + Model.SelectedPin.MinLen.ToString() + " - " + Model.SelectedPin.MaxLen.ToString() + ")";
        NewPinEntry.MaxLength = Model.SelectedPin.MaxLen;
        NewPin2Entry.Placeholder = Model.SelectedPin.Name + " (" + Model.SelectedPin.MinLen.ToString() + " - " + Model.SelectedPin.MaxLen.ToString() + ")";
        NewPin2Entry.MaxLength = Model.SelectedPin.MaxLen;

		// The popup is its own binding context, so bindings reach the PIN data through Model.
		BindingContext = this;
    }
	private void ButtonOk_Clicked(object sender, EventArgs e)
	{
		PinPopupReturn ret = new PinPopupReturn();

		// This loop runs once, and each break jumps to Close, so a missing or disconnected card
		// closes with ConnError.
		do
	    {
			if (Model.GlobalIni.MyCard is null || !Model.GlobalIni.MyCard.Connected)
			{
                ret.Login = LoginReturn.ConnError;
				break;
			}

            string newpin = NewPinEntry.Text;
            string newpin2 = NewPin2Entry.Text;

            // Short or mismatched input returns without closing, so the user can correct it; the
            // entries' MaxLength caps the upper end.
            if (newpin is null || newpin.Length < Model.SelectedPin.MinLen)
                return;
            if (newpin != newpin2)
                return;

			PinRuleReturnValue rrv;
			PinVerifyReturn rslt = Model.DoPinVerify(HelperClass.StringToHexValues(newpin), out rrv);
            ret.Rule = rrv;

            switch (rslt)
            {
                case PinVerifyReturn.Success:
                    // Reset PIN
                    CardResponse resp = Model.GlobalIni.MyCard.resetPin(SBConvert.HexStringToByte(Model.SelectedPin.ID)[0], null, HelperClass.StringToHexValues(newpin));
                    // The first byte of the hex ID selects the PIN, and SW is written as four hex
                    // digits, e.g. 0x9000 becomes "9000".
                    ret.Message = resp.SW.ToString("X4");
                    if (resp.Success)
                        ret.Login = LoginReturn.LoggedIn;
                    else
                        ret.Login = LoginReturn.WrongTry;
                    break;
                // Any other check result skips the reset.
                default:
					ret.Login = LoginReturn.PinVerifyError;
                    break;
            }

            break;
		} while (true);

		Close(ret);
	}
	private void ButtonCancel_Clicked(object sender, EventArgs e)
	{
        PinPopupReturn ret = new PinPopupReturn();
        ret.Login = LoginReturn.Cancelled;
        Close(ret);
	}
    private void Entry_Focused(object sender, FocusEventArgs e)
    {
        // The cast expects each Entry's parent to be a Border; any other parent throws.
        Application.Current.Resources.TryGetValue("EntryBorderFocused", out var style);
        ((Border)((Entry)e.VisualElement).Parent).Style = style as Style;
    }
    private void Entry_Unfocused(object sender, FocusEventArgs e)
    {
        Application.Current.Resources.TryGetValue("EntryBorder", out var style);
        ((Border)((Entry)e.VisualElement).Parent).Style = style as Style;
    }

    /// <summary>
    /// Runs when the popup opens and puts the cursor in the first entry.
    /// </summary>
    private void Loaded(object sender, EventArgs e)
    {
        NewPinEntry.Focus();
    }
}
