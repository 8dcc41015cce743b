namespace CardManager.Classes;

/// <summary>
/// Text helpers: hex input of the key entries and the output editor of the Smart APDU page.
/// </summary>
public static partial class Util
{
    /// <summary>
    /// True when the text holds only hex digits and white space ("" too); false for null.
    /// </summary>
    public static bool IsHexString(string text) => text != null && text.All(c => Uri.IsHexDigit(c) || char.IsWhiteSpace(c));

    /// <summary>
    /// The hex digits in upper case, two to a group, the groups separated by one space: "a1b 2c" = "A1 B2 C".
    /// </summary>
    public static string FormatHexString(string text)
    {
        string digits = string.Concat(text.Where(c => !char.IsWhiteSpace(c))).ToUpperInvariant();
        return string.Join(" ", digits.Chunk(2).Select(pair => new string(pair)));
    }

    /// <summary>
    /// Replaces the editor's text (the output editor is read-only for the user).
    /// </summary>
    public static void UpdateText(this Editor editor, string text) => editor.Text = text;
}
