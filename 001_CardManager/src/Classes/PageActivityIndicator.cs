namespace CardManager.Classes;

/// <summary>
/// The busy indicator at the top of a page, running while the page talks to the card.
/// </summary>
public class PageActivityIndicator
{
    public ActivityIndicator UiElement { get; } = new() { IsRunning = false, IsVisible = false };

    public void On() => UiElement.IsRunning = UiElement.IsVisible = true;

    public void Off() => UiElement.IsRunning = UiElement.IsVisible = false;

    public void SetWidth(double width) => UiElement.WidthRequest = width;
}

/// <summary>
/// The line at the bottom of a page: the program's name and version.
/// </summary>
public class StatusBar
{
    public Label UiElement { get; } = new();

    public void SetValues(Global global)
    {
        VersionInformation version = global.MyVersion;
        UiElement.Text = $"{version.VersionName} {version.MajorVersion}.{version.MinorVersion}";
    }
}
