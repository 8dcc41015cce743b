/*
 * Holds the bindable state of a page listing container information, a configuration and a map
 * file, together with a submenu choice, a PIN identifier and an extended-view switch for the map
 * file. Setters go through SetProperty, so bindings are notified only of real changes. RefreshData
 * only replaces MyContainer with a fresh array of 46 slots and fills none of them. The nested
 * ContainerData type is one grid row carrying display text, icon names, button-enable flags and a
 * background colour taken from the application's DataGrid style.
 */
using CardManager.Classes;
using libSmartCard;
using libSmartCard.Utility;
using Microsoft.Maui.Controls;
using Microsoft.Maui.Graphics;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using static CardManager.Classes.BaseCSPConfig;

namespace CardManager.ViewModels
{
    public class BaseCSPViewModel : INotifyPropertyChanged
    {
        public Global GlobalIni;

        #region properties

        private List<SubmenuItem> submenu;
        private SubmenuItem selectedSubmenu;
        private Byte pinID;
        private ContainerInfo[] myContainer;
        private BaseCSPConfig cSPConfig;
        private BaseCSPMapFile mapFile;
        private bool mapFileExtendedView;

        /// <summary>
        /// Assigning a new list notifies bindings; edits made inside the current list do not.
        /// </summary>
        public List<SubmenuItem> Submenu
        {
            get => submenu;
            set => SetProperty(ref submenu, value);
        }

        /// <summary>
        /// Selections are compared by reference, because SubmenuItem has no Equals of its own.
        /// </summary>
        public SubmenuItem SelectedSubmenu
        {
            get => selectedSubmenu;
            set => SetProperty(ref selectedSubmenu, value);
        }

        public Byte PinID
        {
            get => pinID;
            set => SetProperty(ref pinID, value);
        }

        /// <summary>
        /// Compared by reference, so only assigning a different array raises a change.
        /// </summary>
        public ContainerInfo[] MyContainer
        {
            get => myContainer;
            set => SetProperty(ref myContainer, value);
        }

        public BaseCSPConfig CSPConfig
        {
            get => cSPConfig;
            set => SetProperty(ref cSPConfig, value);
        }

        public BaseCSPMapFile MapFile
        {
            get => mapFile;
            set => SetProperty(ref mapFile, value);
        }
        /// <summary>
        /// A plain flag that, like the other setters, notifies only when its value flips.
        /// </summary>
        public bool MapFileExtendedView
        {
            get => mapFileExtendedView;
            set => SetProperty(ref mapFileExtendedView, value);
        }
        #endregion

        #region public classes
        /// <summary>
        /// Holds an Id and a Name with no change notification.
        /// </summary>
        public class SubmenuItem
        {
            public string Id { get; set; }
            public string Name { get; set; }
        }
        #endregion

        #region public functions

        /// <summary>
        /// Always assigns a new array, so the reference differs and a change is raised even if the
        /// old array had the same contents. Every slot starts at ContainerInfo's default value,
        /// which is null if it is a class, so readers must expect empty slots until something fills
        /// them.
        /// </summary>
        public void RefreshData()
        {
            MyContainer = new ContainerInfo[46];
        }

        #endregion

        #region INotifyPropertyChanged

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Returns whether the value changed. When it returns false, storage is untouched and no
        /// event fires.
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
        #endregion

        #region ObservableClasses

        /// <summary>
        /// A row of the container grid. Of all its members, only RowColor raises PropertyChanged.
        /// </summary>
        public class ContainerData : INotifyPropertyChanged
        {
            /// <summary>
            /// The icon names are plain strings. Changing them after binding raises no notice.
            /// </summary>
            public string CertCheckIcon { get; set; }
            public string KeyCheckIcon { get; set; }
            public string ValidCheckIcon { get; set; }
            public string DefaultCheckIcon { get; set; }
            public string Id { get; set; }
            public string Usage { get; set; }
            public string Application { get; set; }
            public string KeyId { get; set; }
            public string AlgoId { get; set; }
            public int Size { get; set; }
            public string KeyType { get; set; }
            public string CertFile { get; set; }
            public string GUID { get; set; }
            public int ZENREREXId { get; set; }
            public ContainerInfo ContainerInfo { get; set; }
            /// <summary>
            /// Set these enable flags before the row is bound, because they raise no
            /// PropertyChanged when changed.
            /// </summary>
            public bool IsEnabledCreateContainer { get; set; }
            public bool IsEnabledMarkDefault { get; set; }
            public bool IsEnabledDeleteContainer { get; set; }
            public bool IsEnabledViewCertificate { get; set; }
            public bool IsEnabledPrivateStorage { get; set; }
            public bool IsEnabledMachineStorage { get; set; }
            public bool IsEnabledRenewCertificate { get; set; }

            private Color rowColor;

            public Color RowColor
            {
                get => rowColor;
                set => SetProperty(ref rowColor, value);
            }
            /// <summary>
            /// Needs Application.Current to exist and a Style stored under DataGrid in its
            /// resources. The cast fails on any other entry type.
            /// </summary>
            public ContainerData()
            {
                // A local that hides the field, used as a scratch value that falls back to
                // transparent.
                var rowColor = Colors.Transparent;
                // Only the first setter aimed at BackgroundColorProperty counts. A style without
                // one leaves the row transparent.
                var bgSetter = ((Style)Microsoft.Maui.Controls.Application.Current.Resources["DataGrid"]).Setters.FirstOrDefault(s => s.Property == Microsoft.Maui.Controls.VisualElement.BackgroundColorProperty);
                if (bgSetter != null)
                {
                    var value = bgSetter.Value;

                    // A background set directly as a Color is used as it is.
                    if (value is Color color)
                    {
                        rowColor = color;
                    }
                    else if (value is AppThemeBindingExtension binding)
                    {
                        // Chooses the Dark or Light branch of the theme binding by the theme in
                        // force when the row is built. Rows created before a theme change keep the
                        // old colour.
                        var resolved = Microsoft.Maui.Controls.Application.Current.RequestedTheme == AppTheme.Dark
                            ? binding.Dark
                            : binding.Light;

                        if (resolved is Color resolvedColor)
                        {
                            rowColor = resolvedColor;
                        }
                        else if (resolved is DynamicResourceExtension dynamicResource)
                        {
                            // A dynamic resource is looked up only in the application resources by
                            // its key. A missing key or a non-Color value falls back to
                            // transparent.
                            if (Microsoft.Maui.Controls.Application.Current.Resources.TryGetValue(dynamicResource.Key, out var resource)
                                && resource is Color resourceColor)
                            {
                                rowColor = resourceColor;
                            }
                        }
                    }
                }
                // Stores the resolved colour through the property, so the field is written exactly
                // once during construction.
                RowColor = rowColor;
            }

            #region INotifyPropertyChanged

            public event PropertyChangedEventHandler PropertyChanged;

            /// <summary>
            /// Compares with object.Equals and raises PropertyChanged only when the value actually
            /// changes.
            /// </summary>
            private bool SetProperty<T>(ref T storage, T value, [CallerMemberName] string propertyName = null)
            {
                if (Equals(storage, value))
                    return false;

                storage = value;
                OnPropertyChanged(propertyName);
                return true;
            }

            /// <summary>
            /// Safe to call with no subscribers, because the null-conditional invoke skips the
            /// call.
            /// </summary>
            protected void OnPropertyChanged([CallerMemberName] string? propertyName = null)
            {
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
            }
            #endregion
        }
        #endregion
    }
}
