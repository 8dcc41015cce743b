/*
 * Popup that takes a new value for the model's selected key, entered twice as hex, and writes it
 * to the connected card. The constructor sizes both entries from the key's byte length. Each
 * keystroke is checked and reformatted as hex. On OK the two entries must match and be long
 * enough; the code then selects the MF, selects the key file and updates record 1. The popup
 * closes with true only if every card step succeeds.
 */
using CardManager.Classes;
using CommunityToolkit.Maui.Core;
using libSmartCard;


namespace CardManager.Views.Popups;

public partial class ChangeCrKeyPopup : BasePopup
{
    public CardManager.ViewModels.PinHandlingViewModel Model { get; set; }
    public ChangeCrKeyPopup(CardManager.ViewModels.PinHandlingViewModel m)
    {
        this.InitializeComponent();
        this.Opened += this.Loaded;
        this.Model = m;
        this.CREntry.Placeholder = Model.SelectedCrKey.Name + " (" + Model.SelectedCrKey.Keylen + ")";
        int keyLen = Int32.Parse(Model.SelectedCrKey.Keylen);
        // Room for two hex digits per byte plus one character between bytes, e.g. Keylen "8" gives
        // 16 + 7 = 23.
        this.CREntry.MaxLength = keyLen * 2 + (keyLen - 1);
        this.CR2Entry.Placeholder = Model.SelectedCrKey.Name + " (" + Model.SelectedCrKey.Keylen + ")";
        this.CR2Entry.MaxLength = keyLen * 2 + (keyLen - 1);
        this.BindingContext = this;
    }

    private void ButtonOk_Clicked(object sender, EventArgs e)
    {
        if (Model.GlobalIni.MyCard != null && Model.GlobalIni.MyCard.Connected)
        {
            // Removes spaces and newlines so the formatted text turns back into bare hex digits
            // before comparing and converting.
            string cr1 = this.CREntry.Text?.Replace(" ", "").Replace("\n", "");
            string cr2 = this.CR2Entry.Text?.Replace(" ", "").Replace("\n", "");

            // Too short or mismatched input returns without closing, leaving the popup open for
            // correction; Keylen "8" needs at least 16 digits.
            if (cr1 == null || cr1.Length < Int32.Parse(Model.SelectedCrKey.Keylen)*2 || cr1 != cr2) return;

            // Selects the MF, then the key file by its hex ID; a failure at any later step closes
            // with false.
            Model.GlobalIni.MyCard.SelectMF();
            if (!Model.GlobalIni.MyCard.SelectFilebyID(SBConvert.HexStringToByte(Model.SelectedCrKey.KeyFile)).Success)
            {
                this.Close(false);
                return;
            }
            byte[] newCr = SBConvert.HexStringToByte(cr1);
            if (!Model.GlobalIni.MyCard.updateRecord(1, newCr).Success)
            {
                this.Close(false);
                return;
            }
        }
        else
        {
            this.Close(false);
            return;
        }
        this.Close(true);   
    }

    private void ButtonCancel_Clicked(object sender, EventArgs e)
    {
        this.Close(false);   
    }

    private void Entry_TextChanged(object sender, TextChangedEventArgs e)
    {
        Entry entry = (Entry)sender;
        var oldText = e.OldTextValue;
        var newText = e.NewTextValue;

        // Setting entry.Text below fires this handler again, and this check ends the repeat once
        // the text is unchanged.
        if (oldText == newText)
            return;

        // Keeps the new text if it is hex, otherwise reverts to the old text, and clears the entry
        // if neither is hex.
        string formattedText = null;
        if (Util.IsHexString(newText))
        {
            formattedText = newText;
        }
        else if (Util.IsHexString(oldText))
        {
            formattedText = oldText;
        }
        else
        {
            formattedText = null;
        }

        if (formattedText != null)
        {
            formattedText = Util.FormatHexString(formattedText);
        }

        entry.Text = formattedText;
    }

    private void Entry_Focused(object sender, FocusEventArgs e)
    {
        App.Current.Resources.TryGetValue("EntryBorderFocused", out var resource);
        // Assumes the entry sits directly inside a Border; any other parent makes this cast throw.
        var parent = (Border)((Entry)e.VisualElement).Parent;
        parent.Style = resource as Style;
    }
    private void Entry_Unfocused(object sender, FocusEventArgs e)
    {
        App.Current.Resources.TryGetValue("EntryBorder", out var resource);
        var parent = (Border)((Entry)e.VisualElement).Parent;
        parent.Style = resource as Style;
    }
    private void Loaded(object sender, EventArgs e)
    {
        this.CREntry.Focus();
    }
}
