namespace CardManager.Classes;

/// <summary>
/// What a PIN popup hands back when it closes: the outcome and the card's status word as text.
/// </summary>
public class PinPopupReturn
{
    public LoginReturn Login { get; set; }

    public string Message { get; set; }
}
