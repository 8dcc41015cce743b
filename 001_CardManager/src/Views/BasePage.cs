/*
 * Wraps a page's own view in a four-row grid with an activity indicator, a notification area, the
 * view itself and a status bar. Each page takes the shared Global.Instance on construction.
 * Derived pages call LoadBaseLayout once their content exists. That call replaces Content,
 * registers the page's indicator on the shared object and fills the status bar.
 */
using CardManager.Classes;

namespace CardManager.Views;

public class BasePage : ContentPage
{
    public Global GlobalIni { get; set; }

    protected PageActivityIndicator PageActivityIndicator = new PageActivityIndicator();
    protected NotificationView NotificationView = new NotificationView();
    protected StatusBar StatusBar = new StatusBar();

    public BasePage()
    {
        // Pages read the shared Global.Instance rather than holding separate state.
        GlobalIni = Classes.Global.Instance;
    }

    protected void LoadBaseLayout(View view)
    {
        // Set the row for each element in the grid
        PageActivityIndicator.UiElement.SetValue(Microsoft.Maui.Controls.Grid.RowProperty, 0);
        NotificationView.UiElement.SetValue(Microsoft.Maui.Controls.Grid.RowProperty, 1);
        view.SetValue(Microsoft.Maui.Controls.Grid.RowProperty, 2);
        StatusBar.UiElement.SetValue(Microsoft.Maui.Controls.Grid.RowProperty, 3);

        Microsoft.Maui.Controls.Grid mainLayout = new Microsoft.Maui.Controls.Grid();
        // Rows 0, 1 and 3 size to their content, while row 2 is Star, so the page's view takes all
        // remaining height and the status bar stays at the bottom.
        mainLayout.RowDefinitions.Add(new Microsoft.Maui.Controls.RowDefinition { Height = new GridLength(1, GridUnitType.Auto) });
        mainLayout.RowDefinitions.Add(new Microsoft.Maui.Controls.RowDefinition { Height = new GridLength(1, GridUnitType.Auto) });
        mainLayout.RowDefinitions.Add(new Microsoft.Maui.Controls.RowDefinition { Height = new GridLength(1, GridUnitType.Star) });
        mainLayout.RowDefinitions.Add(new Microsoft.Maui.Controls.RowDefinition { Height = new GridLength(1, GridUnitType.Auto) });
        mainLayout.Children.Add(PageActivityIndicator.UiElement);
        mainLayout.Children.Add(NotificationView.UiElement);
        mainLayout.Children.Add(view);
        mainLayout.Children.Add(StatusBar.UiElement);

        Content = mainLayout;

        // Set after the layout is built, so the indicator of the page that most recently ran
        // LoadBaseLayout is the current one.
        GlobalIni.CurrentPageActivityIndicator = PageActivityIndicator;

        StatusBar.SetValues(GlobalIni);
    }
}
