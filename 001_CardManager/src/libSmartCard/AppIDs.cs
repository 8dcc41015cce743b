namespace libSmartCard;

/// <summary>
/// Names of applications that a card may hold, by AID.
/// </summary>
public static class AppIDs
{
    private static readonly Dictionary<string, string> Names = new(StringComparer.OrdinalIgnoreCase)
    {
        ["A000000063504B43532D3135"] = "PKCS#15",
        ["4D534350"] = "MSCP",
        ["4D5343502056312E31"] = "MSCP V1.1",
    };

    /// <summary>The name of the application with this AID (hex), "" when it is unknown.</summary>
    public static string getAppNamebyAID(string aid) => Names.GetValueOrDefault(aid ?? "", "");
}
