using System;
using System.IO;
using Melravel.Keybinder.Config;

namespace Melravel.Keybinder.App
{
    /// <summary>
    /// Collects the binder's own events, for bug reports. The file is written only while
    /// Settings.ini has [Debug] Log = 1; at start it is deleted when logging is off or
    /// the file is larger than 1 MB.
    /// </summary>
    internal static class Log
    {
        private static readonly object Lock = new object();
        private static string? _file;

        /// <summary>Raised for every written line.</summary>
        public static event Action<string>? Written;

        public static bool FileEnabled(string directory)
            => new IniFile(Path.Combine(directory, "Settings.ini")).Read("Debug", "Log", "0").Trim() == "1";

        public static void Init(string directory, bool forceFile = false)
        {
            var path = Path.Combine(directory, "keybinder.log");
            var keep = forceFile || FileEnabled(directory);
            try
            {
                // The 1 MB limit is applied only here, at start.
                if (File.Exists(path) && (!keep || new FileInfo(path).Length > 1 * 1024 * 1024))
                    File.Delete(path);
            }
            catch (IOException) { }
            catch (UnauthorizedAccessException) { }
            // With _file null, Write skips the file but still raises Written.
            _file = keep ? path : null;
        }

        public static void Info(string message) => Write("INFO ", message);
        public static void Error(string message) => Write("FEHLER", message);
        public static void Error(string message, Exception ex) => Write("FEHLER", message + ": " + ex);

        private static void Write(string level, string message)
        {
            var line = $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} {level} {message}";
            lock (Lock)
            {
                if (_file != null)
                {
                    try { File.AppendAllText(_file, line + Environment.NewLine); }
                    catch (IOException) { }
                    catch (UnauthorizedAccessException) { }
                }
            }
            // Raised outside the lock, so a slow subscriber does not block other writers. It runs
            // on the writing thread.
            Written?.Invoke(line);
        }
    }
}
