namespace CardManager.Classes;

/// <summary>
/// Questions to the platform the program runs on.
/// </summary>
public static partial class Util
{
    public static bool IsWindows() => OperatingSystem.IsWindows();

    /// <summary>
    /// Elevated means running as administrator on Windows and as root elsewhere.
    /// </summary>
    public static bool IsProcessElevated() => Environment.IsPrivilegedProcess;

    /// <summary>
    /// The absolute path of the Resources folder (config/, scripts/) beside the program.
    /// </summary>
    public static string GetResourcesPath() => Path.Combine(AppContext.BaseDirectory, "Resources");
}
