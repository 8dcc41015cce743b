/*
 * Collects a new PIN twice, checks it against the selected PIN's length limit and the model's
 * rules, writes it to the connected card, and closes with a PinPopupReturn that describes the
 * outcome. The constructor reads Model.SelectedPin, so the model must have a PIN selected before
 * the popup is built. Focus handlers restyle the Border that holds each entry.
 */
using CardManager.Classes;
using CardManager.ViewModels;
using CommunityToolkit.Maui.Core;
using CommunityToolkit.Maui.Views;
using libPCSC;
using libSmartCard;
using Microsoft.Maui.Controls;
using System;
using libSmartCard.Utility;

namespace CardManager.Views.Popups;

public partial class InitPinPopup :BasePopup
{

    public PinHandlingViewModel Model { get; set; }
    public InitPinPopup(PinHandlingViewModel m)
    {
        this.InitializeComponent();

        // Focus goes to the first entry only once the popup is open, since Loaded runs on the
        // Opened event.
        this.Opened += Loaded;
        Model = m;

        // For a PIN named "PIN" with MinLen 6 and MaxLen 8, the placeholder reads "PIN (6 - 8)".
        NewPinEntry.Placeholder = Model.SelectedPin.Name + " ("+ Model.SelectedPin.MinLen + " - " + Model.SelectedPin.MaxLen + ")";
        NewPinEntry.MaxLength = Model.SelectedPin.MaxLen;


        NewPin2Entry.Placeholder = Model.SelectedPin.Name + " (" + Model.SelectedPin.MinLen + " - " + Model.SelectedPin.MaxLen + ")";
        NewPin2Entry.MaxLength = Model.SelectedPin.MaxLen;

        // Bindings in the markup resolve against the popup itself, so they can reach Model through
        // this object.
        BindingContext = this;
    }

    private void ButtonOk_Clicked(object sender, EventArgs e)
    { 

        var result = new PinPopupReturn();

        if ((Model.GlobalIni.MyCard != null) && (Model.GlobalIni.MyCard.Connected))
        {
            

            String p1 = NewPinEntry.Text;
            String p2 = NewPin2Entry.Text;

            // Returning without Close keeps the popup open so the user can correct the input. The
            // entry's MaxLength caps the upper length, so only MinLen is checked here. With MinLen
            // 6, "1234" stays open.
            if ((p1 == null) || (p1.Length < Model.SelectedPin.MinLen) || (p1 != p2)) { return; }

            PinRuleReturnValue ruleResult;
            // The rule check runs before the card is touched; any outcome other than Success
            // closes with PinVerifyError and sends no command.
            var VerifyResult = Model.DoPinVerify(HelperClass.StringToHexValues(p1), out ruleResult);
            result.Rule = ruleResult;

            switch (VerifyResult)
            {
                
                case PinVerifyReturn.Success:


                    CardResponse r;

                    // On the IsHBA path the PIN is changed from a fixed old value built from
                    // "transport". Otherwise it is initialised from the selected PIN's NullPin.
                    if (Model.IsHBA())
                    {
                        String transport = "transport";
                        r = Model.GlobalIni.MyCard.ChangePin(Model.SelectedPin.IDAsByte, HelperClass.HexStringToByte(transport), HelperClass.StringToHexValues(p1));
                    }
                    else
                    {
                        String null_pin = Model.SelectedPin.NullPin;
                        r = Model.GlobalIni.MyCard.initPin(Model.SelectedPin.IDAsByte, HelperClass.HexStringToByte(null_pin), HelperClass.StringToHexValues(p1));
                    }


                    // The status word is formatted as four uppercase hex digits, so 0x6983 becomes
                    // "6983".
                    result.Message = r.SW.ToString("X4");

                    if (r.Success)
                    {

                        result.Login = LoginReturn.LoggedIn;

                    } else
                    {
                        // 63C2, 63C1 and 63C0 carry the tries left in the low nibble. Any other
                        // failure maps to the generic WrongTry.
                        if (r.SW == 0x63C2) { result.Login = LoginReturn.WrongTry_2_left; }
                        else if (r.SW == 0x63C1) { result.Login = LoginReturn.WrongTry_1_left; }
                        else if (r.SW == 0x63C0) { result.Login = LoginReturn.WrongTry_0_left; }
                        else if (r.SW == 0x6983) { result.Login = LoginReturn.Locked; }
                        else result.Login = LoginReturn.WrongTry;

                    }

                    break;
                default:
                    result.Login = LoginReturn.PinVerifyError;
                    break;
            }

        }
        else
        {
            // There is no card, or the card is not connected, so no PIN check or card command
            // runs.
            result.Login = LoginReturn.ConnError;
        }

        Close(result);
    }

    private void ButtonCancel_Clicked(object sender, EventArgs e)
    {
        PinPopupReturn result = new PinPopupReturn();
        
        // A cancelled result carries no Message or Rule.
        result.Login = LoginReturn.Cancelled;
        Close(result);
    }

    private void Entry_Focused(object sender, FocusEventArgs e)
    {
        Object AppColor;
        // If the key is missing, AppColor stays null and the style is cleared. The cast on the
        // next line needs the entry's parent to be a Border.
        Application.Current.Resources.TryGetValue("EntryBorderFocused", out AppColor);
        ((Border)((Entry)sender).Parent).Style = AppColor as Style;
    }

    private void Entry_Unfocused(object sender, FocusEventArgs e)
    {
        Object AppColor;
        Application.Current.Resources.TryGetValue("EntryBorder", out AppColor);
        ((Border)((Entry)sender).Parent).Style = AppColor as Style;
    }


    private void Loaded(object sender, EventArgs e)
    {
        NewPinEntry.Focus();

    }

}
