/*
 * Shows a byte array as hex text in a popup whose editor refuses changes: the constructor converts
 * the bytes, SetText regroups them into space-separated pairs and stores that as CurrentData, and
 * the text-changed handler puts any edit back.
 */
using CommunityToolkit.Maui.Views;
using System.ComponentModel;

namespace CardManager.Views.Popups;

public partial class PublicKeyPopup : BasePopup
{
    public string Label { get; set; }
    public string Data { get; set; }
    private string CurrentData;

    public PublicKeyPopup(string l, byte[] d)
    {
        InitializeComponent();
        Label = l;
        var data = libPCSC.HelperClass.HexValuesToHexString(d);
        SetText(data);
        BindingContext = this;
    }

    private void DataEditor_TextChanged(object sender, TextChangedEventArgs e)
	{
		var editor = (Editor)sender;
		string oldText = e.OldTextValue;
        string newText = e.NewTextValue;
		if (oldText == newText)
			return;

		// Resetting the text below raises this event again with CurrentData, and this check ends
		// that loop.
		if (newText == CurrentData)
			return;

        editor.Text = CurrentData;
	}

    private void SetText(string sTemp)
    {
        if (sTemp == null)
            return;
        sTemp = sTemp.Replace(" ", "");
        sTemp = sTemp.Replace("\n", "");
        if (sTemp.Length == 0)
            return;

        // Each step appends two characters and a space, so "0A1B2" becomes "0A 1B 2" with no space
        // after an odd last character.
        for (int i = 0; i < sTemp.Length; i = i + 2)
        {
            DataEditor.Text += sTemp[i];
            if (i+1 < sTemp.Length)
            {
                DataEditor.Text += sTemp[i + 1];
                DataEditor.Text += " ";
            }
        }
        CurrentData = DataEditor.Text;
    }

    private void ButtonOk_Clicked(object sender, EventArgs e)
    {
        Close(null);
    }
}
