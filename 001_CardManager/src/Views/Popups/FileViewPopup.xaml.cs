/*
 * Shows one smart card file or directory in a popup. The constructor selects the item on the card
 * and parses its FCP, then builds tabs for properties, control parameters, access rights and, for
 * files only, the content. A non-empty FID gives a file view, reached through the MF and, when
 * AFID is set, through that application. An empty FID gives a directory view of AFID. Each hex tab
 * gets a Save button whose BindingContext is its HexView, so the one shared handler knows which
 * bytes to write through IFileSaver and reports the outcome as a notification on the view model.
 */
using CommunityToolkit.Maui.Storage;
using libPCSC;
using libSmartCard;
using libSmartCard.Types;
using System;
using System.Collections.Generic;
using System.Threading;
using CardManager.Classes;
using CardManager.ViewModels;
using Microsoft.Maui.Graphics;
using System.Numerics;
using System.Security.Cryptography;
using System.Xml.Serialization;
using System.IO;
using UraniumUI.Material.Controls;
using System.Reflection;
using Microsoft.Maui.Controls.Xaml;

namespace CardManager.Views.Popups;

[XamlCompilation(XamlCompilationOptions.Compile)]
public partial class FileViewPopup : BasePopup
{
    /// <summary>
    /// Injected saver used only by ButtonSave_Clicked to write a HexView's bytes to a location the
    /// user chooses.
    /// </summary>
    private readonly IFileSaver FileSaver;
    /// <summary>
    /// Used here only for its Notification, which is set by save results and cleared by the dismiss
    /// handler.
    /// </summary>
    public FileViewPopupViewModel Model { get; set; }
    public string Title { get; set; }
    public SmartCard MyCard { get; set; }
    public string AFID { get; set; }
    public string FID { get; set; }
    /// <summary>
    /// True for a file view (FID given), false for a directory view; it chooses which property rows
    /// are listed.
    /// </summary>
    public bool FileView { get; set; }
    /// <summary>
    /// Parsed FCP of the selected file or application; when it is null every Init method returns
    /// without building its tab.
    /// </summary>
    public FCP FileFCP { get; set; }
    public HexView ControlParameterHexView { get; set; }
    public HexView AccessRightsHexView { get; set; }
    /// <summary>
    /// Filled only by InitContentTab: one HexView per record, or a single one for a binary file;
    /// left empty when the probe read fails and unset in a directory view.
    /// </summary>
    public List<HexView> ContentHexViewList { get; set; }

    public FileViewPopup(IFileSaver fileSaver, SmartCard myCard, string aFID, string fID)
    {
        InitializeComponent();
        // Both tab views share one header template built in code by TabButtonTemplate rather than
        // declared in XAML.
        FileTabView.TabHeaderItemTemplate = ContentTabView.TabHeaderItemTemplate = new DataTemplate(() => new TabButtonTemplate().LoadDataTemplate());

        this.FileSaver = fileSaver;

        // MODEL
        Model = new FileViewPopupViewModel();
        MyCard = myCard;
        AFID = aFID;
        FID = fID;

        // Only the empty string selects the directory view; a null FID also takes this file
        // branch.
        if (FID != "")
        {
            FileView = true;
            Title = LocalizationResourceManager.Instance["FileDetails"].ToString() + " " + FID;

            // An empty AFID means the file is looked up directly under the MF.
            if (AFID == "")
                MyCard.SelectMF();
            else
            {
                // The application's file ID is resolved from the MF, whatever was selected before.
                MyCard.SelectMF();
                MyCard.SelectApplicationbyFileID(AFID, eFileInfo.FCI);
            }

            // Selecting with AllInfos returns the FCP bytes that getFCPFromData parses.
            // InitContentTab's reads take no file ID, so they rely on this selection still being
            // current when they run next.
            FileFCP = MyCard.getFCPFromData(MyCard.SelectFilebyID(FID, eFileInfo.AllInfos).Response);

            // Content is read right after the selection, before any other card command is sent.
            InitContentTab();
        }
        else
        {
            FileView = false;
            Title = LocalizationResourceManager.Instance["DirectoryDetails"].ToString() + " " + AFID;

            MyCard.SelectMF();
            FileFCP = MyCard.getFCPFromData(MyCard.SelectApplicationbyFileID(AFID, eFileInfo.AllInfos).Response);

            // A directory has no content to read, so the tab declared in XAML is removed from the
            // tab view.
            FileTabView.Items.Remove(ContentTabItem);

        }

        InitPropertiesTab();
        InitControlParameterTab();
        InitAccessRightsTab();

        // XAML bindings resolve against the popup's own properties, such as Title and Model.
        BindingContext = this;
    }
    /// <summary>
    /// Builds label/value pairs from the FCP and appends them to the Grid inside the properties
    /// tab's Border: key in column 0, value in column 1, one new star-height row per pair.
    /// </summary>
    private void InitPropertiesTab()
    {
        if (FileFCP == null)
            return;

        // Add throws on a duplicate key, so every label in one branch must differ.
        Dictionary<string, string> properties = new Dictionary<string, string>();
        if (FileView)
        {
            properties.Add("FileID:", FileFCP.FileIDAsString);
            properties.Add("Type:", FileFCP.FileTypeAsString);
            properties.Add("Size:", FileFCP.FileSize.ToString());
            properties.Add("Binary:", FileFCP.isBinaryFile.ToString());
            properties.Add("Record:", FileFCP.isRecord.ToString());
            // Record size and maximum record count are only listed for record files, so those rows
            // exist only then.
            if (FileFCP.isRecord)
            {
                properties.Add("Record size:", FileFCP.RecordSize.ToString());
                properties.Add("Records max.:", FileFCP.RecordCount.ToString());
            }
            properties.Add("KeyFile:", FileFCP.isKeyFile.ToString());
            properties.Add("PasswordFile:", FileFCP.isPasswordFile.ToString());
            properties.Add("LifeCycleStatus:", FileFCP.LifeCycleAsString);
            properties.Add("Short EF:", FileFCP.ShortEFAsString);
            properties.Add("FileType:", FileFCP.TypeAsString);
        }
        else
        {
            properties.Add("AID:", FileFCP.AIDAsString);
            properties.Add("FileID:", FileFCP.FileIDAsString);
            properties.Add("Type:", FileFCP.FileTypeAsString);
            properties.Add("LifeCycleStatus:", FileFCP.LifeCycleAsString);
        }

        // Counter is the grid row of the current pair; a non-record file yields 10 pairs in rows
        // 0–9, and a record file yields 12 in rows 0–11.
        int counter = 0;
        foreach (var item in properties)
        {
            Label keyLabel = new Label { Text = item.Key };
            keyLabel.SetValue(Grid.RowProperty, counter);
            keyLabel.SetValue(Grid.ColumnProperty, 0);

            Label valueLabel = new Label { Text = item.Value };
            valueLabel.SetValue(Grid.RowProperty, counter);
            valueLabel.SetValue(Grid.ColumnProperty, 1);

            // The grid is taken from the XAML tree on each pass; each pass adds one row before
            // placing its two labels.
            Grid g_binary = (Grid)((Border)PropertiesTabItem.Content).Content;
            g_binary.AddRowDefinition(new RowDefinition { Height = new GridLength(1, GridUnitType.Star) });
            g_binary.Add(keyLabel);
            g_binary.Add(valueLabel);

            counter++;
        }
    }
    /// <summary>
    /// Shows the raw FCP bytes (FileFCP.DATA) as a hex table under a Save button, replacing
    /// whatever the tab's Border held.
    /// </summary>
    private void InitControlParameterTab()
    {
        if (FileFCP == null)
            return;

        ControlParameterHexView = new HexView(LocalizationResourceManager.Instance["ControlParameter"].ToString(), FileFCP.DATA);

        Border border = (Border)ControlParameterTabItem.Content;

        VerticalStackLayout stackLayout = new VerticalStackLayout() { Spacing = 3 };

        Grid grid = new Grid();
        grid.AddRowDefinition(new RowDefinition() { Height = new GridLength(1, GridUnitType.Star) });
        grid.AddColumnDefinition(new ColumnDefinition() { Width = new GridLength(1, GridUnitType.Star) });

        Button button = new Button();
        button.Text = LocalizationResourceManager.Instance["Save"].ToString();
        button.SetValue(Grid.RowProperty, 0);
        button.SetValue(Grid.ColumnProperty, 0);
        // The handler reads the HexView from the button's BindingContext, so this assignment
        // decides which bytes get saved.
        button.BindingContext = ControlParameterHexView;
        button.Clicked += ButtonSave_Clicked;

        grid.Add(button);
        stackLayout.Add(grid);

        DataGrid dataGrid = CreateHexViewDataGrid(ControlParameterHexView);
        stackLayout.Add(dataGrid);

        border.Content = stackLayout;
    }
    
    /// <summary>
    /// Same layout as the control parameter tab, built from the FCP's access rules; when
    /// AccessRules is null the HexView is given null data.
    /// </summary>
    private void InitAccessRightsTab()
    {
        if (FileFCP == null)
            return;

        byte[]? data = null;
        if (FileFCP.AccessRules != null)
            data = FileFCP.AccessRules!.DATA;
        AccessRightsHexView = new HexView(LocalizationResourceManager.Instance["AccessRights"].ToString(), data);

        Border border = (Border)AccessRightsTabItem.Content;

        VerticalStackLayout stackLayout = new VerticalStackLayout() { Spacing = 3 };

        Grid grid = new Grid();
        grid.AddRowDefinition(new RowDefinition() { Height = new GridLength(1, GridUnitType.Star) });
        grid.AddColumnDefinition(new ColumnDefinition() { Width = new GridLength(1, GridUnitType.Star) });

        Button button = new Button();
        button.Text = LocalizationResourceManager.Instance["Save"].ToString();
        button.SetValue(Grid.RowProperty, 0);
        button.SetValue(Grid.ColumnProperty, 0);
        button.BindingContext = AccessRightsHexView;
        button.Clicked += ButtonSave_Clicked;

        grid.Add(button);
        stackLayout.Add(grid);

        DataGrid dataGrid = CreateHexViewDataGrid(AccessRightsHexView);
        stackLayout.Add(dataGrid);

        border.Content = stackLayout;
    }

    /// <summary>
    /// Reads the selected file's content and places hex tables in the content tab; on a failed
    /// probe read the tab shows a message instead.
    /// </summary>
    private void InitContentTab()
    {
        if (FileFCP == null)
            return;

        ContentHexViewList = new List<HexView>();

        Border border = (Border)ContentTabItem.Content;
        byte[]? data = null;

        // Record files are probed by reading record 1; only if that succeeds are all records read.
        if (FileFCP.isRecord)
        {
            var response = MyCard.readRecord(1);
            if (response.Success)
            {
                // For record files the Border's XAML content is expected to be a TabView, and one
                // inner tab is added per record.
                TabView tabView = (TabView)border.Content;

                // Records are numbered from 1 to RecordCount inclusive; with RecordCount 3,
                // records 1, 2 and 3 are read, so record 1 is read twice counting the probe. Each
                // Response is used as returned.
                for (int i = 1; i <= FileFCP.RecordCount; i++)
                {
                    data = MyCard.readRecord(i).Response;

                    HexView hexView = new HexView(LocalizationResourceManager.Instance["Content"].ToString() + " Record " + i.ToString(), data);
                    ContentHexViewList.Add(hexView);

                    VerticalStackLayout stackLayout_record = new VerticalStackLayout() { Spacing = 3 };

                    Grid grid = new Grid();
                    grid.AddRowDefinition(new RowDefinition() { Height = new GridLength(1, GridUnitType.Star) });
                    grid.AddColumnDefinition(new ColumnDefinition() { Width = new GridLength(1, GridUnitType.Star) });
                    grid.Margin = new Thickness(0, 9, 0, 0);

                    Button button = new Button();
                    button.Text = LocalizationResourceManager.Instance["Save"].ToString();
                    button.SetValue(Grid.RowProperty, 0);
                    button.SetValue(Grid.ColumnProperty, 0);
                    button.BindingContext = hexView;
                    button.Clicked += ButtonSave_Clicked;

                    grid.Add(button);
                    stackLayout_record.Add(grid);

                    DataGrid dataGrid = CreateHexViewDataGrid(hexView);

                    stackLayout_record.Add(dataGrid);

                    // Each record gets its own tab titled "Record i", holding its Save button and
                    // hex table.
                    tabView.Items.Add(new TabItem { Title = "Record " + i.ToString(), Content = stackLayout_record });
                }

                return;
            }
            else
            {
                // A failed probe replaces the content tab's layout with a message.
                border.Content = new Label { Text = LocalizationResourceManager.Instance["ReadFileFailCardStatus_Message"].ToString() };
                return;
            }
        }
        else
        {
            // A first call with argument 1 serves as the check; only on success is the content
            // read through the parameterless overload.
            var response = MyCard.readBinaryFile(1);
            if (response.Success)
            {
                data = MyCard.readBinaryFile().Response;

                HexView hexView = new HexView(LocalizationResourceManager.Instance["Content"].ToString(), data);
                ContentHexViewList.Add(hexView);

                VerticalStackLayout stackLayout_binary = new VerticalStackLayout() { Spacing = 3 };

                Grid grid = new Grid();
                grid.AddRowDefinition(new RowDefinition() { Height = new GridLength(1, GridUnitType.Star) });
                grid.AddColumnDefinition(new ColumnDefinition() { Width = new GridLength(1, GridUnitType.Star) });
                grid.Margin = new Thickness(0, 9, 0, 0);

                Button button = new Button();
                button.Text = LocalizationResourceManager.Instance["Save"].ToString();
                button.SetValue(Grid.RowProperty, 0);
                button.SetValue(Grid.ColumnProperty, 0);
                button.BindingContext = hexView;
                button.Clicked += ButtonSave_Clicked;

                grid.Add(button);
                stackLayout_binary.Add(grid);

                DataGrid dataGrid = CreateHexViewDataGrid(hexView);

                stackLayout_binary.Add(dataGrid);

                // Unlike records, binary content replaces the Border's content directly, without a
                // nested tab view.
                border.Content = stackLayout_binary;

                return;
            }
            else
            {
                border.Content = new Label { Text = LocalizationResourceManager.Instance["ReadFileFailCardStatus_Message"].ToString() };
                return;
            }
        }
    }
    
    /// <summary>
    /// Builds a grid bound to hexView.Rows with an Address column, sixteen byte columns titled 0–F
    /// bound to C0..CF, and a Dump column.
    /// </summary>
    private DataGrid CreateHexViewDataGrid(HexView hexView)
    {
        Style? style;
        // The style is looked up under the "DataGrid" key; if it is missing, ds is null, the cast
        // gives null, and default styling applies.
        Application.Current!.Resources.TryGetValue("DataGrid", out var ds);
        style = ds as Style;

        DataGrid dataGrid = new DataGrid() { Style = style };
        dataGrid.ItemsSource = hexView.Rows;

        DataGridColumn column_address          = new DataGridColumn { Title = "Address", ValueBinding = new Binding("Address") };
        DataGridColumn column_0                = new DataGridColumn { Title = "0",       ValueBinding = new Binding("C0") };
        DataGridColumn column_1                = new DataGridColumn { Title = "1",       ValueBinding = new Binding("C1") };
        DataGridColumn column_2                = new DataGridColumn { Title = "2",       ValueBinding = new Binding("C2") };
        DataGridColumn column_3                = new DataGridColumn { Title = "3",       ValueBinding = new Binding("C3") };
        DataGridColumn column_4                = new DataGridColumn { Title = "4",       ValueBinding = new Binding("C4") };
        DataGridColumn column_5                = new DataGridColumn { Title = "5",       ValueBinding = new Binding("C5") };
        DataGridColumn column_6                = new DataGridColumn { Title = "6",       ValueBinding = new Binding("C6") };
        DataGridColumn column_7                = new DataGridColumn { Title = "7",       ValueBinding = new Binding("C7") };
        DataGridColumn column_8                = new DataGridColumn { Title = "8",       ValueBinding = new Binding("C8") };
        DataGridColumn column_9                = new DataGridColumn { Title = "9",       ValueBinding = new Binding("C9") };
        DataGridColumn column_A                = new DataGridColumn { Title = "A",       ValueBinding = new Binding("CA") };
        DataGridColumn column_B                = new DataGridColumn { Title = "B",       ValueBinding = new Binding("CB") };
        DataGridColumn column_C                = new DataGridColumn { Title = "C",       ValueBinding = new Binding("CC") };
        DataGridColumn column_D                = new DataGridColumn { Title = "D",       ValueBinding = new Binding("CD") };
        DataGridColumn column_E                = new DataGridColumn { Title = "E",       ValueBinding = new Binding("CE") };
        DataGridColumn column_F                = new DataGridColumn { Title = "F",       ValueBinding = new Binding("CF") };
        DataGridColumn column_Dump             = new DataGridColumn { Title = "Dump",    ValueBinding = new Binding("Dump") };

        // The order of these Add calls is the left-to-right order of the displayed columns.
        dataGrid.Columns.Add(column_address);
        dataGrid.Columns.Add(column_0);
        dataGrid.Columns.Add(column_1);
        dataGrid.Columns.Add(column_2);
        dataGrid.Columns.Add(column_3);
        dataGrid.Columns.Add(column_4);
        dataGrid.Columns.Add(column_5);
        dataGrid.Columns.Add(column_6);
        dataGrid.Columns.Add(column_7);
        dataGrid.Columns.Add(column_8);
        dataGrid.Columns.Add(column_9);
        dataGrid.Columns.Add(column_A);
        dataGrid.Columns.Add(column_B);
        dataGrid.Columns.Add(column_C);
        dataGrid.Columns.Add(column_D);
        dataGrid.Columns.Add(column_E);
        dataGrid.Columns.Add(column_F);
        dataGrid.Columns.Add(column_Dump);

        return dataGrid;
    }
    private void DismissNotification_Clicked(object sender, EventArgs e)
    {
        // Clearing the notification is how a shown notification is dismissed.
        Model.Notification = null;
    }
    /// <summary>
    /// Saves the bytes of the HexView bound to the clicked button, proposing hexView.Name plus
    /// ".dat" as the file name.
    /// </summary>
    private async void ButtonSave_Clicked(object sender, EventArgs e)
    {
        HexView hexView = (HexView)((Button)sender).BindingContext;

        // This token source is not cancelled anywhere here, so the save lasts until the saver
        // returns.
        var cancellationTokenSource = new CancellationTokenSource();
        // The stream wraps the HexView's bytes and is disposed when the method ends, after the
        // await has completed.
        using var stream = new MemoryStream(hexView.MyData);

        var fileSaverResult = await FileSaver.SaveAsync($"{hexView.Name}.dat", stream, cancellationTokenSource.Token);
        if (fileSaverResult.IsSuccessful)
        {
            Notification notification = new Notification(string.Format(LocalizationResourceManager.Instance["SaveFileSuccess_Message"].ToString(), fileSaverResult.FilePath), true, NotificationType.Success, null);
            Model.Notification = notification;
            return;
        }
        else
        {
            // On failure the exception's message is formatted into the localized text and shown as
            // a Fail notification.
            Notification notification = new Notification(string.Format(LocalizationResourceManager.Instance["SaveFileFail_Message"].ToString(), fileSaverResult.Exception.Message), true, NotificationType.Fail, null);
            Model.Notification = notification;
        }
    }
    private void ButtonOk_Clicked(object sender, EventArgs e)
    {
        // Closing the popup is the only action of the OK button.
        Close();
    }

    sealed partial class TabButtonTemplate
    {
        /// <summary>
        /// Creates a tab header button bound to the tab item's Title, Command and IsSelected. Two
        /// DataTriggers switch its background between the selected and unselected colours, each
        /// resolved separately for the light and dark themes.
        /// </summary>
        internal object LoadDataTemplate()
        {
            var button = new Button();
            button.SetBinding(Button.TextProperty, "Title");
            button.SetBinding(Button.CommandProperty, "Command");
            button.CornerRadius = 0;

            var selectedTrigger = new DataTrigger(typeof(Button))
            {
                Binding = new Binding("IsSelected"),
                Value = "True"
            };
            selectedTrigger.Setters.Add(CreateThemeSetter(VisualElement.BackgroundColorProperty, "TabViewButtonSelectedBackgroundColor", "TabViewButtonSelectedBackgroundColor_dark"));
            // Text colour is the same in both states; "Black" and "White" here are resource keys
            // looked up in the application resources.
            selectedTrigger.Setters.Add(CreateThemeSetter(Button.TextColorProperty, "Black", "White"));
            button.Triggers.Add(selectedTrigger);

            var unselectedTrigger = new DataTrigger(typeof(Button))
            {
                Binding = new Binding("IsSelected"),
                Value = "False"
            };
            unselectedTrigger.Setters.Add(CreateThemeSetter(VisualElement.BackgroundColorProperty, "TabViewButtonBackgroundColor", "TabViewButtonBackgroundColor_dark"));
            unselectedTrigger.Setters.Add(CreateThemeSetter(Button.TextColorProperty, "Black", "White"));
            button.Triggers.Add(unselectedTrigger);

            return button;
        }

        /// <summary>
        /// Builds a Setter whose value follows the app theme. It fills an AppThemeBindingExtension
        /// with the two resources and asks it for a binding against a minimal service provider that
        /// points at the Setter's Value property.
        /// </summary>
        static Setter CreateThemeSetter(BindableProperty property, string lightKey, string darkKey)
        {
            var setter = new Setter { Property = property };
            var themeBinding = new AppThemeBindingExtension
            {
                Light = FindResource(lightKey),
                Dark = FindResource(darkKey)
            };
            setter.Value = ((IMarkupExtension<BindingBase>)themeBinding).ProvideValue(new SetterValueTarget(setter));
            return setter;
        }

        /// <summary>
        /// Returns null when there is no current application or the key is missing, leaving that
        /// theme's value null.
        /// </summary>
        static object FindResource(string key)
        {
            if (Application.Current != null && Application.Current.Resources.TryGetValue(key, out var value))
                return value;
            return null;
        }

        /// <summary>
        /// Minimal service provider that answers only IProvideValueTarget, with itself. It reports
        /// the Setter as the target object and the PropertyInfo of Setter.Value as the target
        /// property; any other service request returns null.
        /// </summary>
        sealed class SetterValueTarget : IServiceProvider, IProvideValueTarget
        {
            public SetterValueTarget(Setter setter)
            {
                TargetObject = setter;
            }

            public object TargetObject { get; }

            public object TargetProperty => typeof(Setter).GetRuntimeProperty(nameof(Setter.Value));

            public object GetService(Type serviceType)
            {
                return serviceType == typeof(IProvideValueTarget) ? this : null;
            }
        }
    }
}
