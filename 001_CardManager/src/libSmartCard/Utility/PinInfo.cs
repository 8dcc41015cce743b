namespace libSmartCard.Utility;

/// <summary>
/// A PIN of config/libPinHandling.xml (a Pin element), as GlobalPins read it for the card.
/// </summary>
public class PinInfo
{
    /// <summary>The PIN's reference on the card, as hex ("00").</summary>
    public string ID { get; internal set; }

    public byte IDAsByte => SBConvert.HexStringToByte(ID)[0];

    public string Name { get; internal set; }

    /// <summary>The application that holds the PIN; empty for a PIN of the MF.</summary>
    public string AID { get; internal set; }

    public string AppName { get; internal set; }

    public bool GlobalPin => AID == "";

    public int MinLen { get; set; }

    public int MaxLen { get; set; }

    public bool isPuk { get; internal set; }

    /// <summary>The FID of the file whose presence tells that the PUK was handed out.</summary>
    public string PukFile { get; internal set; }

    /// <summary>The reference of the PIN (PUK) that resets this one; empty when there is none.</summary>
    public string ResetBy { get; internal set; }

    public byte ResetByAsByte => SBConvert.HexStringToByte(ResetBy)[0];

    public string ResetbyName { get; internal set; }

    /// <summary>The reference of the challenge-response key that resets this PIN; empty when there is none.</summary>
    public string ResetByCR { get; internal set; }

    public string ResetbyCRName { get; internal set; }

    public bool StaticResetPUK { get; internal set; }

    /// <summary>The null (transport) PIN as hex, which initialising the PIN replaces.</summary>
    public string NullPin { get; internal set; }

    /// <summary>A PIN for qualified signatures: its entry on a pin pad is recommended.</summary>
    public bool isSigG { get; internal set; }
}
