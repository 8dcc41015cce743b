// Stand-in for the MAUI platform's services that plain net10.0 lacks: the UI thread with its dispatcher,
// preferences kept in a file, the main thread, the file picker, and element handlers (no drawing) that let
// pages show alerts.
using System.Collections.Concurrent;
using System.Globalization;
using System.Reflection;
using System.Text.Json;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Maui.Dispatching;
using Microsoft.Maui.Handlers;
using Microsoft.Maui.Storage;

namespace MauiHost;

/// <summary>The UI thread: runs queued work one piece at a time; awaits on it come back to it.</summary>
public class UiThread : SynchronizationContext, IDispatcher, IDispatcherProvider
{
    private readonly BlockingCollection<Action> queue = new();
    private readonly Thread thread;
    private int busy;

    public UiThread()
    {
        thread = new Thread(Loop) { Name = "UI", IsBackground = true };
        thread.Start();
    }

    public bool IsDispatchRequired => Thread.CurrentThread != thread;

    /// <summary>True while work is queued or running.</summary>
    public bool Busy => Volatile.Read(ref busy) > 0;

    public bool Dispatch(Action action)
    {
        Interlocked.Increment(ref busy);
        queue.Add(action);
        return true;
    }

    public bool DispatchDelayed(TimeSpan delay, Action action)
    {
        Task.Delay(delay).ContinueWith(_ => Dispatch(action));
        return true;
    }

    public IDispatcherTimer CreateTimer() => new Timer(this);

    public IDispatcher GetForCurrentThread() => this;

    public override void Post(SendOrPostCallback d, object state) => Dispatch(() => d(state));

    public override void Send(SendOrPostCallback d, object state) => Invoke(() => d(state));

    /// <summary>Runs the function on the UI thread and waits for it.</summary>
    public T Invoke<T>(Func<T> function)
    {
        if (!IsDispatchRequired)
            return function();
        var done = new TaskCompletionSource<T>();
        Dispatch(() =>
        {
            try { done.SetResult(function()); }
            catch (Exception e) { done.SetException(e); }
        });
        return done.Task.GetAwaiter().GetResult();
    }

    public void Invoke(Action action) => Invoke(() => { action(); return 0; });

    private void Loop()
    {
        SetSynchronizationContext(this);
        foreach (Action action in queue.GetConsumingEnumerable())
        {
            try
            {
                action();
            }
            catch (Exception e)
            {
                Console.Error.WriteLine("UI: " + e);
            }
            finally
            {
                Interlocked.Decrement(ref busy);
            }
        }
    }

    private class Timer(UiThread ui) : IDispatcherTimer
    {
        private System.Threading.Timer timer;
        public TimeSpan Interval { get; set; }
        public bool IsRepeating { get; set; } = true;
        public bool IsRunning => timer != null;
        public event EventHandler Tick;

        public void Start() => timer = new System.Threading.Timer(_ =>
        {
            ui.Dispatch(() => Tick?.Invoke(this, EventArgs.Empty));
            if (!IsRepeating) Stop();
        }, null, Interval, IsRepeating ? Interval : Timeout.InfiniteTimeSpan);

        public void Stop()
        {
            timer?.Dispose();
            timer = null;
        }
    }
}

/// <summary>Preferences kept as text in a JSON file.</summary>
public class FilePreferences(string file) : IPreferences
{
    private readonly Dictionary<string, string> values =
        File.Exists(file) ? JsonSerializer.Deserialize<Dictionary<string, string>>(File.ReadAllText(file)) : new();

    public bool ContainsKey(string key, string sharedName = null) => values.ContainsKey(key);

    public void Remove(string key, string sharedName = null) { values.Remove(key); Save(); }

    public void Clear(string sharedName = null) { values.Clear(); Save(); }

    public void Set<T>(string key, T value, string sharedName = null)
    {
        values[key] = Convert.ToString(value, CultureInfo.InvariantCulture);
        Save();
    }

    public T Get<T>(string key, T defaultValue, string sharedName = null) =>
        values.TryGetValue(key, out string text) ? (T)Convert.ChangeType(text, typeof(T), CultureInfo.InvariantCulture) : defaultValue;

    private void Save()
    {
        Directory.CreateDirectory(Path.GetDirectoryName(file));
        File.WriteAllText(file, JsonSerializer.Serialize(values));
    }
}

/// <summary>The file picker: the host asks the user for a path (command "file"), or none (command "cancel").</summary>
public class HostFilePicker : IFilePicker
{
    public TaskCompletionSource<string> Pending { get; private set; }

    public PickOptions Options { get; private set; }

    public async Task<FileResult> PickAsync(PickOptions options = null)
    {
        Options = options;
        Pending = new TaskCompletionSource<string>();
        string path = await Pending.Task;
        Pending = null;
        return path == null ? null : new FileResult(path);
    }

    public async Task<IEnumerable<FileResult>> PickMultipleAsync(PickOptions options = null)
    {
        FileResult file = await PickAsync(options);
        return file == null ? Array.Empty<FileResult>() : new[] { file };
    }
}

/// <summary>An alert, action sheet or prompt that waits for the user's answer.</summary>
public class Question
{
    public string Title, Message;
    public string[] Answers;
    public bool TakesText;
    public Action<string> Answer;
}

/// <summary>
/// A handler for windows and pages without drawing: it makes them "platform enabled" and gives them the
/// services, where the alert delegates of the host wait.
/// </summary>
public class HostHandler(IMauiContext context) : IViewHandler, IWindowHandler
{
    public IMauiContext MauiContext { get; private set; } = context;
    public IElement VirtualView { get; private set; }
    public object PlatformView => null;
    public bool HasContainer { get; set; }
    public object ContainerView => null;
    IView IViewHandler.VirtualView => VirtualView as IView;
    IWindow IWindowHandler.VirtualView => VirtualView as IWindow;
    object IWindowHandler.PlatformView => null;

    public void SetMauiContext(IMauiContext mauiContext) => MauiContext = mauiContext;
    public void SetVirtualView(IElement view) => VirtualView = view;
    public void UpdateValue(string property) { }
    public void Invoke(string command, object args = null) { }
    public void DisconnectHandler() => VirtualView = null;
    public Size GetDesiredSize(double widthConstraint, double heightConstraint) => Size.Zero;
    public void PlatformArrange(Rect frame) { }
}

/// <summary>The app's services, with the alert delegates that MAUI looks up by key added.</summary>
public class HostServices(IServiceProvider services, Host host) : IKeyedServiceProvider
{
    public object GetService(Type serviceType) => services.GetService(serviceType);

    public object GetKeyedService(Type serviceType, object serviceKey) => serviceKey switch
    {
        "Microsoft.Maui.Controls.DisplayAlert" => new Func<Page, Microsoft.Maui.Controls.Internals.AlertArguments, Task<bool>>(host.Alert),
        "Microsoft.Maui.Controls.DisplayActionSheet" => new Func<Page, Microsoft.Maui.Controls.Internals.ActionSheetArguments, Task<string>>(host.ActionSheet),
        "Microsoft.Maui.Controls.DisplayPrompt" => new Func<Page, Microsoft.Maui.Controls.Internals.PromptArguments, Task<string>>(host.Prompt),
        _ => (services as IKeyedServiceProvider)?.GetKeyedService(serviceType, serviceKey)
    };

    public object GetRequiredKeyedService(Type serviceType, object serviceKey) =>
        GetKeyedService(serviceType, serviceKey) ?? throw new InvalidOperationException($"No service {serviceType} for {serviceKey}.");
}

static class Internals
{
    /// <summary>Hands an implementation to an Essentials API whose setter is internal (the platform's part).</summary>
    public static void SetDefault(Type api, string method, params object[] args) =>
        api.GetMethod(method, BindingFlags.Static | BindingFlags.NonPublic).Invoke(null, args);

    /// <summary>Raises an element's Unloaded event, as a platform does when its view leaves the screen.</summary>
    public static void Unload(VisualElement element) =>
        typeof(VisualElement).GetMethod("SendUnloaded", BindingFlags.Instance | BindingFlags.NonPublic, Type.EmptyTypes).Invoke(element, null);
}
