using System;
using System.IO;
using System.Net;
using System.Reflection;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace Melravel.Keybinder.App
{
    /// <summary>
    /// Self-update and the ingame menu DLL. The update source ([Update] Url) holds
    /// version.txt (newest binder version), Melravel.exe (newest binder),
    /// ingame-version.txt (version of the newest menu DLL) and MelravelIngame.dll.
    /// </summary>
    internal static class Updater
    {
        private const string VersionFile = "version.txt";
        private const string ExeFile = "Melravel.exe";
        private const string IngameDll = "MelravelIngame.dll";
        /// <summary>
        /// Kept beside the DLL as a copy of the source's file, so it tells which version the DLL
        /// beside the exe has.
        /// </summary>
        private const string IngameVersionFile = "ingame-version.txt";

        private static readonly object IngameLock = new object();
        private static string _pendingFile;

        /// <summary>Version of the running binder.</summary>
        public static Version Current => Assembly.GetExecutingAssembly().GetName().Version;

        /// <summary>Version of the downloaded, not yet installed binder, or null.</summary>
        public static string Pending { get; private set; }

        private static string Directory => AppDomain.CurrentDomain.BaseDirectory;

        /// <summary>
        /// True when text (e.g. the content of version.txt) is a version above current. A single
        /// number is the major version; anything that is not a version is not newer.
        /// </summary>
        public static bool IsNewer(string text, Version current)
        {
            var version = Parse(text);
            return version != null && version > Normalize(current);
        }

        /// <summary>The version offered at the update source when it is newer, else null.</summary>
        public static async Task<string> CheckAsync(string url)
        {
            if (string.IsNullOrEmpty(url)) return null;
            var text = await Api.GetAsync(Source(url, VersionFile)).ConfigureAwait(false);
            return text != null && IsNewer(text, Current) ? text.Trim() : null;
        }

        /// <summary>Downloads the new binder beside the running one and sets Pending.</summary>
        public static async Task<bool> DownloadAsync(string url, string version)
        {
            var target = Application.ExecutablePath + ".new";
            try
            {
                using (var web = NewClient())
                    await web.DownloadFileTaskAsync(Source(url, ExeFile), target).ConfigureAwait(false);
                _pendingFile = target;
                Pending = version;
                Log.Info("Update " + version + " heruntergeladen");
                return true;
            }
            catch (Exception ex)
            {
                Log.Info("Update " + version + " konnte nicht geladen werden: " + ex.Message);
                TryDelete(target);
                return false;
            }
        }

        /// <summary>
        /// Puts the downloaded binder in place of the running exe (Windows lets a running exe be
        /// renamed) and starts it through Program.Restart.
        /// </summary>
        public static bool InstallNow()
        {
            var file = _pendingFile;
            if (file == null || !File.Exists(file))
            {
                Log.Info("Update: keine heruntergeladene Version vorhanden");
                return false;
            }
            var exe = Application.ExecutablePath;
            var old = exe + ".old";
            try
            {
                // Left over from the previous update, whose process has ended since.
                if (File.Exists(old)) File.Delete(old);
                File.Move(exe, old);
                try { File.Move(file, exe); }
                catch
                {
                    // Put the running binder back, so the next start still finds it.
                    File.Move(old, exe);
                    throw;
                }
            }
            catch (Exception ex)
            {
                Log.Error("Update installieren", ex);
                return false;
            }
            Log.Info("Update " + Pending + " installiert");
            _pendingFile = null;
            Pending = null;
            Program.Restart();
            return true;
        }

        /// <summary>
        /// Fetches MelravelIngame.dll beside the exe when it is missing or older than the one at
        /// the update source. Never throws; failures are logged.
        /// </summary>
        public static void EnsureIngameDll(string url)
        {
            if (string.IsNullOrEmpty(url)) return;
            // Called from the start, from each new game session and from the menu window, possibly
            // at the same time.
            lock (IngameLock)
            {
                var dll = Path.Combine(Directory, IngameDll);
                var versionFile = Path.Combine(Directory, IngameVersionFile);
                var staging = dll + ".download";
                try
                {
                    // Without the source's version text a present DLL is kept, a missing one is
                    // still fetched.
                    string remote = null;
                    using (var web = NewClient())
                    {
                        try { remote = web.DownloadString(Source(url, IngameVersionFile)).Trim(); }
                        catch (WebException) { }
                    }
                    var local = File.Exists(versionFile) ? Parse(File.ReadAllText(versionFile)) : null;
                    if (File.Exists(dll) && !IsNewer(remote, local ?? new Version(0, 0))) return;

                    using (var web = NewClient())
                        web.DownloadFile(Source(url, IngameDll), staging);
                    if (File.Exists(dll))
                    {
                        // A DLL loaded by GTA or the menu window cannot be deleted, but renamed.
                        var old = dll + ".old";
                        TryDelete(old);
                        File.Move(dll, old);
                    }
                    File.Move(staging, dll);
                    if (remote != null) File.WriteAllText(versionFile, remote);
                    Log.Info("Ingame-Menü geladen" + (remote != null ? ": Version " + remote : ""));
                }
                catch (Exception ex)
                {
                    Log.Info("Ingame-Menü konnte nicht aktualisiert werden: " + ex.Message);
                    TryDelete(staging);
                }
            }
        }

        private static WebClient NewClient()
        {
            var web = new WebClient();
            web.Headers[HttpRequestHeader.UserAgent] = Api.UserAgent;
            return web;
        }

        private static string Source(string url, string name) => url.TrimEnd('/') + "/" + name;

        /// <summary>"4.6.5" or "5" (= 5.0); null for anything else.</summary>
        private static Version Parse(string text)
        {
            text = (text ?? "").Trim();
            if (text.Length > 0 && text.IndexOf('.') < 0) text += ".0";
            Version version;
            return Version.TryParse(text, out version) ? Normalize(version) : null;
        }

        /// <summary>Missing parts count as 0, so 4.6.4 equals 4.6.4.0.</summary>
        private static Version Normalize(Version v)
            => new Version(v.Major, v.Minor, Math.Max(v.Build, 0), Math.Max(v.Revision, 0));

        private static void TryDelete(string path)
        {
            try { File.Delete(path); }
            catch (IOException) { }
            catch (UnauthorizedAccessException) { }
        }
    }
}
