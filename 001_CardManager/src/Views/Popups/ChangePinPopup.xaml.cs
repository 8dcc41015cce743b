/*
 * Collects an old PIN and a new PIN typed twice, checks their lengths and that the two new entries
 * match, runs the new PIN through the view model's rule check, and only then sends a change-PIN
 * command to the connected card. The card's status word is mapped to a LoginReturn and handed back
 * through Close, while Cancel closes with Cancelled. Focus handlers swap the surrounding Border's
 * style, and opening the popup focuses the old PIN entry.
 */
using System;
using CardManager.Classes;
using CardManager.ViewModels;
using libPCSC;
using libSmartCard;
using libSmartCard.Utility;
using Microsoft.Maui.Controls;

namespace CardManager.Views.Popups;

public partial class ChangePinPopup : BasePopup
{
    public PinHandlingViewModel Model { get; set; }

    public ChangePinPopup(PinHandlingViewModel m)
    {
        InitializeComponent();
        // Focusing waits for Opened so the entry exists on screen when Focus is called.
        Opened += Loaded;
        Model = m;
        // With MinLen 4 and MaxLen 8 the hint reads "Name (4 - 8)"; MaxLength caps typing, while
        // the minimum is only enforced in ButtonOk_Clicked.
        OldPinEntry.Placeholder = Model.SelectedPin.Name + " (" + Model.SelectedPin.MinLen.ToString() + " - " + Model.SelectedPin.MaxLen.ToString() + ")";
        OldPinEntry.MaxLength = Model.SelectedPin.MaxLen;
        NewPinEntry.Placeholder = Model.SelectedPin.Name + " (" + Model.SelectedPin.MinLen.ToString() + " - " + Model.SelectedPin.MaxLen.ToString() + ")";
        NewPinEntry.MaxLength = Model.SelectedPin.MaxLen;
        NewPin2Entry.Placeholder = Model.SelectedPin.Name + " (" + Model.SelectedPin.MinLen.ToString() + " - " + Model.SelectedPin.MaxLen.ToString() + ")";
        NewPin2Entry.MaxLength = Model.SelectedPin.MaxLen;
        // Bindings in the XAML resolve against the popup itself, not the view model.
        BindingContext = this;
    }

    private void ButtonOk_Clicked(object sender, EventArgs e)
    {
        PinPopupReturn result = new PinPopupReturn();
        if (Model.GlobalIni.MyCard != null && Model.GlobalIni.MyCard.Connected)
        {
            string oldPin = OldPinEntry.Text;
            string newPin = NewPinEntry.Text;
            string newPinRepeat = NewPin2Entry.Text;
            // Returning without Close leaves the popup open with no message; the upper bound
            // relies on the entries' MaxLength.
            if (oldPin == null || oldPin.Length < Model.SelectedPin.MinLen || newPin == null || newPin.Length < Model.SelectedPin.MinLen || newPin != newPinRepeat)
            {
                return;
            }

            PinRuleReturnValue ruleResult;
            // The new PIN is checked against the card's PIN rules before anything is sent. Only Success
            // reaches the card, so a rule failure costs no retry counter.
            PinVerifyReturn verifyResult = Model.DoPinVerify(HelperClass.StringToHexValues(newPin), out ruleResult);
            result.Rule = ruleResult;
            switch (verifyResult)
            {
                case PinVerifyReturn.Success:
                    CardResponse response = Model.GlobalIni.MyCard.ChangePin(Model.SelectedPin.IDAsByte, HelperClass.StringToHexValues(oldPin), HelperClass.StringToHexValues(newPin));
                    // The status word is kept as four hex digits, so 0x63C2 becomes "63C2".
                    result.Message = response.SW.ToString("X4");
                    if (response.Success)
                    {
                        result.Login = LoginReturn.LoggedIn;
                    }
                    else if (response.SW == 0x63C2)
                    {
                        // In 63Cx the low nibble is the remaining try count: 0x63C2 means 2 tries
                        // left.
                        result.Login = LoginReturn.WrongTry_2_left;
                    }
                    else if (response.SW == 0x63C1)
                    {
                        result.Login = LoginReturn.WrongTry_1_left;
                    }
                    else if (response.SW == 0x63C0)
                    {
                        result.Login = LoginReturn.WrongTry_0_left;
                    }
                    else if (response.SW == 0x6983)
                    {
                        // 0x6983 is the ISO 7816 status for a blocked authentication method.
                        result.Login = LoginReturn.Locked;
                    }
                    else
                    {
                        result.Login = LoginReturn.WrongTry;
                    }
                    break;
                default:
                    // The card is never contacted here; result.Rule carries the failing rule.
                    result.Login = LoginReturn.PinVerifyError;
                    break;
            }
        }
        else
        {
            // The entries are not read when no card is connected.
            result.Login = LoginReturn.ConnError;
        }
        Close(result);
    }

    private void ButtonCancel_Clicked(object sender, EventArgs e)
    {
        PinPopupReturn result = new PinPopupReturn();
        result.Login = LoginReturn.Cancelled;
        Close(result);
    }

    private void Entry_Focused(object sender, FocusEventArgs e)
    {
        // If the resource is missing, style is null and the Border's style is cleared; the cast
        // requires each Entry's parent to be a Border.
        Application.Current.Resources.TryGetValue("EntryBorderFocused", out object style);
        ((Border)e.VisualElement.Parent).Style = style as Style;
    }

    private void Entry_Unfocused(object sender, FocusEventArgs e)
    {
        Application.Current.Resources.TryGetValue("EntryBorder", out object style);
        ((Border)e.VisualElement.Parent).Style = style as Style;
    }

    private void Loaded(object sender, EventArgs e)
    {
        OldPinEntry.Focus();
    }
}
