using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

namespace Melravel.Tests
{
    /// <summary>
    /// A player's session as the tests drive it: the API stand-in (own port), the gta_sa stand-in
    /// (own WINSTUB_DIR and HOME) and the built binder, copied into a folder of its own with a
    /// Settings.ini ([Update] Url at the API stand-in, [Debug] Log = 1). The tests type on the
    /// game's console and read what the game, the API and the binder's log print.
    /// </summary>
    internal sealed class BinderRun : IDisposable
    {
        /// <summary>The folder of the built tests (the runner keeps them in its own domain).</summary>
        public static readonly string Bin = Path.GetDirectoryName(typeof(BinderRun).Assembly.Location);
        public static readonly string Root = Path.GetFullPath(Path.Combine(Bin, "../../../../.."));
        public static readonly Encoding Ansi = Encoding.GetEncoding(1252);

        public readonly string Dir, Home, WinstubDir;
        public readonly int Port;
        public Process Game, Binder, Api;
        /// <summary>Extra environment of the processes started after it is set (e.g. TZ).</summary>
        public readonly Dictionary<string, string> Env = new Dictionary<string, string>();
        private readonly Output _game = new Output(), _api = new Output(), _binderOut = new Output();
        private int _logSeen;

        /// <param name="settings">Lines added to Settings.ini.</param>
        /// <param name="game">Start the game stand-in first.</param>
        /// <param name="binder">Start the binder (and wait for its start in the log).</param>
        public BinderRun(string settings = "", bool game = true, bool binder = true, string updates = null)
        {
            var top = Path.Combine(Path.GetTempPath(), "melravel-test-" + Guid.NewGuid().ToString("N").Substring(0, 8));
            Dir = Path.Combine(top, "binder");
            Home = Path.Combine(top, "home");
            WinstubDir = Path.Combine(top, "winstub");
            Directory.CreateDirectory(Dir);
            Directory.CreateDirectory(Home);
            Directory.CreateDirectory(WinstubDir);
            foreach (var f in new[] { "Melravel.exe", "Melravel.pdb" })
                File.Copy(Path.Combine(Bin, f), Path.Combine(Dir, f));
            Port = FreePort();
            File.WriteAllText(Path.Combine(Dir, "Settings.ini"),
                "[Update]\r\nUrl=http://127.0.0.1:" + Port + "/\r\nSoundUrl=http://127.0.0.1:" + Port + "/sounds/\r\n"
                + "[Debug]\r\nLog=1\r\n" + settings.Replace("\n", "\r\n").Replace("\r\r", "\r") + "\r\n", Ansi);

            var args = Path.Combine(Root, "stubs/api/server.py") + " " + Port + (updates != null ? " --updates " + updates : "");
            Api = Start("python3", "-u " + args, _api);
            _api.WaitFor("ready", 10000);
            if (game) StartGame();
            if (binder) StartBinder();
        }

        public void StartGame()
        {
            Game = Start(Path.Combine(Root, "stubs/bin/gta_sa"), "", _game, redirectInput: true);
            _game.WaitFor("gta_sa bereit", 10000);
        }

        public void StartBinder(string arguments = "")
        {
            Binder = Start("mono", Path.Combine(Dir, "Melravel.exe") + " " + arguments, _binderOut);
            var seen = _logSeen;
            WaitForLog("Binder gestartet");
            _logSeen = seen;
        }

        private Process Start(string file, string arguments, Output output, bool redirectInput = false)
        {
            var psi = new ProcessStartInfo(file, arguments)
            {
                UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true,
                RedirectStandardInput = redirectInput, WorkingDirectory = Dir,
                StandardOutputEncoding = Encoding.UTF8, StandardErrorEncoding = Encoding.UTF8,
            };
            psi.EnvironmentVariables["HOME"] = Home;
            psi.EnvironmentVariables["WINSTUB_DIR"] = WinstubDir;
            psi.EnvironmentVariables["http_proxy"] = "";
            foreach (var e in Env) psi.EnvironmentVariables[e.Key] = e.Value;
            var p = new Process { StartInfo = psi };
            p.OutputDataReceived += (_, e) => { if (e.Data != null) output.Add(e.Data); };
            p.ErrorDataReceived += (_, e) => { if (e.Data != null) output.Add(e.Data); };
            p.Start();
            p.BeginOutputReadLine();
            p.BeginErrorReadLine();
            return p;
        }

        /// <summary>Runs the binder with arguments (e.g. --selftest) to its end; gives its exit code.</summary>
        public int RunToEnd(string arguments, int ms = 60000)
        {
            var p = Start("mono", Path.Combine(Dir, "Melravel.exe") + " " + arguments, _binderOut);
            if (!p.WaitForExit(ms)) { p.Kill(); throw new TimeoutException(arguments + "\n" + BinderOutput); }
            p.WaitForExit();
            return p.ExitCode;
        }

        /// <summary>One line on the game stand-in's console (see README).</summary>
        public void Console(string line)
        {
            Game.StandardInput.Write(line + "\n");
            Game.StandardInput.Flush();
        }

        /// <summary>The player types a line into the chat and presses Enter.</summary>
        public void Say(string text) => Console("say " + text);

        /// <summary>Next game output line (after the last one waited for) that matches.</summary>
        public string WaitForGame(string pattern, int ms = 10000) => _game.WaitFor(pattern, ms);
        public bool GameShows(string pattern, int ms) => _game.TryWaitFor(pattern, ms) != null;
        public string GameText => _game.All;
        public string WaitForApi(string pattern, int ms = 10000) => _api.WaitFor(pattern, ms);
        public string ApiText => _api.All;
        public string BinderOutput => _binderOut.All;
        /// <summary>Next line of the binder's output (and of a game it started) that matches.</summary>
        public string WaitForBinder(string pattern, int ms = 10000) => _binderOut.WaitFor(pattern, ms);

        public string LogPath => Path.Combine(Dir, "keybinder.log");
        public string LogText => File.Exists(LogPath) ? File.ReadAllText(LogPath) : "";

        /// <summary>Waits for a new keybinder.log line that matches.</summary>
        public string WaitForLog(string pattern, int ms = 20000)
        {
            var end = DateTime.UtcNow.AddMilliseconds(ms);
            var regex = new Regex(pattern);
            do
            {
                var lines = LogText.Split('\n');
                for (int i = _logSeen; i < lines.Length - 1; i++)
                    if (regex.IsMatch(lines[i])) { _logSeen = i + 1; return lines[i]; }
                Thread.Sleep(100);
            } while (DateTime.UtcNow < end);
            throw new TimeoutException("keybinder.log: " + pattern + "\n" + LogText + "\n" + BinderOutput + "\n--- game:\n" + GameText);
        }

        /// <summary>Waits until the binder has greeted in the game's chat (connected).</summary>
        public void WaitConnected() => WaitForGame("aktiv\\. Befehle", 15000);

        /// <summary>
        /// Waits until the start's sound downloads are done: Mono does not end a binder (restart,
        /// exit) while a download runs on its thread pool.
        /// </summary>
        public void WaitForDownloads()
        {
            var last = Path.Combine(Dir, "Files", "Audiodateien", "hitsound.wav");
            for (int i = 0; i < 200 && !File.Exists(last); i++) Thread.Sleep(100);
            Thread.Sleep(200);
        }

        public string Ini(string section, string key, string file = "Settings.ini")
        {
            string current = null;
            if (!File.Exists(Path.Combine(Dir, file))) return null;
            foreach (var raw in File.ReadAllLines(Path.Combine(Dir, file), Ansi))
            {
                var line = raw.Trim();
                if (line.StartsWith("[")) current = line.Trim('[', ']');
                else if (current != null && current.Equals(section, StringComparison.OrdinalIgnoreCase)
                         && line.StartsWith(key + "=", StringComparison.OrdinalIgnoreCase))
                    return line.Substring(key.Length + 1);
            }
            return null;
        }

        public string ChatLogPath => Path.Combine(Home, "GTA San Andreas User Files", "SAMP", "chatlog.txt");

        public static string Get(string url)
        {
            using (var web = new WebClient { Encoding = Encoding.UTF8 }) return web.DownloadString(url);
        }

        private static int FreePort()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            var port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }

        public void Dispose()
        {
            foreach (var p in new[] { Binder, Game, Api })
            {
                try { if (p != null && !p.HasExited) { p.Kill(); p.WaitForExit(5000); } } catch (Exception) { }
            }
            // A binder restarted by itself or a game started by /relog is no child of ours.
            foreach (var name in new[] { "gta_sa" })
                foreach (var p in Process.GetProcessesByName(name)) { try { p.Kill(); } catch (Exception) { } }
            // Nor is a binder started by /neustart, an update or the menu: its command line holds Dir.
            foreach (var proc in Directory.GetDirectories("/proc"))
            {
                try
                {
                    if (int.TryParse(Path.GetFileName(proc), out int pid) && pid != Process.GetCurrentProcess().Id
                        && File.ReadAllText(Path.Combine(proc, "cmdline")).Contains(Dir))
                        Process.GetProcessById(pid).Kill();
                }
                catch (Exception) { }
            }
            try { Directory.Delete(Path.GetDirectoryName(Dir), true); } catch (Exception) { }
        }

        /// <summary>Collected output lines with a read cursor.</summary>
        private sealed class Output
        {
            private readonly List<string> _lines = new List<string>();
            private int _seen;

            public void Add(string line) { lock (_lines) { _lines.Add(line); Monitor.PulseAll(_lines); } }
            public string All { get { lock (_lines) return string.Join("\n", _lines); } }

            public string TryWaitFor(string pattern, int ms)
            {
                var regex = new Regex(pattern);
                var end = DateTime.UtcNow.AddMilliseconds(ms);
                lock (_lines)
                {
                    for (var i = _seen; ; )
                    {
                        for (; i < _lines.Count; i++)
                            if (regex.IsMatch(_lines[i])) { _seen = i + 1; return _lines[i]; }
                        var left = end - DateTime.UtcNow;
                        if (left <= TimeSpan.Zero) return null;
                        Monitor.Wait(_lines, left);
                    }
                }
            }

            public string WaitFor(string pattern, int ms)
                => TryWaitFor(pattern, ms) ?? throw new TimeoutException("no line /" + pattern + "/ in:\n" + All);
        }
    }
}
