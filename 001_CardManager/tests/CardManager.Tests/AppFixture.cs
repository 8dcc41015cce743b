using MauiHost;
using Xunit;

namespace CardManager.Tests;

/// <summary>
/// The app, started once for all tests of the "App" collection as the host starts it (MauiProgram.CreateMauiApp,
/// window, shell), with the virtual TCOS 3 card in reader 0 and the TCOS 4 card in reader 1 (run-maui.sh).
/// A test drives it with the host's commands: Host.Command("menu PIN handling") returns the screen as text.
/// </summary>
public class AppFixture
{
    public const string Tcos3Reader = "Virtual PCD 00 00", Tcos4Reader = "Virtual PCD 00 01";

    public Host Host { get; } = Host.Start(Path.Combine(Path.GetTempPath(), $"cardmanager-test-{Environment.ProcessId}.json"));
}

[CollectionDefinition("App")]
public class AppCollection : ICollectionFixture<AppFixture>
{
}
