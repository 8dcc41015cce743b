/*
 * Collects a password in a popup: the constructor binds the popup to itself, opening moves focus
 * into the entry, and both buttons close it with a string where empty input and Cancel alike give
 * null.
 */
using CommunityToolkit.Maui.Core;

namespace CardManager.Views.Popups;

public partial class PasswordEnterPopup : BasePopup
{
    public string? Text { get; set; } = null;

    public PasswordEnterPopup(string t)
    {
        InitializeComponent();
        Opened += Loaded;
        Text = t;
        BindingContext = this;
    }

    private void ButtonOk_Clicked(object? sender, EventArgs e)
    {
        var result = PasswordEntry.Text;
        // An empty entry becomes null, so callers test one value for "no password".
        if (result == null || result == "")
        {
            result = null;
        }
        Close(result);
    }

    private void ButtonCancel_Clicked(object? sender, EventArgs e)
    {
        string? result = null;
        Close(result);
    }

    private void Entry_Focused(object sender, FocusEventArgs e)
    {
        // The cast expects the entry's parent to be a Border; a missing resource sets Style to
        // null.
        Application.Current!.Resources.TryGetValue("EntryBorderFocused", out object? s);
        ((Border)e.VisualElement.Parent).Style = s as Style;
    }

    private void Entry_Unfocused(object sender, FocusEventArgs e)
    {
        Application.Current!.Resources.TryGetValue("EntryBorder", out object? s);
        ((Border)e.VisualElement.Parent).Style = s as Style;
    }

    private void Loaded(object? sender, EventArgs e)
    {
        PasswordEntry.Focus();
    }
}
