using System.Diagnostics;
using Xunit;

namespace CardManager.Tests;

/// <summary>
/// The Settings page keeps its choices as preferences: the host program is started twice with the same
/// preferences folder, as a user would restart the app. It runs in the "App" collection: the host it starts reads the
/// TCOS 3 card too, which must not select files while another test works on the card.
/// </summary>
[Collection("App")]
public class SettingsTests
{
    [Fact]
    public void ChangedSettingsAreShownAgainAfterARestart()
    {
        string folder = Directory.CreateTempSubdirectory("cardmanager-settings").FullName;
        string before = RunHost(folder, "menu Settings");
        Assert.Contains("Lock menu\n[2] CheckBox [ ]", before);
        Assert.Contains("Online certificate check\n[4] CheckBox [x]", before);

        RunHost(folder, "menu Settings", "check 2", "check 4");

        string after = RunHost(folder, "menu Settings");
        Assert.Contains("Lock menu\n[2] CheckBox [x]", after);
        Assert.Contains("Online certificate check\n[4] CheckBox [ ]", after);
    }

    [Fact]
    public void TheChosenLanguageShowsThePageAndTheMenuAndIsKeptAfterARestart()
    {
        string folder = Directory.CreateTempSubdirectory("cardmanager-language").FullName;
        string german = RunHost(folder, "menu Settings", "pick 1 Deutsch");
        Assert.StartsWith("Menu: 1 Startseite  2 PIN-Verwaltung", german);
        Assert.Contains("Einstellungen*\n== Settings ==\nAnzeige\nSprache\n[1] Picker : \"Deutsch\"", german);

        string restarted = RunHost(folder, "menu Einstellungen");
        Assert.Contains("Einstellungen*\n== Settings ==\nAnzeige\nSprache\n[1] Picker : \"Deutsch\"", restarted);

        string english = RunHost(folder, "menu Einstellungen", "pick 1 English");
        Assert.Contains("Settings*\n== Settings ==\nDisplay\nLanguage\n[1] Picker : \"English\"", english);
    }

    /// <summary>Runs the host program with its preferences under the folder, sends the commands and quit, and returns the last screen.</summary>
    private static string RunHost(string configFolder, params string[] commands)
    {
        var start = new ProcessStartInfo("dotnet", Path.Combine(AppContext.BaseDirectory, "MauiHost.dll"))
        {
            RedirectStandardInput = true, RedirectStandardOutput = true, WorkingDirectory = configFolder
        };
        start.Environment["XDG_CONFIG_HOME"] = configFolder;
        using Process host = Process.Start(start);
        foreach (string command in commands)
            host.StandardInput.WriteLine(command);
        host.StandardInput.WriteLine("quit");
        string output = host.StandardOutput.ReadToEnd();
        Assert.True(host.WaitForExit(60000));
        return output[output.LastIndexOf("Menu:", StringComparison.Ordinal)..];
    }
}
