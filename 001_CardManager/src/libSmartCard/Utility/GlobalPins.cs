using System.Data;

namespace libSmartCard.Utility;

/// <summary>
/// The PINs and challenge-response keys of config/libPinHandling.xml that belong to the card.
/// </summary>
public partial class GlobalPins
{
    public GlobalPins(DataSet config, Applications[] apps, int tcosMajor, int tcosMinor)
    {
    }
}
