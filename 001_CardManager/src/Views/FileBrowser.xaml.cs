/*
 * Shows the directory tree of the card held in GlobalIni.MyCard as a panel of buttons and opens
 * file views in popups. Listing runs in FileBrowserViewModel on a background thread. UI changes
 * are sent back through the dispatcher, and UpdateItems then rebuilds the buttons from
 * Model.MyNodes. Each button's BindingContext holds its FileBrowserItem, which lets the click and
 * menu handlers tell which entry was chosen. The constructor must run InitializeComponent,
 * LoadBaseLayout, Init and Load in that order.
 */
using CardManager.Classes;
using CardManager.ViewModels;
using CardManager.Views.Popups;
using CommunityToolkit.Maui.Storage;
using CommunityToolkit.Maui.Views;
using libSmartCard;

namespace CardManager.Views;

public partial class FileBrowser : BasePage
{
    /// <summary>
    /// Injected once and handed to every FileViewPopup this page opens.
    /// </summary>
    private readonly IFileSaver FileSaver;

    public FileBrowserViewModel Model { get; set; }

    public FileBrowser(IFileSaver fileSaver)
    {
        try
        {
            FileSaver = fileSaver;

            // InitializeComponent must come first, because LoadBaseLayout wraps the XAML-built
            // Content, including Nodes, into row 2 of the base grid.
            this.InitializeComponent();
            LoadBaseLayout(this.Content);

            // Model must exist before Load reads it on a background thread.
            Init();

            this.BindingContext = this;

            Load();
        }
        catch
        {
            // A failure during construction sends the user back to the main page, but only once
            // the shell exists. Otherwise the exception is swallowed and the page stays partly
            // built.
            if (AppShell.Instance != null)
            {
                MauiProgram.ShellNavigationTo("MainPage");
            }
        }
    }

    protected void Init()
    {
        // Each page instance gets its own browserCache and starts at the node named MasterFile.
        this.Model = new FileBrowserViewModel()
        {
            GlobalIni = this.GlobalIni,
            MFNodeName = "MasterFile",
            MyCache = new browserCache()
        };
    }

    protected void Load()
    {
        this.PageActivityIndicator.On();

        // Listing the card runs off the UI thread. NotificationView and Nodes are UI elements, so
        // every touch of them goes through the dispatcher.
        Task.Run(() =>
        {
            try
            {
                Model.ListMF();
            }
            catch (Exception exc)
            {
                Application.Current.Dispatcher.Dispatch(() => NotificationView.Show(new Notification(exc.Message, true, NotificationType.Fail)));
            }
            finally
            {
                // Running in finally, the buttons are rebuilt and the indicator is turned off even
                // when the listing threw.
                Application.Current.Dispatcher.Dispatch(() =>
                {
                    this.AfterLoad();
                    this.PageActivityIndicator.Off();
                });
            }
        });
    }

    protected void AfterLoad()
    {
        UpdateItems();
    }

    private void NewFolder_Clicked(object sender, System.EventArgs e)
    {
    }

    private void NewFile_Clicked(object sender, System.EventArgs e)
    {
    }

    /// <summary>
    /// Navigation runs in the background, then rebuilds the buttons on the UI thread, also when a
    /// listing throws; its error is shown.
    /// </summary>
    private void Folder_Clicked(object sender, System.EventArgs e)
    {
        this.PageActivityIndicator.On();

        Task.Run(() =>
        {
            try
            {
                // The cast sits inside the try, so a sender without a FileBrowserItem context is
                // reported as a notification and does not crash.
                FileBrowserItem btn = (FileBrowserItem)((Microsoft.Maui.Controls.Button)sender).BindingContext;

                // UpFolder always returns to the master-file listing, and Folder lists the
                // subdirectory named by the item. Any other tag changes nothing, but the buttons
                // are still rebuilt.
                switch (btn.Tag)
                {
                    case "UpFolder":
                        Model.ListMF();
                        break;

                    case "Folder":
                        Model.ListSubDir(btn.Name);
                        break;
                }
            }
            catch (Exception exc)
            {
                Application.Current.Dispatcher.Dispatch(() => NotificationView.Show(new Notification(exc.Message, true, NotificationType.Fail)));
            }
            finally
            {
                Application.Current.Dispatcher.Dispatch(() =>
                {
                    this.UpdateItems();
                    this.PageActivityIndicator.Off();
                });
            }
        });
    }

    private void File_Clicked(object sender, System.EventArgs e)
    {
        FileBrowserItem btn = (FileBrowserItem)((Microsoft.Maui.Controls.Button)sender).BindingContext;

        // The item's Tooltip, not its Text, names the file, and it is looked up within
        // Model.CurrentDir.
        FileViewPopup popup = new FileViewPopup(FileSaver, GlobalIni.MyCard, Model.CurrentDir, btn.Tooltip);
        this.ShowPopup(popup);
    }

    private void Details_Clicked(object sender, System.EventArgs e)
    {
        FileBrowserItem fb = (FileBrowserItem)((MenuFlyoutItem)sender).BindingContext;

        switch (fb.Tag)
        {
            case "Folder":
                {
                    // For a folder, the folder's own Name serves as the directory and the file
                    // argument is empty.
                    FileViewPopup popup = new FileViewPopup(FileSaver, GlobalIni.MyCard, fb.Name, "");
                    this.ShowPopup(popup);
                }
                break;

            case "File":
                {
                    FileViewPopup popup = new FileViewPopup(FileSaver, GlobalIni.MyCard, Model.CurrentDir, fb.Tooltip);
                    this.ShowPopup(popup);
                }
                break;
        }
    }

    private void Delete_Clicked(object sender, System.EventArgs e)
    {
        FileBrowserItem fb = (FileBrowserItem)((MenuFlyoutItem)sender).BindingContext;
    }

    private void UpdateItems()
    {
        // Buttons are rebuilt from scratch each time, so the old buttons and their handlers are
        // dropped.
        Nodes.Children.Clear();

        if (Model.MyNodes != null)
        {
            foreach (FileBrowserItem item in Model.MyNodes)
            {
                Button btn = new Button();

                object obj;

                // If the FileButton resource is missing, obj is null and the button keeps its
                // default style.
                Microsoft.Maui.Controls.Application.Current.Resources.TryGetValue("FileButton", out obj);

                btn.Style = obj as Style;

                // Icon only picks the text prefix, and Tag below picks the behaviour. For example,
                // Icon "File_Record" with Tag "File" gets the record prefix and the file handlers.
                // UpFolder and unknown icons show plain text.
                switch (item.Icon)
                {
                    case "UpFolder":
                        btn.Text = item.Text;
                        break;

                    case "Folder":
                        btn.Text = "\uF07B " + item.Text;
                        break;

                    case "File_System":
                        btn.Text = "\uF1C6 " + item.Text;
                        break;

                    case "File_Record":
                        btn.Text = "\uF15C " + item.Text;
                        break;

                    case "File":
                        btn.Text = "\uF15B " + item.Text;
                        break;

                    default:
                        btn.Text = item.Text;
                        break;
                }

                // File buttons open on click and have Details and Delete in their context menu.
                // Folder buttons get Details only, UpFolder gets just the click, and any other tag
                // gets no handler.
                switch (item.Tag)
                {
                    case "File":
                        {
                            btn.Clicked += File_Clicked;

                            MenuFlyout flyout = new MenuFlyout();

                            MenuFlyoutItem details = new MenuFlyoutItem();
                            details.Text = LocalizationResourceManager.Instance["Details"].ToString();
                            details.BindingContext = item;
                            details.Clicked += Details_Clicked;
                            flyout.Add(details);

                            MenuFlyoutItem delete = new MenuFlyoutItem();
                            delete.Text = LocalizationResourceManager.Instance["Delete"].ToString();
                            delete.BindingContext = item;
                            delete.Clicked += Delete_Clicked;
                            flyout.Add(delete);

                            Microsoft.Maui.Controls.FlyoutBase.SetContextFlyout(btn, flyout);
                        }
                        break;

                    case "Folder":
                        {
                            btn.Clicked += Folder_Clicked;

                            MenuFlyout flyout = new MenuFlyout();

                            MenuFlyoutItem details = new MenuFlyoutItem();
                            details.Text = LocalizationResourceManager.Instance["Details"].ToString();
                            details.BindingContext = item;
                            details.Clicked += Details_Clicked;
                            flyout.Add(details);

                            Microsoft.Maui.Controls.FlyoutBase.SetContextFlyout(btn, flyout);
                        }
                        break;

                    case "UpFolder":
                        {
                            btn.Clicked += Folder_Clicked;
                        }
                        break;
                }

                btn.SetValue(ToolTipProperties.TextProperty, item.Tooltip);
                // The handlers recover the item from the sender through this BindingContext.
                btn.BindingContext = item;

                Nodes.Add(btn);
            }
        }
    }

    protected override void OnAppearing()
    {
        base.OnAppearing();
        // The handler is added on appearing and removed on disappearing, so repeated navigation
        // does not stack duplicate handlers.
        this.SizeChanged += this.OnPageSizeChanged;
    }

    protected override void OnDisappearing()
    {
        base.OnDisappearing();
        this.SizeChanged -= this.OnPageSizeChanged;
    }

    private void OnPageSizeChanged(object? sender, EventArgs e)
    {
        if (this.PageActivityIndicator != null)
        {
            // Keeps the indicator as wide as the page after each resize.
            this.PageActivityIndicator.SetWidth(this.Width);
        }
    }
}
