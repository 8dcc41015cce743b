namespace CardManager.ViewModels
{
    /// <summary>
    /// The state of the Smart APDU page: the folder of the scripts that ship with the app.
    /// </summary>
    public class SmartApduViewModel
    {
        public string ScriptsPath { get; set; }
    }
}
