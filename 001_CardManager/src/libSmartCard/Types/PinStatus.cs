namespace libSmartCard.Types;

/// <summary>
/// The state of a PIN as the card reports it without using a try (SmartCard.getPinStatus).
/// </summary>
public class PinStatus
{
    internal PinStatus(int retryCount, bool nullPin, bool locked)
    {
        RetryCount = retryCount;
        NullPin = nullPin;
        Locked = locked;
    }

    /// <summary>The tries left.</summary>
    public int RetryCount { get; }

    /// <summary>The PIN still holds its null (transport) value and must be initialised before use.</summary>
    public bool NullPin { get; }

    /// <summary>No try is left: only a reset (PUK or key) unblocks it.</summary>
    public bool Locked { get; }
}
