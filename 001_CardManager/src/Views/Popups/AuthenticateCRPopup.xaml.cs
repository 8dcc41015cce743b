/*
 * Collects a hex challenge-response code and authenticates a smart card with it, then closes the
 * popup with a PinPopupReturn that reports login, wrong try, connection error or cancel. The
 * constructor chooses the key, either the selected pin's reset-by-CR key or the selected CR key,
 * and sizes the entry from that key's length. ButtonOk_Clicked strips spaces and newlines, decodes
 * the hex and calls AuthenticateCR on the connected card. Entry_TextChanged keeps the field hex
 * while typing, and the focus handlers restyle the surrounding border.
 */
using CardManager.Classes;
using CardManager.ViewModels;
using libSmartCard;
using Util = CardManager.Classes.Util;

namespace CardManager.Views.Popups;

public partial class AuthenticateCRPopup : BasePopup
{
    public PinHandlingViewModel Model { get; set; }
    public bool IsResetByCr { get; set; }

    public AuthenticateCRPopup(PinHandlingViewModel m, bool useResetCR = false)
    {
        InitializeComponent();
        Opened += Loaded;
        Model = m;
        IsResetByCr = useResetCR;
        if (IsResetByCr)
        {
            CREntry.Placeholder = Model.SelectedPin.ResetbyCRName;
            var i = int.Parse(Model.GetCrKeyInfoByName(Model.SelectedPin.ResetbyCRName).Keylen);
            // Leaves room for two hex digits per byte plus one character between bytes, so a key
            // length of 16 gives 32 + 15 = 47.
            CREntry.MaxLength = (i * 2) + (i - 1);
        }
        else
        {
            CREntry.Placeholder = Model.SelectedCrKey.Name + " (" + Model.SelectedCrKey.Keylen + ")";
            var i = int.Parse(Model.SelectedCrKey.Keylen);
            CREntry.MaxLength = (i * 2) + (i - 1);
        }

        BindingContext = this;
    }

    private void ButtonOk_Clicked(object sender, EventArgs e)
    {
        var ret = new PinPopupReturn();

        if (Model.GlobalIni.MyCard != null && Model.GlobalIni.MyCard.Connected)
        {
            var code = CREntry.Text?.Replace(" ", "").Replace("\n", "");

            byte idToUse;

            if (IsResetByCr)
            {
                // Returning without Close leaves the popup open so the user can keep typing.
                if (code is null or "")
                {
                    return;
                }

                // The key ID is the first byte of the pin's ResetByCR hex string.
                idToUse = SBConvert.HexStringToByte(Model.SelectedPin.ResetByCR)[0];
            }
            else
            {
                // Unlike the reset path, this path also requires at least two hex digits per key
                // byte; with a key length of 8, fewer than 16 digits is ignored.
                if (code is null || code.Length < int.Parse(Model.SelectedCrKey.Keylen) * 2)
                {
                    return;
                }

                idToUse = Model.SelectedCrKey.IDAsByte;
            }

            if (Model.GlobalIni.MyCard.AuthenticateCR(idToUse, SBConvert.HexStringToByte(code)).Success)
            {
                ret.Login = LoginReturn.LoggedIn;
            }
            else
            {
                ret.Login = LoginReturn.WrongTry;
            }
        }
        else
        {
            ret.Login = LoginReturn.ConnError;
        }

        Close(ret);
    }

    private void ButtonCancel_Clicked(object sender, EventArgs e)
    {
        PinPopupReturn ret = new() { Login = LoginReturn.Cancelled };

        Close(ret);
    }

    void Entry_TextChanged(object sender, TextChangedEventArgs e)
    {
        var entry = (Entry)sender;
        var oldText = e.OldTextValue;
        var newText = e.NewTextValue;

        // Setting entry.Text below raises this handler again, and this early return ends that
        // cycle once the text no longer changes.
        if (oldText == newText)
        {
            return;
        }

        string result;

        // Non-hex input falls back to the previous text, or clears the field if that was not hex
        // either.
        if (Util.IsHexString(newText))
        {
            result = newText;
        }
        else
        {
            if (Util.IsHexString(oldText))
            {
                result = oldText;
            }
            else
            {
                result = null;
            }
        }

        if (result != null)
        {
            result = Util.FormatHexString(result);
        }

        entry.Text = result;
    }

    void Entry_Focused(object sender, FocusEventArgs e)
    {
        // This assumes the Entry sits directly inside a Border.
        Application.Current.Resources.TryGetValue("EntryBorderFocused", out var v);
        ((Border)e.VisualElement.Parent).Style = v as Style;
    }

    void Entry_Unfocused(object sender, FocusEventArgs e)
    {
        Application.Current.Resources.TryGetValue("EntryBorder", out var v);
        ((Border)e.VisualElement.Parent).Style = v as Style;
    }

    private void Loaded(object sender, EventArgs e)
    {
        CREntry.Focus();
    }
}
