/*
 * Holds the state the application shell binds to: which navigation sections are shown, how the
 * flyout behaves, the application name and version, and a flag named IsElevated. Every property
 * writes through SetProperty, so a binding hears of a change only when the new value differs from
 * the stored one. Nothing in this class assigns the values; callers set them.
 */
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace CardManager.ViewModels
{
    /// <summary>
    /// Until a caller assigns them, every visibility flag is false and both strings are null, so
    /// all sections start hidden.
    /// </summary>
    public class AppShellViewModel : INotifyPropertyChanged
    {
        private FlyoutBehavior flyoutMode;
        private bool isVisibleHome;
        private bool isVisibleSettings;
        private bool isVisiblePinHandling;
        private bool isVisiblePersonal;
        private bool isVisiblePKCS15;
        private bool isVisibleSmartApdu;
        private bool isVisibleFileBrowser;
        private bool isVisibleBaseCSP;
        private bool isVisibleBaseCSP4;
        private string appName;
        private string appVersion;
        private bool isElevated;

        /// <summary>
        /// Holds the FlyoutBehavior enum's default value until a caller assigns one.
        /// </summary>
        public FlyoutBehavior FlyoutMode
        {
            get => flyoutMode;
            set => SetProperty(ref flyoutMode, value);

        }
        public bool IsVisibleHome
        {
            get => isVisibleHome;
            set => SetProperty(ref isVisibleHome, value);
        }
        public bool IsVisibleSettings
        {
            get => isVisibleSettings;
            set => SetProperty(ref isVisibleSettings, value);
        }
        public bool IsVisiblePinHandling
        {
            get => isVisiblePinHandling;
            set => SetProperty(ref isVisiblePinHandling, value);
        }
        public bool IsVisiblePersonal
        {
            get => isVisiblePersonal;
            set => SetProperty(ref isVisiblePersonal, value);
        }
        public bool IsVisiblePKCS15
        {
            get => isVisiblePKCS15;
            set => SetProperty(ref isVisiblePKCS15, value);
        }
        public bool IsVisibleSmartApdu
        {
            get => isVisibleSmartApdu;
            set => SetProperty(ref isVisibleSmartApdu, value);
        }
        public bool IsVisibleFileBrowser
        {
            get => isVisibleFileBrowser;
            set => SetProperty(ref isVisibleFileBrowser, value);
        }
        public bool IsVisibleBaseCSP
        {
            get => isVisibleBaseCSP;
            set => SetProperty(ref isVisibleBaseCSP, value);

        }
        public bool IsVisibleBaseCSP4
        {
            get => isVisibleBaseCSP4;
            set => SetProperty(ref isVisibleBaseCSP4, value);
        }
        public string AppName
        {
            get => appName;
            set => SetProperty(ref appName, value);
        }
        public string AppVersion
        {
            get =>appVersion;
            set => SetProperty(ref appVersion, value);
        }
        public bool IsElevated
        {
            get =>isElevated;
            set => SetProperty(ref isElevated, value);
        }

        public event PropertyChangedEventHandler? PropertyChanged;

        /// <summary>
        /// Compares the two values with object.Equals, which also handles null on either side. It
        /// returns true only when the value was stored and the event raised. For example, setting
        /// IsVisibleHome to true twice raises a single event. The compiler fills in the caller's
        /// property name through CallerMemberName.
        /// </summary>
        private bool SetProperty<T>(ref T storage, T value, [CallerMemberName] string? propertyName = null)
        {
            if (Equals(storage, value))
                return false;

            storage = value;
            OnPropertyChanged(propertyName);
            return true;
        }

        /// <summary>
        /// With no subscribers, the null-conditional call does nothing. When it is called from
        /// inside a property without an argument, it reports that property's own name.
        /// </summary>
        protected void OnPropertyChanged([CallerMemberName] string? propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

    }
}
