using CardManager.Classes;
using CardManager.ViewModels;
using CardManager.Views.Popups;
using CommunityToolkit.Maui.Storage;
using CommunityToolkit.Maui.Views;
using libSmartCard.Utility;
using Microsoft.Maui.Handlers;
using System.Diagnostics;
using System.Formats.Asn1;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Xml;
using UraniumUI.Material.Controls;
using iOS = Microsoft.Maui.Controls.PlatformConfiguration.iOS;
using static Microsoft.Maui.Controls.PlatformConfiguration.iOSSpecific.Picker;
using Switch = Microsoft.Maui.Controls.Switch;

namespace CardManager.Views;

public partial class BaseCSP : BasePage {
    public BaseCSPViewModel Model { get; set; }
    private readonly IFileSaver FileSaver;

    private List<DataGridColumn> MapFileExtendedColumns = new List<DataGridColumn>();

    /// <summary>
    /// Any exception during setup sends the user back to the main page, but only once the shell
    /// exists.
    /// </summary>
    public BaseCSP(IFileSaver fileSaver) {
        try {
            FileSaver = fileSaver;

            InitializeComponent();
            LoadBaseLayout(Content);

            Init();

            // The page is its own binding context, so XAML paths go through Model, as in
            // Model.Submenu.
            this.BindingContext = this;

            Load();
        } catch {
            if (AppShell.Instance != null) {
                MauiProgram.ShellNavigationTo("MainPage");
            }
        }
    }

    protected void Init() {
        Model = new BaseCSPViewModel {
            GlobalIni = GlobalIni,
            MapFileExtendedView = false
        };

        // Signature Card 2 uses PIN ID 0x03 for the operations on this page. All other cards use
        // 0x00.
        if (GlobalIni.MyCard != null && GlobalIni.MyCard.IsSignatureCard2) {
            Model.PinID = 0x03;
        } else {
            Model.PinID = 0x00;
        }
    }

    /// <summary>
    /// RefreshData runs off the UI thread. The submenu is built and the indicator is switched off
    /// on the dispatcher even if the refresh throws.
    /// </summary>
    protected void Load() {
        PageActivityIndicator.On();

        Task.Run(() => {
            try {
                Model.RefreshData();
            } finally {
                Application.Current.Dispatcher.Dispatch(() => {
                    AfterLoad();
                    PageActivityIndicator.Off();
                });
            }
        });
    }

    protected void AfterLoad() {
        Model.Submenu = new List<BaseCSPViewModel.SubmenuItem>();

        // The CSP configuration entry holds the reset of the minidriver application, so it is
        // present everywhere; its registry and driver file values exist only on Windows
        // (BaseCSPConfig.Refresh). The container overview is always present.
        Model.Submenu.Add(new BaseCSPViewModel.SubmenuItem {
            Id = "CSPConfig",
            Name = LocalizationResourceManager.Instance["MiniDriverTCOSInfo"].ToString()
        });

        Model.Submenu.Add(new BaseCSPViewModel.SubmenuItem {
            Id = "MapFile",
            Name = LocalizationResourceManager.Instance["ContainerOverview"].ToString()
        });
    }

    #region submenu
    /// <summary>
    /// Handle the change of the submenu
    /// </summary>
    void Submenu_Changed(object sender, SelectionChangedEventArgs e) {
        // Each selection builds a fresh config or map-file object, so the values shown are reread
        // from the card each time.
        switch (Model.SelectedSubmenu.Id) {
            case "CSPConfig":
                Model.CSPConfig = new BaseCSPConfig(NotificationView, GlobalIni.MyCard, GlobalIni.MyVersion);
                ShowCSPConfig();
                break;
            case "MapFile":
                // If the container info cannot be read, the previous content stays and no map file
                // view is built.
                Model.MyContainer = ContainerInfo.readContainerInfo(GlobalIni.MyCard);
                if (Model.MyContainer == null) {
                    return;
                }

                Model.MapFile = new BaseCSPMapFile(GlobalIni.MyCard, GlobalIni.MyVersion, Model.MyContainer);
                ShowMapFile();
                break;
        }
    }

    private void ShowCSPConfig() {
        ContentStackLayout.Clear();
        ContentScrollView.Content = new Label();

        Application.Current.Resources.TryGetValue("HeaderLabel", out object headerLabel);

        Label header = new Label {
            Text = Model.SelectedSubmenu.Name,
            Style = headerLabel as Style
        };
        ContentStackLayout.Add(header);

        Grid buttonGrid = new Grid {
            RowDefinitions = {
                new RowDefinition { Height = new GridLength(1, GridUnitType.Star) }
            },
            ColumnDefinitions = {
                new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) },
                new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) }
            },
            ColumnSpacing = 6
        };

        int gridPosition = 0;

        // The registry-backed controls are shown only to an elevated process on Windows, Protocol
        // only on Windows. Elsewhere only Reset appears.
        if (Util.IsWindows() && Util.IsProcessElevated()) {
            buttonGrid.AddColumnDefinition(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
            Button logButton = new Button();
            // The button carries the target state in BindingContext: false when the PIN pad is on,
            // so a click turns it off, and the other way round. The click handler casts it back to
            // bool.
            if (Model.CSPConfig.RegPinPad) {
                logButton.Text = LocalizationResourceManager.Instance["DeactivatePinPad"].ToString();
                logButton.BindingContext = false;
            } else {
                logButton.Text = LocalizationResourceManager.Instance["ActivatePinPad"].ToString();
                logButton.BindingContext = true;
            }
            // gridPosition places each optional control in the next column, so Reset and Protocol
            // always end up after whatever was added.
            logButton.SetValue(Grid.RowProperty, 0);
            logButton.SetValue(Grid.ColumnProperty, gridPosition);
            gridPosition += 1;
            logButton.VerticalOptions = LayoutOptions.Center;
            logButton.HorizontalOptions = LayoutOptions.Center;
            logButton.Clicked += ButtonPinPad_Clicked;
            buttonGrid.Add(logButton);

            // The logging and cache controls are hidden for the two Signature Card types, matched
            // by exact card-type string.
            if (GlobalIni.MyCard.getCardType() != "Signature Card 2.0" && GlobalIni.MyCard.getCardType() != "Signature Card 3.0") {
                buttonGrid.AddColumnDefinition(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
                Button cacheButton = new Button();
                if (Model.CSPConfig.RegLogLevel) {
                    cacheButton.Text = LocalizationResourceManager.Instance["DeactivateLogging"].ToString();
                    cacheButton.BindingContext = false;
                } else {
                    cacheButton.Text = LocalizationResourceManager.Instance["ActivateLogging"].ToString();
                    cacheButton.BindingContext = true;
                }

                cacheButton.SetValue(Grid.RowProperty, 0);
                cacheButton.SetValue(Grid.ColumnProperty, gridPosition);
                gridPosition += 1;
                cacheButton.VerticalOptions = LayoutOptions.Center;
                cacheButton.HorizontalOptions = LayoutOptions.Center;
                cacheButton.Clicked += ButtonLogging_Clicked;
                buttonGrid.Add(cacheButton);
            }

            // The cache mode picker is shown only for a version type other than Standard, on top
            // of the card-type rule.
            if (GlobalIni.MyVersion.Versiontype != VersionType.Standard && GlobalIni.MyCard.getCardType() != "Signature Card 2.0" && GlobalIni.MyCard.getCardType() != "Signature Card 3.0") {
                buttonGrid.AddColumnDefinition(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
                Picker cachePicker = new Picker();

                cachePicker.SetValue(Grid.RowProperty, 0);
                cachePicker.SetValue(Grid.ColumnProperty, gridPosition);
                gridPosition += 1;
                cachePicker.VerticalOptions = LayoutOptions.Center;
                cachePicker.HorizontalOptions = LayoutOptions.Center;

                // The first entry names the current mode read from the registry. It stays
                // selected, so picking a real mode always raises SelectedIndexChanged. An unknown
                // value shows only the label.
                switch (Model.CSPConfig.RegCacheMode) {
                    case 0x03:
                        cachePicker.Items.Add(LocalizationResourceManager.Instance["CacheMode"].ToString() + ": NO_CACHE (0x03)");
                        break;
                    case 0x02:
                        cachePicker.Items.Add(LocalizationResourceManager.Instance["CacheMode"].ToString() + ": SESSION_CACHE (0x02)");
                        break;
                    case 0x01:
                        cachePicker.Items.Add(LocalizationResourceManager.Instance["CacheMode"].ToString() + ": GLOBAL_CACHE (0x01)");
                        break;
                    default:
                        cachePicker.Items.Add(LocalizationResourceManager.Instance["CacheMode"].ToString());
                        break;
                }
                // The order of these entries must match the index switch in
                // PickerCacheMode_Changed.
                cachePicker.Items.Add("NO_CACHE (0x03)");
                cachePicker.Items.Add("SESSION_CACHE (0x02)");
                cachePicker.Items.Add("GLOBAL_CACHE (0x01)");
                cachePicker.SelectedIndex = 0;
                cachePicker.SelectedIndexChanged += PickerCacheMode_Changed;


#nullable disable
                // This iOS setting makes the picker report a change only when the user finishes
                // choosing, not while scrolling. It has no effect on other platforms.
                cachePicker
                    .On<iOS>()
                    .SetUpdateMode(Microsoft.Maui.Controls.PlatformConfiguration.iOSSpecific.UpdateMode.WhenFinished);
#nullable enable

                buttonGrid.Add(cachePicker);
            }

            if (GlobalIni.MyCard.getCardType() != "Signature Card 2.0" && GlobalIni.MyCard.getCardType() != "Signature Card 3.0") {
                buttonGrid.AddColumnDefinition(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
                Picker cachePicker = new Picker();

                cachePicker.SetValue(Grid.RowProperty, 0);
                cachePicker.SetValue(Grid.ColumnProperty, gridPosition);
                gridPosition += 1;
                cachePicker.VerticalOptions = LayoutOptions.Center;
                cachePicker.HorizontalOptions = LayoutOptions.Center;
                // The first entry reflects the stored PIN cache mode, 0x00 to 0x03 as Normal,
                // Timed, None and AlwaysPrompt. Any other value shows only the label.
                switch (Model.CSPConfig.RegPinCacheMode) {
                    case 0x00:
                        cachePicker.Items.Add(LocalizationResourceManager.Instance["PinCacheType"].ToString() + ": Normal");
                        break;
                    case 0x01:
                        cachePicker.Items.Add(LocalizationResourceManager.Instance["PinCacheType"].ToString() + ": Timed");
                        break;
                    case 0x02:
                        cachePicker.Items.Add(LocalizationResourceManager.Instance["PinCacheType"].ToString() + ": None");
                        break;
                    case 0x03:
                        cachePicker.Items.Add(LocalizationResourceManager.Instance["PinCacheType"].ToString() + ": AlwaysPrompt");
                        break;
                    default:
                        cachePicker.Items.Add(LocalizationResourceManager.Instance["PinCacheType"].ToString());
                        break;
                }
                cachePicker.Items.Add("Normal");
                cachePicker.Items.Add("Timed");
                cachePicker.Items.Add("None");
                cachePicker.Items.Add("AlwaysPrompt");
                cachePicker.SelectedIndex = 0;
                cachePicker.SelectedIndexChanged += PickerPinCacheType_Changed;

#nullable disable
                cachePicker
                    .On<iOS>()
                    .SetUpdateMode(Microsoft.Maui.Controls.PlatformConfiguration.iOSSpecific.UpdateMode.WhenFinished);
#nullable enable

                buttonGrid.Add(cachePicker);
            }
        }

        Button resetButton = new Button();
        resetButton.Text = LocalizationResourceManager.Instance["Reset"].ToString();
        resetButton.SetValue(Grid.RowProperty, 0);
        resetButton.SetValue(Grid.ColumnProperty, gridPosition);
        gridPosition += 1;
        resetButton.VerticalOptions = LayoutOptions.Center;
        resetButton.HorizontalOptions = LayoutOptions.Center;
        resetButton.Clicked += ButtonReset_Clicked;
        buttonGrid.Add(resetButton);

        // The protocol lists the registry values and driver files, which exist only on Windows.
        if (Util.IsWindows()) {
            Button protocolButton = new Button();
            protocolButton.Text = LocalizationResourceManager.Instance["Protocol"].ToString();
            protocolButton.SetValue(Grid.RowProperty, 0);
            protocolButton.SetValue(Grid.ColumnProperty, gridPosition);
            gridPosition += 1;
            protocolButton.VerticalOptions = LayoutOptions.Center;
            protocolButton.HorizontalOptions = LayoutOptions.Center;
            protocolButton.Clicked += ButtonProtocol_Clicked;
            buttonGrid.Add(protocolButton);
        }

        ScrollView buttonScroll = new ScrollView();
        buttonScroll.Orientation = ScrollOrientation.Horizontal;
        buttonScroll.Content = buttonGrid;

        ContentStackLayout.Add(buttonScroll);

        Application.Current.Resources.TryGetValue("DataGrid", out object dataGridStyle);
        DataGrid dataGrid = new DataGrid {
            Style = dataGridStyle as Style,
            ItemsSource = Model.CSPConfig.MyValues,
        };

        DataGridColumn column1 = new DataGridColumn {
            Title = LocalizationResourceManager.Instance["Description"].ToString(),
            ValueBinding = new Binding("Key")
        };
        dataGrid.Columns.Add(column1);

        DataGridColumn column2 = new DataGridColumn {
            Title = LocalizationResourceManager.Instance["Value"].ToString(),
            ValueBinding = new Binding("Value")
        };
        dataGrid.Columns.Add(column2);

        ContentScrollView.Content = dataGrid;
    }

    private void ButtonPinPad_Clicked(object? sender, EventArgs e) {
        // The target state was stored in BindingContext when the button was built. After it is
        // written, the page is rebuilt so the caption flips.
        bool logLevel = (bool)((Button)sender).BindingContext;
        Model.CSPConfig.SetPinPad(logLevel);
        ShowCSPConfig();
    }

    private void ButtonLogging_Clicked(object? sender, EventArgs e) {
        bool logLevel = (bool)((Button)sender).BindingContext;
        Model.CSPConfig.SetLogLevel(logLevel);
        ShowCSPConfig();
    }

    private void PickerCacheMode_Changed(object? sender, EventArgs e) {
        var selectedIndex = ((Picker)sender).SelectedIndex;

        // Index 0 is the header entry that shows the current mode, so choosing it writes nothing.
        // Indexes 1 to 3 map to 0x03, 0x02 and 0x01, the reverse of the index order.
        if (selectedIndex > 0) {
            switch (selectedIndex) {
                case 1:
                    Model.CSPConfig.SetCacheMode(0x03);
                    break;
                case 2:
                    Model.CSPConfig.SetCacheMode(0x02);
                    break;
                case 3:
                    Model.CSPConfig.SetCacheMode(0x01);
                    break;
            }
            // The page is rebuilt so that the header entry reflects the mode just written.
            ShowCSPConfig();
        }
    }

    private void PickerPinCacheType_Changed(object? sender, EventArgs e) {
        var picker = (Picker)sender;
        // Any choice other than the header snaps back to index 0, so this picker never writes a
        // PIN cache type.
        if (picker.SelectedIndex > 0) {
            picker.SelectedIndex = 0;
        }
    }

    private async void ButtonReset_Clicked(object? sender, EventArgs e) {
        if (!await PinEntered()) {
            return;
        }

        ResetMscpPopup popup = new ResetMscpPopup(GlobalIni.MyCard);
        // ShowPopupAsync returns Task<object>, so its result is cast to the popup's return type. A
        // null result or a null message means the popup was dismissed, and nothing is shown.
        ResetMscpPopupReturn popupResponse = (ResetMscpPopupReturn)await (Task<object>)this.ShowPopupAsync<ResetMscpPopup>(popup);
        if (popupResponse == null) {
            return;
        }

        if (popupResponse.Message == null) {
            return;
        }

        if (popupResponse.Success) {
            Notification accessNotification = new Notification(popupResponse.Message, true, NotificationType.Success);
            NotificationView.Show(accessNotification);
            // On success the settings are read back from the card before the view is redrawn. A
            // failure leaves the shown values unchanged.
            Model.CSPConfig.Refresh();
            ShowCSPConfig();
        } else {
            Notification accessNotification = new Notification(popupResponse.Message, true, NotificationType.Fail);
            NotificationView.Show(accessNotification);
        }
    }

    private async void ButtonProtocol_Clicked(object? sender, EventArgs e) {
        try {
            XmlNode? xmlProtocol = Model.CSPConfig.CreateProtocol();
            if (xmlProtocol == null) {
                return;
            }

            var cancellationTokenSource = new CancellationTokenSource();

            // The XML is encoded with Encoding.Default, which on .NET 8 is UTF-8.
            using (var stream = new MemoryStream(Encoding.Default.GetBytes(xmlProtocol.OuterXml))) {
                var fileSaverResult = await FileSaver.SaveAsync("protocol.xml", stream, cancellationTokenSource.Token);

                if (fileSaverResult.IsSuccessful) {
                    Notification fileNotification = new Notification(string.Format(LocalizationResourceManager.Instance["SaveProtocolSuccess_Message"].ToString(), fileSaverResult.FilePath), true, NotificationType.Success);
                    NotificationView.Show(fileNotification);
                } else {
                    // On failure the save result carries the exception whose message is shown.
                    Notification fileNotification = new Notification(string.Format(LocalizationResourceManager.Instance["SaveFileFail_Message"].ToString(), fileSaverResult.Exception.Message), true, NotificationType.Fail);
                    NotificationView.Show(fileNotification);
                }
            }
        } catch (Exception ex) {
            Notification fileNotification = new Notification(ex.Message, true, NotificationType.Fail);
            NotificationView.Show(fileNotification);
        }
    }

    private void ShowMapFile() {
        // The column list is rebuilt on every redraw, so the toggle only ever acts on the columns
        // of the grid currently shown.
        MapFileExtendedColumns.Clear();

        ContentStackLayout.Clear();
        ContentScrollView.Content = new Label();

        Application.Current.Resources.TryGetValue("HeaderLabel", out object headerLabel);

        Label header = new Label {
            Text = Model.SelectedSubmenu.Name,
            Style = headerLabel as Style
        };
        ContentStackLayout.Add(header);

        Grid gridSwitch = new Grid {
            RowDefinitions = {
                new RowDefinition { Height = new GridLength(1, GridUnitType.Star) }
            },
            ColumnDefinitions = {
                new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) },
                new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) }
            },
            ColumnSpacing = 6
        };

        Label labelExtendedView = new Label {
            Text = LocalizationResourceManager.Instance["ExtendedView"].ToString()
        };

        labelExtendedView.SetValue(Grid.RowProperty, 0);
        labelExtendedView.SetValue(Grid.ColumnProperty, 0);
        labelExtendedView.VerticalOptions = LayoutOptions.Center;
        labelExtendedView.HorizontalOptions = LayoutOptions.Center;

        gridSwitch.Add(labelExtendedView);

        Switch switchExtendedView = new Switch();

        switchExtendedView.SetValue(Grid.RowProperty, 0);
        switchExtendedView.SetValue(Grid.ColumnProperty, 1);
        switchExtendedView.VerticalOptions = LayoutOptions.Center;
        switchExtendedView.HorizontalOptions = LayoutOptions.Center;
        switchExtendedView.IsToggled = Model.MapFileExtendedView;
        switchExtendedView.Toggled += MapFileExtendedView_Toggled;

        gridSwitch.Add(switchExtendedView);

        ScrollView gridSwitchScroll = new ScrollView();
        gridSwitchScroll.Orientation = ScrollOrientation.Horizontal;
        gridSwitchScroll.Content = gridSwitch;

        ContentStackLayout.Add(gridSwitchScroll);

        Application.Current.Resources.TryGetValue("DataGrid", out object dataGridStyle);
        DataGrid dataGrid = new DataGrid {
            Style = dataGridStyle as Style,
            ItemsSource = Model.MapFile.ContainerData,
        };

        // DataGrid Columns
        // Cert/Key Valid/Present
        DataGridColumn columnCertKeyCheck = new DataGridColumn {
            Title = LocalizationResourceManager.Instance["Cert"].ToString(),
            CellItemTemplate = new DataTemplate(() => {
                Grid grid = new Grid {
                    VerticalOptions = LayoutOptions.Fill,
                    HorizontalOptions = LayoutOptions.Fill,
                    Padding = new Thickness(0),
                };
                grid.SetBinding(Grid.BackgroundColorProperty, "RowColor");

                Application.Current.Resources.TryGetValue("IconLabel", out object iconLabel);
                Label cell = new Label {
                    Style = iconLabel as Style,
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.Center
                };

                cell.SetBinding(Label.TextProperty, "CertCheckIcon");

                grid.Add(cell);
                return grid;
            })
        };
        dataGrid.Columns.Add(columnCertKeyCheck);

        // Cert/Key Valid/Present
        DataGridColumn columnIDCheck = new DataGridColumn {
            Title = LocalizationResourceManager.Instance["Key"].ToString(),
            CellItemTemplate = new DataTemplate(() => {
                Grid grid = new Grid {
                    VerticalOptions = LayoutOptions.Fill,
                    HorizontalOptions = LayoutOptions.Fill,
                    Padding = new Thickness(0),
                };
                grid.SetBinding(Grid.BackgroundColorProperty, "RowColor");

                Application.Current.Resources.TryGetValue("IconLabel", out object iconLabel);
                Label cell = new Label {
                    Style = iconLabel as Style,
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.Center
                };

                cell.SetBinding(Label.TextProperty, "KeyCheckIcon");

                grid.Add(cell);
                return grid;
            })
        };
        dataGrid.Columns.Add(columnIDCheck);

        DataGridColumn columnValid = new DataGridColumn {
            Title = LocalizationResourceManager.Instance["Valid"].ToString(),
            CellItemTemplate = new DataTemplate(() => {
                Grid grid = new Grid {
                    VerticalOptions = LayoutOptions.Fill,
                    HorizontalOptions = LayoutOptions.Fill,
                    Padding = new Thickness(0),
                };
                grid.SetBinding(Grid.BackgroundColorProperty, "RowColor");

                Application.Current.Resources.TryGetValue("IconLabel", out object iconLabel);
                Label cell = new Label {
                    Style = iconLabel as Style,
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.Center
                };

                cell.SetBinding(Label.TextProperty, "ValidCheckIcon");

                grid.Add(cell);
                return grid;
            })
        };
        dataGrid.Columns.Add(columnValid);

        // Default
        DataGridColumn columnDefault = new DataGridColumn {
            Title = LocalizationResourceManager.Instance["Default"].ToString(),
            CellItemTemplate = new DataTemplate(() => {
                Grid grid = new Grid {
                    VerticalOptions = LayoutOptions.Fill,
                    HorizontalOptions = LayoutOptions.Fill,
                    Padding = new Thickness(0),
                };
                grid.SetBinding(Grid.BackgroundColorProperty, "RowColor");

                Application.Current.Resources.TryGetValue("IconLabel", out object iconLabel);
                Label cell = new Label {
                    Style = iconLabel as Style,
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.Center
                };

                cell.SetBinding(Label.TextProperty, "DefaultCheckIcon");

                grid.Add(cell);
                return grid;
            })
        };
        dataGrid.Columns.Add(columnDefault);

        // ContainerID
        DataGridColumn columnId = new DataGridColumn {
            Title = LocalizationResourceManager.Instance["ContainerID"].ToString(),
            CellItemTemplate = new DataTemplate(() => {
                Grid grid = new Grid {
                    VerticalOptions = LayoutOptions.Fill,
                    HorizontalOptions = LayoutOptions.Fill,
                    Padding = new Thickness(0),
                };
                grid.SetBinding(Grid.BackgroundColorProperty, "RowColor");

                Label cell = new Label {
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.Center
                };

                cell.SetBinding(Label.TextProperty, "Id");

                grid.Add(cell);
                return grid;
            })
        };
        dataGrid.Columns.Add(columnId);

        // Usage
        DataGridColumn columnUsage = new DataGridColumn {
            Title = LocalizationResourceManager.Instance["Usage"].ToString(),
            CellItemTemplate = new DataTemplate(() => {
                Grid grid = new Grid {
                    VerticalOptions = LayoutOptions.Fill,
                    HorizontalOptions = LayoutOptions.Fill,
                    Padding = new Thickness(0),
                };
                grid.SetBinding(Grid.BackgroundColorProperty, "RowColor");

                Label cell = new Label {
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.Center
                };

                cell.SetBinding(Label.TextProperty, "Usage");

                grid.Add(cell);
                return grid;
            })
        };
        dataGrid.Columns.Add(columnUsage);

        // Application
        DataGridColumn columnApp = new DataGridColumn {
            Title = LocalizationResourceManager.Instance["Application"].ToString(),
            CellItemTemplate = new DataTemplate(() => {
                Grid grid = new Grid {
                    VerticalOptions = LayoutOptions.Fill,
                    HorizontalOptions = LayoutOptions.Fill,
                    Padding = new Thickness(0),
                };
                grid.SetBinding(Grid.BackgroundColorProperty, "RowColor");

                Label cell = new Label {
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.Center
                };

                cell.SetBinding(Label.TextProperty, "Application");

                grid.Add(cell);
                return grid;
            })
        };
        dataGrid.Columns.Add(columnApp);

        // KeyID
        DataGridColumn columnKeyId = new DataGridColumn {
            Title = LocalizationResourceManager.Instance["KeyID"].ToString(),
            CellItemTemplate = new DataTemplate(() => {
                Grid grid = new Grid {
                    VerticalOptions = LayoutOptions.Fill,
                    HorizontalOptions = LayoutOptions.Fill,
                    Padding = new Thickness(0),
                };
                grid.SetBinding(Grid.BackgroundColorProperty, "RowColor");

                Label cell = new Label {
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.Center
                };

                cell.SetBinding(Label.TextProperty, "KeyId");

                grid.Add(cell);
                return grid;
            })
        };
        dataGrid.Columns.Add(columnKeyId);

        // AlgoID
        DataGridColumn columnAlgoId = new DataGridColumn {
            Title = LocalizationResourceManager.Instance["AlgoID"].ToString(),
            CellItemTemplate = new DataTemplate(() => {
                Grid grid = new Grid {
                    VerticalOptions = LayoutOptions.Fill,
                    HorizontalOptions = LayoutOptions.Fill,
                    Padding = new Thickness(0),
                };
                grid.SetBinding(Grid.BackgroundColorProperty, "RowColor");

                Label cell = new Label {
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.Center
                };

                cell.SetBinding(Label.TextProperty, "AlgoId");

                grid.Add(cell);
                return grid;
            })
        };
        dataGrid.Columns.Add(columnAlgoId);

        // Size
        DataGridColumn columnSize = new DataGridColumn {
            Title = LocalizationResourceManager.Instance["Size"].ToString(),
            CellItemTemplate = new DataTemplate(() => {
                Grid grid = new Grid {
                    VerticalOptions = LayoutOptions.Fill,
                    HorizontalOptions = LayoutOptions.Fill,
                    Padding = new Thickness(0),
                };
                grid.SetBinding(Grid.BackgroundColorProperty, "RowColor");

                Label cell = new Label {
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.Center
                };

                cell.SetBinding(Label.TextProperty, "Size");

                grid.Add(cell);
                return grid;
            })
        };
        dataGrid.Columns.Add(columnSize);

        // KeyType
        DataGridColumn columnKeyType = new DataGridColumn {
            Title = LocalizationResourceManager.Instance["KeyType"].ToString(),
            CellItemTemplate = new DataTemplate(() => {
                Grid grid = new Grid {
                    VerticalOptions = LayoutOptions.Fill,
                    HorizontalOptions = LayoutOptions.Fill,
                    Padding = new Thickness(0),
                };
                grid.SetBinding(Grid.BackgroundColorProperty, "RowColor");

                Label cell = new Label {
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.Center
                };

                cell.SetBinding(Label.TextProperty, "KeyType");

                grid.Add(cell);
                return grid;
            })
        };
        dataGrid.Columns.Add(columnKeyType);

        // CertFile
        DataGridColumn columnCertFile = new DataGridColumn {
            Title = LocalizationResourceManager.Instance["CertFile"].ToString(),
            CellItemTemplate = new DataTemplate(() => {
                Grid grid = new Grid {
                    VerticalOptions = LayoutOptions.Fill,
                    HorizontalOptions = LayoutOptions.Fill,
                    Padding = new Thickness(0),
                };
                grid.SetBinding(Grid.BackgroundColorProperty, "RowColor");

                Label cell = new Label {
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.Center
                };

                cell.SetBinding(Label.TextProperty, "CertFile");

                grid.Add(cell);
                return grid;
            })
        };
        dataGrid.Columns.Add(columnCertFile);

        // GUID
        DataGridColumn columnGuid = new DataGridColumn {
            Title = LocalizationResourceManager.Instance["GUID"].ToString(),
            CellItemTemplate = new DataTemplate(() => {
                Grid grid = new Grid {
                    VerticalOptions = LayoutOptions.Fill,
                    HorizontalOptions = LayoutOptions.Fill,
                    Padding = new Thickness(0),
                };
                grid.SetBinding(Grid.BackgroundColorProperty, "RowColor");

                Label cell = new Label {
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.Center
                };

                cell.SetBinding(Label.TextProperty, "GUID");

                grid.Add(cell);
                return grid;
            })
        };
        dataGrid.Columns.Add(columnGuid);

        // TSECID
        DataGridColumn columnTSECID = new DataGridColumn {
            Title = LocalizationResourceManager.Instance["TSECID"].ToString(),
            CellItemTemplate = new DataTemplate(() => {
                Grid grid = new Grid {
                    VerticalOptions = LayoutOptions.Fill,
                    HorizontalOptions = LayoutOptions.Fill,
                    Padding = new Thickness(0),
                };
                grid.SetBinding(Grid.BackgroundColorProperty, "RowColor");

                Label cell = new Label {
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.Center
                };

                cell.SetBinding(Label.TextProperty, "ZENREREXId");

                grid.Add(cell);
                return grid;
            })
        };
        dataGrid.Columns.Add(columnTSECID);

        // Menü
        DataGridColumn columnMenu = new DataGridColumn {
            Title = "",
            CellItemTemplate = new DataTemplate(() => {
                Grid grid = new Grid {
                    VerticalOptions = LayoutOptions.Fill,
                    HorizontalOptions = LayoutOptions.Fill,
                    Padding = new Thickness(0),
                };
                grid.SetBinding(Grid.BackgroundColorProperty, "RowColor");

                // The cell button's BindingContext is the row's ContainerData. The flyout items
                // inherit it, and their click handlers and IsEnabled bindings rely on that.
                Application.Current.Resources.TryGetValue("IconButton", out object iconButton);
                Button cell = new Button {
                    Style = iconButton as Style,
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.Center,
                    Text = "\xF141"
                };

                AddContextMenuMapFile(cell);

                grid.Add(cell);
                return grid;
            })
        };
        dataGrid.Columns.Add(columnMenu);

        // These columns are hidden unless the extended view is on. The state survives redraws
        // through Model.MapFileExtendedView.
        MapFileExtendedColumns.Add(columnApp);
        MapFileExtendedColumns.Add(columnKeyId);
        MapFileExtendedColumns.Add(columnAlgoId);
        MapFileExtendedColumns.Add(columnGuid);
        MapFileExtendedColumns.Add(columnTSECID);

        foreach (var column in MapFileExtendedColumns) {
            column.IsVisible = Model.MapFileExtendedView;
        }

        ContentScrollView.Content = dataGrid;
    }

    /// <summary>
    /// Add the context menu to the container
    /// </summary>
    private void AddContextMenuMapFile(Button button) {
        // Create the context menu
        MenuFlyout contextMenu = new();
        MenuFlyoutItem createC = new() { Text = LocalizationResourceManager.Instance["Create"].ToString() };
        createC.SetBinding(MenuFlyoutItem.IsEnabledProperty, "IsEnabledCreateContainer");
        createC.Clicked += CreateContainer_Clicked;
        contextMenu.Add(createC);

        MenuFlyoutItem markdefaultC = new() { Text = LocalizationResourceManager.Instance["MarkAsDefault"].ToString() };
        markdefaultC.SetBinding(MenuFlyoutItem.IsEnabledProperty, "IsEnabledMarkDefault");
        markdefaultC.Clicked += MarkDefault_Clicked;
        contextMenu.Add(markdefaultC);

        MenuFlyoutItem deleteC = new() { Text = LocalizationResourceManager.Instance["Delete"].ToString() };
        deleteC.SetBinding(MenuFlyoutItem.IsEnabledProperty, "IsEnabledDeleteContainer");
        deleteC.Clicked += DeleteContainer_Clicked;
        contextMenu.Add(deleteC);

        contextMenu.Add(new MenuFlyoutSeparator());

        MenuFlyoutItem showcertC = new() { Text = LocalizationResourceManager.Instance["View"].ToString() };
        showcertC.SetBinding(MenuFlyoutItem.IsEnabledProperty, "IsEnabledViewCertificate");
        showcertC.Clicked += ShowCert_Clicked;
        contextMenu.Add(showcertC);

        if (Util.IsWindows()) {
            MenuFlyoutSubItem CertStore = new() { Text = LocalizationResourceManager.Instance["LocalCertificateStore"].ToString() };

            MenuFlyoutItem privateStoreC = new() { Text = LocalizationResourceManager.Instance["PrivateStorage"].ToString() };
            privateStoreC.SetBinding(MenuFlyoutItem.IsEnabledProperty, "IsEnabledPrivateStorage");
            privateStoreC.Clicked += PrivateStore_Clicked;
            CertStore.Add(privateStoreC);

            MenuFlyoutItem machineStoreC = new() { Text = LocalizationResourceManager.Instance["MachineStorage"].ToString() };
            machineStoreC.SetBinding(MenuFlyoutItem.IsEnabledProperty, "IsEnabledMachineStorage");
            machineStoreC.Clicked += MachineStore_Clicked;
            CertStore.Add(machineStoreC);

            contextMenu.Add(CertStore);
        }

        MenuFlyoutItem renewC = new() { Text = LocalizationResourceManager.Instance["Renew"].ToString() };
        renewC.SetBinding(MenuFlyoutItem.IsEnabledProperty, "IsEnabledRenewCertificate");
        renewC.Clicked += RenewCert_Clicked;
        contextMenu.Add(renewC);

        FlyoutBase.SetContextFlyout(button, contextMenu);

        button.Clicked += MenuButtonMapFile_Clicked;
    }

    private void MenuButtonMapFile_Clicked(object? sender, EventArgs e) {
        if (sender is Button itemButton && itemButton.BindingContext is BaseCSPViewModel.ContainerData container) {
            Color DefaultColor = Colors.Transparent;
            // The row reset colour is taken from the BackgroundColor setter of the "DataGrid"
            // style. A plain Color, a theme binding whose current-theme value is a Color, or a
            // theme binding pointing at a dynamic resource key are all resolved. Anything else
            // leaves the row transparent.
            var setter = ((Style)Application.Current.Resources["DataGrid"]).Setters.FirstOrDefault(s => s.Property == VisualElement.BackgroundColorProperty);
            if (setter != null) {
                var setterValue = setter.Value;

                if (setterValue is Color baseColor) {
                    DefaultColor = baseColor;
                } else if (setterValue is AppThemeBindingExtension appThemeBinding) {
                    object selectedValue = Application.Current.RequestedTheme == AppTheme.Dark ? appThemeBinding.Dark : appThemeBinding.Light;
                    if (selectedValue is Color directColor) {
                        DefaultColor = directColor;
                    } else if (selectedValue is DynamicResourceExtension dynamicResourceExtension) {
                        if (Application.Current.Resources.TryGetValue(dynamicResourceExtension.Key, out var resolvedResource) && resolvedResource is Color resourceColors) {
                            DefaultColor = resourceColors;
                        }
                    }
                }
            }

            // Every row is reset first so that only the row whose menu is open carries the
            // highlight.
            foreach (var item in Model.MapFile.ContainerData) {
                item.RowColor = DefaultColor;
            }

            Application.Current.Resources.TryGetValue("Primary", out object primary);
            Color primaryColor = primary as Color;
            container.RowColor = primaryColor;

#if WINDOWS
            // Attach an event handler to reset the color when the flyout closes
            var platformView = (((sender as View).Handler as ViewHandler).PlatformView) as Microsoft.UI.Xaml.FrameworkElement;
            // The highlight stays on until the flyout closes, then the row goes back to the
            // resolved default colour.
            platformView.ContextFlyout.Closed += ((s, args) => {
                container.RowColor = DefaultColor;
            });

            // Open the flyout
            platformView.ContextFlyout.ShowAt(platformView, new Microsoft.UI.Xaml.Controls.Primitives.FlyoutShowOptions { Placement = Microsoft.UI.Xaml.Controls.Primitives.FlyoutPlacementMode.Bottom });
#endif
        }
    }

    /// <summary>
    /// The chosen state is stored in the model so that ShowMapFile applies it again after a create,
    /// delete or renew.
    /// </summary>
    void MapFileExtendedView_Toggled(object? sender, ToggledEventArgs e) {
        Model.MapFileExtendedView = e.Value;

        foreach (var column in MapFileExtendedColumns) {
            column.IsVisible = e.Value;
        }
    }

    // Container
    private async void CreateContainer_Clicked(object? sender, EventArgs e) {
        // The row data reaches the handler through the menu item's BindingContext. A row without
        // container info is ignored.
        var container = (BaseCSPViewModel.ContainerData)((MenuFlyoutItem)sender).BindingContext;
        var containerInfo = container.ContainerInfo;
        if (containerInfo == null) {
            return;
        }

        if (await PinEntered()) {
            // The view is redrawn either way: a failed link file leaves the container active.
            if (Model.MapFile.Create(containerInfo)) {
                Notification accessNotification = new Notification(LocalizationResourceManager.Instance["CreateContainerSuccess_Message"].ToString(), true, NotificationType.Success);
                NotificationView.Show(accessNotification);
            } else {
                Notification accessNotification = new Notification(LocalizationResourceManager.Instance["CreateContainerFail_Message"].ToString(), true, NotificationType.Fail);
                NotificationView.Show(accessNotification);
            }
            ShowMapFile();
        }
    }

    private async void MarkDefault_Clicked(object? sender, EventArgs e) {
        var container = (BaseCSPViewModel.ContainerData)((MenuFlyoutItem)sender).BindingContext;
        var containerInfo = container.ContainerInfo;
        if (containerInfo == null) {
            return;
        }

        if (await PinEntered()) {
            if (Model.MapFile.MarkDefault(containerInfo.Id)) {
                Notification accessNotification = new Notification(LocalizationResourceManager.Instance["SetDefaultContainerSuccess_Message"].ToString(), true, NotificationType.Success);
                NotificationView.Show(accessNotification);
                ShowMapFile();
            } else {
                Notification accessNotification = new Notification(LocalizationResourceManager.Instance["SetDefaultContainerFail_Message"].ToString(), true, NotificationType.Fail);
                NotificationView.Show(accessNotification);
            }
        }
    }

    private async void DeleteContainer_Clicked(object? sender, EventArgs e) {
        var container = (BaseCSPViewModel.ContainerData)((MenuFlyoutItem)sender).BindingContext;
        var containerInfo = container.ContainerInfo;
        if (containerInfo == null) {
            return;
        }

        // Deletion asks for confirmation before the PIN, so declining never prompts for the PIN.
        if (!await DisplayAlert(LocalizationResourceManager.Instance["DeleteContainer"].ToString(), LocalizationResourceManager.Instance["DeleteContainerConfirm_Question"].ToString(), LocalizationResourceManager.Instance["Yes"].ToString(), LocalizationResourceManager.Instance["No"].ToString())) {
            return;
        }

        if (await PinEntered()) {
            if (Model.MapFile.Delete(containerInfo.Id)) {
                Notification accessNotification = new Notification(LocalizationResourceManager.Instance["DeleteContainerSuccess_Message"].ToString(), true, NotificationType.Success);
                NotificationView.Show(accessNotification);
                ShowMapFile();
            } else {
                Notification accessNotification = new Notification(LocalizationResourceManager.Instance["DeleteContainerFail_Message"].ToString(), true, NotificationType.Fail);
                NotificationView.Show(accessNotification);
            }
        }
    }

    // Certificate
    private void ShowCert_Clicked(object? sender, EventArgs e) {
        ContainerInfo containerInfo = ((BaseCSPViewModel.ContainerData)((MenuFlyoutItem)sender).BindingContext).ContainerInfo;
        if (containerInfo == null) {
            return;
        }

        // LoadCert can return null, for example for an empty certificate file. In that case
        // nothing is shown and no error is raised.
        X509Certificate2? myCert = CertificateManager.LoadCert(GlobalIni.MyCard, containerInfo.AIDAsString, containerInfo.FileIDCertAsString);
        try {
            if (myCert != null) {
#if WINDOWS
                if (Util.IsWindows()) {
                    X509Certificate2UI.DisplayCertificate(myCert);
                } else {
#else
                {
#endif
                    var popup = new CertPopup(new CertInfo(myCert));
                    this.ShowPopup(popup);
                }
            }
        } catch (Exception) {
            Notification fileNotification = new Notification(LocalizationResourceManager.Instance["UnknownError_Message"].ToString(), true, NotificationType.Fail);
            NotificationView.Show(fileNotification);
        }
    }

    private void PrivateStore_Clicked(object? sender, EventArgs e) {
        ContainerInfo containerInfo = ((BaseCSPViewModel.ContainerData)((MenuFlyoutItem)sender).BindingContext).ContainerInfo;
        if (containerInfo == null) {
            return;
        }

        // The certificate is loaded from the card at click time and stored with the container GUID
        // and key usage. The result is true or false only, so every failure gets the generic
        // message.
        if (CertStore.AddCertToPrivateStore(CertificateManager.LoadCert(GlobalIni.MyCard, containerInfo.AIDAsString, containerInfo.FileIDCertAsString), containerInfo.GuidAsString, containerInfo.KeyUsage)) {
            Notification accessNotification = new Notification(LocalizationResourceManager.Instance["Success"].ToString(), true, NotificationType.Success);
            NotificationView.Show(accessNotification);
        } else {
            Notification accessNotification = new Notification(LocalizationResourceManager.Instance["UnknownError_Message"].ToString(), true, NotificationType.Fail);
            NotificationView.Show(accessNotification);
        }
    }

    private void MachineStore_Clicked(object? sender, EventArgs e) {
        var container = (BaseCSPViewModel.ContainerData)((MenuFlyoutItem)sender).BindingContext;
    }

    private async void RenewCert_Clicked(object? sender, EventArgs e) {
        var container = (BaseCSPViewModel.ContainerData)((MenuFlyoutItem)sender).BindingContext;
        var containerInfo = container.ContainerInfo;
        if (containerInfo == null) {
            return;
        }
        // Renewing needs the current card certificate to compare public keys. Without it the
        // action stops silently.
        var cardCert = CertificateManager.LoadCert(GlobalIni.MyCard, containerInfo.AIDAsString, containerInfo.FileIDCertAsString);
        if (cardCert == null) {
            return;
        }

        // WinUI expects extensions with a leading dot and MacCatalyst without one.
        var customFileType = new FilePickerFileType(
        new Dictionary<DevicePlatform, IEnumerable<string>>
        {
            { DevicePlatform.WinUI, new[] { ".cer", ".crt" } },
            { DevicePlatform.MacCatalyst, new[] { "cer", "crt" } },
        });

        PickOptions options = new() {
            PickerTitle = LocalizationResourceManager.Instance["SelectCertificate"].ToString(),
            FileTypes = customFileType,
        };

        var file = await FilePicker.Default.PickAsync(options);
        if (file == null || file.FullPath == null) {
            return;
        }

        var certPath = file.FullPath;
        try {
            var fileBytes = File.ReadAllBytes(certPath);
            var myCert = new X509Certificate2(fileBytes);

            if (myCert != null) {
                // If the raw public key bytes of the new certificate differ from those of the
                // certificate on the card, the user must confirm. It would then no longer match
                // the key in the container.
                if (!CertificateManager.OverwriteCertCheckKey(myCert.PublicKey.EncodedKeyValue.RawData, cardCert.PublicKey.EncodedKeyValue.RawData)) {
                    if (!await DisplayAlert(LocalizationResourceManager.Instance["CertificateMismatch_Message"].ToString(), LocalizationResourceManager.Instance["RenewAnyway_Question"].ToString(), LocalizationResourceManager.Instance["Yes"].ToString(), LocalizationResourceManager.Instance["No"].ToString())) {
                        return;
                    }
                }

                if (CertificateManager.Overwrite(myCert, cardCert, GlobalIni.MyCard, containerInfo.AIDAsString, containerInfo.FileIDCertAsString).Success) {
                    // The container data is reloaded before redrawing, because ShowMapFile only
                    // binds to the existing data.
                    Model.MapFile.LoadData();
                    ShowMapFile();
                } else {
                    Notification accessNotification = new Notification(LocalizationResourceManager.Instance["ProcessingError_Message"].ToString(), true, NotificationType.Fail);
                    NotificationView.Show(accessNotification);
                }
            }
        } catch (Exception) {
            Notification accessNotification = new Notification(LocalizationResourceManager.Instance["InternalError"].ToString(), true, NotificationType.Fail);
            NotificationView.Show(accessNotification);
        }
    }
    #endregion

    private async Task<bool> PinEntered() {
        // A PIN already verified in this session counts only when it is the same PIN ID this page
        // needs; then no prompt is shown and the card is not touched again.
        if (GlobalIni.LoggedInPinID != null && Model.PinID == GlobalIni.LoggedInPinID) {
            return true;
        }

        // A PIN that was never set cannot be verified, so the user is warned to initialise it
        // first and the operation stops here.
        if (GlobalIni.MyCard.getPinStatus(Model.PinID).NullPin) {
            Notification accessNotification = new Notification(LocalizationResourceManager.Instance["InitUserPinFirst_Message"].ToString(), true, NotificationType.Warning);
            NotificationView.Show(accessNotification);
            return false;
        }

        // The PIN info is looked up by the ID as a two-digit decimal string, so 0x03 becomes "03"
        // and 0x00 becomes "00".
        var myInfo = GlobalIni.MyGlobals.getPinInfoByPinId(Model.PinID.ToString("00"));
        if (myInfo == null) {
            return false;
        }

        // A PIN that is not global belongs to one application, so that application is selected
        // before verification. Otherwise the PIN ID would be checked against whatever application
        // is currently selected.
        if (!myInfo.GlobalPin) {
            GlobalIni.MyCard.SelectApplicationbyAppID(myInfo.AID);
        }

        if (GlobalIni.MyVersion.UsePinPad && GlobalIni.MyCard.SupportsVerifyPinPad) {
            PinHandlingViewModel modelPinHandling = new PinHandlingViewModel {
                GlobalIni = GlobalIni,
                SelectedPin = myInfo
            };

            LoginPinPadPopup popup = new LoginPinPadPopup(modelPinHandling);
            this.ShowPopup(popup);
            bool loginResponse = false;
            // The PIN pad call blocks until the user acts on the reader, so it runs off the UI
            // thread. Closing the popup and showing the notification are sent back to the
            // dispatcher, and awaited there, so loginResponse is set before it is returned.
            await Task.Run(async () => {
                PinPopupReturn popupResponse = popup.LoginPinPad();
                await Application.Current.Dispatcher.DispatchAsync(() => {
                    popup.Close();
                    loginResponse = CheckLoginResponse(popupResponse);
                });
            });
            return loginResponse;
        } else {
            // For this PIN kind the user is first told that a PIN pad is recommended. Cancel
            // aborts without opening the login popup.
            if (myInfo.isSigG) {
                bool result = await DisplayAlert(myInfo.Name, LocalizationResourceManager.Instance["PinPadRecommended_Message"].ToString(), LocalizationResourceManager.Instance["OK"].ToString(), LocalizationResourceManager.Instance["Cancel"].ToString());
                if (!result) {
                    return false;
                }
            }

            LoginPopup popup = new LoginPopup(new PinHandlingViewModel { GlobalIni = GlobalIni, SelectedPin = myInfo });
            var popupResponse = (PinPopupReturn)await (Task<object>)this.ShowPopupAsync<LoginPopup>(popup);
            return CheckLoginResponse(popupResponse);
        }
    }

    /// <summary>
    /// Only a Success notification counts as logged in. A null notification means failure and shows
    /// nothing.
    /// </summary>
    private bool CheckLoginResponse(PinPopupReturn popupResponse) {
        Notification notification = Util.CheckLoginResponse(popupResponse);
        if (notification == null) {
            return false;
        }
        NotificationView.Show(notification);

        if (notification.Type == NotificationType.Success) {
            return true;
        }
        return false;
    }

    /// <summary>
    /// The resize handler is attached only while the page is visible, so the activity indicator
    /// follows the page width without the page staying subscribed after it leaves the screen.
    /// </summary>
    protected override void OnAppearing() {
        base.OnAppearing();
        this.SizeChanged += OnPageSizeChanged;
    }
    protected override void OnDisappearing() {
        base.OnDisappearing();
        this.SizeChanged -= OnPageSizeChanged;
    }

    private void OnPageSizeChanged(object? sender, EventArgs e) {
        if (PageActivityIndicator != null) {
            PageActivityIndicator.SetWidth(Width);
        }
    }
}
