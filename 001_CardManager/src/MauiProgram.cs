using CommunityToolkit.Maui.Storage;

namespace CardManager;

public static class MauiProgram
{
    public static MauiApp CreateMauiApp()
    {
        var builder = MauiApp.CreateBuilder();
        builder.UseMauiApp<App>();
        builder.Services.AddSingleton(FileSaver.Default);
        // Every page of CardManager.Views; the shell asks the services for them.
        foreach (Type page in typeof(MauiProgram).Assembly.GetTypes().Where(t => t.Namespace == "CardManager.Views" && t.IsSubclassOf(typeof(Page))))
            builder.Services.AddTransient(page);
        return builder.Build();
    }

    /// <summary>
    /// Goes to a page by its route ("MainPage", "Settings"); callable from any thread.
    /// </summary>
    public static void ShellNavigationTo(string route) =>
        Application.Current.Dispatcher.Dispatch(async () => await Shell.Current.GoToAsync("//" + route));
}
