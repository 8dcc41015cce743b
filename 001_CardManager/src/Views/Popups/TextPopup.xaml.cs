/*
 * Shows a popup with a label and text, bound to its own properties, that closes when its OK button
 * is clicked.
 */
using CommunityToolkit.Maui.Views;
using System;

namespace CardManager.Views.Popups;

/// <inheritdoc cref="BasePopup"/>
public partial class TextPopup : BasePopup
{
    public string Label { get; set; }
    public string Text { get; set; }
    public TextPopup(string label, string text)
    {
        InitializeComponent();

        Label = label;
        Text = text;
        // Label and Text are set first, so the XAML bindings read them when the context is
        // assigned.
        BindingContext = this;
    }

    private void ButtonOk_Clicked(object sender, EventArgs e)
    {
        Close();
    }
}
