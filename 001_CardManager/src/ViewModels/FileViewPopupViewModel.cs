/*
 * Carries the Notification shown by a file-view popup and raises PropertyChanged when a different
 * Notification is assigned. GlobalIni gives the popup access to the shared application state.
 */
using CardManager.Classes;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace CardManager.ViewModels
{
    public class FileViewPopupViewModel : INotifyPropertyChanged
    {
        public Global GlobalIni;

        private Notification notification;
        public Notification Notification
        {
            get => notification;
            set => SetProperty(ref notification, value);
        }

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Notification is compared with Equals, so assigning the same object again raises nothing.
        /// </summary>
        private bool SetProperty<T>(ref T storage, T value, [CallerMemberName] string propertyName = null)
        {
            if (Equals(storage, value))
                return false;

            storage = value;
            OnPropertyChanged(propertyName);
            return true;
        }

        protected void OnPropertyChanged([CallerMemberName] string? propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
