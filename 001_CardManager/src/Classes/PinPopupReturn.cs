namespace CardManager.Classes;

/// <summary>
/// What a PIN popup hands back when it closes: the outcome, the card's status word as text and, when the new PIN
/// was checked, the outcome of the PIN rules.
/// </summary>
public class PinPopupReturn
{
    public LoginReturn Login { get; set; }

    public string Message { get; set; }

    public libSmartCard.Utility.PinRuleReturnValue Rule { get; set; }
}
