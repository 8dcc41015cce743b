/*
 * Lets the user edit a card script in the Script tab, run it against GlobalIni.MyCard through
 * SmartAPDU, and watch timestamped results in the Output tab. Scripts come from a bundled scripts
 * folder listed in a picker, or from any file chosen with the file picker. Script or output text
 * can be saved through the injected IFileSaver. Both pickers act as action menus: each handler
 * reads the chosen index, resets the picker to its placeholder at index 0, then acts on the saved
 * index. Init must run after InitializeComponent, because it fills pickers that the markup
 * creates.
 */
using CardManager.ViewModels;
using CommunityToolkit.Maui.Storage;
using libSmartCard.Utility;
using System.Collections.Generic;
using System.Text;
using UraniumUI.Material.Controls;
using CardManager.Classes;
using System;
using System.Threading;
using System.IO;
using System.Linq;

namespace CardManager.Views;

public partial class SmartApdu : BasePage
{
    readonly IFileSaver FileSaver;

    /// <summary>
    /// Snapshot of the output text taken by ChangeReadonlyForOutput; OutputEditor_TextChanged puts
    /// the editor back to this value.
    /// </summary>
    string CurrentOutput;

    public ViewModels.SmartApduViewModel Model { get; set; }

    public SmartApdu(IFileSaver fileSaver)
    {
        try
        {
            // Assigned before anything that can throw, so the field is set even if setup fails.
            FileSaver = fileSaver;
            InitializeComponent();

            // Runs after InitializeComponent so that Content and the named controls already exist.
            LoadBaseLayout(Content);
            Init();
            BindingContext = this;
        }
        catch
        {
            // Any setup failure sends the user back to MainPage, for example Directory.GetFiles
            // throwing because the scripts folder is missing. This only happens when the shell
            // exists.
            if (AppShell.Instance != null) MauiProgram.ShellNavigationTo("MainPage");
        }
    }
    protected void Init()
    {
        // init save picker
        {
            // Order matters: index 0 is the placeholder, and PickerSave_Changed treats 1 as Script
            // and 2 as Output.
            List<string> list = new List<string>()
            {
                LocalizationResourceManager.Instance["Save"].ToString(),
                LocalizationResourceManager.Instance["Script"].ToString(),
                LocalizationResourceManager.Instance["Output"].ToString(),
            };
            SavePicker.ItemsSource = list;
            SavePicker.SelectedIndex = 0;
        }
        string scriptbasePath = null;
        // init load script picker
        {
            // GetFullPath resolves the combined path to an absolute path, so the picker's file
            // names can later be joined back onto it.
            scriptbasePath = System.IO.Path.GetFullPath(System.IO.Path.Combine(System.Reflection.Assembly.GetExecutingAssembly().Location, Util.GetResourcesPath() + "/scripts"));
            string[] files = System.IO.Directory.GetFiles(scriptbasePath);
            for (int i = 0; i < files.Length; i++)
            {
                // Keeps only bare file names for display. PickerLoadScript_Changed rejoins them
                // with ScriptsPath.
                files[i] = System.IO.Path.GetFileName(files[i]);
            }

            var result = files.ToList();
            result.Sort();
            // The placeholder is inserted after sorting so it stays at index 0, and a real script
            // is always at an index of 1 or more.
            result.Insert(0, LocalizationResourceManager.Instance["LoadScript"].ToString());
            LoadScriptPicker.ItemsSource = result;
            LoadScriptPicker.SelectedIndex = 0;
        }
        // Only ScriptsPath is stored here. The page, not this model, becomes the BindingContext.
        Model = new SmartApduViewModel() { ScriptsPath = scriptbasePath };
    }

    #region Tabs
    /// <summary>
    /// Sets the output editor's read-only flag. The revert handler is subscribed when the flag is
    /// false and removed when it is true. In both cases the current text is saved as the snapshot.
    /// </summary>
    void ChangeReadonlyForOutput(bool isReadOnly)
    {
        if (OutputTabItem.Content is Editor editor)
        {
            editor.IsReadOnly = isReadOnly;
            if (isReadOnly)
            {
                editor.TextChanged -= OutputEditor_TextChanged;
            }
            else
            {
                editor.TextChanged += OutputEditor_TextChanged;
            }
            CurrentOutput = editor.Text;
        }
    }
    private void OutputEditor_TextChanged(object sender, TextChangedEventArgs e)
    {
        Editor editor = (Editor)sender;
        string oldText = e.OldTextValue;
        string newText = e.NewTextValue;
        if (oldText == newText)
        {
            return;
        }

        if (newText == CurrentOutput)
        {
            return;
        }

        editor.Text = CurrentOutput;
    }
    #endregion

    #region Smart Apdu
    private void ButtonSend_Clicked(object sender, EventArgs e)
    {
        if (ScriptTabItem.Content is not Editor editor) return;
        string script = editor.Text;
        if (script == null) return;

        // The Output tab is shown before the run starts, so output appears as it is produced.
        SmartApduTabView.SelectedTab = OutputTabItem;

        // "\r\n" is listed first so a Windows line break counts as one break, not two.
        // StringSplitOptions.None keeps blank lines, so line positions in the script are
        // preserved.
        SmartAPDU smartAPDU = new SmartAPDU(script.Split(new[] { "\r\n", "\n", "\r" }, StringSplitOptions.None), GlobalIni.MyCard);
        // A new SmartAPDU is created on each click, and its handler is attached before
        // SendCommands so every message it raises is caught.
        smartAPDU.OutputAdd += SmartAPDU_OutputAdd;
        smartAPDU.SendCommands();
    }

    private void SmartAPDU_OutputAdd(object sender, SmartAPDUEventArgs e)
    {
        if (OutputTabItem.Content is not Editor editor) return;
        string oldText = editor.Text;
        string time = "\n";
        if (e.Message.Length > 0)
            time = DateTime.Now.ToString("HH.mm.ss.fff  ") + e.Message + "\n";
        editor.UpdateText(oldText + time);

        switch (e.OutputType)
        {
            case OutputType.Result:
            case OutputType.Request:
            case OutputType.Warning:
            case OutputType.Error:
                break;

            // clear current screen
            case OutputType.NewScreenClear:
                // The new screen keeps only this event's message.
                editor.UpdateText(e.Message.Length > 0 ? time : "");
                break;
        }
    }

    private void ButtonClearOutput_Clicked(object sender, EventArgs e)
    {
        if (OutputTabItem.Content is not Editor editor) return;
        // CurrentOutput is not touched here.
        editor.Text = "";
    }

    private async void ButtonOpenScript_Clicked(object sender, EventArgs e)
    {
        // Only WinUI and MacCatalyst get a filter. Mac Catalyst takes the extension without its
        // dot.
        var fileTypes = new FilePickerFileType(
            new Dictionary<DevicePlatform, IEnumerable<string>>
            {
                { DevicePlatform.WinUI, new[] { ".tcos" } },
        { DevicePlatform.MacCatalyst, new[] { "tcos" } },
            });

        var options = new PickOptions
        {
            PickerTitle = LocalizationResourceManager.Instance["SelectScriptFile"].ToString(),
            FileTypes = fileTypes,
        };

        FileResult result;
        result = await FilePicker.Default.PickAsync(options);
        // A cancelled pick returns null, so nothing changes.
        if (result == null || result.FullPath == null) return;
        string path = result.FullPath;

        // read file
        string data;
        try
        {
            data = System.IO.File.ReadAllText(path);
        }
        catch (Exception ex)
        {
            // Show Notification
            Notification notification = new Notification(string.Format(LocalizationResourceManager.Instance["ReadFileError_Message"].ToString(), ex.Message), dismissable: true, NotificationType.Fail);
            // On a read failure the script editor keeps its old text.
            NotificationView.Show(notification);
            return;
        }

        // set data to script editor
        if (ScriptTabItem.Content is Editor editor)
        {
            editor.Text = data;
        }
        SmartApduTabView.SelectedTab = ScriptTabItem;
    }

    private void PickerLoadScript_Changed(object sender, EventArgs e)
    {
        Picker picker = (Picker)sender;
        int selectedIndex = picker.SelectedIndex;
        // Resetting to the placeholder lets the same entry be picked again. The saved index
        // decides what is loaded.
        picker.SelectedIndex = 0;

        if (selectedIndex > 0)
        {
            string path = (string)picker.ItemsSource[selectedIndex];
            // The path is rebuilt from the folder captured in Init and the bare name shown in the
            // picker.
            string script = System.IO.File.ReadAllText(System.IO.Path.Combine(Model.ScriptsPath, path));
            if (ScriptTabItem.Content is Editor editor)
            {
                editor.Text = script;
            }
        }
        // The Script tab is selected even when the placeholder was chosen.
        SmartApduTabView.SelectedTab = ScriptTabItem;
    }

    private async void PickerSave_Changed(object sender, EventArgs e)
    {
        Picker picker = (Picker)sender;
        int selectedIndex = picker.SelectedIndex;
        // Index 1 saves the script, index 2 saves the output, and the placeholder (0) does
        // nothing.
        picker.SelectedIndex = 0;

        if (selectedIndex == 1)
        {
            string text = null;
            if (ScriptTabItem.Content is Editor editor)
            {
                text = editor.Text;
            }
            // An empty script aborts quietly, with no notification.
            if (text == null || text == "") return;

            CancellationTokenSource cts = new CancellationTokenSource();
            // On .NET Core and later, Encoding.Default is UTF-8.
            using var stream = new MemoryStream(Encoding.Default.GetBytes(text));
            // ".tcos" is the file name suggested to the save dialog.
            var fileSaveResult = await FileSaver.SaveAsync(".tcos", stream, cts.Token);
            if (fileSaveResult.IsSuccessful)
            {
                // Show Notification
                Notification notification = new Notification(string.Format(LocalizationResourceManager.Instance["SaveScriptSuccess_Message"].ToString(), fileSaveResult.FilePath), dismissable: true, NotificationType.Success);
                NotificationView.Show(notification);
            }
            else
            {
                // Show Notification
                Notification notification = new Notification(string.Format(LocalizationResourceManager.Instance["SaveFileFail_Message"].ToString(), fileSaveResult.Exception.Message), dismissable: true, NotificationType.Fail);
                NotificationView.Show(notification);
            }
        }
        else if (selectedIndex == 2)
        {
            string text = null;
            if (OutputTabItem.Content is Editor editor)
            {
                text = editor.Text;
            }
            if (text == null || text == "") return;

            CancellationTokenSource cts = new CancellationTokenSource();
            using var stream = new MemoryStream(Encoding.Default.GetBytes(text));
            // Output is suggested as a ".txt" file. The success and failure paths mirror the
            // script branch.
            var fileSaveResult = await FileSaver.SaveAsync(".txt", stream, cts.Token);
            if (fileSaveResult.IsSuccessful)
            {
                // Show Notification
                Notification notification = new Notification(string.Format(LocalizationResourceManager.Instance["SaveOutputSuccess_Message"].ToString(), fileSaveResult.FilePath), dismissable: true, NotificationType.Success);
                NotificationView.Show(notification);
            }
            else
            {
                // Show Notification
                Notification notification = new Notification(string.Format(LocalizationResourceManager.Instance["SaveFileFail_Message"].ToString(), fileSaveResult.Exception.Message), dismissable: true, NotificationType.Fail);
                NotificationView.Show(notification);
            }
        }
    }
    #endregion

    #region Page Event Handlers
    protected override void OnAppearing()
    {
        base.OnAppearing();

        // Add event listeners
        this.SizeChanged += OnPageSizeChanged;
    }

    protected override void OnDisappearing()
    {
        base.OnDisappearing();

        // Remove event listeners 
        this.SizeChanged -= OnPageSizeChanged;
    }

    private void OnPageSizeChanged(object sender, EventArgs e)
    {
        // Make the ActivityIndicator as wide as the page
        if (PageActivityIndicator != null) PageActivityIndicator.SetWidth(this.Width);
    }
    #endregion
}
