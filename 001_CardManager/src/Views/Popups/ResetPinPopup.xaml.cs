/*
 * Collects a reset code and a new PIN entered twice, checks their lengths and that the two entries
 * match, and checks the new PIN against the view model's PIN rules. It then asks the connected
 * card to reset the selected PIN and closes with a PinPopupReturn describing the outcome. The
 * constructor takes its limits from the selected PIN and from the reset-code range passed in.
 * Cancel closes with Cancelled, and the Opened event puts focus on the reset-code entry.
 */
using System.Data;
using CardManager.ViewModels;

namespace CardManager.Views.Popups;

public partial class ResetPinPopup : BasePopup
{
    public PinHandlingViewModel Model { get; set; }
    public int ResetPinMin { get; set; }
    public int ResetPinMax { get; set; }

    /// <summary>
    /// iMin is enforced only in the OK handler, while iMax only becomes the entry's MaxLength.
    /// </summary>
    public ResetPinPopup(PinHandlingViewModel m, int iMin, int iMax)
    {
        InitializeComponent();
        Opened += Loaded;

        Model = m;

        ResetPinMin = iMin;
        ResetPinMax = iMax;

        // For example, ResetbyName "PUK" with limits 8 and 8 gives the placeholder "PUK (8 - 8)".
        ResetPinEntry.Placeholder = Model.SelectedPin.ResetbyName + " (" + ResetPinMin.ToString() + " - " + ResetPinMax.ToString() + ")";
        ResetPinEntry.MaxLength = ResetPinMax;

        NewPinEntry.Placeholder = Model.SelectedPin.Name + " (" + Model.SelectedPin.MinLen.ToString() + " - " + Model.SelectedPin.MaxLen.ToString() + ")";
        NewPinEntry.MaxLength = Model.SelectedPin.MaxLen;

        NewPin2Entry.Placeholder = Model.SelectedPin.Name + " (" + Model.SelectedPin.MinLen.ToString() + " - " + Model.SelectedPin.MaxLen.ToString() + ")";
        NewPin2Entry.MaxLength = Model.SelectedPin.MaxLen;



        // The popup is its own binding context, so its XAML binds to the properties above.
        BindingContext = this;


    }

    private void ButtonOk_Clicked(object? sender, EventArgs e)
    {
        Classes.PinPopupReturn ret = new();

        if (Model.GlobalIni.MyCard != null && Model.GlobalIni.MyCard.Connected)
        {
            string sResetCode = ResetPinEntry.Text;
            string sNewPin1 = NewPinEntry.Text;
            string sNewPin2 = NewPin2Entry.Text;

            // Failing input returns without closing, so the popup stays open. An entry that was
            // never typed in has null text and is caught here. Only minimum lengths are checked,
            // because MaxLength already caps the upper bound.
            if (sResetCode == null || sResetCode.Length < ResetPinMin || sNewPin1 == null || sNewPin1.Length < Model.SelectedPin.MinLen || sNewPin1 != sNewPin2)
            {
                return;
            }


            libSmartCard.Utility.PinRuleReturnValue PinRuleReturn;
            // The new PIN is checked against the PIN rules before the card is contacted; only Success
            // reaches resetPin, and any other result is reported as PinVerifyError
            // without sending anything.
            libSmartCard.Utility.PinVerifyReturn iRet = Model.DoPinVerify(libPCSC.HelperClass.StringToHexValues(sNewPin1), out PinRuleReturn);
            ret.Rule = PinRuleReturn;
            switch (iRet)
            {
                case libSmartCard.Utility.PinVerifyReturn.Success:
                    // The reset code and new PIN strings both go through StringToHexValues before
                    // being sent to the card.
                    libSmartCard.CardResponse cr = Model.GlobalIni.MyCard.resetPin(Model.SelectedPin.IDAsByte, libPCSC.HelperClass.StringToHexValues(sResetCode), libPCSC.HelperClass.StringToHexValues(sNewPin1));

                    // The status word is formatted as four uppercase hex digits, so 0x63C1 becomes
                    // "63C1".
                    ret.Message = cr.SW.ToString("X4");

                    if (cr.Success)
                    {
                        ret.Login = Classes.LoginReturn.LoggedIn;
                    }
                    else if (cr.SW == 0x63C2)
                    {
                        ret.Login = Classes.LoginReturn.WrongTry_2_left;
                    }
                    else if (cr.SW == 0x63C1)
                    {
                        ret.Login = Classes.LoginReturn.WrongTry_1_left;
                    }
                    else if (cr.SW == 0x63C0)
                    {
                        ret.Login = Classes.LoginReturn.WrongTry_0_left;
                    }
                    else if (cr.SW == 0x6983)
                    {
                        ret.Login = Classes.LoginReturn.Locked;
                    }
                    else
                    {
                        ret.Login = Classes.LoginReturn.WrongTry;
                    }

                    break;

                default:
                    ret.Login = Classes.LoginReturn.PinVerifyError;
                    break;
            }


        }
        else
        {
            // Without a connected card, nothing is validated and the result is ConnError.
            ret.Login = Classes.LoginReturn.ConnError;
        }

        Close(ret);

    }

    private void ButtonCancel_Clicked(object sender, EventArgs e)
    {
        Classes.PinPopupReturn ret = new();
        ret.Login = Classes.LoginReturn.Cancelled;

        Close(ret);
    }

    private void Entry_Focused(object? sender, FocusEventArgs e)
    {
        // The cast requires each entry's direct parent to be a Border. If the resource is missing,
        // the Border's style becomes null.
        App.Current.Resources.TryGetValue("EntryBorderFocused", out var _Style);
        ((Border)e.VisualElement.Parent).Style = _Style as Style;
    }

    private void Entry_Unfocused(object? sender, FocusEventArgs e)
    {
        App.Current.Resources.TryGetValue("EntryBorder", out var _Style);
        ((Border)e.VisualElement.Parent).Style = _Style as Style;
    }

    private void Loaded(object? sender, EventArgs e)
    {
        ResetPinEntry.Focus();
    }

}
