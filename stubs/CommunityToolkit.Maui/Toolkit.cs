// Stand-in for CommunityToolkit.Maui's converters, Toast and IFileSaver: only what CardManager calls.
using System.Globalization;
using CommunityToolkit.Maui.Core;
using Microsoft.Maui.Controls;

namespace CommunityToolkit.Maui.Converters
{
    public class IsNotNullConverter : IValueConverter
    {
        public object Convert(object? value, Type targetType, object? parameter, CultureInfo culture) => value != null;
        public object ConvertBack(object? value, Type targetType, object? parameter, CultureInfo culture) => throw new NotSupportedException();
    }

    public class InvertedBoolConverter : IValueConverter
    {
        public object Convert(object? value, Type targetType, object? parameter, CultureInfo culture) => !(bool)value!;
        public object ConvertBack(object? value, Type targetType, object? parameter, CultureInfo culture) => !(bool)value!;
    }
}

namespace CommunityToolkit.Maui.Core
{
    public enum ToastDuration { Short, Long }

    public interface IToast
    {
        Task Show(CancellationToken token = default);
    }
}

namespace CommunityToolkit.Maui.Alerts
{
    /// <summary>A short message; the host shows the messages that were made to show.</summary>
    public class Toast : IToast
    {
        public static List<string> Shown { get; } = new();

        public string Text { get; private init; } = "";

        /// <summary>
        /// The duration is ignored in this stub, while the toolkit uses it for how long the toast
        /// stays on screen.
        /// </summary>
        public static IToast Make(string message, ToastDuration duration = ToastDuration.Short) => new Toast { Text = message };

        public Task Show(CancellationToken token = default)
        {
            lock (Shown) Shown.Add(Text);
            return Task.CompletedTask;
        }
    }
}

namespace CommunityToolkit.Maui.Storage
{
    public interface IFileSaver
    {
        Task<FileSaverResult> SaveAsync(string fileName, Stream stream, CancellationToken cancellationToken = default);
    }

    public record FileSaverResult(string? FilePath, Exception? Exception)
    {
        public bool IsSuccessful => Exception == null;
    }

    /// <summary>Writes the stream into Folder (the folder a user would pick), under the suggested name.</summary>
    public class FileSaver : IFileSaver
    {
        public static IFileSaver Default { get; } = new FileSaver();

        public static string Folder { get; set; } = Environment.CurrentDirectory;

        /// <summary>Writes at once, so the file is closed when the caller goes on.</summary>
        public Task<FileSaverResult> SaveAsync(string fileName, Stream stream, CancellationToken cancellationToken = default)
        {
            try
            {
                // Writes straight into Folder without a dialog and never checks the token, unlike
                // the toolkit, which asks the user where to save.
                string path = Path.Combine(Folder, fileName);
                using (var file = File.Create(path))
                    stream.CopyTo(file);
                return Task.FromResult(new FileSaverResult(path, null));
            }
            catch (Exception ex)
            {
                return Task.FromResult(new FileSaverResult(null, ex));
            }
        }
    }
}
