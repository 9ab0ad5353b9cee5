/*
 * Offers location-based actions while the player is near known points: a background loop waits 3
 * s, then repeatedly runs CheckAsync, which asks for an X-key confirmation at each matching spot
 * and sends the matching chat command. Near decides whether a spot counts as newly reached, using
 * the _asked memory, and AskAsync prints the question and waits for the confirmation. Chat-log
 * handlers registered in the constructor write the shared volatile fields _sprayStatus and
 * _towerRunning, which the spray and tower steps read. A server restart message pauses the
 * background systems and kill counting for 15 s.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Melravel.Keybinder.App;
using Melravel.Keybinder.Commands;
using Melravel.Keybinder.Config;
using Melravel.Keybinder.Samp;

namespace Melravel.Keybinder.Features
{
    /// <summary>
    /// XIS "OnSystem" / "SystemIngame" port: ask-to-confirm systems that trigger when the player stands within
    /// range of a known tower, chain, spray tag, garbage can, fishing/cooking spot or gas station/customs station:
    /// /auf (gate), /kette, /spray, /search, /robtower and the fishing / cooking / fuel / customs sequences.
    /// Single non-reentrant loop + per-spot "asked" memory (no spamming once declined or finished).
    /// </summary>
    internal sealed class SystemsFeature : IDisposable
    {
        /// <summary>
        /// Values for _sprayStatus: the spray step sets Running before sending /spray, and chat
        /// handlers switch it to Abort or Done while the step polls.
        /// </summary>
        private const int SprayRunning = 0, SprayAbort = 1, SprayDone = 2;

        private readonly BinderContext _ctx;
        private readonly Func<Task> _fishLoop;
        private readonly Func<Task> _cook;
        private readonly AutoHealFeature _autoHeal;
        /// <summary>
        /// Maps a system name to the index of the point last offered; the entry is removed as soon
        /// as no point of that system is in range, so the same spot is offered again only after
        /// leaving it.
        /// </summary>
        private readonly Dictionary<string, int> _asked = new Dictionary<string, int>();
        private volatile int _sprayStatus;
        /// <summary>
        /// Set when /robtower is sent and cleared by any of the chat lines that end a capture;
        /// while set, the tower step asks nothing.
        /// </summary>
        private volatile bool _towerRunning;
        /// <summary>
        /// Environment.TickCount value until which the shared gas station / customs condition stays
        /// false; set 20 s ahead after a refuel or customs action.
        /// </summary>
        private int _fuelFreeAt;
        private volatile bool _disposed;

        public SystemsFeature(BinderContext ctx, AutoHealFeature autoHeal, Func<Task> fishLoop, Func<Task> cook)
        {
            _ctx = ctx;
            _autoHeal = autoHeal;
            _fishLoop = fishLoop;
            _cook = cook;

            ctx.ChatLog.LineReceived += line =>
            {
                // Plain substring test on every chat line: a line containing both phrases marks
                // the running spray as aborted.
                if (line.Contains("nicht bewegen") && line.Contains("sprühen")) _sprayStatus = SprayAbort;
            };
            ctx.ChatLog.On(@"Du hast ein Graffiti in ", _ => _sprayStatus = SprayDone);
            // Same three endings that TimersFeature uses to clear TowerEnd; any of them lets the
            // tower step ask again.
            ctx.ChatLog.On(@"Der Funkmast kann erst in .* Minuten wieder eingenommen werden\.|Du hast den Funkmasten erfolgreich eingenommen\.|Du befindest dich an keinem Funkmasten\.", _ => _towerRunning = false);

            // OnRestart: nothing ingame responds for ~15 seconds while the server reboots.
            ctx.ChatLog.On(@"The server ist restarting\.\.|Rejoining\.\.", _ => PauseForRestart());

            // Fire-and-forget; the loop runs until Dispose sets _disposed.
            Task.Run(() => LoopAsync());
        }

        /// <summary>XIS OnRestart: during the ~15 s restart nothing responds ingame, so don't fire junk commands.</summary>
        private async void PauseForRestart()
        {
            var state = _ctx.State;
            // Sets a tick count 15 s in the future on the shared state.
            state.SystemsPausedUntil = Environment.TickCount + 15000; // background systems off (fuel/fishing/..)
            // Leaves kill counting alone if it is already off or paintball mode is on, so only
            // counting switched off here is switched back on.
            if (state.PaintballMode || !state.CountKills) return;     // kill counting off
            state.CountKills = false;
            await Task.Delay(15000).ConfigureAwait(false);
            // Checked again because paintball mode may have been turned on during the 15 s wait.
            if (!state.PaintballMode) state.CountKills = true;
        }

        private async Task LoopAsync()
        {
            await Task.Delay(3000).ConfigureAwait(false);
            while (!_disposed)
            {
                // Exceptions are logged and the loop carries on; the 500 ms delay counts from the
                // end of each check, so a check that waits on prompts or on the fishing loop
                // delays the next one.
                try { await CheckAsync().ConfigureAwait(false); }
                catch (Exception ex) { Log.Error("Systeme", ex); }
                await Task.Delay(500).ConfigureAwait(false);
            }
        }

        private bool Ready => _ctx.Game.Current != null && _ctx.Samp.IsAvailable && !_ctx.State.Paused && !_ctx.State.SystemsPaused;

        /// <summary>Returns the number of the (first) system the player is currently standing at, once per
        /// visit (XIS "asked" memory); -1 if nothing new in range.</summary>
        private int Near(string system, float[][] points, float radius, bool condition)
        {
            // Example: Chains point 2 in range, no entry yet: stores "kette" -> 2 and returns 2;
            // the next pass at the same spot returns -1; walking to point 0 returns 0. A false
            // condition also clears the entry, so switching a setting off and on asks again.
            int hit = -1;
            if (condition)
            {
                float[] p = _ctx.Player.Position;
                if (p != null)
                    for (int i = 0; i < points.Length; i++)
                        if (GameState.InRange(p, points[i], radius)) { hit = i; break; }
            }
            if (hit < 0) { _asked.Remove(system); return -1; }
            if (_asked.TryGetValue(system, out int last) && last == hit) return -1;
            _asked[system] = hit;
            return hit;
        }

        private Task<bool> AskAsync(string question, int timeoutMs = 10000)
        {
            _ctx.Chat.Info(question + " [mit '{S}X{P}' bestätigen]");
            return _ctx.Keys.ConfirmXAsync(timeoutMs);
        }

        private async Task CheckAsync()
        {
            // Steps run one after another in a single pass, so an open prompt (10 to 15 s) holds
            // back every later step until it is answered or times out.
            if (!Ready) return;
            Settings s = _ctx.Settings;
            GameState p = _ctx.Player;
            bool onFoot = !p.InVehicle;

            // gates
            bool a = Near("tor", Locations.Gates, 15, s.On("XSystem", "ATor")) >= 0;
            // A declined prompt just drops the action; Near's memory stops the same gate from
            // being offered again until the player leaves it.
            if (a && !await AskAsync("Möchtest du das Tor öffnen?", 10000).ConfigureAwait(false)) a = false;
            if (a) { _ctx.Chat.Send("/auf"); await Task.Delay(2000).ConfigureAwait(false); }

            // chains
            a = Near("kette", Locations.Chains, 3.2f, onFoot && s.On("XSystem", "AKetten") && _ctx.State.ChainStart == 0) >= 0;
            if (a && !await AskAsync("Möchtest du diese Kette einnehmen?", 15000).ConfigureAwait(false)) a = false;
            if (a) { _ctx.Chat.Send("/kette"); await Task.Delay(3000).ConfigureAwait(false); }

            // spray
            if (Near("spray", Locations.SprayTags, 3f, onFoot && s.On("XSystem", "ASpray")) >= 0)
            {
                _ctx.Chat.Info("Möchtest du diesen Spray duchführen? [mit '{S}X{P}' bestätigen]");
                while (await _ctx.Keys.ConfirmXAsync(15000).ConfigureAwait(false))
                {
                    _sprayStatus = SprayRunning;
                    _ctx.Chat.Send("/spray");
                    for (int i = 0; i < 150 && _sprayStatus == SprayRunning; i++) await Task.Delay(100).ConfigureAwait(false);
                    if (_sprayStatus != SprayAbort) break;
                    _ctx.Chat.Info("Spray abgebrochen! [mit '{S}X{P}' neu starten]");
                }
            }

            // garbage can
            a = Near("tonne", Locations.Garbage, 3f, onFoot && s.On("XSystem", "ASpray")) >= 0;
            if (a && !await AskAsync("Möchtest du diese Mülltonne durchsuchen?", 15000).ConfigureAwait(false)) a = false;
            if (a) { _ctx.Chat.Send("/search"); await Task.Delay(4500).ConfigureAwait(false); }

            // tower
            a = Near("tower", Locations.Towers, 5f, s.On("XSystem", "ATower") && !_towerRunning && _ctx.State.TowerEnd == 0) >= 0;
            if (a && !await AskAsync("Möchtest du diesen Tower einnehmen?", 10000).ConfigureAwait(false)) a = false;
            // No delay follows; _towerRunning blocks repeats until the server reports the end.
            if (a) { _towerRunning = true; _ctx.Chat.Send("/robtower"); }

            // fishing
            bool fish = s.On("XSystem", "AFisch");
            a = Near("angeln", Locations.FishingSpots, 2f, fish) >= 0;
            if (a && !await AskAsync("Möchtest du hier Fischen?", 10000).ConfigureAwait(false)) a = false;
            // Awaits the whole fishing routine; the loop makes no other checks meanwhile.
            if (a) await _fishLoop().ConfigureAwait(false);

            // cooking
            a = Near("kochen", Locations.CookSpots, 3f, fish && onFoot) >= 0;
            if (a && !await AskAsync("Möchtest du hier Kochen?", 10000).ConfigureAwait(false)) a = false;
            if (a)
            {
                await _cook().ConfigureAwait(false);
                await Task.Delay(150).ConfigureAwait(false);
                // When the "FSyncAuto" setting is on and auto heal is off, toggles auto heal after
                // cooking.
                if (s.On("Config", "FSyncAuto") && !_ctx.State.AutoHeal) await _autoHeal.ToggleAsync().ConfigureAwait(false);
                await Task.Delay(2000).ConfigureAwait(false);
            }

            // gas station / customs
            bool fuel = s.On("Config", "TanstelleZoll") && p.InVehicle && p.IsDriver && !_ctx.Samp.IsChatOpen
                        && BinderState.SecondsLeft(_fuelFreeAt) == 0;
            if (Near("tanken", Locations.GasStations, 10f, fuel) >= 0)
            {
                _ctx.Chat.Info("Denke daran, dir einen Kanister zu kaufen | {S}/kanister");
                if (await AskAsync("Möchtest du dein Fahrzeug jetzt betanken?", 10000).ConfigureAwait(false))
                {
                    _fuelFreeAt = Environment.TickCount + 20000;
                    // Takes about 150 + 8550 + 2600 ms, roughly 11.3 s.
                    await RefuelAsync(8550).ConfigureAwait(false);
                }
            }
            a = Near("zoll", Locations.Customs, 10f, fuel) >= 0;
            if (a && !await AskAsync("Möchtest du den Zoll jetzt öffnen?", 10000).ConfigureAwait(false)) a = false;
            if (a)
            {
                _fuelFreeAt = Environment.TickCount + 20000;
                // The wait is started before /zoll is sent so the reply cannot arrive unseen; a
                // non-null Match means the "no station" line came within 1.5 s, and /zoll is sent
                // once more 800 ms later.
                Task<Match> noStation = _ctx.ChatLog.WaitForAsync("Es ist keine Zoll Station in deiner Nähe", 1500);
                _ctx.Chat.Send("/zoll");
                if (await noStation.ConfigureAwait(false) != null) { await Task.Delay(800).ConfigureAwait(false); _ctx.Chat.Send("/zoll"); }
            }
        }

        /// <summary>XIS "System_Tanken": stop engine, /fill, wait, engine back on, turn the light on if needed.</summary>
        public async Task RefuelAsync(int waitMs)
        {
            GameState p = _ctx.Player;
            // The engine is turned off only if it is running; the later /motor is sent
            // unconditionally to start it again.
            if (p.VehicleEngineOn) _ctx.Chat.Send("/motor");
            await Task.Delay(150).ConfigureAwait(false);
            _ctx.Chat.Send("/fill");
            await Task.Delay(waitMs).ConfigureAwait(false);
            _ctx.Chat.Send("/motor");
            await Task.Delay(2600).ConfigureAwait(false);
            // Re-checks the vehicle state after the waits, since the player may have left the
            // vehicle.
            if (p.InVehicle && !p.VehicleLightOn) _ctx.Chat.Send("/licht");
        }

        /// <summary>
        /// Ends the loop after its current pass; the chat-log handlers stay registered.
        /// </summary>
        public void Dispose() => _disposed = true;
    }
}
