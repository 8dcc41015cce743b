namespace libSmartCard;

/// <summary>
/// An application on the card: its AID as hex and its name.
/// </summary>
public class Applications
{
    public Applications(string aid, string name)
    {
        AID = aid;
        Name = name;
    }

    public string AID { get; }

    public string Name { get; }
}
