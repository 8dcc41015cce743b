// Stand-in for the MAUI platform: starts CardManager through MauiProgram.CreateMauiApp, creates its window and
// shell, shows the current page and any open popup or alert as text, and takes the user's input as commands
// (see Help). It walks the visual tree, so it knows no page of the app by name.
using CommunityToolkit.Maui.Alerts;
using CommunityToolkit.Maui.Storage;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Maui.ApplicationModel;
using Microsoft.Maui.Controls.Internals;
using Microsoft.Maui.Dispatching;
using Microsoft.Maui.Storage;
using System.Text;
using Popup = CommunityToolkit.Maui.Views.Popup;

namespace MauiHost;

public class Host : IPlatformApplication
{
    public const string Help = """
        Commands (<ref> is the [number] shown before an element, its name or its text):
          menu <n|title>           open a page of the flyout menu
          tap <ref>                tap a button (or an item of the open context menu)
          context <ref>            open the context menu of an element (a right click)
          type <ref> <text>        type into an entry (replaces its text)
          pick <ref> <n|text>      choose an item of a picker
          select <ref> <n|text>    select an item of a list
          check <ref>              tick or untick a check box or switch, choose a radio button
          answer <n|text>          answer the open alert (or type the text a prompt asks for)
          file <path> | cancel     answer the open file picker
          folder <path>            the folder where files are saved
          show                     show the screen again
          quit                     end the program
        """;

    private readonly List<Element> refs = new();
    private MenuFlyout contextMenu;
    private MauiContext context;
    private Window window;
    private Page shown;

    public UiThread Ui { get; } = new();
    public IServiceProvider Services { get; private set; }
    public IApplication Application { get; private set; }
    public HostFilePicker FilePicker { get; } = new();
    public List<Question> Questions { get; } = new();
    public Shell Shell => window.Page as Shell;

    /// <summary>The page of the shell's current item, which the shell creates when it is first shown; null when it has none.</summary>
    public Page CurrentPage
    {
        get
        {
            try
            {
                Page page = Shell?.CurrentPage ?? (Shell?.CurrentItem?.CurrentItem?.CurrentItem as IShellContentController)?.GetOrCreateContent();
                // A page with a handler is "platform enabled": its alerts reach the window.
                if (page != null && page.Handler == null)
                    page.Handler = new HostHandler(context);
                return page;
            }
            catch (InvalidOperationException)
            {
                return null;
            }
        }
    }

    /// <summary>Starts the app on the host's UI thread and waits until its first page has settled.</summary>
    public static Host Start(string preferencesFile = null)
    {
        var host = new Host();
        preferencesFile ??= Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData, Environment.SpecialFolderOption.Create), "CardManager", "preferences.json");
        host.Ui.Invoke(() => host.Init(preferencesFile));
        host.WaitIdle();
        return host;
    }

    private void Init(string preferencesFile)
    {
        DispatcherProvider.SetCurrent(Ui);
        Internals.SetDefault(typeof(Preferences), "SetDefault", new FilePreferences(preferencesFile));
        Internals.SetDefault(typeof(Microsoft.Maui.Storage.FilePicker), "SetDefault", FilePicker);
        // MainThread treats only the host's UI thread as the main thread and queues
        // BeginInvokeOnMainThread work onto its dispatcher.
        Internals.SetDefault(typeof(MainThread), "SetCustomImplementation", new Func<bool>(() => !Ui.IsDispatchRequired), new Action<Action>(a => Ui.Dispatch(a)));
        MauiApp app = CardManager.MauiProgram.CreateMauiApp();
        Services = new HostServices(app.Services, this);
        IPlatformApplication.Current = this;
        context = new MauiContext(Services);
        Application = Services.GetRequiredService<IApplication>();
        window = (Window)Application.CreateWindow(new ActivationState(context));
        window.Handler = new HostHandler(context);
        // The window listens for alerts once its page (the shell) has a handler.
        window.Page.Handler = new HostHandler(context);
        // As on a platform, the page that leaves the screen is unloaded, and the shell drops it.
        Shell.Navigated += (_, _) =>
        {
            // Only the page that a shell navigation leaves is sent Unloaded here, whereas a
            // platform raises it for any view that leaves the screen.
            if (shown != null && shown != CurrentPage)
                Internals.Unload(shown);
            shown = CurrentPage;
        };
    }

    /// <summary>Waits until the UI thread has had nothing to do and no page was busy for a moment.</summary>
    public void WaitIdle(int timeoutMs = 30000)
    {
        var clock = System.Diagnostics.Stopwatch.StartNew();
        int quiet = 0;
        while (quiet < 5 && clock.ElapsedMilliseconds < timeoutMs)
        {
            Thread.Sleep(50);
            // Five quiet checks in a row, 50 ms apart (about 250 ms), count as settled. A page
            // that shows a running ActivityIndicator keeps the host waiting until the timeout.
            quiet = Ui.Busy || Ui.Invoke(Working) ? 0 : quiet + 1;
        }
    }

    /// <summary>Runs one command, waits until the app has settled, and returns the screen.</summary>
    public string Command(string line)
    {
        string error = Ui.Invoke(() =>
        {
            try
            {
                Do(line.Trim());
                return null;
            }
            catch (Exception e)
            {
                return e.Message;
            }
        });
        WaitIdle();
        return (error == null ? "" : "! " + error + "\n") + Screen();
    }

    public string Screen() => Ui.Invoke(Render);

    private void Do(string line)
    {
        string[] words = line.Split(' ', 2, StringSplitOptions.RemoveEmptyEntries);
        string verb = words.Length > 0 ? words[0] : "show";
        string rest = words.Length > 1 ? words[1] : "";
        if (verb != "show")
            contextMenu = null;
        switch (verb)
        {
            case "show":
                return;
            case "context":
                contextMenu = FlyoutBase.GetContextFlyout(Find(rest)) as MenuFlyout ?? throw new ArgumentException("No context menu: " + rest);
                return;
            case "menu":
                ShellContent content = Pick(MenuItems().ToList(), rest, c => c.Title);
                // Navigation is not awaited here; the WaitIdle call after each command gives it
                // time to finish.
                _ = Shell.GoToAsync("//" + content.Route);
                return;
            case "tap":
                switch (Find(rest))
                {
                    case IButtonController button: button.SendClicked(); return;
                    case MenuItem { IsEnabled: true } item: ((IMenuItemController)item).Activate(); return;
                    default: throw new ArgumentException("Not a button: " + rest);
                }
            case "type":
                (string target, string text) = Split(rest);
                ((InputView)Find(target)).Text = text;
                return;
            case "pick":
                (target, text) = Split(rest);
                var picker = (Picker)Find(target);
                picker.SelectedIndex = Index(PickerItems(picker), text, s => s);
                return;
            case "select":
                (target, text) = Split(rest);
                var list = (SelectableItemsView)Find(target);
                var items = Items(list).ToList();
                list.SelectedItem = items[Index(items.Select(i => Flat(ItemView(list, i))).ToList(), text, s => s)];
                return;
            case "check":
                switch (Find(rest))
                {
                    case CheckBox box: box.IsChecked = !box.IsChecked; return;
                    case Switch toggle: toggle.IsToggled = !toggle.IsToggled; return;
                    case RadioButton radio: radio.IsChecked = true; return;
                    default: throw new ArgumentException("Not a check box: " + rest);
                }
            case "answer":
                Question question = Questions.FirstOrDefault() ?? throw new ArgumentException("No question is open.");
                Questions.Remove(question);
                // Only the oldest open question is answered. A prompt always gets the rest of the
                // line as its text, so it can never be cancelled here, whereas a platform prompt
                // returns null on Cancel.
                question.Answer(question.TakesText ? rest : question.Answers[Index(question.Answers, rest, s => s)]);
                return;
            case "file":
            case "cancel":
                (FilePicker.Pending ?? throw new ArgumentException("No file picker is open.")).SetResult(verb == "file" ? rest : null);
                return;
            case "folder":
                FileSaver.Folder = rest;
                return;
            default:
                throw new ArgumentException("Unknown command: " + verb);
        }
    }

    public Task<bool> Alert(Page page, AlertArguments a)
    {
        var result = new TaskCompletionSource<bool>();
        // An alert without an accept button offers only Cancel, which gives false, as the single
        // button of a platform alert does.
        Questions.Add(new Question
        {
            Title = a.Title, Message = a.Message,
            Answers = a.Accept == null ? new[] { a.Cancel } : new[] { a.Accept, a.Cancel },
            Answer = s => result.SetResult(s == a.Accept)
        });
        return result.Task;
    }

    public Task<string> ActionSheet(Page page, ActionSheetArguments a)
    {
        var result = new TaskCompletionSource<string>();
        Questions.Add(new Question
        {
            Title = a.Title, Message = "",
            Answers = a.Buttons.Concat(new[] { a.Destruction, a.Cancel }).Where(s => s != null).ToArray(),
            Answer = s => result.SetResult(s)
        });
        return result.Task;
    }

    public Task<string> Prompt(Page page, PromptArguments a)
    {
        var result = new TaskCompletionSource<string>();
        Questions.Add(new Question { Title = a.Title, Message = a.Message, Answers = new[] { a.Accept, a.Cancel }, TakesText = true, Answer = s => result.SetResult(s) });
        return result.Task;
    }

    // ---- the screen as text ----

    private string Render()
    {
        refs.Clear();
        var text = new StringBuilder();
        Page page = CurrentPage;
        List<ShellContent> menu = MenuItems().ToList();
        text.AppendLine("Menu: " + string.Join("  ", menu.Select((c, i) =>
            $"{i + 1} {c.Title}{(Shell.CurrentItem?.CurrentItem?.CurrentItem == c ? "*" : "")}")));
        text.AppendLine($"== {(page == null ? "(no page)" : string.IsNullOrEmpty(page.Title) ? page.GetType().Name : page.Title)} ==");
        if (page is ContentPage contentPage && contentPage.Content != null)
            Walk(contentPage.Content, text, 0);
        foreach (Popup popup in Popup.Open.ToList())
        {
            text.AppendLine($"-- {popup.GetType().Name} --");
            if (popup.Content != null)
                Walk(popup.Content, text, 1);
        }
        if (contextMenu != null)
        {
            text.AppendLine("-- Context menu --");
            MenuItems(contextMenu, text, "  ");
        }
        foreach (Question question in Questions)
            text.AppendLine($"-- Alert: {question.Title} -- {question.Message} " +
                (question.TakesText ? "(answer <text>) " : "") + string.Join(" ", question.Answers.Select((a, i) => $"[{i + 1}] {a}")));
        lock (Toast.Shown)
        {
            foreach (string toast in Toast.Shown)
                text.AppendLine("Toast: " + toast);
            Toast.Shown.Clear();
        }
        if (FilePicker.Pending != null)
            text.AppendLine($"-- File picker: {FilePicker.Options?.PickerTitle} -- (file <path> | cancel)");
        return text.ToString();
    }

    private void MenuItems(IEnumerable<IMenuElement> items, StringBuilder text, string indent)
    {
        foreach (var item in items)
        {
            if (item is MenuFlyoutSubItem sub)
            {
                text.AppendLine(indent + sub.Text + ":");
                MenuItems(sub, text, indent + "  ");
            }
            else if (item is MenuItem menuItem && item is not MenuFlyoutSeparator)
                text.AppendLine($"{indent}{Ref(menuItem)} {menuItem.Text}{(menuItem.IsEnabled ? "" : " (disabled)")}");
        }
    }

    private void Walk(Element element, StringBuilder text, int depth)
    {
        // A hidden element and all its children are left out, as a platform does not draw them.
        if (element is VisualElement visual && !visual.IsVisible)
            return;
        string indent = new string(' ', depth * 2);
        string line = Describe(element);
        if (line != null)
        {
            text.AppendLine(indent + line);
            if (element is Picker || element is InputView || element is Label || element is Button || element is CheckBox || element is Switch || element is RadioButton)
                return;
        }
        switch (element)
        {
            case ItemsView list:
                int n = 0;
                foreach (object item in Items(list))
                {
                    bool selected = list is SelectableItemsView s && (s.SelectedItem == item || (s.SelectedItems?.Contains(item) ?? false));
                    text.AppendLine($"{indent}  {++n}{(selected ? "*" : ".")} {Flat(ItemView(list, item), text, depth + 2)}");
                }
                return;
            case Grid grid when grid.Children.All(c => Cell(c) != null || c is BoxView || !((VisualElement)c).IsVisible):
                // A grid of labels, buttons and pickers (or of cells holding one of them): one line a row.
                foreach (var row in grid.Children.OfType<View>().Where(v => v.IsVisible && v is not BoxView).GroupBy(Grid.GetRow).OrderBy(g => g.Key))
                    text.AppendLine(indent + string.Join(" | ", row.OrderBy(Grid.GetColumn).Select(Inline)));
                return;
        }
        foreach (var child in ((IVisualTreeElement)element).GetVisualChildren().OfType<Element>())
            Walk(child, text, depth + (line == null ? 0 : 1));
    }

    /// <summary>The line of an element, or null when it only holds others.</summary>
    private string Describe(Element e)
    {
        string name = Name(e);
        string disabled = e is VisualElement { IsEnabled: false } ? " (disabled)" : "";
        return e switch
        {
            Label label => LabelText(label) + disabled,
            Button button => $"{Ref(e)} Button{name} \"{Icons(button.Text)}\"{disabled}{(FlyoutBase.GetContextFlyout(button) != null ? " (menu)" : "")}",
            Entry entry => $"{Ref(e)} Entry{name} \"{(entry.IsPassword ? new string('*', entry.Text?.Length ?? 0) : entry.Text)}\" ({entry.Placeholder}){disabled}",
            Editor editor => $"{Ref(e)} Editor{name} \"{editor.Text}\"{disabled}",
            CheckBox box => $"{Ref(e)} CheckBox{name} [{(box.IsChecked ? "x" : " ")}]{disabled}",
            Switch toggle => $"{Ref(e)} Switch{name} [{(toggle.IsToggled ? "on" : "off")}]{disabled}",
            RadioButton radio => $"{Ref(e)} RadioButton{name} ({(radio.IsChecked ? "x" : " ")}) \"{radio.Content}\"{disabled}",
            Picker picker => $"{Ref(e)} Picker{name} {picker.Title}: \"{(picker.SelectedIndex >= 0 && picker.SelectedIndex < PickerItems(picker).Count ? PickerItems(picker)[picker.SelectedIndex] : "")}\" of "
                + string.Join(", ", PickerItems(picker).Select((s, i) => $"{i + 1} {s}")) + disabled,
            ItemsView => $"{Ref(e)} List{name}{disabled}",
            ActivityIndicator { IsRunning: true } => "(busy)",
            _ => null
        };
    }

    private string Inline(View view) => Cell(view) switch
    {
        { IsVisible: false } => "",
        Label label => LabelText(label),
        Button button => $"{Ref(button)} \"{Icons(button.Text)}\"{(button.IsEnabled ? "" : " (disabled)")}{(FlyoutBase.GetContextFlyout(button) != null ? " (menu)" : "")}",
        Picker picker => Describe(picker),
        Layout layout => string.Join(" ", layout.OfType<View>().Where(v => v.IsVisible).Select(Inline)),
        _ => ""
    };

    /// <summary>A label, button or picker, or a layout that holds only such (a table cell); else null.</summary>
    private static View Cell(IView view) => view switch
    {
        Label or Button or Picker => (View)view,
        Layout { Count: 1 } layout => Cell(layout[0]),
        Layout layout when layout.Count > 1 && layout.All(c => Cell(c) != null) => (View)layout,
        _ => null
    };

    /// <summary>The text of an item's view on one line; interactive elements in it get their references.</summary>
    private string Flat(View view, StringBuilder unused = null, int depth = 0)
    {
        var inner = new StringBuilder();
        Walk(view, inner, 0);
        return string.Join(" ", inner.ToString().Split('\n', StringSplitOptions.RemoveEmptyEntries).Select(s => s.Trim()));
    }

    private static string LabelText(Label label) =>
        Icons(label.FormattedText != null ? string.Concat(label.FormattedText.Spans.Select(s => s.Text)) : label.Text ?? "");

    /// <summary>Glyphs of an icon font (private use area) as their code, e.g. icon-F01E.</summary>
    private static string Icons(string text) =>
        string.Concat((text ?? "").Select(c => c >= '\uE000' && c <= '\uF8FF' ? $"icon-{(int)c:X4}" : c.ToString()));

    private string Ref(Element e)
    {
        refs.Add(e);
        return $"[{refs.Count}]";
    }

    private static string Name(Element e)
    {
        for (Element scope = e; scope != null; scope = scope.Parent)
            if (NameScope.GetNameScope(scope) is NameScope names)
            {
                // Reads NameScope's private _names field by reflection; if the field is not found,
                // the element is shown without a name.
                var field = typeof(NameScope).GetField("_names", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic);
                if (field?.GetValue(names) is Dictionary<string, object> map)
                    return map.FirstOrDefault(p => p.Value == e).Key is string key ? "#" + key : "";
            }
        return "";
    }

    private IEnumerable<ShellContent> MenuItems() =>
        Shell == null ? Enumerable.Empty<ShellContent>() :
        Shell.Items.Where(i => i.IsVisible).SelectMany(i => i.Items.Where(s => s.IsVisible)).SelectMany(s => s.Items.Where(c => c.IsVisible));

    private static IEnumerable<object> Items(ItemsView list) => list.ItemsSource?.Cast<object>() ?? Enumerable.Empty<object>();

    private static View ItemView(ItemsView list, object item)
    {
        // An item's view is built from its template again on each render. A list without a
        // template shows the item's ToString text.
        DataTemplate template = list.ItemTemplate is DataTemplateSelector selector ? selector.SelectTemplate(item, list) : list.ItemTemplate;
        View view = template?.CreateContent() as View ?? new Label { Text = item?.ToString() };
        view.BindingContext = item;
        view.Parent = list;
        return view;
    }

    private static List<string> PickerItems(Picker picker) =>
        picker.ItemsSource == null ? picker.Items.ToList() :
        picker.ItemsSource.Cast<object>().Select(item => picker.ItemDisplayBinding is Binding b
            ? item.GetType().GetProperty(b.Path)?.GetValue(item)?.ToString() : item?.ToString()).ToList();

    private Element Find(string reference)
    {
        if (int.TryParse(reference, out int n) && n >= 1 && n <= refs.Count)
            return refs[n - 1];
        return refs.FirstOrDefault(e => Name(e) == "#" + reference)
            ?? refs.FirstOrDefault(e => Describe(e)?.Contains($"\"{reference}\"") == true)
            ?? refs.OfType<MenuItem>().FirstOrDefault(m => m.Text == reference)
            ?? throw new ArgumentException("No element " + reference);
    }

    private static (string, string) Split(string rest)
    {
        string[] parts = rest.Split(' ', 2);
        return (parts[0], parts.Length > 1 ? parts[1] : "");
    }

    private static T Pick<T>(List<T> items, string choice, Func<T, string> text) => items[Index(items, choice, text)];

    private static int Index<T>(IList<T> items, string choice, Func<T, string> text)
    {
        if (int.TryParse(choice, out int n) && n >= 1 && n <= items.Count)
            return n - 1;
        for (int i = 0; i < items.Count; i++)
            if (text(items[i])?.Contains(choice, StringComparison.OrdinalIgnoreCase) == true)
                return i;
        throw new ArgumentException("No item " + choice);
    }

    /// <summary>The current page shows a running activity indicator.</summary>
    private bool Working()
    {
        return CurrentPage is ContentPage page && Busy(page.Content);

        static bool Busy(Element e) => e is ActivityIndicator { IsRunning: true } ||
            (e is IVisualTreeElement v && v.GetVisualChildren().OfType<Element>().Any(Busy));
    }
}
