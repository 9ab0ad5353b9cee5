/*
 * Counts the local player's kills and deaths and answers each one with a daily statistics line in
 * chat, optional random kill messages and an optional sound. A 100 ms timer polls the
 * memory-scanned peds, the on-screen game text and the player's health, while chat lines arrive
 * through an event. Both text paths end in Fallback, which either confirms kills already found in
 * memory or, after a short delay, counts a kill without memory data. State shared by the timer
 * thread, the chat handler and the delayed tasks is guarded by _lock.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using Melravel.Keybinder.App;
using Melravel.Keybinder.Chat;
using Melravel.Keybinder.Config;
using Melravel.Keybinder.Samp;
using Melravel.Keybinder.Stats;

namespace Melravel.Keybinder.Features
{
    /// <summary>
    /// Kill counter. Kills are detected through three channels: server chat text (the murder
    /// witness message and the "killed by" message), the game text shown on screen, and process
    /// memory (peds that died from the local player's damage). Kills found in memory are only
    /// counted once a text channel confirms them within a short window. A death is counted when
    /// the player's health drops to zero, with a guard against counting one death several times.
    /// </summary>
    internal sealed class KillFeature : IDisposable
    {
        private const string Paintball = "Paintball: ";
        /// <summary>
        /// Memory kills older than 6 s are dropped uncounted the next time Fallback runs.
        /// </summary>
        private const int ConfirmWindowMs = 6000;

        private static readonly string[] KillTexts = { "~g~Gang", "~g~Teamkill", "~g~Zone", "~g~+2" };
        private static readonly Regex KilledBy = new Regex(@"^(\S+) wurde von (\S+) getötet\.", RegexOptions.Compiled);

        private readonly BinderContext _ctx;
        private readonly PedPool _peds;
        private readonly object _lock = new object();
        private readonly Random _random = new Random();
        /// <summary>
        /// Last seen dead flag per ped handle. A kill needs an alive-to-dead transition, so a ped
        /// first seen already dead never counts.
        /// </summary>
        private readonly Dictionary<uint, bool> _deadState = new Dictionary<uint, bool>();
        private readonly List<MemoryKill> _memoryKills = new List<MemoryKill>();
        private readonly Timer _poll;
        /// <summary>
        /// Set to 1 while Poll runs, so a timer callback that overlaps a slow Poll returns at once.
        /// </summary>
        private int _busy;
        private int _lastFallbackTick;
        /// <summary>
        /// Tick until which memory kills count at once. 0 means no confirmation has happened yet.
        /// </summary>
        private int _confirmedUntil;
        /// <summary>
        /// Tick of the Fallback call that is waiting to count a text-only kill. Setting it to 0
        /// cancels that delayed count.
        /// </summary>
        private int _pendingFallback;
        private string _lastGameText;
        /// <summary>
        /// Health stays below 1 over many 100 ms polls, so zero readings are ignored for 10 s after
        /// a counted death.
        /// </summary>
        private int _deathGuardUntil;

        public KillFeature(BinderContext ctx)
        {
            _ctx = ctx;
            _peds = new PedPool(ctx.Game);
            ctx.ChatLog.LineReceived += OnChatLine;
            ctx.Game.Disconnected += () => { lock (_lock) _deadState.Clear(); };
            _poll = new Timer(_ => Poll(), null, 2000, 100);
        }

        private sealed class MemoryKill
        {
            public int Tick;
            public string Victim;
            public string Weapon;
            public bool Confirmed;
        }

        /// <summary>
        /// The paintball check looks at recent chat, so kills stop counting as soon as a
        /// "Paintball: " line shows up there.
        /// </summary>
        private bool Counting => _ctx.State.CountKills && !_ctx.State.PaintballMode &&
                                 !_ctx.ChatLog.RecentContains(Paintball, 3);

        private void OnChatLine(string line)
        {
            if (!Counting) return;
            // The witness message names no victim, so Fallback matches any pending memory kill.
            if (line.Contains("( Mord ). Zeuge: ")) { Fallback("mord"); return; }
            var m = KilledBy.Match(line);
            // Group 2 is the killer and group 1 the victim. With player name "Bob " and the line
            // "Anna wurde von Bob getötet.", the trimmed name matches and "Anna" is passed on to
            // find that exact memory kill.
            if (m.Success && string.Equals(m.Groups[2].Value, _ctx.Samp.PlayerName.Trim(), StringComparison.OrdinalIgnoreCase))
                Fallback("getoetet", m.Groups[1].Value);
        }

        private void Poll()
        {
            // Exchange returns the old value, so only the caller that turns 0 into 1 runs.
            if (Interlocked.Exchange(ref _busy, 1) == 1) return;
            try
            {
                if (_ctx.Game.Current == null || !_ctx.Samp.IsAvailable) return;
                ScanPeds();

                var text = _ctx.Player.GameText(3, 28);
                // The first reading only sets a baseline, so text already on screen at start is
                // not counted.
                if (_lastGameText == null) _lastGameText = text;
                else if (text != _lastGameText)
                {
                    _lastGameText = text;
                    // Only a change of text triggers. "~g~Gangjail" contains "~g~Gang", so it is
                    // excluded explicitly.
                    if (Array.Exists(KillTexts, k => text.Contains(k)) && !text.Contains("~g~Gangjail") && Counting)
                        Fallback("gametext");
                }

                var health = _ctx.Player.Health;
                // Subtracting ticks keeps the guard check correct across Environment.TickCount
                // wraparound. Only health readings in [0, 1) count, and only while a player name
                // is known.
                if (health >= 0 && health < 1 && (Environment.TickCount - _deathGuardUntil) > 0 &&
                    _ctx.Samp.PlayerName.Length > 0 && Counting)
                {
                    // The guard is set before CountDeath, so the next poll cannot count the same
                    // death again.
                    _deathGuardUntil = Environment.TickCount + 10000;
                    CountDeath();
                }
            }
            catch (Exception ex)
            {
                Log.Error("Killzaehler", ex);
            }
            finally
            {
                Interlocked.Exchange(ref _busy, 0);
            }
        }

        private void ScanPeds()
        {
            var peds = _peds.Scan();
            var local = _peds.LocalPed;
            // A failed scan or an unknown local ped leaves the state untouched.
            if (peds == null || local == 0) return;
            var fresh = new List<PedEntry>();
            lock (_lock)
            {
                var current = new HashSet<uint>();
                foreach (var p in peds)
                {
                    current.Add(p.Ped);
                    var known = _deadState.TryGetValue(p.Ped, out var wasDead);
                    _deadState[p.Ped] = p.Dead;
                    // A fresh kill needs the ped to have been seen before, to have been alive
                    // then, to be dead now, and to have the local ped as its damager.
                    if (known && !wasDead && p.Dead && p.Damager == local) fresh.Add(p);
                }
                // Peds missing from this scan are forgotten. If a handle comes back, it starts as
                // unknown, so its first observation cannot count.
                var stale = new List<uint>();
                foreach (var ped in _deadState.Keys)
                    if (!current.Contains(ped)) stale.Add(ped);
                foreach (var ped in stale) _deadState.Remove(ped);
            }

            // The dead flags are updated even while not counting, so turning counting back on does
            // not count older deaths.
            if (fresh.Count == 0 || !Counting) return;
            foreach (var p in fresh)
            {
                var victim = VictimName(p.Ped);
                var weapon = GameState.WeaponName(p.Weapon);
                bool countNow;
                lock (_lock)
                {
                    // Within the window set by Fallback, a memory kill counts at once. It also
                    // cancels the pending text-only count, so one kill is not counted twice.
                    // Outside the window, the kill is stored until a text channel confirms it.
                    countNow = _confirmedUntil != 0 && Environment.TickCount - _confirmedUntil < 0;
                    if (countNow) _pendingFallback = 0;
                    else _memoryKills.Add(new MemoryKill
                    {
                        Tick = Environment.TickCount,
                        Victim = victim,
                        Weapon = weapon
                    });
                }
                if (countNow)
                {
                    Log.Info("Kill (bestaetigt, Speicher): " + victim + " mit " + weapon);
                    CountKill(victim, weapon);
                }
                else
                {
                    Log.Info("Kill (Speicher, wartet auf Bestaetigung): " + (victim.Length > 0 ? victim : "?") + " mit " + weapon);
                }
            }
        }

        /// <summary>
        /// Linear search of the player list. Returns "" when no player owns the ped.
        /// </summary>
        private string VictimName(uint ped)
        {
            foreach (var p in _ctx.Players.All)
                if (p.Ped == ped) return p.Name;
            return "";
        }

        private void Fallback(string source, string victim = null)
        {
            var now = Environment.TickCount;
            var matches = new List<MemoryKill>();
            lock (_lock)
            {
                // Several channels report the same kill, so any Fallback within 1.5 s of the
                // previous one is ignored. Example: a witness line at tick 10000 followed by game
                // text at 10400 makes the second call return.
                if (now - _lastFallbackTick < 1500) return;
                _lastFallbackTick = now;

                foreach (var stale in _memoryKills.FindAll(k => !k.Confirmed && now - k.Tick > ConfirmWindowMs))
                    Log.Info("Kill nicht bestaetigt, nicht gezaehlt (Opfer AFK?): " + stale.Victim);
                // Confirmed entries are removed here too once they are past the window.
                _memoryKills.RemoveAll(k => now - k.Tick > ConfirmWindowMs);

                MemoryKill match = null;
                // An entry whose victim matches the given name is preferred. Otherwise the first
                // unconfirmed entry, which is the oldest in append order, is used.
                if (!string.IsNullOrEmpty(victim) && victim != null)
                    match = _memoryKills.Find(k => !k.Confirmed &&
                        string.Equals(k.Victim, victim, StringComparison.OrdinalIgnoreCase));
                if (match == null)
                    match = _memoryKills.Find(k => !k.Confirmed);
                if (match != null)
                {
                    // All unconfirmed kills within 3 s of the match are confirmed together.
                    // Example: with the match at tick 1000, an entry at 3500 is included and one
                    // at 4500 is not.
                    matches = _memoryKills.FindAll(k => !k.Confirmed && Math.Abs(k.Tick - match.Tick) <= 3000);
                    foreach (var k in matches) k.Confirmed = true;
                }
                else
                    _pendingFallback = now;
                // + binds tighter than |, so this is (now + 1500) | 1. Setting the low bit keeps
                // the value from being 0, which means "no confirmation".
                _confirmedUntil = now + 1500 | 1;
            }

            // Confirmations are recorded even when counting is off, but nothing is counted.
            if (!Counting) return;
            if (matches.Count > 0)
            {
                // The matched entries are already marked Confirmed, so no later Fallback can count
                // them again.
                Task.Run(() =>
                {
                    foreach (var k in matches)
                    {
                        Log.Info("Kill (" + source + ", Speicher): " + k.Victim);
                        CountKill(k.Victim ?? "", k.Weapon ?? "");
                    }
                });
                return;
            }
            // The count waits 700 ms for ScanPeds to find the kill in memory. If ScanPeds counts
            // it, or a newer Fallback replaces _pendingFallback, the tick no longer matches and
            // this count is dropped.
            Task.Delay(700).ContinueWith(_ =>
            {
                lock (_lock)
                    if (_pendingFallback != now) return;
                    else _pendingFallback = 0;
                if (!Counting) return;
                Log.Info("Kill (" + source + "): " + (victim ?? "?"));
                CountKill(victim ?? "");
            });
        }

        private void CountKill(string victim, string weapon = "")
        {
            var stats = _ctx.Stats;
            var settings = _ctx.Settings;
            stats.AddKill();
            var dk = stats.DailyKills;
            var dd = stats.DailyDeaths;
            // Example: victim "Anna" with weapon "Deagle" gives " {P}Opfer: {S}Anna{P}
            // ({S}Deagle{P})". An empty victim adds no detail at all.
            var detail = victim.Length > 0 ? " {P}Opfer: {S}" + victim + (weapon.Length > 0 ? "{P} (" + "{S}" + weapon + "{P})" : "") : "";
            _ctx.Chat.Info("{S}Tagesstatistik{P} Kills: {S}" + dk + "{P} Tode: {S}" + dd + "{P} Tages-KD: {S}" + StatsStore.Ratio(dk, dd) + detail);

            const string section = "Killsprüche";
            // One enabled, non-blank line is picked for /f and one for /l. Only the first option
            // of each channel has its own on/off setting key.
            SendRandom("/f", victim, weapon, new (bool Enabled, string Text)[]
            {
                (settings.On("Config", "Killspruchon"), settings.Get("Killcounter", "Killspruch", "")),
                (settings.On(section, ""), settings.Get(section, "KillspruchChatf2", "")),
                (settings.On(section, ""), settings.Get(section, "KillspruchChatf3", ""))
            });
            SendRandom("/l", victim, weapon, new (bool Enabled, string Text)[]
            {
                (settings.On("Killcounter", "Killspruchoon"), settings.Get("Killcounter", "Killsprucho", "")),
                (settings.On(section, ""), settings.Get(section, "KillspruchChato2", "")),
                (settings.On(section, ""), settings.Get(section, "KillspruchChato3", ""))
            });

            if (settings.On("Config", "EnemySound"))
                Audio.Play(settings.Get("General", "SelectedFilePath",
                    Path.Combine(_ctx.Directory, "Files", "Audiodateien", "she.wav")));
        }

        /// <summary>
        /// Picks uniformly among the enabled, non-blank texts and sends nothing when none is left.
        /// </summary>
        private void SendRandom(string channel, string victim, string weapon, (bool Enabled, string Text)[] options)
        {
            var usable = new List<string>();
            foreach (var (enabled, text) in options)
                if (enabled && !string.IsNullOrWhiteSpace(text)) usable.Add(text);
            if (usable.Count == 0) return;

            string line;
            // Random is not thread-safe, and this runs on both the timer thread and thread-pool
            // tasks.
            lock (_random) line = usable[_random.Next(usable.Count)];
            // Both bracket forms are filled in, with "Unbekannt" for an empty value. The general
            // placeholders are replaced afterwards.
            line = line.Replace("[OPFER]", victim.Length > 0 ? victim : "Unbekannt")
                       .Replace("<OPFER>", victim.Length > 0 ? victim : "Unbekannt")
                       .Replace("[WAFFE]", weapon.Length > 0 ? weapon : "Unbekannt")
                       .Replace("<WAFFE>", weapon.Length > 0 ? weapon : "Unbekannt");
            _ctx.Chat.Send(channel + " " + _ctx.Placeholders.Replace(line));
        }

        private void CountDeath()
        {
            var stats = _ctx.Stats;
            var settings = _ctx.Settings;
            stats.AddDeath();
            var dk = stats.DailyKills;
            var dd = stats.DailyDeaths;
            _ctx.Chat.Info("{S}Tagesstatistik{P} Tode: {S}" + dd + "{P} Kills: {S}" + dk + "{P} Tages-KD: {S}" + StatsStore.Ratio(dk, dd));

            if (settings.On("Config", "Deathspruchon"))
            {
                // The default death line is used when no custom text is configured.
                var line = settings.Get("Killcounter", "Todesspruch", "-1 [NAME] in [ZONE], gesamte Tode: [DEATHS]");
                _ctx.Chat.Send("/f " + _ctx.Placeholders.Replace(line));
            }
        }

        /// <summary>
        /// Stops polling and detaches from chat. Delayed tasks that are already scheduled may still
        /// run.
        /// </summary>
        public void Dispose()
        {
            _poll.Dispose();
            _ctx.ChatLog.LineReceived -= OnChatLine;
        }
    }
}
