namespace libSmartCard.UI;

/// <summary>
/// A card reader as the reader list shows it.
/// </summary>
public class ReaderListItem
{
    public ReaderListItem(string readerName, bool isAvailable, bool isTCOS)
    {
        ReaderName = readerName;
        IsAvailable = isAvailable;
        IsTCOS = isTCOS;
    }

    public string ReaderName { get; }

    /// <summary>A card is in the reader.</summary>
    public bool IsAvailable { get; }

    /// <summary>The card in the reader can be used: present and not mute.</summary>
    public bool IsTCOS { get; }
}
