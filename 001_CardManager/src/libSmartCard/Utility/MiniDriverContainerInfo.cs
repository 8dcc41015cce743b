namespace libSmartCard.Utility;

/// <summary>A container of a TCOS 4 card: its record of the container map and its assignment to a TCOS key.</summary>
public class MiniDriverContainerInfo
{
    internal MiniDriverContainerInfo(int id, CMAPRecord cmap, CardContainerInfo info)
    {
        Id = id;
        myCMAP = cmap;
        myInfo = info;
    }

    public CMAPRecord myCMAP { get; }

    public CardContainerInfo myInfo { get; }

    /// <summary>The container's slot in the container map and in ZENREREX_System.</summary>
    public int Id { get; }

    public int iIndex => Id;
}
