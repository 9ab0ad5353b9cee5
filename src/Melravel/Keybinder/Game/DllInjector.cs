using System;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Text;

namespace Melravel.Keybinder.Game
{
    /// <summary>
    /// Loads a DLL into the game: LoadLibraryW runs on a remote thread with the path as its
    /// argument.
    /// </summary>
    internal static class DllInjector
    {
        private const uint TimeoutMs = 10000;

        /// <summary>
        /// Null when the DLL is loaded in the game (already before or now), else the reason in
        /// German.
        /// </summary>
        public static string EnsureLoaded(ProcessMemory memory, string dllPath)
        {
            if (IsLoaded(memory.ProcessId, Path.GetFileName(dllPath))) return null;
            if (!File.Exists(dllPath)) return "Datei nicht gefunden: " + dllPath;

            // kernel32 liegt in jedem Prozess an derselben Adresse.
            var loadLibrary = Native.GetProcAddress(Native.GetModuleHandle("kernel32.dll"), "LoadLibraryW");
            if (loadLibrary == IntPtr.Zero) return "LoadLibraryW nicht gefunden";

            var path = Encoding.Unicode.GetBytes(Path.GetFullPath(dllPath) + "\0");
            var block = memory.Allocate(path.Length);
            var running = false;
            try
            {
                memory.Write(block, path);
                if (!memory.RunThread(ProcessMemory.Address(loadLibrary), block, TimeoutMs, out var module))
                {
                    // The thread may still read the path, so its memory stays.
                    running = true;
                    return "Zeitüberschreitung beim Laden im Spiel";
                }
                return module == 0 ? "Das Spiel konnte die DLL nicht laden (LoadLibraryW fehlgeschlagen)" : null;
            }
            finally
            {
                if (!running) memory.Free(block);
            }
        }

        private static bool IsLoaded(int processId, string fileName)
        {
            try
            {
                using (var process = Process.GetProcessById(processId))
                {
                    foreach (ProcessModule module in process.Modules)
                    {
                        if (string.Equals(module.ModuleName, fileName, StringComparison.OrdinalIgnoreCase)) return true;
                    }
                }
            }
            catch (Exception ex) when (ex is ArgumentException || ex is InvalidOperationException || ex is Win32Exception)
            {
                // Module nicht lesbar: dann wird geladen; ein zweites LoadLibraryW schadet nicht.
            }
            return false;
        }
    }
}
