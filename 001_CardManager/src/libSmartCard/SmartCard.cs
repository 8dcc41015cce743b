using libPCSC;

namespace libSmartCard;

/// <summary>
/// A connected card. The members are split by area over SmartCard.*.cs: this file holds the connection,
/// transactions and the sending of commands.
/// </summary>
public partial class SmartCard
{
    private readonly IpcscWrapper wrapper;
    private readonly nuint context;
    private nuint card;
    private int transactions;

    internal SmartCard(IpcscWrapper wrapper, nuint context, string reader)
    {
        this.wrapper = wrapper;
        this.context = context;
        Reader = reader;
        card = wrapper.Connect(context, reader);
        Connected = true;
    }

    public string Reader { get; }

    public bool Connected { get; private set; }

    /// <summary>The reader verifies a PIN on its own pin pad (PC/SC part 10 FEATURE_VERIFY_PIN_DIRECT).</summary>
    public bool SupportsVerifyPinPad => wrapper.getTerminalFeatures(card).Features.ContainsKey(0x06);

    /// <summary>The reader runs PACE itself (FEATURE_EXECUTE_PACE).</summary>
    public bool PaceTunnel => wrapper.getTerminalFeatures(card).Features.ContainsKey(0x20);

    public void DisConnect()
    {
        if (!Connected)
            return;
        Connected = false;
        wrapper.Disconnect(card, 0);
    }

    /// <summary>
    /// Transactions nest: only the outermost Begin and End reach the reader, and a surplus End is ignored.
    /// </summary>
    public void BeginTransaction()
    {
        if (transactions++ == 0)
            wrapper.BeginTransAction(card);
    }

    public void EndTransaction()
    {
        if (transactions == 0)
            return;
        if (--transactions == 0)
            wrapper.EndTransAction(card, 0);
    }

    /// <summary>
    /// Runs commands that rely on the file they select, so that no other connection selects another in between.
    /// </summary>
    internal T InTransaction<T>(Func<T> commands)
    {
        BeginTransaction();
        try
        {
            return commands();
        }
        finally
        {
            EndTransaction();
        }
    }

    /// <summary>
    /// Sends a command APDU and gets the whole answer: 61xx is followed by GET RESPONSE, 6Cxx repeats the
    /// command with the length the card named. A lost connection throws.
    /// </summary>
    internal CardResponse Send(byte[] apdu, [System.Runtime.CompilerServices.CallerMemberName] string method = "")
    {
        byte[] answer = wrapper.Transmit(card, apdu, wrapper.GetProtocol());
        var data = new List<byte>();
        while (answer.Length >= 2)
        {
            byte sw1 = answer[^2], sw2 = answer[^1];
            data.AddRange(answer[..^2]);
            if (sw1 == 0x61)
                answer = wrapper.Transmit(card, new byte[] { 0x00, 0xC0, 0x00, 0x00, sw2 }, wrapper.GetProtocol());
            else if (sw1 == 0x6C)
                answer = wrapper.Transmit(card, [.. apdu[..4], sw2], wrapper.GetProtocol());
            else
            {
                short sw = unchecked((short)(sw1 << 8 | sw2));
                return new CardResponse(apdu[1], sw, data.Count > 0 ? data.ToArray() : null, sw == unchecked((short)0x9000) ? "OK" : $"{sw1:X2}{sw2:X2}", method);
            }
        }
        throw new InvalidOperationException("The card sent no status word.");
    }

    /// <summary>
    /// Builds a short APDU: header, then Lc and data when there is data, then Le when le is not negative.
    /// Data longer than 255 bytes goes by command chaining: parts of 255 bytes with CLA bit 10, then the rest.
    /// </summary>
    internal CardResponse Send(byte ins, byte p1, byte p2, byte[] data = null, int le = -1, byte cla = 0x00,
        [System.Runtime.CompilerServices.CallerMemberName] string method = "")
    {
        for (; data != null && data.Length > 255; data = data[255..])
        {
            CardResponse part = Send(ins, p1, p2, data[..255], -1, (byte)(cla | 0x10), method);
            if (!part.Success)
                return part;
        }
        var apdu = new List<byte> { cla, ins, p1, p2 };
        if (data != null && data.Length > 0)
        {
            apdu.Add((byte)data.Length);
            apdu.AddRange(data);
        }
        if (le >= 0)
            apdu.Add((byte)le);
        return Send(apdu.ToArray(), method);
    }
}
