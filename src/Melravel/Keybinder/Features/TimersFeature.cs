/*
 * Tracks several cooldowns from server chat: chat-log handlers store end times (or a start tick
 * for chains) on the shared BinderState, and a 500 ms timer compares them with the current time
 * and posts one-time reminders. Per-timer stage and announced flags keep each reminder to a single
 * message. The tower countdown is also broadcast to faction chat at full minutes and at 30, 20 and
 * 10 s. The /erstehilfe command uses a first-aid package only when the server confirms its use,
 * then starts a 300 s cooldown.
 */
using System;
using System.Threading.Tasks;
using Melravel.Keybinder.Commands;
using Melravel.Keybinder.Game;

namespace Melravel.Keybinder.Features
{
    /// <summary>
    /// XIS timers: drug cooldown (15 s then 5 s before-ready warnings), plant harvest timer, first-aid cooldown,
    /// Tower capture timer (per-minute and 30 s / 20 s / 10 s broadcasts to faction chat) and chain-capture
    /// timeout (6 min), keyed by server chat.
    /// </summary>
    internal sealed class TimersFeature : IDisposable
    {
        private readonly BinderContext _ctx;
        private readonly System.Threading.Timer _tick;
        private int _drugsStage;          // 0 none, 1 = announced 15 s, 2 = announced 5 s
        /// <summary>
        /// Last minute value announced for the tower countdown; reset to -1 on each new capture so
        /// the 3-minute message fires.
        /// </summary>
        private int _towerLastMinute = -1;
        /// <summary>
        /// Last 30/20/10 s value announced; reset together with _towerLastMinute.
        /// </summary>
        private int _towerLastTen = -1;
        /// <summary>
        /// Starts true so nothing is announced until a plant timer has been set.
        /// </summary>
        private bool _plantAnnounced = true;
        private bool _firstAidAnnounced = true;

        public TimersFeature(BinderContext ctx)
        {
            _ctx = ctx;
            BinderState s = ctx.State;

            ctx.ChatLog.On(@"\* (\S+) hat Drogen konsumiert\.", m =>
            {
                // Only the player's own consumption starts the 30 s cooldown and resets the
                // warning stages.
                if (IsMe(m.Groups[1].Value)) { s.DrugsEnd = BinderState.In(30); _drugsStage = 0; }
            });
            ctx.ChatLog.On(@"Du kannst nun wieder Drogen konsumieren\.", _ => s.DrugsEnd = 0);

            // The minutes part is optional: the plant is always counted, but a timer is set only
            // when a number is given, e.g. 5 minutes gives PlantEnd = In(300).
            ctx.ChatLog.On(@"Du hast hier Marihuana gepflanzt\. (?:Du kannst es frühstens in (\d+) Minuten ernten\.)?", m =>
            {
                ctx.Stats.Add("Pflanzen", 1, false);
                if (!m.Groups[1].Success) return;
                int minutes = int.Parse(m.Groups[1].Value);
                s.PlantEnd = BinderState.In(minutes * 60);
                _plantAnnounced = false;
                ctx.Chat.Info("Du kannst deine Drogen in " + minutes + " Minuten ernten!");
            });

            ctx.ChatLog.On(@"Bleibe 3 Minuten im Bereich des Funkmasten um ihn zu übernehmen\.", _ =>
            {
                // A capture lasts 180 s; both announcement memories are reset so every step is
                // announced again.
                s.TowerEnd = BinderState.In(180); _towerLastMinute = -1; _towerLastTen = -1;
            });
            ctx.ChatLog.On(@"Der Funkmast kann erst in .* Minuten wieder eingenommen werden\.|Du hast den Funkmasten erfolgreich eingenommen\.|Du befindest dich an keinem Funkmasten\.", m =>
            {
                s.TowerEnd = 0;
                ctx.Chat.Info("Die Towereinnahme wurde beendet!");
                // Only the success line counts a capture and posts it to faction chat; the other
                // two lines just end the countdown.
                if (m.Value.StartsWith("Du hast den Funkmasten"))
                {
                    ctx.Stats.Add("Funkmasten", 1, false);
                    // announce the capture in faction chat with position + city.
                    ctx.Chat.Send("/f Der Tower wurde erfolgreich eingenommen. Position: " + ctx.Player.Zone + ", " + ctx.Player.City);
                }
            });

            // Stores the tick count of the attack; cleared by a capture or failure line, or by
            // Tick after 6 minutes.
            ctx.ChatLog.On(@"Du greifst die Kette (.+) an\.", _ => s.ChainStart = Environment.TickCount);
            ctx.ChatLog.On(@"Die Kette .+ wurde von .+ eingenommen|Kette.*(?i:gescheitert|abgebrochen|fehlgeschlagen)", _ => s.ChainStart = 0);

            ctx.Commands.Register("Erste-Hilfe-Paket benutzen (ab 94 HP)", FirstAidAsync, "/erstehilfe");

            // First tick after 1 s, then every 500 ms.
            _tick = new System.Threading.Timer(_ => Tick(), null, 1000, 500);
        }

        private bool IsMe(string name) => string.Equals(name, _ctx.Samp.PlayerName, StringComparison.OrdinalIgnoreCase);

        private void Tick()
        {
            BinderState s = _ctx.State;
            try
            {
                int drugs = BinderState.SecondsLeft(s.DrugsEnd);
                // Example: after In(30) the 15 s message fires once (stage 1) and the 5 s message
                // once (stage 2); each stage requires the previous one, so each message appears at
                // most once per consumption.
                if (s.DrugsEnd != 0 && drugs <= 15 && _drugsStage == 0) { _drugsStage = 1; _ctx.Chat.Info("Du kannst in {S}15 Sekunden{P} wieder {S}Drogen{P} nehmen!"); }
                else if (s.DrugsEnd != 0 && drugs <= 5 && _drugsStage == 1) { _drugsStage = 2; _ctx.Chat.Info("Du kannst in {S}5 Sekunden{P} wieder {S}Drogen{P} nehmen!"); }

                if (!_plantAnnounced && s.PlantEnd != 0 && BinderState.SecondsLeft(s.PlantEnd) == 0)
                { _plantAnnounced = true; _ctx.Chat.Info("Du kannst nun deine Drogenpflanze ernten!"); }
                if (!_firstAidAnnounced && s.FirstAidEnd != 0 && BinderState.SecondsLeft(s.FirstAidEnd) == 0)
                { _firstAidAnnounced = true; _ctx.Chat.Info("Du kannst nun wieder ein Erste-Hilfe-Paket verwenden."); }

                // unchecked subtraction keeps the elapsed time right across an
                // Environment.TickCount wrap; 360000 ms is 6 minutes.
                if (s.ChainStart != 0 && unchecked(Environment.TickCount - s.ChainStart) > 360000) s.ChainStart = 0;

                TowerTick(s);
            }
            catch (Exception ex) { App.Log.Error("Timer", ex); }
        }

        private void TowerTick(BinderState s)
        {
            if (s.TowerEnd == 0) return;
            int left = BinderState.SecondsLeft(s.TowerEnd);
            // At zero the countdown is cleared and nothing more is announced.
            if (left == 0) { s.TowerEnd = 0; return; }

            // show the capture position too (zone, city).
            string where = _ctx.Player.Zone + ", " + _ctx.Player.City;
            // Example: left = 120 on two consecutive ticks sends "2 Minuten" once, because
            // _towerLastMinute already holds 2; left = 60 is announced as a minute, 30, 20 and 10
            // as seconds.
            if (left % 60 == 0 && left / 60 != _towerLastMinute)
            {
                _towerLastMinute = left / 60;
                string unit = _towerLastMinute == 1 ? "Minute" : "Minuten";
                _ctx.Chat.Info("Der Tower wird eingenommen. Position: {S}" + where + "{P} | Zeit: {S}" + _towerLastMinute + "{P} " + unit);
                _ctx.Chat.Send("/f Towereinnahme! Position: " + where + " | Zeit: " + _towerLastMinute + " " + unit);
            }
            else if (left <= 30 && left % 10 == 0 && left != _towerLastTen)
            {
                _towerLastTen = left;
                _ctx.Chat.Info("Der Tower wird eingenommen. Position: {S}" + where + "{P} | Zeit: {S}" + left + "{P} Sekunden!");
                _ctx.Chat.Send("/f Towereinnahme! Position: " + where + " | Zeit: " + left + " Sekunden!");
            }
        }

        /// <summary>XIS "FirstAiding": use /erstehilfe and run the 300 s anti-spam timer.</summary>
        private async Task FirstAidAsync(CommandContext c)
        {
            if (_ctx.Inventory.Get("Erste-Hilfe-Pakete") < 1)
            { _ctx.Chat.Info("Du hast keine Erste-Hilfe-Pakete dabei. Stimmt das nicht? {S}/sync"); return; }
            // Refused at 95 HP or more.
            if (_ctx.Player.Health >= 95)
            { _ctx.Chat.Info("Du kannst ein Erste-Hilfe-Paket erst ab 94 HP nutzen."); return; }

            string me = _ctx.Samp.PlayerName;
            var used = new TaskCompletionSource<bool>();
            // Subscribed before /erstehilfe is sent so the server's confirmation is not missed;
            // either wording, compared case-insensitively, completes the wait.
            Action<string> watch = line =>
            {
                if (line.StartsWith("* " + me + " benutzt ein Erste-Hilfe-Paket", StringComparison.OrdinalIgnoreCase)
                    || line.StartsWith("* " + me + " benutzt ein Erste-Hilfe-Kit", StringComparison.OrdinalIgnoreCase))
                    used.TrySetResult(true);
            };
            _ctx.ChatLog.LineReceived += watch;
            try
            {
                _ctx.Chat.Send("/erstehilfe");
                // Without a confirmation within 1.5 s no cooldown or count is recorded; the
                // finally block unsubscribes in both cases.
                if (await Task.WhenAny(used.Task, Task.Delay(1500)).ConfigureAwait(false) != used.Task) return; // no package consumed
            }
            finally { _ctx.ChatLog.LineReceived -= watch; }

            _ctx.Stats.Add("FirstAidUse", 1, false);
            // Tick announces when this 300 s cooldown reaches zero, since _firstAidAnnounced is
            // cleared.
            _ctx.State.FirstAidEnd = BinderState.In(300);
            _firstAidAnnounced = false;
            _ctx.Chat.Info("Du hast bereits {S}" + Chat.ChatOutput.Number(_ctx.Stats.Get("FirstAidUse")) + "{P} Erste-Hilfe-Pakete verwendet.");
        }

        /// <summary>
        /// Stops the timer only; the chat-log handlers and the command stay registered.
        /// </summary>
        public void Dispose() => _tick.Dispose();
    }
}
