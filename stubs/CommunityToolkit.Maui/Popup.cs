// Stand-in for CommunityToolkit.Maui's Popup (the API before v12): an Element holding a View, shown over
// a page. There is no platform popup here: open popups are listed in Popup.Open, which the host renders.
using Microsoft.Maui.Controls;

[assembly: XmlnsDefinition("http://schemas.microsoft.com/dotnet/2022/maui/toolkit", "CommunityToolkit.Maui.Views")]
[assembly: XmlnsDefinition("http://schemas.microsoft.com/dotnet/2022/maui/toolkit", "CommunityToolkit.Maui.Converters")]

namespace CommunityToolkit.Maui.Views;

[ContentProperty(nameof(Content))]
public class Popup : Element
{
    public static readonly BindableProperty ColorProperty = BindableProperty.Create(nameof(Color), typeof(Color), typeof(Popup));
    public static readonly BindableProperty SizeProperty = BindableProperty.Create(nameof(Size), typeof(Size), typeof(Popup), Size.Zero);
    /// <summary>
    /// Stored only: nothing in this stub closes a popup on a tap outside it, whereas the toolkit
    /// closes it there when this is true.
    /// </summary>
    public static readonly BindableProperty CanBeDismissedByTappingOutsideOfPopupProperty =
        BindableProperty.Create(nameof(CanBeDismissedByTappingOutsideOfPopup), typeof(bool), typeof(Popup), true);
    public static readonly BindableProperty ContentProperty = BindableProperty.Create(nameof(Content), typeof(View), typeof(Popup),
        propertyChanged: (b, o, n) => { if (o is View old) ((Popup)b).RemoveLogicalChild(old); if (n is View v) ((Popup)b).AddLogicalChild(v); });

    /// <summary>The popups that are shown now, the last one on top.</summary>
    public static List<Popup> Open { get; } = new();

    readonly TaskCompletionSource<object?> result = new();

    public Color Color { get => (Color)GetValue(ColorProperty); set => SetValue(ColorProperty, value); }
    public Size Size { get => (Size)GetValue(SizeProperty); set => SetValue(SizeProperty, value); }
    public bool CanBeDismissedByTappingOutsideOfPopup { get => (bool)GetValue(CanBeDismissedByTappingOutsideOfPopupProperty); set => SetValue(CanBeDismissedByTappingOutsideOfPopupProperty, value); }
    public View? Content { get => (View?)GetValue(ContentProperty); set => SetValue(ContentProperty, value); }

    /// <summary>
    /// Raised here with plain EventArgs; the toolkit's Opened event passes PopupOpenedEventArgs.
    /// </summary>
    public event EventHandler<EventArgs>? Opened;

    internal Task<object?> Result => result.Task;

    internal void Show(Page page)
    {
        Parent = page;
        lock (Open) Open.Add(this);
        Opened?.Invoke(this, EventArgs.Empty);
    }

    public void Close(object? result = null)
    {
        lock (Open) Open.Remove(this);
        this.result.TrySetResult(result);
    }
}

public static class PopupExtensions
{
    public static void ShowPopup<TPopup>(this Page page, TPopup popup) where TPopup : Popup => popup.Show(page);

    public static Task<object?> ShowPopupAsync<TPopup>(this Page page, TPopup popup) where TPopup : Popup
    {
        popup.Show(page);
        return popup.Result;
    }
}
