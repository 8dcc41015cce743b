namespace libSmartCard;

/// <summary>
/// The cache that the file browser and the PKCS#15 page keep for a card; nothing is read from it yet.
/// </summary>
public class browserCache
{
}
