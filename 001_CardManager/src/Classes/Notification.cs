/*
 * Builds and shows page banners. A Notification holds its formatted text, whether the user may
 * close it, and colours taken from the app resources by type. NotificationView draws one at a time
 * into a Border holding a label and a close button. Show replaces whatever was shown before, while
 * Show(null), Dismiss and Hide all just make the border invisible.
 */
namespace CardManager.Classes;

/// <summary>
/// A message for the page's NotificationView: its text and the colours of its type.
/// </summary>
public class Notification
{
    /// <summary>
    /// The detail, when given, goes on a second line of the same formatted string.
    /// </summary>
    public Notification(string message, bool dismissable, NotificationType type, string detail = null)
        : this(new FormattedString(), dismissable, type)
    {
        Message.Spans.Add(new Span { Text = message });
        if (!string.IsNullOrEmpty(detail))
            Message.Spans.Add(new Span { Text = Environment.NewLine + detail });
    }

    public Notification(FormattedString message, bool dismissable, NotificationType type)
    {
        Message = message;
        CanBeDismissed = dismissable;
        Type = type;
        // Info takes the "Primary" resource and every other type the resource named like the type,
        // for example "Fail"; Gray is used when there is no app or no such key.
        BackgroundColor = Application.Current?.Resources.TryGetValue(type == NotificationType.Info ? "Primary" : type.ToString(), out var color) == true
            ? (Color)color : Colors.Gray;
    }

    public FormattedString Message { get; }
    public bool CanBeDismissed { get; }
    public NotificationType Type { get; }
    public Color Color { get; } = Colors.White;
    public Color BackgroundColor { get; }
}

/// <summary>
/// The banner of a page that shows one Notification at a time; Show(null) hides it.
/// </summary>
public class NotificationView
{
    private readonly Label message = new();
    private readonly Button dismiss = new() { Text = "\uF00D" };

    public NotificationView()
    {
        // The banner stays hidden until the first Show.
        UiElement = new Border { IsVisible = false, Content = new HorizontalStackLayout { message, dismiss } };
        UiElement.SetDynamicResource(VisualElement.StyleProperty, "NotificationView");
        dismiss.Clicked += (s, e) => Dismiss();
    }

    public Border UiElement { get; }

    public void Show(Notification notification)
    {
        if (notification == null)
        {
            Dismiss();
            return;
        }
        message.FormattedText = notification.Message;
        message.TextColor = notification.Color;
        UiElement.BackgroundColor = notification.BackgroundColor;
        dismiss.IsVisible = notification.CanBeDismissed;
        UiElement.IsVisible = true;
    }

    public void Dismiss() => UiElement.IsVisible = false;

    public void Hide() => Dismiss();
}
