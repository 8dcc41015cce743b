using CardManager.Classes;
using CardManager.ViewModels;
using CardManager.Views.Popups;
using CommunityToolkit.Maui.Converters;
using CommunityToolkit.Maui.Storage;
using CommunityToolkit.Maui.Views;
using libPCSC;
using libSmartCard.Utility;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;
using UraniumUI.Material.Controls;
using iOS = Microsoft.Maui.Controls.PlatformConfiguration.iOS;
using iOSSpecific = Microsoft.Maui.Controls.PlatformConfiguration.iOSSpecific;

namespace CardManager.Views;

public partial class BaseCSP4 : BasePage
{
    /// <summary>
    /// View model owned by this page; replaced on every construction through Init, and the page
    /// binds to itself so XAML paths start with "Model.".
    /// </summary>
    public BaseCSP4ViewModel Model { get; set; }
    private readonly IFileSaver FileSaver;

    /// <summary>
    /// Any failure while building the page sends the shell back to the main page instead of leaving
    /// a half-built screen; the exception itself is discarded.
    /// </summary>
    public BaseCSP4(IFileSaver fileSaver)
	{
		try
		{
            FileSaver = fileSaver;
            InitializeComponent();
            // The base layout must wrap the content before Init and Load, because Load switches on
            // PageActivityIndicator, which the base page supplies.
            LoadBaseLayout(this.Content);
            Init();
            // BindingContext is set only after Init so the first binding pass already sees a
            // non-null Model.
            BindingContext = this;
            Load();
        }
		catch (Exception)
		{
            if (AppShell.Instance != null)
                MauiProgram.ShellNavigationTo(nameof(Views.MainPage));
        }
	}

    /// <summary>
    /// Selects which PIN guards key generation and default-container changes: PIN 3 on a card
    /// flagged IsSignatureCard2, otherwise PIN 0. With no card present, PIN 0 is used.
    /// </summary>
    protected void Init()
    {
        Model = new BaseCSP4ViewModel()
        {
            GlobalIni = GlobalIni,
        };
        if (GlobalIni.MyCard != null && GlobalIni.MyCard.IsSignatureCard2)
            Model.PinID = 3;
        else
            Model.PinID = 0;
    }

    /// <summary>
    /// Reads card data off the UI thread. The finally block makes sure the submenu is built and the
    /// indicator switched off even when RefreshData throws; that exception is not reported.
    /// </summary>
    protected void Load()
    {
        this.PageActivityIndicator.On();
        Task.Run(() =>
        {
            try
            {
                Model.RefreshData();
            }
            finally
            {
                // AfterLoad touches UI objects, so it has to run back on the UI dispatcher and not
                // on the worker thread.
                Application.Current.Dispatcher.Dispatch(() =>
                {
                    AfterLoad();
                    this.PageActivityIndicator.Off();
                });
            }
        });
    }

    /// <summary>
    /// Builds the submenu from scratch after every load. The driver configuration entry holds the
    /// reset, the shrink of the CMAP file and the key generation switch, so it is present everywhere;
    /// its registry and driver file values exist only on Windows (BaseCSP4Config.Refresh). Code
    /// matches on Id, never on index.
    /// </summary>
    protected void AfterLoad()
    {
        // A new list is assigned instead of clearing the old one; items added later are shown only
        // if the view model raises a change for Submenu or the list notifies on its own.
        this.Model.Submenu = new List<BaseCSP4ViewModel.SubmenuItem>();
        Model.Submenu.Add(new BaseCSP4ViewModel.SubmenuItem()
        {
            Id = "CSPConfig",
            Name = LocalizationResourceManager.Instance["MiniDriverTCOSInfo"].ToString(),
        });
        Model.Submenu.Add(new BaseCSP4ViewModel.SubmenuItem()
        {
            Id = "ZENREREXFile",
            Name = LocalizationResourceManager.Instance["ZENREREXMapfileViewer"].ToString(),
        });
        Model.Submenu.Add(new BaseCSP4ViewModel.SubmenuItem()
        {
            Id = "MapFile",
            Name = LocalizationResourceManager.Instance["ContainerOverview"].ToString(),
        });
        Model.Submenu.Add(new BaseCSP4ViewModel.SubmenuItem()
        {
            Id = "FileSystem",
            Name = LocalizationResourceManager.Instance["FilesystemViewer"].ToString(),
        });
    }

    /// <summary>
    /// Rebuilds the chosen section from fresh card reads each time it is selected. SelectedSubmenu
    /// is assumed non-null here, so clearing the selection would throw.
    /// </summary>
    private void Submenu_Changed(object sender, SelectionChangedEventArgs e)
    {
        string id = Model.SelectedSubmenu.Id;
        switch (id)
        {
            case "CSPConfig":
                Model.CSPConfig = new BaseCSP4Config(this.NotificationView, GlobalIni.MyCard, GlobalIni.MyVersion);
                ShowCSPConfig();
                break;
            case "ZENREREXFile":
                {
                    // The container info is read again on every visit so the tables match the
                    // card's current state. When nothing can be read, the previous content is left
                    // on screen unchanged.
                    Model.MyContainer = tcosVFS.readContainerInfo(GlobalIni.MyCard);
                    if (Model.MyContainer == null)
                        return;
                    Model.ZENREREXFile = new BaseCSP4ZENREREXFileView(GlobalIni.MyCard, GlobalIni.MyVersion, Model.MyContainer);
                    ShowZENREREXFile();
                }
                break;
            case "MapFile":
                {
                    Model.MyContainer = tcosVFS.readContainerInfo(GlobalIni.MyCard);
                    if (Model.MyContainer == null)
                        return;
                    Model.MapFile = new BaseCSP4MapFile(GlobalIni.MyCard, GlobalIni.MyVersion, Model.MyContainer);
                    ShowMapFile();
                }
                break;
            case "FileSystem":
                Model.FileSystem = new BaseCSP4FileSystem(GlobalIni.MyCard, GlobalIni.MyVersion);
                ShowFileSystem();
                break;
        }
    }

    /// <summary>
    /// Redraws the whole configuration section. Every toggle handler calls back here, so the button
    /// captions always reflect the state just written.
    /// </summary>
    private void ShowCSPConfig()
    {
        this.ContentStackLayout.Clear();
        // The scroll area is reset before the new table is built, so no stale table stays visible
        // if a later step throws.
        this.ContentScrollView.Content = new Label();
        Application.Current.Resources.TryGetValue("HeaderLabel", out object labelStyle);
        Label headerLable = new Label()
        {
            Text = Model.SelectedSubmenu.Name,
            Style = labelStyle as Style,
        };
        this.ContentStackLayout.Add(headerLable);

        // The grid starts with three columns, one for each button every user gets: reset, shrink
        // and report. Administrators add one column per extra control below.
        Grid grid = new()
        {
            RowDefinitions =
            {
                new RowDefinition { Height = new GridLength(1, GridUnitType.Star) },
            },
            ColumnDefinitions =
            {
                new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) },
                new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) },
                new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) },
            },
            ColumnSpacing = 6,
        };
        // Running column counter shared by all controls, so their order on screen follows the
        // order of the code. Example: elevated on a non-standard version gives pin pad 0, logging
        // 1, cache 2, cache picker 3, key generation 4, PIN cache 5, reset 6, shrink 7, report 8.
        int NrOfButtons = 0;

        // Registry settings can only be changed by an elevated process, so these controls appear
        // only then. The five columns added here cover pin pad, logging, cache, key generation and
        // the PIN cache picker.
        if (Util.IsProcessElevated())
        {
            grid.AddColumnDefinition(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
            grid.AddColumnDefinition(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
            grid.AddColumnDefinition(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
            grid.AddColumnDefinition(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
            grid.AddColumnDefinition(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
            // The registry exists only on Windows; key generation below is a setting of the card.
            if (Util.IsWindows())
            {
                // Buttons for Admins regarding CSP Settings in Regestry
                Button buttonPinPad = new Button();
                if (Model.CSPConfig.RegPinPad)
                {
                    buttonPinPad.Text = LocalizationResourceManager.Instance["DeactivatePinPad"].ToString();
                    // The button's BindingContext holds the value a click will write, always the
                    // opposite of the current setting. The click handler casts it back to bool.
                    buttonPinPad.BindingContext = false;
                }
                else
                {
                    buttonPinPad.Text = LocalizationResourceManager.Instance["ActivatePinPad"].ToString();
                    buttonPinPad.BindingContext = true;
                }
                buttonPinPad.SetValue(Grid.RowProperty, 0);
                buttonPinPad.SetValue(Grid.ColumnProperty, NrOfButtons);
                NrOfButtons++;
                buttonPinPad.VerticalOptions = LayoutOptions.Center;
                buttonPinPad.HorizontalOptions = LayoutOptions.Center;
                buttonPinPad.Clicked += ButtonPinPad_Clicked;
                grid.Add(buttonPinPad);

                Button buttonLog = new Button();
                if (Model.CSPConfig.RegLogLevel)
                {
                    buttonLog.Text = LocalizationResourceManager.Instance["DeactivateLogging"].ToString();
                    buttonLog.BindingContext = false;
                }
                else
                {
                    buttonLog.Text = LocalizationResourceManager.Instance["ActivateLogging"].ToString();
                    buttonLog.BindingContext = true;
                }
                buttonLog.SetValue(Grid.RowProperty, 0);
                buttonLog.SetValue(Grid.ColumnProperty, NrOfButtons);
                NrOfButtons++;
                buttonLog.VerticalOptions = LayoutOptions.Center;
                buttonLog.HorizontalOptions = LayoutOptions.Center;
                buttonLog.Clicked += ButtonLogging_Clicked;
                grid.Add(buttonLog);

                Button buttonTCOSCache = new Button();
                if (Model.CSPConfig.RegTCOSCacheMode)
                {
                    buttonTCOSCache.Text = LocalizationResourceManager.Instance["DeactivateTCOSCache"].ToString();
                    buttonTCOSCache.BindingContext = false;
                }
                else
                {
                    buttonTCOSCache.Text = LocalizationResourceManager.Instance["AactivateTCOSCache"].ToString();
                    buttonTCOSCache.BindingContext = true;
                }
                buttonTCOSCache.SetValue(Grid.RowProperty, 0);
                buttonTCOSCache.SetValue(Grid.ColumnProperty, NrOfButtons);
                NrOfButtons++;
                buttonTCOSCache.VerticalOptions = LayoutOptions.Center;
                buttonTCOSCache.HorizontalOptions = LayoutOptions.Center;
                buttonTCOSCache.Clicked += ButtonTcosCache_Clicked;
                grid.Add(buttonTCOSCache);

                // The cache mode picker exists only on non-standard versions and takes one more
                // column; that is why its column is added inside this branch.
                if (GlobalIni.MyVersion.Versiontype != VersionType.Standard)
                {
                    // Buttons for Admins regarding CSP Settings in pView Version
                    grid.AddColumnDefinition(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
                    Picker pickerCacheMode = new Picker();
                    pickerCacheMode.SetValue(Grid.RowProperty, 0);
                    pickerCacheMode.SetValue(Grid.ColumnProperty, NrOfButtons);
                    NrOfButtons++;
                    pickerCacheMode.VerticalOptions = LayoutOptions.Center;
                    pickerCacheMode.HorizontalOptions = LayoutOptions.Center;
                    // Item 0 is a caption showing the current mode, not a choice. Items 1 to 5 are
                    // actions, and PickerCacheMode_Changed maps them by position, so this list and
                    // that switch must change together.
                    switch (Model.CSPConfig.RegCacheMode)
                    {
                        case 0x03:
                            pickerCacheMode.Items.Add(LocalizationResourceManager.Instance["CacheMode"].ToString() + ": NO_CACHE (0x03)");
                            break;
                        case 0x02:
                            pickerCacheMode.Items.Add(LocalizationResourceManager.Instance["CacheMode"].ToString() + ": SESSION_CACHE (0x02)");
                            break;
                        case 0x01:
                            pickerCacheMode.Items.Add(LocalizationResourceManager.Instance["CacheMode"].ToString() + ": GLOBAL_CACHE (0x01)");
                            break;
                        default:
                            pickerCacheMode.Items.Add(LocalizationResourceManager.Instance["CacheMode"].ToString());
                            break;
                    }
                    pickerCacheMode.Items.Add("NO_CACHE (0x03)");
                    pickerCacheMode.Items.Add("SESSION_CACHE (0x02)");
                    pickerCacheMode.Items.Add("GLOBAL_CACHE (0x01)");
                    pickerCacheMode.Items.Add(LocalizationResourceManager.Instance["UpdateCardCF"].ToString());
                    pickerCacheMode.Items.Add(LocalizationResourceManager.Instance["ClearGlobalCache"].ToString());
                    // Setting index 0 before the handler is attached keeps the initial selection from
                    // firing an action.
                    pickerCacheMode.SelectedIndex = 0;
                    pickerCacheMode.SelectedIndexChanged += PickerCacheMode_Changed;
                    // Applies to iOS only: the change fires once the picker is dismissed, not while
                    // the wheel is scrolling.
                    iOSSpecific.Picker.SetUpdateMode(pickerCacheMode.On<iOS>(), iOSSpecific.UpdateMode.WhenFinished);
                    grid.Add(pickerCacheMode);
                }
            }

            Button buttonKeyGen = new Button();
            if (Model.CSPConfig.KeyGen)
            {
                buttonKeyGen.Text = LocalizationResourceManager.Instance["DeactivateKeyGen"].ToString();
                buttonKeyGen.BindingContext = false;
            }
            else
            {
                buttonKeyGen.Text = LocalizationResourceManager.Instance["ActivateKeyGen"].ToString();
                buttonKeyGen.BindingContext = true;
            }
            buttonKeyGen.SetValue(Grid.RowProperty, 0);
            buttonKeyGen.SetValue(Grid.ColumnProperty, NrOfButtons);
            NrOfButtons++;
            buttonKeyGen.VerticalOptions = LayoutOptions.Center;
            buttonKeyGen.HorizontalOptions = LayoutOptions.Center;
            buttonKeyGen.Clicked += ButtonKeyGen_Clicked;
            grid.Add(buttonKeyGen);

            // The PIN cache type is a registry value, so the picker exists only on Windows.
            if (Util.IsWindows())
            {
                // Item 0 shows the current PIN cache type. The other entries are listed, but the
                // handler only puts the selection back to 0 and writes nothing.
                Picker pickerPinCache = new Picker();
                pickerPinCache.SetValue(Grid.RowProperty, 0);
                pickerPinCache.SetValue(Grid.ColumnProperty, NrOfButtons);
                NrOfButtons++;
                pickerPinCache.VerticalOptions = LayoutOptions.Center;
                pickerPinCache.HorizontalOptions = LayoutOptions.Center;
                switch (Model.CSPConfig.RegPinCacheMode)
                {
                    case 0x00:
                        pickerPinCache.Items.Add(LocalizationResourceManager.Instance["PinCacheType"].ToString() + ": Normal"); break;
                    case 0x01:
                        pickerPinCache.Items.Add(LocalizationResourceManager.Instance["PinCacheType"].ToString() + ": Timed"); break;
                    case 0x02:
                        pickerPinCache.Items.Add(LocalizationResourceManager.Instance["PinCacheType"].ToString() + ": None"); break;
                    case 0x03:
                        pickerPinCache.Items.Add(LocalizationResourceManager.Instance["PinCacheType"].ToString() + ": AlwaysPrompt"); break;
                    default:
                        pickerPinCache.Items.Add(LocalizationResourceManager.Instance["PinCacheType"].ToString()); break;
                }
                pickerPinCache.Items.Add("Normal");
                pickerPinCache.Items.Add("Timed");
                pickerPinCache.Items.Add("None");
                pickerPinCache.Items.Add("AlwaysPrompt");
                pickerPinCache.SelectedIndex = 0;
                pickerPinCache.SelectedIndexChanged += PickerPinCacheType_Changed;
                iOSSpecific.Picker.SetUpdateMode(pickerPinCache.On<iOS>(), iOSSpecific.UpdateMode.WhenFinished);
                grid.Add(pickerPinCache);
            }
        }

        // The reset and shrink buttons are shown whether or not the process is elevated, the report
        // on Windows.
        Button buttonReset = new Button();
        buttonReset.Text = LocalizationResourceManager.Instance["Reset"].ToString();
        buttonReset.SetValue(Grid.RowProperty, 0);
        buttonReset.SetValue(Grid.ColumnProperty, NrOfButtons);
        NrOfButtons++;
        buttonReset.VerticalOptions = LayoutOptions.Center;
        buttonReset.HorizontalOptions = LayoutOptions.Center;
        buttonReset.Clicked += ButtonReset_Clicked;
        grid.Add(buttonReset);

        Button buttonShrink = new Button();
        buttonShrink.Text = LocalizationResourceManager.Instance["ShrinkCMAPFILE"].ToString();
        buttonShrink.SetValue(Grid.RowProperty, 0);
        buttonShrink.SetValue(Grid.ColumnProperty, NrOfButtons);
        NrOfButtons++;
        buttonShrink.VerticalOptions = LayoutOptions.Center;
        buttonShrink.HorizontalOptions = LayoutOptions.Center;
        buttonShrink.Clicked += ButtonInitMSCP_Clicked;
        grid.Add(buttonShrink);

        // The report lists the registry values and driver files, which exist only on Windows.
        if (Util.IsWindows())
        {
            Button buttonProtocol = new Button();
            buttonProtocol.Text = LocalizationResourceManager.Instance["Protocol"].ToString();
            buttonProtocol.SetValue(Grid.RowProperty, 0);
            buttonProtocol.SetValue(Grid.ColumnProperty, NrOfButtons);
            NrOfButtons++;
            buttonProtocol.VerticalOptions = LayoutOptions.Center;
            buttonProtocol.HorizontalOptions = LayoutOptions.Center;
            buttonProtocol.Clicked += ButtonProtocol_Clicked;
            grid.Add(buttonProtocol);
        }

        // A horizontal scroll view lets up to nine equal-width columns fit on narrow windows.
        var buttonScrollView = new ScrollView
        {
            Orientation = ScrollOrientation.Horizontal,
            Content = grid,
        };
        this.ContentStackLayout.Add(buttonScrollView);

        // Configuration Table:
        Application.Current.Resources.TryGetValue("DataGrid", out object styleDataGrid);
        DataGrid tableData = new()
        {
            Style = styleDataGrid as Style,
            ItemsSource = Model.CSPConfig.MyValues,
        };
        DataGridColumn colName = new();
        colName.Title = LocalizationResourceManager.Instance["Description"].ToString();
        colName.ValueBinding = new Binding("Key");
        tableData.Columns.Add(colName);
        DataGridColumn colValue = new();
        colValue.Title = LocalizationResourceManager.Instance["Value"].ToString();
        colValue.ValueBinding = new Binding("Value");
        tableData.Columns.Add(colValue);
        this.ContentScrollView.Content = tableData;
    }

    private void ButtonPinPad_Clicked(object sender, EventArgs e)
    {
        // The bool to write was stored on the button when ShowCSPConfig built it; a redraw then
        // updates the caption.
        var value = (bool)((Button)sender).BindingContext;
        Model.CSPConfig.SetPinPad(value);
        ShowCSPConfig();
    }
    private void ButtonLogging_Clicked(object sender, EventArgs e)
    {
        var value = (bool)((Button)sender).BindingContext;
        Model.CSPConfig.SetLogLevel(value);
        ShowCSPConfig();
    }
    private void ButtonTcosCache_Clicked(object sender, EventArgs e)
    {
        var value = (bool)((Button)sender).BindingContext;
        Model.CSPConfig.SetTCOSCacheMode(value);
        ShowCSPConfig();
    }
    /// <summary>
    /// Index 0 is the caption entry and is ignored, so moving the selection back to 0 never
    /// triggers anything. Cases 1 to 3 map to the 0x03, 0x02 and 0x01 modes shown in the list.
    /// </summary>
    private void PickerCacheMode_Changed(object sender, EventArgs e)
    {
        Picker picker = (Picker)sender;
        int selectedIndex = picker.SelectedIndex;
        if (selectedIndex > 0)
        {
            switch (selectedIndex)
            {
                case 1:
                    Model.CSPConfig.SetCacheMode(0x03);
                    break;
                case 2:
                    Model.CSPConfig.SetCacheMode(0x02);
                    break;
                case 3:
                    Model.CSPConfig.SetCacheMode(0x01);
                    break;
                case 4:
                    // After this call, the redraw rebuilds the picker, which puts the selection
                    // back on the caption.
                    Model.CSPConfig.UpdateCardCF();
                    break;
                case 5:
                    // Clearing the global cache changes nothing shown, so instead of a redraw the
                    // selection is moved back to 0 here. Because index 0 is skipped, that reset
                    // does not re-enter this handler.
                    if (Model.CSPConfig.ClearGlobalCache())
                    {
                        Notification notification = new(LocalizationResourceManager.Instance["Success"].ToString(), true, NotificationType.Success);
                        this.NotificationView.Show(notification);
                    }
                    picker.SelectedIndex = 0;
                    return;
            }
            ShowCSPConfig();
        }
    }
    /// <summary>
    /// Enabling or disabling key generation needs the selected PIN first; when the PIN step fails
    /// or is cancelled, nothing is written.
    /// </summary>
    private async void ButtonKeyGen_Clicked(object sender, EventArgs e)
    {
        bool pinOK = await PinEntered();
        if (!pinOK)
            return;
        var value = (bool)((Button)sender).BindingContext;
        Model.CSPConfig.SetGAKP(value);
        ShowCSPConfig();
    }
    /// <summary>
    /// The PIN cache type is read-only here: any selection jumps straight back to the caption
    /// entry.
    /// </summary>
    private void PickerPinCacheType_Changed(object sender, EventArgs e)
    {
        Picker picker = (Picker)sender;
        if (picker.SelectedIndex > 0)
            picker.SelectedIndex = 0;
    }

    /// <summary>
    /// The popup does the reset and returns the outcome. Settings are only reloaded and redrawn on
    /// success; a null result or a null message counts as cancelled and shows nothing.
    /// </summary>
    private async void ButtonReset_Clicked(object sender, EventArgs e)
    {
        ResetMscpPopup popup = new(GlobalIni.MyCard);
        ResetMscpPopupReturn response = (ResetMscpPopupReturn)await this.ShowPopupAsync(popup);
        if (response != null && response.Message != null)
        {
            if (response.Success)
            {
                Notification notification = new(response.Message, true, NotificationType.Success);
                this.NotificationView.Show(notification);
                Model.CSPConfig.Refresh();
                ShowCSPConfig();
            }
            else
            {
                Notification notification = new(response.Message, true, NotificationType.Fail);
                this.NotificationView.Show(notification);
            }
        }
    }

    /// <summary>
    /// Reads the container map, parses it and writes its serialized form back. Any shrinking comes
    /// from serializedCardCMAPData. When the map cannot be read, nothing is written. No result is
    /// shown.
    /// </summary>
    private void ButtonInitMSCP_Clicked(object sender, EventArgs e)
    {
        var cmapData = tcosVFS.readCMAPFile(GlobalIni.MyCard);
        if (cmapData == null) return;

        var cmap = new serializedCardCMAPData(cmapData);
        tcosVFS.writeCMAPFile(GlobalIni.MyCard, cmap.Serialize());
    }

    /// <summary>
    /// Saves the configuration report via the platform file saver. A null report means nothing to
    /// save, and any exception ends up as a failure notification.
    /// </summary>
    private async void ButtonProtocol_Clicked(object sender, EventArgs e)
    {
        try
        {
            XmlNode? xmlDocument = Model.CSPConfig.CreateProtocol();
            if (xmlDocument == null)
                return;

            CancellationTokenSource cancellationTokenSource = new CancellationTokenSource();
            // Encoding.Default is UTF-8 on .NET 8, so the saved bytes are UTF-8.
            using (var stream = new MemoryStream(Encoding.Default.GetBytes(xmlDocument.OuterXml)))
            {
                FileSaverResult result = await FileSaver.SaveAsync("protocol.xml", stream, cancellationTokenSource.Token);
                if (result.IsSuccessful)
                {
                    Notification notification = new(string.Format(LocalizationResourceManager.Instance["SaveProtocolSuccess_Message"].ToString(), result.FilePath), true, NotificationType.Success);
                    this.NotificationView.Show(notification);
                }
                else
                {
                    Notification notification = new(string.Format(LocalizationResourceManager.Instance["SaveFileFail_Message"].ToString(), result.Exception.Message), true, NotificationType.Fail);
                    this.NotificationView.Show(notification);
                }
            }
        }
        catch (Exception ex)
        {
            Notification notification = new(ex.Message, true, NotificationType.Fail);
            this.NotificationView.Show(notification);
        }
    }

    /// <summary>
    /// Shows one row per container entry, each with a delete button and an associated-key picker.
    /// Both are shown only when the row enables them.
    /// </summary>
    private void ShowZENREREXFile()
    {
        this.ContentStackLayout.Clear();
        this.ContentScrollView.Content = new Label();
        Application.Current.Resources.TryGetValue("HeaderLabel", out object labelStyle);
        Label headerLable = new Label()
        {
            Text = Model.SelectedSubmenu.Name,
            Style = labelStyle as Style,
        };
        this.ContentStackLayout.Add(headerLable);

        Grid grid = new()
        {
            RowDefinitions =
            {
               new RowDefinition { Height = new GridLength(1, GridUnitType.Star) },
            },
            ColumnDefinitions =
            {
                new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) },
            },
            ColumnSpacing = 6,
        };
        int columnIndex = 0;

        Button buttonReadBinary = new Button();
        buttonReadBinary.Text = LocalizationResourceManager.Instance["Binary"].ToString();
        buttonReadBinary.SetValue(Grid.RowProperty, 0);
        buttonReadBinary.SetValue(Grid.ColumnProperty, columnIndex);
        columnIndex++;
        buttonReadBinary.VerticalOptions = LayoutOptions.Center;
        buttonReadBinary.HorizontalOptions = LayoutOptions.Center;
        buttonReadBinary.Clicked += ButtonReadBinaryZENREREX_Clicked;
        grid.Add(buttonReadBinary);

        var buttonScrollView = new ScrollView
        {
            Orientation = ScrollOrientation.Horizontal,
            Content = grid,
        };
        this.ContentStackLayout.Add(buttonScrollView);

        Application.Current.Resources.TryGetValue("DataGrid", out object styleDataGrid);
        DataGrid tableData = new()
        {
            Style = styleDataGrid as Style,
            ItemsSource = Model.ZENREREXFile.ContainerData,
        };
        DataGridColumn colIndex = new();
        colIndex.Title = LocalizationResourceManager.Instance["Index"].ToString();
        colIndex.ValueBinding = new Binding("Index");
        tableData.Columns.Add(colIndex);
        DataGridColumn colSecretID = new();
        colSecretID.Title = LocalizationResourceManager.Instance["SecretID"].ToString();
        colSecretID.ValueBinding = new Binding("SecretId");
        tableData.Columns.Add(colSecretID);
        DataGridColumn colUsage = new();
        colUsage.Title = LocalizationResourceManager.Instance["Application"].ToString();
        colUsage.ValueBinding = new Binding("Application");
        tableData.Columns.Add(colUsage);
        DataGridColumn colPIN = new();
        colPIN.Title = LocalizationResourceManager.Instance["Pin"].ToString();
        colPIN.ValueBinding = new Binding("PinId");
        tableData.Columns.Add(colPIN);
        DataGridColumn colKeyType = new();
        colKeyType.Title = LocalizationResourceManager.Instance["KeyType"].ToString();
        colKeyType.ValueBinding = new Binding("KeyType");
        tableData.Columns.Add(colKeyType);
        DataGridColumn colCardCF = new();
        colCardCF.Title = LocalizationResourceManager.Instance["CertFile"].ToString();
        colCardCF.ValueBinding = new Binding("CertFile");
        tableData.Columns.Add(colCardCF);
        DataGridColumn colContainerName = new();
        colContainerName.Title = LocalizationResourceManager.Instance["AssociatedKeyContainer"].ToString();
        colContainerName.ValueBinding = new Binding("AssociatedKeyContainer");
        tableData.Columns.Add(colContainerName);
        DataGridColumn colDelete = new();
        colDelete.Title = "";
        // Each generated delete button gets the row's ContainerData as its BindingContext;
        // ButtonDeleteZENREREXFile_Clicked depends on that cast.
        DataTemplate deleteColumnTemplate = new DataTemplate(() =>
        {
            Application.Current.Resources.TryGetValue("IconButton", out object style);
            Button deleteButton = new()
            {
                Style = style as Style,
                VerticalOptions = LayoutOptions.Center,
                HorizontalOptions = LayoutOptions.Center,
                Text = ((char)0xF1F8).ToString()
            };
            deleteButton.Clicked += ButtonDeleteZENREREXFile_Clicked;
            deleteButton.SetBinding(Button.IsEnabledProperty, "ShowButtons");
            deleteButton.SetBinding(Button.IsVisibleProperty, "ShowButtons");
            return deleteButton;
        });
        colDelete.CellItemTemplate = deleteColumnTemplate;
        tableData.Columns.Add(colDelete);
        DataGridColumn colAssociatedKey = new();
        // This sets the delete column's title a second time; the associated-key column keeps its
        // default title.
        colDelete.Title = "";
        DataTemplate viewColumnTemplate = new DataTemplate(() =>
        {
            Picker pickerAssociatedKey = new Picker()
            {
                VerticalOptions = LayoutOptions.Center,
                HorizontalOptions = LayoutOptions.Center,
            };
            pickerAssociatedKey.SetBinding(Picker.ItemsSourceProperty, new Binding("AssociatedKeyList"));
            pickerAssociatedKey.ItemDisplayBinding = new Binding("Key");
            // Index 0 of AssociatedKeyList is taken as the "no change" entry;
            // PickerAssociatedKey_Changed acts only on higher indices.
            pickerAssociatedKey.SelectedIndex = 0;
            pickerAssociatedKey.SelectedIndexChanged += PickerAssociatedKey_Changed;
            iOSSpecific.Picker.SetUpdateMode(pickerAssociatedKey.On<iOS>(), iOSSpecific.UpdateMode.WhenFinished);
            pickerAssociatedKey.SetBinding(Picker.IsEnabledProperty, "ShowSelectAssociatedKey");
            pickerAssociatedKey.SetBinding(Picker.IsVisibleProperty, "ShowSelectAssociatedKey");
            return pickerAssociatedKey;
        });
        colAssociatedKey.CellItemTemplate = viewColumnTemplate;
        tableData.Columns.Add(colAssociatedKey);
        this.ContentScrollView.Content = tableData;
    }

    /// <summary>
    /// Reads the raw file straight from the card: the application must be selected before the file.
    /// Any failed step ends quietly with no popup.
    /// </summary>
    private void ButtonReadBinaryZENREREX_Clicked(object sender, EventArgs e)
    {
        StringBuilder sb = new StringBuilder();
        if (!GlobalIni.MyCard.SelectApplicationbyAppID(tcosVFS.AIDCSP).Success)
            return;
        if (!GlobalIni.MyCard.SelectFilebyID(tcosVFS.ZENREREX_System).Success)
            return;
        byte[] csp = GlobalIni.MyCard.readBinaryFile().Response;
        if (csp == null)
            return;
        var cspData = new serializedCardCSPData(csp, GlobalIni.MyCard);
        sb.AppendLine(cspData.ToString());
        foreach (var info in cspData.cci)
        {
            // Entries whose version is 0 are taken as unused slots and left out of the dump.
            if (info.bVersion != 0)
                sb.AppendLine(info.ToString());
        }
        TextPopup popup = new TextPopup("ZENREREXMapeFile", sb.ToString());
        this.ShowPopup(popup);
    }

    private void ButtonDeleteZENREREXFile_Clicked(object sender, EventArgs e)
    {
        BaseCSP4ViewModel.ContainerData container = (BaseCSP4ViewModel.ContainerData)((Button)sender).BindingContext;
        Model.ZENREREXFile.Delete(container.Index);
        ShowZENREREXFile();
    }

    /// <summary>
    /// Index 0 is the placeholder, so moving back to it does nothing. The table is redrawn before
    /// the selection is reset; the order matters, because this picker belongs to the old, replaced
    /// table.
    /// </summary>
    private void PickerAssociatedKey_Changed(object sender, EventArgs e)
    {
        Picker picker = (Picker)sender;
        int selectedIndex = picker.SelectedIndex;
        if (selectedIndex > 0)
        {
            // The picker items are name/byte pairs; the byte value is what gets written as the
            // associated key.
            var selectedItem = ((KeyValuePair<string, byte>)picker.ItemsSource[selectedIndex]);
            BaseCSP4ViewModel.ContainerData container = (BaseCSP4ViewModel.ContainerData)((Picker)sender).BindingContext;
            Model.ZENREREXFile.ChangeAssociatedKey(container.SecretId, selectedItem.Value);
            ShowZENREREXFile();
            picker.SelectedIndex = 0;
        }
    }

    /// <summary>
    /// Every cell sits in a Grid bound to RowColor, so a whole row can be highlighted while its
    /// context menu is open.
    /// </summary>
    private void ShowMapFile()
    {
        this.ContentStackLayout.Clear(); 
        this.ContentScrollView.Content = new Label();
        Application.Current.Resources.TryGetValue("HeaderLabel", out object labelStyle);
        Label headerLable = new Label()
        {
            Text = Model.SelectedSubmenu.Name,
            Style = labelStyle as Style,
        };
        this.ContentStackLayout.Add(headerLable);

        Grid grid = new()
        {
            RowDefinitions =
            {
                new RowDefinition { Height = new GridLength(1, GridUnitType.Star) },
            },
            ColumnDefinitions =
            {
                new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) },
            },
            ColumnSpacing = 6,
        };
        int columnIndex = 0;

        Button buttonReadBinary = new Button();
        buttonReadBinary.Text = LocalizationResourceManager.Instance["Binary"].ToString();
        buttonReadBinary.SetValue(Grid.RowProperty, 0);
        buttonReadBinary.SetValue(Grid.ColumnProperty, columnIndex);
        columnIndex++;
        buttonReadBinary.VerticalOptions = LayoutOptions.Center;
        buttonReadBinary.HorizontalOptions = LayoutOptions.Center;
        buttonReadBinary.Clicked += ButtonReadBinary_Clicked;
        grid.Add(buttonReadBinary);

        var buttonScrollView = new ScrollView
        {
            Orientation = ScrollOrientation.Horizontal,
            Content = grid,
        };
        this.ContentStackLayout.Add(buttonScrollView);

        Application.Current.Resources.TryGetValue("DataGrid", out object styleDataGrid);
        DataGrid tableData = new()
        {
            Style = styleDataGrid as Style,
            ItemsSource = Model.MapFile.ContainerData,
        };
        DataGridColumn colIndex = new();
        colIndex.Title = LocalizationResourceManager.Instance["Index"].ToString();
        colIndex.CellItemTemplate = new DataTemplate(() =>
        {
            var cell = new Grid
            {
                VerticalOptions = LayoutOptions.Fill,
                HorizontalOptions = LayoutOptions.Fill,
                Padding = 0,
            };
            cell.SetBinding(VisualElement.BackgroundColorProperty, "RowColor");
            var label = new Label
            {
                VerticalOptions = LayoutOptions.Center,
                HorizontalOptions = LayoutOptions.Center,
            };
            label.SetBinding(Label.TextProperty, "Index");
            cell.Add(label);
            return cell;
        });
        tableData.Columns.Add(colIndex);

        DataGridColumn colName = new();
        colName.Title = LocalizationResourceManager.Instance["ContainerName"].ToString();
        colName.CellItemTemplate = new DataTemplate(() =>
        {
            var cell = new Grid
            {
                VerticalOptions = LayoutOptions.Fill,
                HorizontalOptions = LayoutOptions.Fill,
                Padding = 0,
            };
            cell.SetBinding(VisualElement.BackgroundColorProperty, "RowColor");
            var label = new Label
            {
                VerticalOptions = LayoutOptions.Center,
                HorizontalOptions = LayoutOptions.Center,
            };
            label.SetBinding(Label.TextProperty, "Name");
            cell.Add(label);
            return cell;
        });
        tableData.Columns.Add(colName);

        DataGridColumn colSecretID = new();
        colSecretID.Title = LocalizationResourceManager.Instance["SecretID"].ToString();
        colSecretID.CellItemTemplate = new DataTemplate(() =>
        {
            var cell = new Grid
            {
                VerticalOptions = LayoutOptions.Fill,
                HorizontalOptions = LayoutOptions.Fill,
                Padding = 0,
            };
            cell.SetBinding(VisualElement.BackgroundColorProperty, "RowColor");
            var label = new Label
            {
                VerticalOptions = LayoutOptions.Center,
                HorizontalOptions = LayoutOptions.Center,
            };
            label.SetBinding(Label.TextProperty, "SecretId");
            cell.Add(label);
            return cell;
        });
        tableData.Columns.Add(colSecretID);

        DataGridColumn colUsage = new();
        colUsage.Title = LocalizationResourceManager.Instance["Application"].ToString();
        colUsage.CellItemTemplate = new DataTemplate(() =>
        {
            var cell = new Grid
            {
                VerticalOptions = LayoutOptions.Fill,
                HorizontalOptions = LayoutOptions.Fill,
                Padding = 0,
            };
            cell.SetBinding(VisualElement.BackgroundColorProperty, "RowColor");
            var label = new Label
            {
                VerticalOptions = LayoutOptions.Center,
                HorizontalOptions = LayoutOptions.Center,
            };
            label.SetBinding(Label.TextProperty, "Application");
            cell.Add(label);
            return cell;
        });
        tableData.Columns.Add(colUsage);

        DataGridColumn colPIN = new();
        colPIN.Title = LocalizationResourceManager.Instance["PinID"].ToString();
        colPIN.CellItemTemplate = new DataTemplate(() =>
        {
            var cell = new Grid
            {
                VerticalOptions = LayoutOptions.Fill,
                HorizontalOptions = LayoutOptions.Fill,
                Padding = 0,
            };
            cell.SetBinding(VisualElement.BackgroundColorProperty, "RowColor");
            var label = new Label
            {
                VerticalOptions = LayoutOptions.Center,
                HorizontalOptions = LayoutOptions.Center,
            };
            label.SetBinding(Label.TextProperty, "PinId");
            cell.Add(label);
            return cell;
        });
        tableData.Columns.Add(colPIN);

        DataGridColumn colAlgoID = new();
        colAlgoID.Title = LocalizationResourceManager.Instance["AlgoID"].ToString();
        colAlgoID.CellItemTemplate = new DataTemplate(() =>
        {
            var cell = new Grid
            {
                VerticalOptions = LayoutOptions.Fill,
                HorizontalOptions = LayoutOptions.Fill,
                Padding = 0,
            };
            cell.SetBinding(VisualElement.BackgroundColorProperty, "RowColor");
            var label = new Label
            {
                VerticalOptions = LayoutOptions.Center,
                HorizontalOptions = LayoutOptions.Center,
            };
            label.SetBinding(Label.TextProperty, "AlgoId");
            cell.Add(label);
            return cell;
        });
        tableData.Columns.Add(colAlgoID);

        DataGridColumn colKeySize = new();
        colKeySize.Title = LocalizationResourceManager.Instance["Size"].ToString();
        colKeySize.CellItemTemplate = new DataTemplate(() =>
        {
            var cell = new Grid
            {
                VerticalOptions = LayoutOptions.Fill,
                HorizontalOptions = LayoutOptions.Fill,
                Padding = 0,
            };
            cell.SetBinding(VisualElement.BackgroundColorProperty, "RowColor");
            var label = new Label
            {
                VerticalOptions = LayoutOptions.Center,
                HorizontalOptions = LayoutOptions.Center,
            };
            label.SetBinding(Label.TextProperty, "Size");
            cell.Add(label);
            return cell;
        });
        tableData.Columns.Add(colKeySize);

        DataGridColumn colCardCF = new();
        colCardCF.Title = LocalizationResourceManager.Instance["CertFile"].ToString();
        colCardCF.CellItemTemplate = new DataTemplate(() =>
        {
            var cell = new Grid
            {
                VerticalOptions = LayoutOptions.Fill,
                HorizontalOptions = LayoutOptions.Fill,
                Padding = 0,
            };
            cell.SetBinding(VisualElement.BackgroundColorProperty, "RowColor");
            var label = new Label
            {
                VerticalOptions = LayoutOptions.Center,
                HorizontalOptions = LayoutOptions.Center,
            };
            label.SetBinding(Label.TextProperty, "CertFile");
            cell.Add(label);
            return cell;
        });
        tableData.Columns.Add(colCardCF);

        DataGridColumn colCMAPFlags = new();
        colCMAPFlags.Title = LocalizationResourceManager.Instance["Flags"].ToString();
        colCMAPFlags.CellItemTemplate = new DataTemplate(() =>
        {
            var cell = new Grid
            {
                VerticalOptions = LayoutOptions.Fill,
                HorizontalOptions = LayoutOptions.Fill,
                Padding = 0,
            };
            cell.SetBinding(VisualElement.BackgroundColorProperty, "RowColor");
            var label = new Label
            {
                VerticalOptions = LayoutOptions.Center,
                HorizontalOptions = LayoutOptions.Center,
            };
            label.SetBinding(Label.TextProperty, "Flags");
            cell.Add(label);
            return cell;
        });
        tableData.Columns.Add(colCMAPFlags);

        DataGridColumn colMenu = new();
        colMenu.Title = "";
        colMenu.CellItemTemplate = new DataTemplate(() =>
        {
            var cell = new Grid
            {
                VerticalOptions = LayoutOptions.Fill,
                HorizontalOptions = LayoutOptions.Fill,
                Padding = 0,
            };
            cell.SetBinding(VisualElement.BackgroundColorProperty, "RowColor");
            Application.Current.Resources.TryGetValue("IconButton", out object style);
            Button menuButton = new()
            {
                Style = style as Style,
                VerticalOptions = LayoutOptions.Center,
                HorizontalOptions = LayoutOptions.Center,
                Text = ((char)0xF141).ToString()
            };
            MenuFlyout contextMenu = new MenuFlyout();
            MenuFlyoutItem deleteMenuItem = new MenuFlyoutItem
            {
                Text = LocalizationResourceManager.Instance["Delete"].ToString()
            };
            deleteMenuItem.Clicked += DeleteMapFile_Clicked;
            contextMenu.Add(deleteMenuItem);

            MenuFlyoutItem markAsDefaultMenuItem = new MenuFlyoutItem
            {
                Text = LocalizationResourceManager.Instance["MarkAsDefault"].ToString()
            };
            markAsDefaultMenuItem.Clicked += MarkDefault_Clicked;
            contextMenu.Add(markAsDefaultMenuItem);

            // The flyout is attached to the button here, but a left click opens it by hand in
            // MenuButtonMapFile_Clicked.
            FlyoutBase.SetContextFlyout(menuButton, contextMenu);

            menuButton.SetBinding(Button.IsEnabledProperty, "ShowButtons");
            menuButton.SetBinding(Button.IsVisibleProperty, "ShowButtons");
            menuButton.Clicked += MenuButtonMapFile_Clicked;
            cell.Add(menuButton);
            return cell;
        });
        tableData.Columns.Add(colMenu);

        this.ContentScrollView.Content = tableData;
    }
    /// <summary>
    /// Highlights the clicked row and opens its menu. The platform cast works only on Windows,
    /// where the handler's native view is a WinUI FrameworkElement.
    /// </summary>
    private void MenuButtonMapFile_Clicked(object? sender, EventArgs e)
    {
        if (sender is Button button && button.BindingContext is BaseCSP4ViewModel.ContainerData container)
        {
            // Works out the table's normal background from the DataGrid style, following a theme
            // binding and a dynamic resource if present. When that fails, transparent is used.
            var defaultColor = Colors.Transparent;
            // Retrieve the color for the style
            var setter = ((Style)(Application.Current.Resources["DataGrid"])).Setters
                .FirstOrDefault(s => s.Property == VisualElement.BackgroundColorProperty);
            if (setter != null)
            {
                var val = setter.Value;
                if (val is Color c)
                    defaultColor = c;
                else if (val is AppThemeBindingExtension appThemeBinding)
                {
                    var themeValue = Application.Current.RequestedTheme == AppTheme.Dark ? appThemeBinding.Dark : appThemeBinding.Light;
                    if (themeValue is Color c2)
                        defaultColor = c2;
                    else if (themeValue is DynamicResourceExtension dynamicResource)
                    {
                        if (Application.Current.Resources.TryGetValue(dynamicResource.Key, out object value))
                        {
                            if (value is Color color)
                                defaultColor = color;
                        }
                    }
                }
            }
            // Clears any row still highlighted from an earlier click before marking this one.
            foreach (var tableRow in Model.MapFile.ContainerData)
                tableRow.RowColor = defaultColor; // Reset all rows to default color
            Application.Current.Resources.TryGetValue("Primary", out object primary);
            container.RowColor = primary as Color; // Change color of the touched row
#if WINDOWS
            var nativeView = ((button.Handler as Microsoft.Maui.Handlers.ViewHandler).PlatformView as Microsoft.UI.Xaml.FrameworkElement);
            // A new Closed handler is added on every click and none is ever removed, so each old
            // handler also runs when the flyout closes.
            nativeView.ContextFlyout.Closed += (object? s, object args) =>
            {
                container.RowColor = defaultColor; // Change back the color if nothing happened
            };
            nativeView.ContextFlyout.ShowAt(nativeView, new Microsoft.UI.Xaml.Controls.Primitives.FlyoutShowOptions { Placement = Microsoft.UI.Xaml.Controls.Primitives.FlyoutPlacementMode.Bottom });
#endif
        }
    }
    /// <summary>
    /// Dumps every map entry that holds data, one per line; entries whose CMAPData is null are
    /// skipped.
    /// </summary>
    private void ButtonReadBinary_Clicked(object sender, EventArgs e)
    {
        var cmap = tcosVFS.readCMAPEntries(GlobalIni.MyCard);
        if (cmap == null) return;

        var builder = new StringBuilder();
        foreach (var item in cmap)
        {
            if (item.CMAPData != null)
                builder.Append(item.ToString() + "\r\n");
        }
        var content = builder.ToString();
        TextPopup popup = new TextPopup("CMAPFILE", content);
        this.ShowPopup(popup);
    }

    /// <summary>
    /// Deletion is confirmed first. The table is redrawn only on success, so after a failure the
    /// old rows stay as they were.
    /// </summary>
    private async void DeleteMapFile_Clicked(object sender, EventArgs e)
    {
        var item = (BaseCSP4ViewModel.ContainerData)((MenuFlyoutItem)sender).BindingContext;
        bool answer = await this.DisplayAlert(LocalizationResourceManager.Instance["DeleteContainer"].ToString(), LocalizationResourceManager.Instance["DeleteContainerConfirm_Question"].ToString(), LocalizationResourceManager.Instance["Yes"].ToString(), LocalizationResourceManager.Instance["No"].ToString());
        if (answer == false)
            return;
        if (Model.MapFile.Delete(item.Index))
        {
            Notification noti = new(LocalizationResourceManager.Instance["DeleteContainerSuccess_Message"].ToString(), true, NotificationType.Success);
            this.NotificationView.Show(noti);
            ShowMapFile();
        }
        else
        {
            Notification noti = new(LocalizationResourceManager.Instance["DeleteContainerFail_Message"].ToString(), true, NotificationType.Fail);
            this.NotificationView.Show(noti);
        }
    }

    /// <summary>
    /// Marking the default container needs the selected PIN; when the PIN step fails, no message is
    /// shown here beyond what the PIN step itself showed.
    /// </summary>
    private async void MarkDefault_Clicked(object? sender, EventArgs e)
    {
        var item = (BaseCSP4ViewModel.ContainerData)((MenuFlyoutItem)sender).BindingContext;
        bool PinOK = await PinEntered();
        if (PinOK)
        {
            if (Model.MapFile.MarkDefault(item.Index))
            {
                Notification noti = new(LocalizationResourceManager.Instance["SetDefaultContainerSuccess_Message"].ToString(), true, NotificationType.Success);
                this.NotificationView.Show(noti);
                ShowMapFile();
            }
            else
            {
                Notification noti = new(LocalizationResourceManager.Instance["SetDefaultContainerFail_Message"].ToString(), true, NotificationType.Fail);
                this.NotificationView.Show(noti);
            }
        }
    }

    private void ShowFileSystem()
    {
        this.ContentStackLayout.Clear();
        this.ContentScrollView.Content = new Label();
        Application.Current.Resources.TryGetValue("HeaderLabel", out object labelStyle);
        Label headerLable = new Label()
        {
            Text = Model.SelectedSubmenu.Name,
            Style = labelStyle as Style,
        };
        this.ContentStackLayout.Add(headerLable);
        Application.Current.Resources.TryGetValue("DataGrid", out object styleDataGrid);
        DataGrid tableData = new()
        {
            Style = styleDataGrid as Style,
            ItemsSource = Model.FileSystem.MyFileEntries,
        };
        DataGridColumn colDirname = new();
        colDirname.Title = LocalizationResourceManager.Instance["DirName"].ToString();
        colDirname.ValueBinding = new Binding("Dirname");
        tableData.Columns.Add(colDirname);
        DataGridColumn colFilename = new();
        colFilename.Title = LocalizationResourceManager.Instance["FileName"].ToString();
        colFilename.ValueBinding = new Binding("Filename");
        tableData.Columns.Add(colFilename);
        DataGridColumn colFileSize = new();
        colFileSize.Title = LocalizationResourceManager.Instance["FileSize"].ToString();
        colFileSize.ValueBinding = new Binding("FileSize");
        tableData.Columns.Add(colFileSize);
        DataGridColumn colFlags = new();
        colFlags.Title = LocalizationResourceManager.Instance["Flags"].ToString();
        colFlags.ValueBinding = new Binding("Flags");
        tableData.Columns.Add(colFlags);
        DataGridColumn colAccesRights = new();
        colAccesRights.Title = LocalizationResourceManager.Instance["AccessRights"].ToString();
        colAccesRights.ValueBinding = new Binding("Accessrights");
        tableData.Columns.Add(colAccesRights);
        DataGridColumn colAID = new();
        colAID.Title = LocalizationResourceManager.Instance["AppID"].ToString();
        colAID.ValueBinding = new Binding("AppID");
        tableData.Columns.Add(colAID);
        DataGridColumn colRecordNr = new();
        colRecordNr.Title = LocalizationResourceManager.Instance["RecordNo"].ToString();
        colRecordNr.ValueBinding = new Binding("RecordNr");
        tableData.Columns.Add(colRecordNr);
        DataGridColumn colConIndex = new();
        colConIndex.Title = LocalizationResourceManager.Instance["ContainerIndex"].ToString();
        colConIndex.ValueBinding = new Binding("ContainerIndex");
        tableData.Columns.Add(colConIndex);
        DataGridColumn colSecretID = new();
        colSecretID.Title = LocalizationResourceManager.Instance["SecretID"].ToString();
        colSecretID.ValueBinding = new Binding("SecretID");
        tableData.Columns.Add(colSecretID);
        DataGridColumn colIsSecured = new();
        colIsSecured.Title = LocalizationResourceManager.Instance["isSecured"].ToString();
        colIsSecured.ValueBinding = new Binding("isSecured");
        tableData.Columns.Add(colIsSecured);
        DataGridColumn colIsDirectory = new();
        colIsDirectory.Title = LocalizationResourceManager.Instance["isDirectory"].ToString();
        colIsDirectory.ValueBinding = new Binding("isDirectory");
        tableData.Columns.Add(colIsDirectory);
        DataGridColumn colReadWrite = new();
        colReadWrite.Title = "";
        DataTemplate readWriteColumnTemplate = new DataTemplate(() =>
        {
            HorizontalStackLayout view = new HorizontalStackLayout()
            {
                Spacing = 6,
                VerticalOptions = LayoutOptions.Center,
                HorizontalOptions = LayoutOptions.Center,
            };
            Application.Current.Resources.TryGetValue("IconButton", out object style);
            Button viewButton = new()
            {
                Style = style as Style,
                VerticalOptions = LayoutOptions.Center,
                HorizontalOptions = LayoutOptions.Center,
                Text = ((char)0xF06E).ToString()
            };
            viewButton.Clicked += ShowFile_Clicked;
            // Directories cannot be opened as files, so the view button is off for them.
            viewButton.SetBinding(Button.IsEnabledProperty, new Binding(nameof(FileEntry.isDirectory), converter: new InvertedBoolConverter()));
            view.Add(viewButton);
            Button deleteButton = new()
            {
                Style = style as Style,
                VerticalOptions = LayoutOptions.Center,
                HorizontalOptions = LayoutOptions.Center,
                Text = ((char)0xF1F8).ToString()
            };
            deleteButton.Clicked += ButtonDeleteFile_Clicked;
            view.Add(deleteButton);
            return view;
        });
        colReadWrite.CellItemTemplate = readWriteColumnTemplate;
        tableData.Columns.Add(colReadWrite);
        this.ContentScrollView.Content = tableData;
    }
    /// <summary>
    /// A record number of 0 is taken as nothing readable, and the click does nothing. At most 10000
    /// values are shown as hex.
    /// </summary>
    private void ShowFile_Clicked(object sender, EventArgs e)
    {
        FileEntry file = (FileEntry)((Button)sender).BindingContext;
        string content = null;
        if (GlobalIni.MyCard == null)
            return;
        if (file.RecordNr == 0)
            return;
        content = HelperClass.HexValuesToHexString(tcosVFS.readFile(GlobalIni.MyCard, file),10000);
        TextPopup popup = new TextPopup(null, content);
        this.ShowPopup(popup);
    }
    /// <summary>
    /// Deletes without asking for confirmation, then redraws from the model.
    /// </summary>
    private void ButtonDeleteFile_Clicked(object? sender, EventArgs e)
    {
        FileEntry file = (FileEntry)((Button)sender).BindingContext;
        Model.FileSystem.Delete(file);
        ShowFileSystem();
    }

    /// <summary>
    /// True when the selected PIN is already logged in or has just been verified. A PIN that was
    /// never set is refused with a hint. A PIN that is not a global PIN needs its application
    /// selected before verification.
    /// </summary>
    private async Task<bool> PinEntered()
    {
        if (Model.PinID == GlobalIni.LoggedInPinID)
            return true;
        if (GlobalIni.MyCard.getPinStatus(Model.PinID).NullPin)
        {
            Notification noti = new(LocalizationResourceManager.Instance["InitUserPinFirst_Message"].ToString(), true, NotificationType.Warning);
            this.NotificationView.Show(noti);
            return false;
        }
        PinInfo? myInfo = GlobalIni.MyGlobals.getPinInfoByPinId(Model.PinID.ToString("00"));
        if (myInfo == null)
            return false;
        if (!myInfo.GlobalPin)
        {
            GlobalIni.MyCard.SelectApplicationbyAppID(myInfo.AID);
        }
        // A pin pad is used only when the version allows it and the card reader supports it. Its
        // blocking call runs on a worker thread, and the result is read on the UI thread.
        if (GlobalIni.MyVersion.UsePinPad && GlobalIni.MyCard.SupportsVerifyPinPad)
        {
            PinHandlingViewModel PinModel = new PinHandlingViewModel()
            {
                GlobalIni = GlobalIni,
                SelectedPin = myInfo
            };

            LoginPinPadPopup popup = new(PinModel);
            this.ShowPopup(popup);
            bool loginResponse = false;
            // The dispatched action is awaited, so loginResponse is set before it is returned.
            await Task.Run(async () =>
            {
                PinPopupReturn popupResponse = popup.LoginPinPad();
                await Application.Current.Dispatcher.DispatchAsync(() =>
                {
                    popup.Close();
                    loginResponse = CheckLoginResponse(popupResponse);
                });
            });
            return loginResponse;
        }
        else
        {
            // For this kind of PIN, typing on the keyboard is only allowed after the user accepts
            // the pin pad advice; cancelling counts as failure.
            if (myInfo.isSigG)
            {
                bool message = await DisplayAlert(myInfo.Name, LocalizationResourceManager.Instance["PinPadRecommended_Message"].ToString(), LocalizationResourceManager.Instance["OK"].ToString(), LocalizationResourceManager.Instance["Cancel"].ToString());
                if (!message)
                    return false;
            }

            LoginPopup popup = new(new PinHandlingViewModel()
            {
                GlobalIni = GlobalIni,
                SelectedPin = myInfo
            });
            PinPopupReturn popupResponse = (PinPopupReturn)await this.ShowPopupAsync(popup);
            return CheckLoginResponse(popupResponse);
        }
    }
    /// <summary>
    /// The notification type decides success: a null notification means failure and shows nothing,
    /// anything that is not Success means failure.
    /// </summary>
    private bool CheckLoginResponse(PinPopupReturn popupResponse)
    {
        Notification notification = Util.CheckLoginResponse(popupResponse);
        if (notification == null)
            return false;
        this.NotificationView.Show(notification);
        if (notification.Type == NotificationType.Success)
            return true;
        else
            return false;
    }

    protected override void OnAppearing()
    {
        base.OnAppearing();
        // Subscribing in OnAppearing and leaving in OnDisappearing keeps the handler from being
        // added twice when the page is shown again.
        this.SizeChanged += OnPageSizeChanged;
    }

    protected override void OnDisappearing()
    {
        base.OnDisappearing();
        this.SizeChanged -= OnPageSizeChanged;
    }

    private void OnPageSizeChanged(object sender, EventArgs e)
    {
        if (this.PageActivityIndicator != null)
            this.PageActivityIndicator.SetWidth(this.Width);
    }
}
