namespace libSmartCard.Utility;

/// <summary>A TCOS secret ID given as 4 hex digits (e.g. "0903"; see CardContainerInfo.wTcosSecretID).</summary>
public class SecretID
{
    private readonly ushort id;

    public SecretID(string id)
    {
        this.id = Convert.ToUInt16(id, 16);
    }

    public ushort getSecretID() => id;
}
