namespace CardManager.Views.Popups;

/// <summary>
/// The base of the app's popups (their XAML root).
/// </summary>
public class BasePopup : Popup
{
}
