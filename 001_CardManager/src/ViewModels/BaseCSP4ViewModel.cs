/*
 * Holds the bindable state of a page that shows container, configuration, map-file and file-system
 * data, kept in the BaseCSP4 objects, plus a submenu choice and a PIN identifier. Every setter
 * routes through SetProperty, so listeners hear only of real changes. RefreshData reloads none of
 * these properties; on a card flagged IsTCOS4Card it writes a static AID on tcosVFS, which every
 * reader of that static shares. The nested ContainerData row type takes its starting background
 * colour from the application's DataGrid style when it is built.
 */
using CardManager.Classes;
using libSmartCard.Utility;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace CardManager.ViewModels
{
    public class BaseCSP4ViewModel : INotifyPropertyChanged
    {
        /// <summary>
        /// Must be assigned before RefreshData runs, because that method reads GlobalIni.MyCard
        /// without a null check.
        /// </summary>
        public Global GlobalIni;

        #region properties

        private List<SubmenuItem> submenu;
        private SubmenuItem selectedSubmenu;
        private Byte pinID;
        private MiniDriverContainerInfo[] myContainer;
        private BaseCSP4Config cSPConfig;
        private BaseCSP4ZENREREXFileView zenreRexFile;
        private BaseCSP4MapFile mapFile;
        private BaseCSP4FileSystem fileSystem;

        /// <summary>
        /// Assigning a new list raises a change, but adding to the existing list does not, because
        /// List&lt;T&gt; raises no notifications of its own.
        /// </summary>
        public List<SubmenuItem> Submenu
        {
            get => submenu;
            set => SetProperty(ref submenu, value);
        }

        /// <summary>
        /// SubmenuItem does not override Equals, so SetProperty compares selections by reference.
        /// Two items with the same Id and Name still count as different.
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
        /// The array is compared by reference. Changing an element inside the same array raises
        /// nothing, so assign a new array to make bindings refresh.
        /// </summary>
        public MiniDriverContainerInfo[] MyContainer
        {
            get => myContainer;
            set => SetProperty(ref myContainer, value);
        }

        public BaseCSP4Config CSPConfig
        {
            get => cSPConfig;
            set => SetProperty(ref cSPConfig, value);
        }
        public BaseCSP4ZENREREXFileView ZENREREXFile
        {
            get => zenreRexFile;
            set => SetProperty(ref zenreRexFile, value);
        }

        public BaseCSP4MapFile MapFile
        {
            get => mapFile;
            set => SetProperty(ref mapFile, value);
        }

        public BaseCSP4FileSystem FileSystem
        {
            get => fileSystem;
            set => SetProperty(ref fileSystem, value);
        }

        #endregion

        #region public classes
        /// <summary>
        /// A plain Id and Name pair that raises no change notifications.
        /// </summary>
        public class SubmenuItem
        {
            public string Id { get; set; }
            public string Name { get; set; }
        }
        #endregion

        #region public functions

        /// <summary>
        /// Touches none of this view model's properties. Its only effect is on shared static state,
        /// and only when the current card is flagged as TCOS 4.
        /// </summary>
        public void RefreshData()
        {
            if (GlobalIni.MyCard.IsTCOS4Card)
            {
                // The value goes to a static, so it affects every later use of tcosVFS.AIDCSP, not
                // just this view model. For any other card the static keeps whatever value it
                // already had.
                libSmartCard.Utility.tcosVFS.AIDCSP = libSmartCard.Utility.CSP.AIDCSP11;
            }
        }

        #endregion

        #region INotifyPropertyChanged

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Returns false and raises nothing when object.Equals finds the old and new values equal.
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
        /// A row of a container grid. Only RowColor raises PropertyChanged; the auto-properties
        /// change without notice, so they should hold their values before the row is bound.
        /// </summary>
        public class ContainerData : INotifyPropertyChanged
        {
            public int Index { get; set; }
            public string Name { get; set; }
            public string SecretId { get; set; }
            public string Application { get; set; }
            public byte? PinId { get; set; }
            public string AlgoId { get; set; }
            public string KeyType { get; set; }
            public int? Size { get; set; }
            public string CertFile { get; set; }
            public string AssociatedKeyContainer { get; set; }
            public byte? Flags { get; set; }
            public bool ShowButtons { get; set; }
            public bool ShowSelectAssociatedKey { get; set; }
            public List<KeyValuePair<string, byte>> AssociatedKeyList { get; set; }

            private Color rowColor;

            public Color RowColor
            {
                get => rowColor;
                set => SetProperty(ref rowColor, value);
            }

            /// <summary>
            /// Needs Application.Current and an entry under the key DataGrid in its resources. The
            /// cast throws if that entry is not a Style.
            /// </summary>
            public ContainerData()
            {
                // This local hides the field of the same name. The colour is worked out here first
                // and stored once, through RowColor, at the end.
                var rowColor = Colors.Transparent;
                // Takes the first setter of the style that targets BackgroundColorProperty. If
                // there is none, the row stays transparent.
                var bgSetter = ((Style)Microsoft.Maui.Controls.Application.Current.Resources["DataGrid"]).Setters.FirstOrDefault(s => s.Property == Microsoft.Maui.Controls.VisualElement.BackgroundColorProperty);
                if (bgSetter != null)
                {
                    var value = bgSetter.Value;

                    if (value is Color color)
                    {
                        rowColor = color;
                    }
                    else if (value is AppThemeBindingExtension binding)
                    {
                        // The theme is read once, at construction, so a later theme switch does
                        // not recolour rows already built. For example, with the app in dark mode
                        // the binding's Dark value is used.
                        var resolved = Microsoft.Maui.Controls.Application.Current.RequestedTheme == AppTheme.Dark
                            ? binding.Dark
                            : binding.Light;

                        if (resolved is Color resolvedColor)
                        {
                            rowColor = resolvedColor;
                        }
                        else if (resolved is DynamicResourceExtension dynamicResource)
                        {
                            // The key is looked up only in the application-level resources. A
                            // missing key or a non-Color value leaves the transparent default.
                            if (Microsoft.Maui.Controls.Application.Current.Resources.TryGetValue(dynamicResource.Key, out var resource)
                                && resource is Color resourceColor)
                            {
                                rowColor = resourceColor;
                            }
                        }
                    }
                }
                // The field is still unset here, so this assignment raises PropertyChanged,
                // although nothing can have subscribed during construction.
                RowColor = rowColor;
            }

            #region INotifyPropertyChanged

            public event PropertyChangedEventHandler PropertyChanged;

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
        }
        #endregion
    }
}
