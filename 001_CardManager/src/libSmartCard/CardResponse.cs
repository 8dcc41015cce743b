namespace libSmartCard;

/// <summary>
/// The answer of the card to one command: its status word and data, or an error built by the caller.
/// </summary>
public class CardResponse
{
    public CardResponse(int ins, short sw, byte[] response, string message, string method)
    {
        Ins = ins;
        SW = sw;
        Response = response;
        Message = message;
        Method = method;
    }

    public CardResponse(int ins, short sw, byte[] response, string message) : this(ins, sw, response, message, "") { }

    public static CardResponse Empty => new(0, 0, null, "");

    public int Ins { get; }

    public short SW { get; }

    /// <summary>The data without the status word; null when the card sent none.</summary>
    public byte[] Response { get; }

    public string Message { get; }

    public string Method { get; }

    public bool Success => (SW & 0xFFFF) == 0x9000;
}
