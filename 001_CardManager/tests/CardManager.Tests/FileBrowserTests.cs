using System.Text.RegularExpressions;
using Xunit;

namespace CardManager.Tests;

/// <summary>
/// The file browser and its file view popup on the card in use (the TCOS 3 or 4 card: both hold EF.GDO 2F02, EF.DIR
/// 2F00 and the key file 0012 that nobody may read). Each test closes the popups it opens.
/// </summary>
[Collection("App")]
public class FileBrowserTests(AppFixture app)
{
    [Fact]
    public void TheMasterFileListsFoldersByApplicationNameAndFilesAndAFolderOpens()
    {
        string screen = app.Host.Command("menu File browser");
        Assert.Matches(@"Virtual PCD 00 0\d\\MasterFile\\\n\[1\] ""icon-F07B (MSCP|TCOS PKCS15)""", screen);
        Assert.Contains("\"icon-F1C6 Internal EF (records)\"", screen);
        Assert.Contains("\"icon-F15C 2F00\"", screen);
        Assert.Contains("\"icon-F15B 2F02\"", screen);

        screen = app.Host.Command("tap 1");
        Assert.Matches(@"\\MasterFile\\DF\w\w\n\[1\] ""\.\.\."" \[2\] ""icon-F15B \w{4}""", screen);
        Assert.Contains("\"icon-F15B 2F02\"", app.Host.Command("tap ..."));
    }

    [Fact]
    public void AFileShowsItsDetailsAndItsContentAsBytesOrRecords()
    {
        string screen = Open("icon-F15B 2F02");
        Assert.Contains("File details 2F02", screen);
        Assert.Contains("Type: | Transparent EF\n  Size: | 12", screen);
        Assert.Contains("00000000 | 62 |", app.Host.Command("tap Control parameter"));
        Assert.Matches(@"00000000 \| 5A \| 0A \| 89 \| 49 (\| \w\w ){8}(\|  ){4}\| Z\.\.I", app.Host.Command("tap Content"));
        app.Host.Command("tap OK");

        screen = Open("icon-F15C 2F00");
        Assert.Contains("Record: | True", screen);
        screen = app.Host.Command("tap Content");
        Assert.Contains("Button \"Record 1\"", screen);
        Assert.Contains("00000000 | 61 |", screen);
        app.Host.Command("tap OK");
    }

    [Fact]
    public void TheContentIsSavedAsTheBytesReadFromTheCard()
    {
        Open("icon-F15B 2F02");
        app.Host.Command("tap Content");
        string folder = Directory.CreateTempSubdirectory("cardmanager-file").FullName;
        app.Host.Command("folder " + folder);
        string screen = app.Host.Command("tap Save");
        // The file is written off the UI thread: the notification tells that it is done.
        for (int i = 0; i < 100 && !screen.Contains("Save file success"); i++)
            screen = app.Host.Command("show");
        app.Host.Command("tap OK");
        string file = Path.Combine(folder, "Content.dat");
        Assert.Contains("Save file success: " + file, screen);
        Assert.Equal("5A0A8949", Convert.ToHexString(File.ReadAllBytes(file))[..8]);
        Assert.Equal(12, new FileInfo(file).Length);
    }

    [Fact]
    public void AFileTheCardProtectsShowsTheReadFailureInsteadOfContent()
    {
        Assert.Contains("FileType: | Key file", Open("icon-F1C6 Internal EF (records)"));
        string screen = app.Host.Command("tap Content");
        app.Host.Command("tap OK");
        Assert.Contains("Read file fail card status", screen);
        Assert.DoesNotContain("00000000 |", screen);
    }

    /// <summary>Opens the file browser at the master file and taps the file's button.</summary>
    private string Open(string button)
    {
        string screen = app.Host.Command("menu File browser");
        if (!screen.Contains("\\MasterFile\\\n"))
            screen = app.Host.Command("tap ...");
        return app.Host.Command("tap " + Regex.Match(screen, @"\[(\d+)\] """ + Regex.Escape(button) + @"""").Groups[1].Value);
    }
}
