/*
 * Tracks kill/death statistics, inventory counts and Paintball records for the game client by
 * reading the in-game /stats and /inv dialogs and watching the chat log. Three timers drive it: a
 * fast poll counts Paintball deaths and starts a one-time start sync once play has been steady for
 * a moment, a minute timer adds playtime, and a half-minute timer runs a quiet resync every 15
 * minutes. All sync paths funnel through SyncAsync, which allows one run at a time and writes
 * results to the shared stats and inventory stores. Paintball and Christmas-arena commands switch
 * the shared CountKills and PaintballMode flags, and chat kill lines then update the Paintball
 * counters in the INI file.
 */
using System;
using System.Globalization;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using Melravel.Keybinder.App;
using Melravel.Keybinder.Chat;
using Melravel.Keybinder.Commands;
using Melravel.Keybinder.Config;
using Melravel.Keybinder.Input;
using Melravel.Keybinder.Stats;

namespace Melravel.Keybinder.Features
{
    /// <summary>
    /// Statistik, K/D, Sync und Paintball.
    /// </summary>
    internal sealed class StatsFeature : IDisposable
    {
        /// <summary>
        /// INI section name for the Paintball counters, also used as the settings group for the
        /// kill message options.
        /// </summary>
        private const string Paintball = "Paintball";

        private readonly BinderContext _ctx;
        private readonly AutoHealFeature _autoHeal;
        /// <summary>
        /// Every 150 ms, starting after 500 ms: detects Paintball deaths and decides when the start
        /// sync may run.
        /// </summary>
        private readonly Timer _poll;
        /// <summary>
        /// Adds one unit of "Spielzeit" every 60 s, but only while a game is current and a player
        /// name is known.
        /// </summary>
        private readonly Timer _playtime;
        /// <summary>
        /// Fires every 30 s; AutoSyncTick then decides whether the 15-minute interval has passed.
        /// </summary>
        private readonly Timer _autoSync;

        // Alle 15 Minuten Kills/Tode/Drogen/Pakete/Kanister nachsynchronisieren.
        private const int AutoSyncMs = 900000;
        /// <summary>
        /// Environment.TickCount of the last successful sync; it is compared by subtraction, so
        /// differences stay correct across the tick counter's wraparound.
        /// </summary>
        private int _lastSync;
        /// <summary>
        /// Used as a 0/1 flag through Interlocked.Exchange so that only one SyncAsync runs at a
        /// time.
        /// </summary>
        private int _syncing;
        /// <summary>
        /// Set once the start sync has been launched; reset on disconnect so that it runs again
        /// after reconnecting.
        /// </summary>
        private bool _startSynced;
        /// <summary>
        /// TickCount at which steady play was first seen; 0 means no steady play is being timed
        /// yet.
        /// </summary>
        private int _ingameSince;
        // Killstreak der laufenden Paintball-Sitzung.
        private int _streak;
        /// <summary>
        /// Edge flag so a single death (health at 0 over several polls) is counted once; it clears
        /// when health rises above 0 again.
        /// </summary>
        private bool _pbDead;
        private static readonly Regex PbKill = new Regex(
            @"Paintball: (\S+) wurde von (\S+) getötet\.", RegexOptions.Compiled);
        // Eingang zur Paintball-Arena
        private static readonly float[] PaintballEntry = { 901.2969f, -1203.0950f, 16.9832f };

        public StatsFeature(BinderContext ctx, AutoHealFeature autoHeal)
        {
            _ctx = ctx;
            _autoHeal = autoHeal;

            var c = ctx.Commands;
            c.Register("Kills/Tode anzeigen", x => { ShowKd(false); return Task.CompletedTask; }, "/kd");
            c.Register("Kills/Tode im F-Chat", x => { ShowKd(true); return Task.CompletedTask; }, "/fkd");
            c.Register("Kills, Tode, Drogen, Pakete synchronisieren",
                x => SyncAsync(true), "/sync");
            c.Register("/stats und Kills/Tode übernehmen", x => StatsAsync(x), "/stats");
            c.Register("Statistik-Screenshot speichern", x => SaveStatsAsync(x), "/savestats");
            c.Register("Paintball-Statistik", x => PaintballStatsAsync(x), "/pbkd");
            c.Register("Paintball betreten", x => PbEnterAsync(x), "/pbenter");
            c.Register("Paintball verlassen", x => PbExitAsync(x), "/pbexit");
            c.Register("Weihnachtsarena betreten", x => XmasJoinAsync(x), "/xmasjoin");
            c.Register("Weihnachtsarena verlassen", x => XmasLeaveAsync(x), "/xmasleave");

            ctx.ChatLog.LineReceived += OnLine;
            // Clearing both values makes Poll time a fresh 300 ms window and start a new start
            // sync after the next connection.
            ctx.Game.Disconnected += () => { _startSynced = false; _ingameSince = 0; };
            _poll = new Timer(_ => Poll(), null, 500, 150);
            _playtime = new Timer(_ => { if (_ctx.Game.Current != null && _ctx.Samp.IsAvailable && _ctx.Samp.PlayerName.Length > 0) _ctx.Stats.Add("Spielzeit", 1); }, null, 60000, 60000);
            _autoSync = new Timer(_ => AutoSyncTick(), null, 30000, 30000);
        }

        /// <summary>
        /// Retries are scheduled by moving _lastSync back instead of by another timer: for example,
        /// setting it to now − 900000 + 60000 makes the interval check pass 60000 ms later.
        /// </summary>
        private void AutoSyncTick()
        {
            try
            {
                // No automatic sync runs before the start sync has been launched, so the two
                // cannot compete at login.
                if (!_startSynced || _ctx.Game.Current == null || !_ctx.Samp.IsAvailable) return;
                if (Environment.TickCount - _lastSync < AutoSyncMs) return;
                // Nur mit stillem Dialog; kommt die Abfrage nicht an, neuer Versuch in einer Minute.
                if (!_ctx.State.CountKills || _ctx.State.Paused || !IsReallyIngame(_ctx.Player.Health)
                    || !_ctx.Samp.SilentDialogAvailable) return;
                // Blocks the timer thread until the silent dialog read finishes. The quiet flag
                // suppresses all chat output, and a false result also covers the case where
                // another sync already holds the flag.
                if (!SyncAsync(false, true).GetAwaiter().GetResult())
                {
                    _lastSync = Environment.TickCount - AutoSyncMs + 60000;
                    Log.Info("Auto-Sync: /stats kam nicht an, neuer Versuch in 1 Minute");
                }
                else
                    Log.Info("Auto-Sync fertig");
            }
            catch (Exception ex) { Log.Error("Auto-Sync", ex); }
        }

        private IniFile Ini { get { return _ctx.Ini; } }
        private long Pb(string key) { return StatsStore.Parse(Ini.Read(Paintball, key, "0")); }
        private void SetPb(string key, long value) { Ini.Write(Paintball, key, value.ToString()); }

        /// <summary>
        /// K/D ratio text comes from StatsStore.Ratio. The difference is shown as an absolute
        /// value, so 5 kills and 8 deaths show "Differenz: 3".
        /// </summary>
        private void ShowKd(bool fChat)
        {
            var s = _ctx.Stats;
            long k = s.Kills, d = s.Deaths, dk = s.DailyKills, dd = s.DailyDeaths;
            if (fChat)
            {
                // The fChat variant sends real chat commands prefixed with "/f"; the other branch
                // only prints local info lines with colour placeholders.
                _ctx.Chat.Send("/f Kills: " + ChatOutput.Number(k) + ", Tode: " + ChatOutput.Number(d) + ", Differenz: " + Math.Abs(k - d) + ", K/D: " + StatsStore.Ratio(k, d));
                _ctx.Chat.Send("/f Tagesstatistik: Kills: " + ChatOutput.Number(dk) + ", Tode: " + ChatOutput.Number(dd) + ", Differenz: " + Math.Abs(dk - dd) + ", K/D: " + StatsStore.Ratio(dk, dd));
            }
            else
            {
                _ctx.Chat.Info("Kills: {S}" + ChatOutput.Number(k) + "{P}, Tode: {S}" + ChatOutput.Number(d) + "{P}, Differenz: {S}" + Math.Abs(k - d) + "{P}, K/D: {S}" + StatsStore.Ratio(k, d));
                _ctx.Chat.Info("{S}Tagesstatistik:{P} Kills: {S}" + ChatOutput.Number(dk) + "{P}, Tode: {S}" + ChatOutput.Number(dd) + "{P}, Differenz: {S}" + Math.Abs(dk - dd) + ", K/D: {S}" + StatsStore.Ratio(dk, dd));
            }
        }

        /// <summary>
        /// Sendet einen Befehl, liest den Text des geöffneten Dialogs (still oder sichtbar)
        /// und schließt ihn wieder.
        /// </summary>
        private async Task<string> ReadDialogAsync(string command, string mustContain)
        {
            // Silent path: the dialog is captured without showing it and is polled every 50 ms for
            // up to 60 tries (about 3 s). EndSilentDialog runs in the finally block whether or not
            // text arrived.
            if (_ctx.Samp.BeginSilentDialog())
            {
                try
                {
                    _ctx.Chat.Send(command);
                    for (int i = 0; i < 60; i++)
                    {
                        await Task.Delay(50).ConfigureAwait(false);
                        string text = _ctx.Samp.DialogText;
                        // An empty mustContain matches any non-empty dialog text, which is how the
                        // /inv read accepts whatever dialog opens.
                        if (text.Length > 0 && text.Contains(mustContain))
                            return text;
                    }
                }
                finally { _ctx.Samp.EndSilentDialog(); }

                // Kam der Dialog verspätet doch noch, ihn schließen.
                await Task.Delay(500).ConfigureAwait(false);
                // Only a late dialog that still carries the expected text is closed, so an
                // unrelated dialog the player opened is left alone.
                if (_ctx.Samp.IsDialogOpen && _ctx.Samp.DialogText.Contains(mustContain))
                    await CloseDialogAsync().ConfigureAwait(false);
                return null;
            }

            // The visible fallback closes the dialog with key presses, which only reach the game
            // when it is in the foreground; otherwise it gives up at once.
            if (!_ctx.Player.IsForeground)
                return null;

            _ctx.Chat.Send(command);
            // Visible path: checks up to 80 times every 75 ms (about 6 s) and closes the matching
            // dialog before returning its text.
            for (int i = 0; i < 80; i++)
            {
                await Task.Delay(75).ConfigureAwait(false);
                if (!_ctx.Samp.IsDialogOpen) continue;
                string text = _ctx.Samp.DialogText;
                if (!text.Contains(mustContain)) continue;
                await CloseDialogAsync().ConfigureAwait(false);
                return text;
            }
            return null;
        }

        /// <summary>ESC senden, bis der Dialog geschlossen ist.</summary>
        private async Task CloseDialogAsync()
        {
            // Waits up to 300 × 100 ms (about 30 s). ESC is pressed only on every fifth pass, so
            // about every 500 ms, which gives the game time to close the dialog between presses.
            for (int i = 0; i < 300 && _ctx.Samp.IsDialogOpen; i++)
            {
                if (_ctx.Player.IsForeground && i % 5 == 0)
                    KeySender.Press(KeySender.K_Escape);
                await Task.Delay(100).ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Returns the first capture group of pattern, with commas and tabs removed, parsed by
        /// StatsStore.Parse. If nothing matches, or text is null, it returns the fallback.
        /// </summary>
        private static long Value(string text, string pattern, long fallback)
        {
            Match m = Regex.Match(text ?? "", pattern);
            return m.Success ? StatsStore.Parse(m.Groups[1].Value.Replace(",", "").Replace("\t", "")) : fallback;
        }

        /// <summary>
        /// /sync: Kills, Tode, Drogen, Benzin-Kanister und Erste-Hilfe-Pakete aus Dialogmenüs
        /// lesen. <paramref name="announce"/> = Hinweis "Synchronisieren hat begonnen",
        /// der Start-Sync meldet sich nur am Ende.
        /// </summary>
        private async Task<bool> SyncAsync(bool announce, bool quiet = false)
        {
            // /sync und Start-Sync dürfen nicht gleichzeitig laufen.
            if (Interlocked.Exchange(ref _syncing, 1) == 1)
                return false;
            try
            {
                if (announce)
                {
                    // A manual /sync also turns the drug and cocaine options back on before
                    // reading.
                    _ctx.State.UseDrugs = true;
                    _ctx.State.UseCocaine = true;
                    _ctx.Chat.Info("{S}Das Synchronisieren von Fischen, Paket, Drogen und K/D hat begonnen.");
                }

                string stats = await ReadDialogAsync("/stats", "Morde:").ConfigureAwait(false);
                if (stats == null)
                {
                    if (announce) _ctx.Chat.Info("Das Synchronisieren ist fehlgeschlagen. Versuche es mit {S}/sync{P} erneut.");
                    return false;
                }
                // A fallback of −1 marks a missing kill or death count, so the stored value is not
                // overwritten. Drugs and cocaine fall back to 0 and are always written.
                long kills = Value(stats, "Morde:\\s*([\\d.,]+)", -1);
                long deaths = Value(stats, "Gestorben:\\s*([\\d.,]+)", -1);
                long drugs = Value(stats, "Drogen:\\s*([\\d.,]+)g", 0);
                long coke = Value(stats, "Kokain:\\s*([\\d.,]+)g", 0);

                // Short gap so the /stats dialog is closed before /inv is sent.
                await Task.Delay(300).ConfigureAwait(false);
                // A failed inventory read turns into an empty string, so the kit and fuel counts
                // become 0 instead of aborting the sync.
                string inv = await ReadDialogAsync("/inv", "") ?? "";
                long kit = Value(inv, @"Erste-Hilfe-(?:Paket|Kit)(?:e|s)?\s+(\d+)", 0);
                long fuel = Value(inv, @"Benzin Kanister\s+(\d+)", 0);

                var inventory = _ctx.Inventory;
                if (kills >= 0) _ctx.Stats.Write("Stats", "Kills", kills);
                if (deaths >= 0) _ctx.Stats.Write("Stats", "Deaths", deaths);
                inventory.Set("Drogen", drugs);
                inventory.Set("Kokain", coke);
                inventory.Set("Erste-Hilfe-Pakete", kit);
                inventory.Set("Kanister", fuel);
                // _lastSync is only updated on success, which restarts the 15-minute auto-sync
                // interval.
                _lastSync = Environment.TickCount;
                if (quiet) return true; // Auto-Sync still
                _ctx.Chat.Info("{S}Kills{FFFFFF} wurden auf {S}" + ChatOutput.Number(kills) + "{FFFFFF} gesetzt.");
                _ctx.Chat.Info("{S}Deaths{FFFFFF} wurden auf {S}" + ChatOutput.Number(deaths) + "{FFFFFF} gesetzt.");
                _ctx.Chat.Info("{S}Drogen {FFFFFF}wurden auf {S}" + ChatOutput.Number(drugs) + "g {FFFFFF}gesetzt.");
                _ctx.Chat.Info("{S}Kokain {FFFFFF}wurde auf {S}" + coke + "g {FFFFFF}gesetzt.");
                _ctx.Chat.Info("{S}Erste-Hilfe-Pakete {FFFFFF}wurden auf {S}" + kit + "{FFFFFF} gesetzt.");
                _ctx.Chat.Info("{S}Benzin-Kanister {FFFFFF}wurde auf {S}" + fuel + "{FFFFFF} gesetzt.");
                _ctx.Chat.Raw("{FFFFFF}«------------------------------------------------------------------------»");
                _ctx.Chat.Info("{S}Das Synchronisieren wurde abgeschlossen.");
                return true;
            }
            finally { Interlocked.Exchange(ref _syncing, 0); }
        }

        /// <summary>/stats: Kills, Tode, Drogen und Kokain übernehmen.</summary>
        private async Task StatsAsync(CommandContext c)
        {
            // Kurze Pause, bevor /stats gesendet wird.
            await Task.Delay(250).ConfigureAwait(false);

            _ctx.Chat.Send("/stats");
            string text = "";
            // Unlike SyncAsync, this reads the visibly opened dialog for up to 15 × 100 ms and
            // leaves closing it to the player.
            for (int i = 0; i < 15 && !text.Contains("Morde:"); i++)
            {
                await Task.Delay(100).ConfigureAwait(false);
                text = _ctx.Samp.IsDialogOpen ? _ctx.Samp.DialogText : "";
            }
            // If the dialog never showed "Morde:", nothing is written and no message is printed.
            if (!text.Contains("Morde:"))
                return;
            long kills = Value(text, @"Morde:\s*([\d.,]+)", -1);
            long deaths = Value(text, @"Gestorben:\s*([\d.,]+)", -1);
            long drugs = Value(text, @"Drogen:\s*([\d.,]+)g", 0);
            long coke = Value(text, @"Kokain:\s*([\d.,]+)g", 0);
            if (kills >= 0) _ctx.Stats.Write("Stats", "Kills", kills);
            if (deaths >= 0) _ctx.Stats.Write("Stats", "Deaths", deaths);
            _ctx.Inventory.Set("Drogen", drugs);
            _ctx.Inventory.Set("Kokain", coke);
            // Reports the values read back from the store, so a −1 fallback shows the previous
            // stored count.
            _ctx.Chat.Info("Deine Kills: {S}" + _ctx.Stats.Kills + "{P} und Tode: {S}" + _ctx.Stats.Deaths + "{P} wurden aktualisiert.");
            _ctx.Chat.Info("{S}Drogen {FFFFFF}wurden auf {S}" + ChatOutput.Number(drugs) + "g {FFFFFF}gesetzt.");
            _ctx.Chat.Info("{S}Kokain {FFFFFF}wurden auf {S}" + ChatOutput.Number(coke) + "g {FFFFFF}gesetzt.");
        }

        /// <summary>/savestats: /time + /stats, dann F8 Screenshot, ESC.</summary>
        private async Task SaveStatsAsync(CommandContext c)
        {
            // Order matters: /time puts the current time in chat, /stats opens the dialog, and the
            // screenshot key fires while both are on screen. ESC then closes the dialog.
            _ctx.Chat.Info("{AEFF00}Statistiken werden gespeichert, Zeit: " + DateTime.Now.ToString("dd.MM.yyyy"));
            _ctx.Chat.Send("/time");
            await Task.Delay(250).ConfigureAwait(false);
            _ctx.Chat.Send("/stats");
            await Task.Delay(400).ConfigureAwait(false);
            KeySender.Press(119); // ScreenShotKey F8
            await Task.Delay(250).ConfigureAwait(false);
            KeySender.Press(KeySender.K_Escape);
        }

        private Task PaintballStatsAsync(CommandContext c)
        {
            // K/D plus höchste Killstreak.
            long kills = Pb("killsPaintball");
            long deaths = Pb("deathsPaintball");
            // With zero deaths the ratio is just the kill count. Otherwise it is rounded to three
            // decimals with a dot, for example 10 kills and 4 deaths give "2.5".
            string ratio = deaths == 0 ? kills.ToString() : Math.Round((double)kills / deaths, 3).ToString(CultureInfo.InvariantCulture);
            _ctx.Chat.Info("Paintball-Kills: {S}" + ChatOutput.Number(kills) + "{P}, Paintball-Tode: {S}" + ChatOutput.Number(deaths) + "{P}, Differenz: {S}" + (kills - deaths) + "{P}, K/D: {S}" + ratio);
            _ctx.Chat.Info("Höchste Killstreak war: {S}" + Pb("maxstreakPaintball"));
            return Task.CompletedTask;
        }

        /// <summary>
        /// ToggleAsync flips the feature, so it is called only when AutoHeal is currently on, so
        /// the result is always off.
        /// </summary>
        private async Task DisableAutoHealAsync()
        {
            if (_ctx.State.AutoHeal)
                await _autoHeal.ToggleAsync().ConfigureAwait(false);
        }

        private async Task PbEnterAsync(CommandContext c)
        {
            // The command is always sent, but the local state changes only if the player is within
            // 3 units of the arena entrance when it returns.
            _ctx.Chat.Send("/pbenter");
            // Nur am Eingang (3 m) gilt die Arena als betreten.
            if (!_ctx.Player.IsInRange(PaintballEntry[0], PaintballEntry[1], PaintballEntry[2], 3f))
                return;
            _ctx.State.PaintballMode = true;
            // While CountKills is false, normal kill counting is paused and the auto sync does not
            // run.
            _ctx.State.CountKills = false;
            _streak = 0;
            await DisableAutoHealAsync().ConfigureAwait(false);
        }

        private Task PbExitAsync(CommandContext c)
        {
            _ctx.Chat.Send("/pbexit");
            // CountKills is restored only when Paintball mode was active, so /pbexit outside the
            // arena does not change it.
            if (_ctx.State.PaintballMode)
            {
                _ctx.State.PaintballMode = false;
                _ctx.State.CountKills = true;
            }
            return Task.CompletedTask;
        }

        private async Task XmasJoinAsync(CommandContext c)
        {
            // The wait is registered before the command is sent, so a quick failure reply cannot
            // be missed. A non-null result means one of the two refusal lines appeared.
            var fail = _ctx.ChatLog.WaitForAsync("Die Weihnachtarena ist aktuell nicht offen\\.|Du darfst in keinem Gebäude sein\\.", 800);
            _ctx.Chat.Send("/xmasjoin");
            if (await fail.ConfigureAwait(false) != null)
                return;
            _ctx.State.CountKills = false;
            await DisableAutoHealAsync().ConfigureAwait(false);
        }

        private async Task XmasLeaveAsync(CommandContext c)
        {
            var fail = _ctx.ChatLog.WaitForAsync("Du bist nicht in der Weihnachtsarena\\.", 800);
            _ctx.Chat.Send("/xmasleave");
            // CountKills stays off if the game reports the player was not in the arena, or if
            // Paintball mode is still active.
            if (await fail.ConfigureAwait(false) == null && !_ctx.State.PaintballMode)
                _ctx.State.CountKills = true;
        }

        private void OnLine(string line)
        {
            // Eigener Kill im Paintball zählt nur nach /pbenter.
            if (!_ctx.State.PaintballMode)
                return;
            Match m = PbKill.Match(line);
            // Group 2 is the killer. The line counts only when it matches the player's own name,
            // trimmed and compared ignoring case, so deaths of the player and kills by others are
            // ignored here.
            if (!m.Success || !string.Equals(m.Groups[2].Value, _ctx.Samp.PlayerName.Trim(), StringComparison.OrdinalIgnoreCase))
                return;
            _streak++;
            // The kill total is read from and written to the INI on every kill, so it persists
            // across sessions. _streak lives only in memory.
            long kills = Pb("killsPaintball") + 1;
            SetPb("killsPaintball", kills);
            _ctx.Chat.Info("Aktuelle Killstreak: {S}" + _streak);
            if (_ctx.Settings.On(Paintball, "PBSpruch"))
            {
                string text = _ctx.Settings.Get(Paintball, "PBtext", "+1 Kill [killsPaintball]");
                // The configured text, with the default shown, goes through placeholder
                // replacement. It is read after the INI write, so a kill-count placeholder would
                // see the updated total.
                _ctx.Chat.Send("/l " + _ctx.Placeholders.Replace(text));
            }
            // The record is raised as soon as the streak passes it, and is not left until death.
            if (_streak > Pb("maxstreakPaintball"))
                SetPb("maxstreakPaintball", _streak);
        }

        private void Poll()
        {
            try
            {
                if (_ctx.Game.Current == null || !_ctx.Samp.IsAvailable)
                    return;
                int hp = _ctx.Player.Health;

                // Paintball-Tod zählen
                if (_ctx.State.PaintballMode)
                {
                    // Health is an int, so this condition means exactly 0. Negative readings are
                    // ignored and do not count as a death.
                    if (hp >= 0 && hp < 1 && !_pbDead)
                    {
                        _pbDead = true;
                        if (_streak > Pb("maxstreakPaintball"))
                            SetPb("maxstreakPaintball", _streak);
                        _ctx.Chat.Info("Meine Killstreak war: {S}" + _streak);
                        _streak = 0;
                        // The streak is checked against the record and reset before the death
                        // counter is increased, so the final streak is kept even if the process
                        // stops later.
                        SetPb("deathsPaintball", Pb("deathsPaintball") + 1);
                    }
                    else if (hp > 0)
                        _pbDead = false;
                }

                // Start-Sync erst, wenn das Spiel seit mindestens 300 ms wirklich läuft.
                if (!_startSynced)
                {
                    // Requires steady play over at least three polls. The first steady poll sets
                    // the timestamp, and any unsteady poll resets it to 0, restarting the 300 ms
                    // window.
                    if (!IsReallyIngame(hp))
                        _ingameSince = 0;
                    else if (_ingameSince == 0)
                        _ingameSince = Environment.TickCount;
                    else if (Environment.TickCount - _ingameSince >= 300)
                    {
                        _startSynced = true;
                        // Runs on the thread pool so the timer callback returns at once.
                        // _startSynced is already true, so later polls do not launch it again.
                        Task.Run(StartSyncAsync);
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Error("Statistik", ex);
            }
        }

        /// <summary>Spiel läuft wirklich: am Leben, im Vordergrund, kein Menü, Dialog oder Chat, mind. ein weiterer Spieler.</summary>
        private bool IsReallyIngame(int health)
        {
            var game = _ctx.Player;
            var samp = _ctx.Samp;
            // Besides a living player in the foreground, this requires no open menu, dialog or
            // chat box, a known player name, and at least one other player in range of the client.
            return health > 0
                && game.IsForeground
                && !game.InMenu
                && !samp.IsDialogOpen
                && !samp.IsChatOpen
                && samp.PlayerName.Length > 0
                && _ctx.Players.RemoteCount() > 0;
        }

        /// <summary>Bis zu 3 Versuche mit je 5 s Pause.</summary>
        private async Task StartSyncAsync()
        {
            // Before each retry it waits 5 s, then up to 240 × 500 ms (2 minutes) for steady play.
            // After that it tries anyway. A false result from SyncAsync, including one caused by a
            // concurrent /sync, counts as a failed try.
            for (int i = 0; i < 3; i++)
            {
                if (i > 0)
                {
                    await Task.Delay(5000).ConfigureAwait(false);
                    for (int w = 0; w < 240 && !IsReallyIngame(_ctx.Player.Health); w++)
                        await Task.Delay(500).ConfigureAwait(false);
                }
                int began = Environment.TickCount;
                Log.Info("Start-Sync: Versuch " + (i + 1));
                if (await SyncAsync(false).ConfigureAwait(false))
                {
                    Log.Info("Start-Sync fertig nach " + (Environment.TickCount - began) + " ms");
                    return;
                }
                Log.Info("Start-Sync: /stats kam nicht an");
            }
            // This message is shown only after all three tries fail.
            _ctx.Chat.Info("Das Synchronisieren ist fehlgeschlagen. Versuche es mit {S}/sync{P} erneut.");
        }

        public void Dispose()
        {
            // Unsubscribes from chat lines and stops all three timers. A timer callback that is
            // already running can still finish after this.
            _ctx.ChatLog.LineReceived -= OnLine;
            _poll.Dispose();
            _playtime.Dispose();
            _autoSync.Dispose();
        }
    }
}
