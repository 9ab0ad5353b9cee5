/*
 * Maps game key presses to chat commands and local actions. Reload reads the settings and builds a
 * fresh list of Binding entries: free text slots 1–30, fixed slots 31–40 and 49 (with Defaults as
 * fallback), F4/F5 equip profiles and hard-coded keys. It publishes that list in one reference
 * swap. The constructor calls Reload once and subscribes OnKey to GameKeyDown, and OnKey filters
 * each matching binding by chat and pause state and runs its action on the thread pool, logging
 * failures. Actions read player state from the shared context, and some share fields such as the
 * fish slot counter and the lock-wait flag.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using Melravel.Keybinder.App;
using Melravel.Keybinder.Chat;
using Melravel.Keybinder.Commands;
using Melravel.Keybinder.Config;
using Melravel.Keybinder.Input;
using Melravel.Keybinder.Samp;

namespace Melravel.Keybinder.Features
{
    /// <summary>
    /// Frei belegbare Text-Hotkeys (1-30) und die fest belegten Hotkeys
    /// (F/M/P/L/Y/K/A/ä/End/!x/…).
    /// </summary>
    internal sealed class HotkeyFeature
    {
        // Standard-Binds, falls in den Einstellungen nichts steht.
        private static readonly Dictionary<int, string> Defaults = new Dictionary<int, string>
        {
            {31, "1"}, {32, "Y"}, {33, "XButton1"}, {34, "ä"}, {35, "P"}, {36, "L"}, {37, "xButton2"},
            {38, "NumpadMult"}, {39, "M"}, {40, "3"}, {49, "<"}
        };

        /// <summary>
        /// Timing for the F-key lock: no new wait starts within 5000 ms of the last /lock sent, and
        /// the wait for a driver seat polls 50 times at 200 ms intervals.
        /// </summary>
        private const int LockWindowMs = 5000;
        private const int LockWaitSteps = 50;
        private const int LockStepMs = 200;

        private readonly BinderContext _ctx;
        private readonly AutoHealFeature _autoHeal;
        private readonly CountdownFeature _countdown;

        /// <summary>
        /// Last slot eaten by the fixed 33 bind; it cycles through 1..5 and starts at 0, so the
        /// first press eats slot 1.
        /// </summary>
        private int _fishSlot;
        /// <summary>
        /// Reload replaces this reference with a new list and never changes a list after publishing
        /// it, so OnKey can iterate whatever list it read without locking while a reload builds the
        /// next one.
        /// </summary>
        private volatile List<Binding> _bindings = new List<Binding>();
        /// <summary>
        /// Holds 1 while an EngineOffOrLockAsync wait loop runs; it is set and cleared with
        /// Interlocked, so an F press during that wait returns at once.
        /// </summary>
        private int _lockWaiting;
        /// <summary>
        /// Tick of the last /lock sent by the F key; it starts far in the past so the 5000 ms
        /// window does not hold back the first press.
        /// </summary>
        private int _lastLockSent = -100000;

        public HotkeyFeature(BinderContext ctx, AutoHealFeature autoHeal, CountdownFeature countdown)
        {
            _ctx = ctx;
            _autoHeal = autoHeal;
            _countdown = countdown;
            Reload();
            ctx.Input.GameKeyDown += OnKey;
        }

        public void Reload()
        {
            Settings s = _ctx.Settings;
            List<Binding> list = new List<Binding>();

            // /text1../text30: frei belegbare Texte.
            for (int i = 1; i <= 30; i++)
            {
                // The trimmed text is captured per iteration, so each lambda sends its own slot's
                // text; empty slots and the placeholder "Eintragen" get no binding.
                int index = i;
                string text = s.Get("Texte", "Text" + index, "").Trim();
                if (text.Length == 0 || text == "Eintragen") continue;
                // Slots 1..30 have no entry in Defaults, so the bind is only added if Hotkey.Parse
                // accepts the key configured for that slot.
                Add(list, Bind(index), () => Send(text));
            }

            // Festbelegte Hotkeys.
            Add(list, Bind(31), EngineAsync);
            Add(list, Bind(32), () => DriverOnly("/lock"));
            // Example: _fishSlot 0 sends /eat 1, the next presses send 2..5, and after 5 the
            // modulo wraps back to /eat 1.
            Add(list, Bind(33), () => { _fishSlot = (_fishSlot % 5) + 1; return Send("/eat " + _fishSlot); });
            Add(list, Bind(34), RepeatLastChat);
            Add(list, Bind(35), () => SendPosition("/f"));
            Add(list, Bind(36), FastFishCookAsync);
            Add(list, Bind(37), () => RunCommand("/erstehilfe"));
            // The choice between /takeflag and /flag is made at press time from the shared
            // quarter-fight state.
            Add(list, Bind(38), () => Send(_ctx.State.InQuarterFight ? "/takeflag" : "/flag"));
            Add(list, Bind(39), () => Send("/members"));
            Add(list, Bind(40), DrugsAsync);
            Add(list, Bind(49), DisableSystemsAsync);

            // F4/F5 key names come from [Buy]; Valid falls back to the literal F4/F5 when the
            // entry is blank or reads ERROR.
            Add(list, Valid(s.Get("Buy", "hotkeyf4", ""), "F4"), () => EquipAsync(1));
            Add(list, Valid(s.Get("Buy", "hotkeyf5", ""), "F5"), () => EquipAsync(2));

            Add(list, "!p", () => SendPosition("/crew"));
            Add(list, "!m", () => Send("/crewmembers"));
            Add(list, "o", () => Send("/crewmembers"));
            Add(list, "NumpadSub", () => Send("/gangfight"));
            // Marks the backup call so the !NumpadAdd bind can later cancel it.
            Add(list, "NumpadAdd", () => { _ctx.State.BackupCalled = true; return Send("/bk"); });
            Add(list, "!NumpadAdd", CancelBackupAsync);
            // Sets the shared pause deadline to 15000 ms past the current tick; nothing is sent to
            // the chat.
            Add(list, "+0", () => { _ctx.State.SystemsPausedUntil = Environment.TickCount + 15000; return Task.CompletedTask; });

            // Pause reagiert auch bei pausiertem Binder.
            Add(list, "Pause", PauseAsync, inChat: true, whilePaused: true);
            // The autoheal toggle also fires with the chat open but, unlike Pause, not while the
            // binder is paused.
            Add(list, "!x", _autoHeal.ToggleAsync, inChat: true);
            Add(list, "F", EngineOffOrLockAsync);

            Add(list, "End", () => RunCommand("/countdown"));

            _bindings = list; // atomarer Tausch für die Input-Pump
        }

        private static void Add(List<Binding> list, string key, Func<Task> action, bool inChat = false, bool whilePaused = false)
        {
            // A key string that Hotkey.Parse rejects with null is skipped, so a malformed key
            // disables only that one bind.
            Hotkey hotkey = Hotkey.Parse(key);
            if (hotkey != null)
                list.Add(new Binding { Key = hotkey, Action = action, InChat = inChat, WhilePaused = whilePaused });
        }

        private string Bind(int n)
        {
            // Reads [Hotkeys] Hotkey{n}; only an empty entry falls back to Defaults, and numbers
            // without a default return the empty string.
            string key = _ctx.Settings.Get("Hotkeys", "Hotkey" + n, "").Trim();
            return key.Length == 0 && Defaults.TryGetValue(n, out string fallback) ? fallback : key;
        }

        private static string Valid(string value, string fallback)
        {
            // A usable value is returned untrimmed; a blank value or ERROR yields the fallback key
            // name.
            return !string.IsNullOrWhiteSpace(value) && value.Trim() != "ERROR" ? value : fallback;
        }

        private void OnKey(GameKey key)
        {
            // Every matching binding fires, so two binds on the same key both run.
            foreach (Binding binding in _bindings)
            {
                if (!binding.Key.Matches(key)) continue;
                // While the chat box is open only InChat bindings pass, and while paused only
                // WhilePaused ones do.
                if (key.ChatOpen && !binding.InChat) continue;
                if (_ctx.State.Paused && !binding.WhilePaused) continue;
                // The action is copied out and run on its own thread-pool task, so OnKey returns
                // at once and a long action such as the lock wait does not block other keys;
                // exceptions are logged rather than left unobserved.
                Func<Task> action = binding.Action;
                Task.Run(async () =>
                {
                    try { await action().ConfigureAwait(false); }
                    catch (Exception e) { Log.Error("Hotkey", e); }
                });
            }
        }

        private Task RepeatLastChat()
        {
            string last = _ctx.Input.LastSentLine;
            // Zuletzt gesendete Zeile erneut senden; schlägt das fehl, per Tastatureingabe wiederholen.
            if (last == null || !_ctx.Chat.Send(last)) KeySender.RepeatLastChat();
            return Task.CompletedTask;
        }
        private Task Send(string text) { _ctx.Chat.Send(text); return Task.CompletedTask; }

        private Task RunCommand(string command)
        {
            // Runs the text through the command registry as if it were typed; if TryParse fails,
            // nothing happens and no message is shown.
            if (_ctx.Commands.TryParse(command, out CommandContext ctx))
            {
                _ctx.Commands.Execute(ctx);
            }
            return Task.CompletedTask;
        }

        private Task DriverOnly(string text)
        {
            // The text is sent only when the player sits in a vehicle as its driver; in every
            // other case only the info line appears.
            if (_ctx.Player.InVehicle && _ctx.Player.IsDriver) _ctx.Chat.Send(text);
            else _ctx.Chat.Info("Du kannst dies gerade nicht ausführen.");
            return Task.CompletedTask;
        }

        private async Task EngineAsync()
        {
            GameState p = _ctx.Player;
            // Outside a vehicle the key does nothing, and a passenger only gets an info line.
            if (!p.InVehicle) return;
            if (!p.IsDriver)
            {
                _ctx.Chat.Info("Du bist nicht der Fahrer eines Fahrzeuges");
                return;
            }
            // With the engine already on, the single /motor switches it off and the lights are
            // left alone.
            if (p.VehicleEngineOn)
            {
                _ctx.Chat.Send("/motor");
                return;
            }
            // Erst /motor, dann nach 200ms auch das Licht.
            _ctx.Chat.Send("/motor");
            await Task.Delay(200).ConfigureAwait(false);
            _ctx.Chat.Send("/licht");
        }

        private Task SendPosition(string channel)
        {
            GameState p = _ctx.Player;
            // Builds one line such as "/f Aktuelle Position: zone, city - HP: 80"; the vehicle
            // condition is appended only inside a vehicle.
            string line = channel + " Aktuelle Position: " + p.Zone + ", " + p.City + " - HP: " + p.Health;
            if (p.InVehicle)
            {
                // VehicleHealth is divided by 10 and rounded to one decimal: 875 gives "87.5", 650
                // gives "65" because "0.#" drops a zero decimal, and 1000 gives "100". Invariant
                // culture keeps a dot as the separator.
                double dl = Math.Round(p.VehicleHealth / 10.0, 1);
                line += " Car-DL: " + (dl == 100 ? "100" : dl.ToString("0.#", System.Globalization.CultureInfo.InvariantCulture)) + "%";
            }
            _ctx.Chat.Send(line);
            return Task.CompletedTask;
        }

        /// <summary>Sendet außerhalb von Fahrzeugen /cook fish 1..5 und schaltet danach den Autoheal um.</summary>
        private async Task FastFishCookAsync()
        {
            if (_ctx.Player.InVehicle) return;
            for (int i = 1; i <= 5; i++) _ctx.Chat.Send("/cook fish " + i);
            await Task.Delay(150).ConfigureAwait(false);
            await _autoHeal.ToggleAsync().ConfigureAwait(false);
        }

        private Task DrugsAsync()
        {
            // Checks the count that InventoryFeature keeps from chat messages. Below 2 g only an
            // info line with that count appears, and /usedrugs is sent only when health is under
            // 95.
            long drugs = _ctx.Inventory.Get("Drogen");
            if (drugs < 2)
                _ctx.Chat.Info("Du hast nicht genug Drogen dabei (Inventar: {S}" + drugs + "g{P}, nötig: 2g). Stimmt das nicht? {S}/sync");
            else if (_ctx.Player.Health < 95)
                _ctx.Chat.Send("/usedrugs");
            else
                _ctx.Chat.Info("Du kannst Drogen erst ab 94 HP nutzen.");
            return Task.CompletedTask;
        }

        private Task DisableSystemsAsync()
        {
            // Stops the countdown directly and signals every other automatic through the shared
            // state event.
            _countdown.Cancel();
            _ctx.State.RaiseStopAutomatics();
            _ctx.Chat.Info("Du hast alle automatischen Systeme deaktiviert.");
            return Task.CompletedTask;
        }

        private Task CancelBackupAsync()
        {
            // Relies on BackupCalled set by the NumpadAdd bind; the cancel line goes to /f and
            // then clears the flag.
            if (!_ctx.State.BackupCalled) _ctx.Chat.Info("Du hast keine Verstärkung gerufen.");
            else { _ctx.Chat.Send("/f Benötige keine Verstärkung mehr!"); _ctx.State.BackupCalled = false; }
            return Task.CompletedTask;
        }

        private Task PauseAsync()
        {
            // Flips the shared pause flag; because Pause is bound with whilePaused, the same key
            // can resume the binder.
            bool paused = _ctx.State.Paused = !_ctx.State.Paused;
            _ctx.Chat.Info(paused ? "** MELRAVEL-Binder pausiert **" : "** MELRAVEL-Binder aktiviert **");
            return Task.CompletedTask;
        }

        /// <summary>F: im Fahrzeug Motor aus, sonst nach dem Einsteigen als Fahrer abschließen.</summary>
        private async Task EngineOffOrLockAsync()
        {
            // The whole F behaviour is skipped unless the FMotor setting is on.
            if (!_ctx.Settings.On("Settings", "FMotor")) return;
            GameState p = _ctx.Player;
            if (p.InVehicle)
            {
                // Inside a vehicle only a driver with a running engine sends /motor; any other
                // case ignores the press.
                if (p.IsDriver && p.VehicleEngineOn) _ctx.Chat.Send("/motor");
                return;
            }
            // Example: if /lock was sent at tick 20000, a press at 23000 returns here and a press
            // at 25000 goes on.
            if (Environment.TickCount - _lastLockSent < LockWindowMs) return;
            // Exchange returns the previous value, so only the press that changes it from 0 to 1
            // runs the loop.
            if (Interlocked.Exchange(ref _lockWaiting, 1) == 1) return;
            try
            {
                // Bis zu 10s in 200ms-Schritten warten, bis man als Fahrer im Fahrzeug sitzt.
                for (int i = 0; i < LockWaitSteps; i++)
                {
                    await Task.Delay(LockStepMs).ConfigureAwait(false);
                    // Player state is read again after each delay, so the loop notices once the
                    // player has entered. If all 50 steps pass without a driver seat, the loop
                    // ends without sending.
                    if (p.InVehicle && p.IsDriver)
                    {
                        // An already locked vehicle ends the wait without a /lock and without
                        // updating _lastLockSent.
                        if (!p.VehicleLocked)
                        {
                            _lastLockSent = Environment.TickCount;
                            _ctx.Chat.Send("/lock");
                        }
                        break;
                    }
                }
            }
            finally { Interlocked.Exchange(ref _lockWaiting, 0); }
        }

        /// <summary>F4/F5: Ausrüstbefehl "/ausruesten" mit den Slots aus [Ausrüsten]
        /// Profil{1|2}_1..6, nur innerhalb von Gebäuden. Bei HP unter 95 zusätzlich /heal.</summary>
        private Task EquipAsync(int profile)
        {
            // Interior 0 returns without sending anything; the command is only built inside an
            // interior.
            if (_ctx.Player.Interior == 0) return Task.CompletedTask;
            List<string> slots = new List<string>();
            // All six slots are read, empty ones included. A gap in the middle leaves extra
            // spaces, and TrimEnd only removes trailing ones, e.g. "m4","deagle","","","",""
            // becomes "/ausruesten m4 deagle".
            for (int i = 1; i <= 6; i++)
                slots.Add(_ctx.Settings.Get("Ausrüsten", "Profil" + profile + "_" + i, "").Trim());
            _ctx.Chat.Send(("/ausruesten " + string.Join(" ", slots)).TrimEnd());
            // The /heal goes out only below 95 HP, and always after the equip command.
            if (_ctx.Player.Health < 95) _ctx.Chat.Send("/heal");
            _ctx.Chat.Info("Du hast Ausrüstprofil {S}" + (profile == 1 ? "I" : "II") + "{P} verwendet.");
            return Task.CompletedTask;
        }

        /// <summary>
        /// One configured key: the parsed hotkey, the action OnKey starts, and the flags that let
        /// it fire with the chat open or while paused.
        /// </summary>
        private sealed class Binding
        {
            public Hotkey Key;
            public Func<Task> Action;
            public bool InChat;
            public bool WhilePaused;
        }
    }
}
