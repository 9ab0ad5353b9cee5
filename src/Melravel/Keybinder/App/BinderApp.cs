/*
 * Builds and runs the keybinder around one shared context object. The constructor fills that
 * context with the game connection, SA-MP client, chat, stats, settings and input interceptor,
 * hands it to every feature, and keeps the disposable features for shutdown. Start publishes the
 * binder directory through a named shared-memory block, installs the interceptor, and starts the
 * chat log reader, a one-second connection poll and a Settings.ini watcher. It then fetches the
 * ingame DLL and any missing sounds on a background task. Each poll updates the window status, and
 * the first poll with SA-MP ready greets the player once per game session. Settings edits are
 * debounced and reloaded only when a content hash that ignores counter entries changes.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.IO.MemoryMappedFiles;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using Melravel.Keybinder.Chat;
using Melravel.Keybinder.Commands;
using Melravel.Keybinder.Config;
using Melravel.Keybinder.Features;
using Melravel.Keybinder.Game;
using Melravel.Keybinder.Input;
using Melravel.Keybinder.Samp;
using Melravel.Keybinder.Stats;

namespace Melravel.Keybinder.App
{
    /// <summary>
    /// Ties everything together: attaches to GTA:SA:MP, builds the feature set and reacts
    /// to connection changes.
    /// </summary>
    internal sealed class BinderApp : IDisposable
    {
        /// <summary>
        /// File name resolved against the binder's base directory both when injecting into GTA and
        /// when checking for an update.
        /// </summary>
        private const string IngameDll = "MelravelIngame.dll";

        private readonly MainForm _form;
        private readonly GameConnection _game = new GameConnection();
        private readonly BinderContext _ctx;
        private readonly ChatCommandInterceptor _interceptor;
        /// <summary>
        /// Kept as a field, like _hotkeys, because the settings reload callback notifies both after
        /// Settings.ini is reloaded.
        /// </summary>
        private readonly OverlayFeature? _overlay;
        private readonly HotkeyFeature? _hotkeys;
        /// <summary>
        /// Dispose only disposes what is added here; features that are constructed but not added
        /// are never disposed by this class.
        /// </summary>
        private readonly List<IDisposable> _features = new List<IDisposable>();
        private readonly System.Windows.Forms.Timer _connectionTimer;
        private readonly FileSystemWatcher _settingsWatcher;
        /// <summary>
        /// One-shot timer created disarmed; each watcher event re-arms it to fire 400 ms later, so
        /// it never repeats on its own.
        /// </summary>
        private readonly Timer _settingsReload;
        /// <summary>
        /// Set after the greeting in UpdateConnection and cleared only on Disconnected, so each new
        /// game session is greeted exactly once.
        /// </summary>
        private bool _greeted;
        /// <summary>
        /// Hash of the last loaded Settings.ini content, compared by the reload callback; null when
        /// the file could not be read.
        /// </summary>
        private string? _lastSettingsHash;

        public BinderApp(MainForm form, Settings settings, IniFile ini)
        {
            _form = form;
            var baseDir = AppDomain.CurrentDomain.BaseDirectory;

            var samp = new SampClient(_game);
            var player = new GameState(_game);
            var commands = new CommandRouter();
            var stats = new StatsStore(ini);
            // Created before the context because both Keys and Input use the same interceptor
            // instance.
            _interceptor = new ChatCommandInterceptor(_game, samp, commands);

            _ctx = new BinderContext
            {
                Game = _game,
                Samp = samp,
                Player = player,
                Players = new PlayerList(_game),
                Chat = new ChatOutput(samp, settings),
                ChatLog = new ChatLogReader(ChatLogReader.DefaultPath),
                Commands = commands,
                Settings = settings,
                Ini = ini,
                Stats = stats,
                Inventory = new InventoryStore(new IniFile(Path.Combine(baseDir, "asyncstats.ini"))),
                Placeholders = new Placeholders(samp, player, stats, ini),
                Keys = new KeyPrompt(_interceptor, () => _interceptor.GameInForeground && !samp.IsChatOpen),
                Input = _interceptor,
                State = new BinderState(),
                Directory = baseDir,
            };

            // Constructed without keeping a reference, so whatever they hook up through the
            // context stays alive and Dispose never reaches them.
            new InfoFeature(_ctx);
            new InventoryFeature(_ctx);
            new ChatEventsFeature(_ctx);
            // Kept in a local because SystemsFeature receives its AutoFishAsync and CookAllAsync
            // methods.
            var fishing = new FishingFeature(_ctx); _features.Add(fishing);
            _features.Add(new TimersFeature(_ctx));
            _features.Add(new KillFeature(_ctx));
            _features.Add(new CombatFeature(_ctx));
            _features.Add(new LottoReminderFeature(_ctx));
            _overlay = new OverlayFeature(_ctx);
            _features.Add(_overlay);
            // One AutoHealFeature instance is shared by HotkeyFeature, SystemsFeature and
            // StatsFeature.
            var autoHeal = new AutoHealFeature(_ctx);
            _features.Add(autoHeal);
            _hotkeys = new HotkeyFeature(_ctx, autoHeal, new CountdownFeature(_ctx));
            // Both callbacks are evaluated when the menu opens, so the menu sees the current
            // player name and update URL, not the values at startup.
            MenuWindow.PlayerName = () => _ctx.Samp.PlayerName;
            MenuWindow.UpdateUrl = () => _ctx.Settings.UpdateUrl;
            var systems = new SystemsFeature(_ctx, autoHeal, fishing.AutoFishAsync, fishing.CookAllAsync);
            _features.Add(systems);
            // The field is declared further down; its StartupFps is called with the first greeting
            // of a session.
            _commands = new CommandsFeature(_ctx, systems, new BusFeature(_ctx));
            _features.Add(_commands);
            _features.Add(new StatsFeature(_ctx, autoHeal));
            _features.Add(new OnlineFeature(_ctx));
            _features.Add(new SprayMapFeature(_ctx));
            _features.Add(new ZoneMapFeature(_ctx));
            _features.Add(new UpdateFeature(_ctx));

            // Raised by _game.Refresh inside UpdateConnection; the ingame menu is injected only
            // when the setting allows it.
            _game.Connected += s =>
            {
                Log.Info($"Mit GTA verbunden (PID {s.Memory.ProcessId}, SA-MP {s.SampVersionName})");
                if (settings.IngameEnabled) LoadIngameMenu(s, settings.UpdateUrl);
            };
            _game.Disconnected += () =>
            {
                _greeted = false;
                Log.Info("GTA wurde beendet");
            };

            // WinForms timer: ticks arrive through the message loop of the creating thread, so
            // UpdateConnection runs there rather than on a pool thread.
            _connectionTimer = new System.Windows.Forms.Timer { Interval = 1000 };
            _connectionTimer.Tick += (_, _) => UpdateConnection();

            // Runs on a thread-pool thread. A null hash (unreadable file) or an unchanged hash
            // skips the reload, so writes that only touch counter sections or keys cause no
            // reload.
            _settingsReload = new Timer(_ =>
            {
                var hash = SettingsHash(ini.Path);
                if (hash == null || hash == _lastSettingsHash) return;
                _lastSettingsHash = hash;
                settings.Load();
                _overlay?.SettingsChanged();
                _hotkeys?.Reload();
                Log.Info("Einstellungen neu geladen");
            }, null, Timeout.Infinite, Timeout.Infinite);
            // Watches only Settings.ini in the base directory, for size and last-write changes;
            // events start flowing once Start enables them.
            _settingsWatcher = new FileSystemWatcher(baseDir, "Settings.ini")
                { NotifyFilter = NotifyFilters.Size | NotifyFilters.LastWrite };
            // Every Changed event pushes the deadline back to 400 ms, so a burst of events from
            // one save gives one reload after the last event.
            _settingsWatcher.Changed += (_, _) => _settingsReload.Change(400, Timeout.Infinite);
            // Baseline hash, so the first watcher event after startup does not reload settings
            // that have not changed.
            _lastSettingsHash = SettingsHash(ini.Path);
        }

        // Counter sections and keys never change what the binder does and must not
        // trigger a settings reload.
        private static readonly string[] CounterKeys =
            { "killsPaintball=", "deathsPaintball=", "maxstreakPaintball=" };

        /// <summary>
        /// Matches any section whose name starts with "Stats", or is exactly "Hitman" or
        /// "Busfahrer", ignoring case.
        /// </summary>
        private static bool IsCounterSection(string name)
            => name.StartsWith("Stats", StringComparison.OrdinalIgnoreCase)
            || name.Equals("Hitman", StringComparison.OrdinalIgnoreCase)
            || name.Equals("Busfahrer", StringComparison.OrdinalIgnoreCase);

        /// <summary>Fingerprint of Settings.ini (counter sections and keys excluded).</summary>
        private static string? SettingsHash(string path)
        {
            // Each trimmed line is checked in turn. A header line sets skip for itself and every
            // line until the next header: "[Hitman]" skips its own line and "kills=5" below it,
            // and "[Keys]" turns skipping off again. Lines starting with a counter key are skipped
            // in any section. The kept lines are joined with '\n', hashed with SHA-1 and
            // Base64-encoded, so changes in indentation or line endings alone do not change the
            // result.
            try
            {
                var all = File.ReadAllLines(path);
                var sb = new StringBuilder();
                var skip = false;
                foreach (var raw in all)
                {
                    var line = raw.Trim();
                    if (line.StartsWith("[") && line.EndsWith("]"))
                        skip = IsCounterSection(line.Substring(1, line.Length - 2));
                    if (skip || Array.Exists(CounterKeys, k => line.StartsWith(k, StringComparison.OrdinalIgnoreCase))) continue;
                    sb.Append(line).Append('\n');
                }
                using var sha = SHA1.Create();
                return Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(sb.ToString())));
            }
            catch (IOException) { return null; }
            catch (UnauthorizedAccessException) { return null; }
        }

        /// <summary>
        /// Session-local ("Local\") name under which the ingame DLL inside GTA opens the block.
        /// </summary>
        public const string DirMapName = "Local\\MelravelBinderDir";
        /// <summary>
        /// Held open until Dispose, because a named mapping without a backing file exists only
        /// while some handle to it is open.
        /// </summary>
        private MemoryMappedFile? _dirMap;

        /// <summary>
        /// The ingame menu reads the binder's directory from here, because the DLL runs
        /// inside the GTA process, not next to the binder.
        /// </summary>
        private void PublishDirectory()
        {
            try
            {
                // Normalized to an absolute path ending in a backslash, then encoded as UTF-16
                // with a terminating NUL.
                var path = Path.GetFullPath(AppDomain.CurrentDomain.BaseDirectory);
                if (!path.EndsWith("\\")) path += "\\";
                var data = Encoding.Unicode.GetBytes(path + "\0");
                // The block is 1024 bytes, but at most 1022 bytes are copied, leaving the last two
                // bytes untouched. A 600-character path (1202 bytes) is cut to 511 characters and
                // then relies on those untouched bytes as its terminator.
                _dirMap = MemoryMappedFile.CreateOrOpen(DirMapName, 1024);
                using var view = _dirMap.CreateViewAccessor(0, 1024);
                view.WriteArray(0, data, 0, Math.Min(data.Length, 1022));
            }
            catch (Exception ex) { Log.Error("Binder-Ordner fuer das Ingame-Menue", ex); }
        }

        /// <summary>
        /// PublishDirectory runs first because UpdateConnection can raise Connected, which starts
        /// injection of the DLL that reads the mapping. UpdateConnection is also called once
        /// directly so the status shows at once instead of after the first one-second tick.
        /// </summary>
        public void Start()
        {
            PublishDirectory();
            _interceptor.Install();
            _ctx.ChatLog.Start();
            _connectionTimer.Start();
            _settingsWatcher.EnableRaisingEvents = true;
            UpdateConnection();
            Log.Info("Binder gestartet, " + ChatLogReader.DefaultPath);
            // Network work runs on a pool thread so Start returns without waiting for the DLL
            // update or the sound downloads.
            Task.Run(() =>
            {
                Updater.EnsureIngameDll(_ctx.Settings.UpdateUrl);
                DownloadMissingFiles(_ctx.Directory);
            });
            // Uses the commands registered by the features built in the constructor.
            WriteCommandList();
        }

        /// <summary>
        /// Writes every real chat command to Files/befehle.txt (the range variant of /l
        /// is written once), so the binder menu can display them later.
        /// </summary>
        private void WriteCommandList()
        {
            // Commands are written in the order List yields them. Every key matching "/l" plus
            // digits, such as "/l7", collapses into the one fixed line, placed where the first
            // match appears. Every other command becomes "key<TAB>description". The file is
            // written as UTF-8 without BOM, and failures are logged, not thrown.
            try
            {
                var lines = new List<string>();
                var bus = false;
                foreach (var kv in _ctx.Commands.List())
                {
                    if (Regex.IsMatch(kv.Key, @"^/l\d+$"))
                    {
                        if (!bus) lines.Add("/l1 – /l21\tBuslinie 1 bis 21 wählen");
                        bus = true;
                    }
                    else lines.Add(kv.Key + "\t" + kv.Value);
                }
                var fileDir = Path.Combine(_ctx.Directory, "Files");
                Directory.CreateDirectory(fileDir);
                File.WriteAllLines(Path.Combine(fileDir, "befehle.txt"), lines,
                    new UTF8Encoding(false));
            }
            catch (Exception ex) { Log.Error("Befehlsliste schreiben", ex); }
        }

        /// <summary>
        /// Reports one of three states: no game process ("Warte ..."), game found but SA-MP not yet
        /// available, or connected. Only the connected state passes ok = true; for a player named
        /// Max it reads "Verbunden: SA-MP &lt;version&gt; | Max".
        /// </summary>
        private void UpdateConnection()
        {
            _game.Refresh();
            var session = _game.Current;
            if (session == null)
            {
                _form.SetStatus("Warte auf GTA:SA:MP ...", false);
                return;
            }
            if (!_ctx.Samp.IsAvailable)
            {
                _form.SetStatus("GTA gefunden, SA-MP laedt noch ...", false);
                return;
            }
            var name = _ctx.Samp.PlayerName;
            _form.SetStatus($"Verbunden: SA-MP {session.SampVersionName}" + (name.Length > 0 ? $" | {name}" : ""), true);

            // The greeting is sent only once SA-MP is available, so it can reach the chat.
            if (!_greeted)
            {
                _greeted = true;
                _ctx.Chat.Info("MELRAVEL-Binder {S}" + InfoFeature.Version + "{P} aktiv. Befehle: {S}/cshilfe{P}, Ingame-Menü: {S}" + _ctx.Settings.MenuKey);
                _commands.StartupFps();
            }
        }

        /// <summary>
        /// Called from the Connected handler; the download and injection run on a pool thread so
        /// the connection poll is not held up. EnsureLoaded returns null on success or an error
        /// text, and both outcomes are logged.
        /// </summary>
        private static void LoadIngameMenu(GameSession session, string updateUrl)
        {
            var dll = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, IngameDll);
            Task.Run(() =>
            {
                try
                {
                    // Bring in the current version first - injecting happens only once,
                    // so an update needs a fresh GTA session to become active.
                    Updater.EnsureIngameDll(updateUrl);
                    var error = DllInjector.EnsureLoaded(session.Memory, dll);
                    Log.Info(error == null ? "Ingame-Menü bereit" : "Ingame-Menü nicht geladen: " + error);
                }
                catch (GameMemoryException ex) { Log.Error("Ingame-Menü laden", ex); }
            });
        }

        /// <summary>
        /// Fallback download bases, tried in this order after any configured SoundUrl.
        /// </summary>
        private static readonly string[] SoundSources =
        {
            "https://api.soundhost.example/",
            "https://soundhost.example/downloads/",
        };

        /// <summary>True for a real RIFF/WAVE file.</summary>
        private static bool IsWave(string path)
        {
            // Only the first 12 bytes are read: "RIFF" at 0–3 and "WAVE" at 8–11, with the size
            // field at 4–7 ignored. A file shorter than 12 bytes is rejected.
            using var fs = File.OpenRead(path);
            var head = new byte[12];
            return fs.Read(head, 0, 12) == 12
                && head[0] == 'R' && head[1] == 'I' && head[2] == 'F' && head[3] == 'F'
                && head[8] == 'W' && head[9] == 'A' && head[10] == 'V' && head[11] == 'E';
        }

        /// <summary>
        /// Files already present are never fetched again. Each missing sound is downloaded to
        /// "&lt;name&gt;.download", checked with IsWave and only then moved to its final name, so a
        /// partial or non-WAV response never takes the real file name. After a failure the staging
        /// file is deleted and the next source is tried; only the last source's error is logged.
        /// </summary>
        private void DownloadMissingFiles(string dir)
        {
            var sounds = new[] { "full.wav", "she.wav", "enemy.wav", "hitsound.wav" };
            var soundDir = Path.Combine(dir, "Files", "Audiodateien");
            var sources = new List<string>();
            var configured = _ctx.Settings.Get("Update", "SoundUrl", "").Trim();
            // A configured base without a trailing slash gets one, so the file name is appended as
            // its own path segment.
            if (configured.Length > 0) sources.Add(configured.EndsWith("/") ? configured : configured + "/");
            sources.AddRange(SoundSources);
            foreach (var name in sounds)
            {
                var path = Path.Combine(soundDir, name);
                if (File.Exists(path)) continue;
                Directory.CreateDirectory(soundDir);
                var staging = path + ".download";
                var error = "";
                var saved = false;
                foreach (var source in sources)
                {
                    try
                    {
                        using (var wc = new WebClient())
                        {
                            wc.Headers[HttpRequestHeader.UserAgent] = Api.UserAgent;
                            wc.DownloadFile(source + name, staging);
                        }
                        if (!IsWave(staging)) throw new InvalidDataException("keine WAV-Datei");
                        File.Move(staging, path);
                        Log.Info("Sound geladen: " + name + " (" + source + ")");
                        saved = true;
                        break;
                    }
                    catch (Exception ex)
                    {
                        error = ex.Message;
                        try { File.Delete(staging); } catch (IOException) { }
                    }
                }
                if (!saved) Log.Info("Sound " + name + " konnte nicht geladen werden: " + error);
            }
        }

        /// <summary>
        /// Assigned in the constructor and used in UpdateConnection for StartupFps.
        /// </summary>
        private readonly CommandsFeature _commands;

        public void Dispose()
        {
            // The connection timer, the watcher and the reload timer go first so no tick or reload
            // starts against parts being torn down; the game connection goes last.
            _connectionTimer.Dispose();
            _settingsWatcher.Dispose();
            _settingsReload.Dispose();
            _interceptor.Dispose();
            foreach (var f in _features) f.Dispose();
            _ctx.Samp.EndSilentDialog();
            _dirMap?.Dispose();
            _ctx.ChatLog.Dispose();
            _game.Dispose();
        }
    }
}
