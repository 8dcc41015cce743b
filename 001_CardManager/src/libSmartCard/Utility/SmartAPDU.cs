namespace libSmartCard.Utility;

/// <summary>The kind of an output line of a script run.</summary>
public enum OutputType
{
    Request,
    Result,
    Warning,
    Error,
    NewScreenClear
}

/// <summary>One output line of a script run ("" is a blank line).</summary>
public class SmartAPDUEventArgs : EventArgs
{
    public SmartAPDUEventArgs(string message, OutputType outputType)
    {
        Message = message;
        OutputType = outputType;
    }

    public string Message { get; }

    public OutputType OutputType { get; }
}

/// <summary>
/// An APDU script: each line is "send: &lt;APDU hex, spaces allowed&gt;[, &lt;expected status&gt;]" or a "#" comment;
/// blank lines are skipped. SendCommands sends the commands in order and stops at the first status other than
/// the expected one.
/// </summary>
public class SmartAPDU
{
    private readonly string[] scriptLines;
    private readonly SmartCard card;

    public SmartAPDU(string[] scriptLines, SmartCard card)
    {
        this.scriptLines = scriptLines;
        this.card = card;
    }

    public event EventHandler<SmartAPDUEventArgs> OutputAdd;

    /// <summary>
    /// Runs the script: each command is reported as a Request line and the card's answer as a Result line. A
    /// line that is no command is skipped with a Warning; a line that is no valid APDU, a status other than the
    /// expected one and a card that does not answer end the run with an Error.
    /// </summary>
    public void SendCommands()
    {
        for (int i = 0; i < scriptLines.Length; i++)
        {
            string line = scriptLines[i].Trim();
            if (line.Length == 0 || line.StartsWith('#'))
                continue;
            if (!line.StartsWith("send:", StringComparison.OrdinalIgnoreCase))
            {
                Output($"Line {i + 1}: not a command, skipped: {line}", OutputType.Warning);
                continue;
            }
            string[] parts = line[5..].Split(',');
            string apdu = string.Concat(parts[0].Where(c => !char.IsWhiteSpace(c)));
            string expected = parts.Length > 1 ? string.Concat(parts[1].Where(c => !char.IsWhiteSpace(c))).ToUpperInvariant() : "";
            if (parts.Length > 2 || apdu.Length < 8 || apdu.Length % 2 != 0 || !apdu.All(Uri.IsHexDigit)
                || (expected.Length > 0 && (expected.Length != 4 || !expected.All(Uri.IsHexDigit))))
            {
                Output($"Line {i + 1}: no valid APDU: {line}", OutputType.Error);
                return;
            }
            Output("-> " + apdu.ToUpperInvariant(), OutputType.Request);
            CardResponse answer;
            try
            {
                answer = card.Send(Convert.FromHexString(apdu));
            }
            catch (Exception ex)
            {
                Output($"Line {i + 1}: the card did not answer: {ex.Message}", OutputType.Error);
                return;
            }
            string sw = (answer.SW & 0xFFFF).ToString("X4");
            Output("<- " + (answer.Response == null ? "" : Convert.ToHexString(answer.Response) + " ") + sw, OutputType.Result);
            if (expected.Length > 0 && sw != expected)
            {
                Output($"Line {i + 1}: expected {expected}, the card answered {sw}; the script stops.", OutputType.Error);
                return;
            }
        }
    }

    private void Output(string message, OutputType type) => OutputAdd?.Invoke(this, new SmartAPDUEventArgs(message, type));
}
