using System.Data;

namespace libSmartCard.Utility;

/// <summary>
/// The PINs and challenge-response keys of config/libPinHandling.xml that belong to the card.
/// </summary>
public partial class GlobalPins
{
    /// <summary>
    /// Reads the Pin and CRKey rows (their attributes are the properties of PinInfo and CRKeyInfo); a row with an AID
    /// is kept only when the card has that application.
    /// </summary>
    public GlobalPins(DataSet config, Applications[] apps, int tcosMajor, int tcosMinor)
    {
        IEnumerable<DataRow> Rows(string table) =>
            config.Tables[table]?.Rows.Cast<DataRow>().Where(row => Text(row, "AID") == "" || apps.Any(app => app.AID == Text(row, "AID")))
                ?? Enumerable.Empty<DataRow>();

        GlobalCRKeys = Rows("CRKey").Select(row => new CRKeyInfo
        {
            ID = Text(row, "ID"), Name = Text(row, "Name"), AID = Text(row, "AID"),
            KeyDFile = Text(row, "KeyDFile"), KeyFile = Text(row, "KeyFile"), Keylen = Text(row, "Keylen")
        }).ToList();
        Pins = Rows("Pin").Select(row => new PinInfo
        {
            ID = Text(row, "ID"), Name = Text(row, "Name"), AID = Text(row, "AID"), AppName = Text(row, "AppName"),
            MinLen = int.Parse(Text(row, "MinLen")), MaxLen = int.Parse(Text(row, "MaxLen")),
            isPuk = Text(row, "isPuk") == "true", PukFile = Text(row, "PukFile"),
            ResetBy = Text(row, "ResetBy"), ResetByCR = Text(row, "ResetByCR"), StaticResetPUK = Text(row, "StaticResetPUK") == "true",
            NullPin = Text(row, "NullPin"), isSigG = Text(row, "isSigG") == "true"
        }).ToList();
        foreach (PinInfo pin in Pins)
        {
            pin.ResetbyName = getPinInfoByPinId(pin.ResetBy)?.Name ?? "";
            pin.ResetbyCRName = GlobalCRKeys.FirstOrDefault(key => key.ID == pin.ResetByCR)?.Name ?? "";
        }
    }

    public List<PinInfo> Pins { get; }

    public List<CRKeyInfo> GlobalCRKeys { get; }

    /// <summary>The PIN with this reference ("00"), or null.</summary>
    public PinInfo getPinInfoByPinId(string id) => Pins.FirstOrDefault(pin => pin.ID == id);

    public PinInfo getPinInfoByPinName(string name) => Pins.FirstOrDefault(pin => pin.Name == name);

    public CRKeyInfo getCRKeyInfoByKeyName(string name) => GlobalCRKeys.FirstOrDefault(key => key.Name == name);

    /// <summary>A row's attribute, empty when the row or the file lacks it.</summary>
    private static string Text(DataRow row, string column) =>
        row.Table.Columns.Contains(column) && row[column] is string value ? value : "";
}
