using CardManager.Classes;

namespace CardManager.ViewModels
{
    /// <summary>
    /// The choices of the Settings page. The page fills them from the shell and GlobalIni.MyVersion and saves
    /// each change as a preference itself.
    /// </summary>
    public class SettingsViewModel
    {
        public Global GlobalIni;

        public bool IsCheckedLockMenu { get; set; }
        public bool IsCheckedUsePinPad { get; set; }
        public bool IsCheckedUseExtendedLength { get; set; }
        public bool IsCheckedOnlyValidMSCPEntries { get; set; }
        public bool IsCheckedOnlineCheck { get; set; }

        /// <summary>
        /// The PIN pad can be chosen only when the reader of the card has one (as Global decides its default).
        /// </summary>
        public bool IsEnabledUsePinPad =>
            GlobalIni?.MyCard != null && GlobalIni.MyCard.Connected && (GlobalIni.MyCard.PaceTunnel || GlobalIni.MyCard.SupportsVerifyPinPad);

        /// <summary>
        /// The languages the app has texts for: key = culture name, value = what the picker shows.
        /// </summary>
        public List<KeyValuePair<string, string>> LanguagePickerItemList { get; } = new List<KeyValuePair<string, string>>
        {
            new("en-US", "English"),
            new("de-DE", "Deutsch"),
        };

        public KeyValuePair<string, string> SelectedLanguage { get; set; }
    }
}
