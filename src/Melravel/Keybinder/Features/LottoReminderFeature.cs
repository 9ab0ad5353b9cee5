/*
 * Runs an hourly lottery and a periodic chat reminder on two timers. The lottery timer checks once
 * a second and acts once during minute 0 of each hour. Depending on settings it either sends the
 * number at once, or announces the lottery, sends "/lotto" and waits for an X confirmation. Every
 * 200 s the reminder timer prints an inventory block followed by a random tip.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using Melravel.Keybinder.Config;
using Melravel.Keybinder.Stats;

namespace Melravel.Keybinder.Features
{
    /// <summary>Lottery every full hour and reminder every 200 seconds.</summary>
    internal sealed class LottoReminderFeature : IDisposable
    {
        private readonly BinderContext _ctx;
        private readonly Timer _lotto;
        private readonly Timer _reminder;
        private readonly Random _random = new Random();
        /// <summary>
        /// Starts at -1, so the first full hour after start triggers.
        /// </summary>
        private int _lastLottoHour = -1;
        /// <summary>
        /// Set to 1 while a lottery task runs, so a second task is never started alongside it.
        /// </summary>
        private int _lottoBusy;

        private static readonly string[] Reminders =
        {
            "Du kannst das automatische Heilen mit {S}ALT+X{P} aktivieren!",
            "Du kannst deine Fische mit {S}ALT+X{P} Synchronisieren!",
            "Du kannst mit {S}/conline{P} einsehen, wer im Chat aktiv ist!",
            "Den neusten Changelog kannst du mit {S}/changelog{P} oder im Ingame-Menü (F11) einsehen!",
            "Mit {S}/kchat {P}kannst du den Keybinderchat benutzen!",
            "Interesse an einem eigenen Killsound? Im Ingame-Menü (F11) unter Einstellungen!",
            "Du kannst den Keybinderchat mit {S}/togglechat{P} aktivieren / deaktivieren!",
            "Du kannst mit dem Befehl {S}/fsell{P} deine Fische im 24/7 verkaufen!",
            "Du kannst mit dem Befehl {S}/gebiete{P} die derzeitigen Gebiete angucken!",
            "Du kannst mit dem Befehl {S}/fshow{P} die Position vom Gegner im F-Chat teilen!",
            "Mit {S}F11{P} öffnest du das Ingame-Menü des MELRAVEL-Binders!",
            "Du kannst mit dem Befehl {S}/mülltonnen{P} die Mülltonnen anzeigen lassen!",
            "Du kannst mit dem Befehl {S}/spraytags{P} die Spraytags anzeigen lassen!",
            "Du kannst mit dem Befehl {S}/nsp{P} den nächsten Spraytag markieren!",
            "Du kannst mit dem Befehl {S}/nmt{P} die nächste Mülltonne markieren!",
            "Du kannst mit dem Befehl {S}/dcp{P} die Checkpoints entfernen!",
            "Du kannst mit dem Befehl {S}/overlay{P} das Overlay aktivieren/deaktivieren!"
        };

        public LottoReminderFeature(BinderContext ctx)
        {
            _ctx = ctx;
            // First check after 5 s, then one check every second.
            _lotto = new Timer(_ => LottoTick(), null, 5000, 1000);
            _reminder = new Timer(_ => Remind(), null, 200000, 200000);
        }

        private void LottoTick()
        {
            var now = DateTime.Now;
            // If the chat is open or SA-MP is unavailable, the hour is not recorded, so the check
            // retries every second until minute 0 ends.
            if (now.Minute != 0 || now.Hour == _lastLottoHour ||
                !_ctx.Settings.On("Config", "Lottosystem") || !_ctx.Samp.IsAvailable || _ctx.Samp.IsChatOpen)
                return;
            _lastLottoHour = now.Hour;
            // The hour is recorded before the busy check, so an hour that arrives while a previous
            // task still runs is skipped.
            if (Interlocked.Exchange(ref _lottoBusy, 1) == 1) return;
            Task.Run(async () =>
            {
                try
                {
                    if (!_ctx.Settings.On("Config", "autolotto"))
                    {
                        _ctx.Chat.Info("Du kannst jetzt Lotto spielen indem du mit {S}X{P} bestätigst.");
                        _ctx.Chat.Send("/lotto");
                        // Without autolotto, the task waits up to 10 s for X. If X is not pressed,
                        // no number is sent.
                        if (!await _ctx.Keys.ConfirmXAsync(10000).ConfigureAwait(false)) return;
                    }
                    _ctx.Chat.Send("/lotto " + LottoNumber());
                }
                finally
                {
                    // Runs in finally, so the flag is reset even if sending throws.
                    Interlocked.Exchange(ref _lottoBusy, 0);
                }
            });
        }

        private string LottoNumber()
        {
            var configured = StatsStore.Parse(_ctx.Settings.Get("Config", "Lottozahl", "0"));
            // Setting 0 picks a random number from 1 to 100, since the upper bound of Next is
            // exclusive. Setting 101 sends the player ID, and any other value is sent as it is.
            if (configured == 0) lock (_random) return _random.Next(1, 101).ToString();
            if (configured == 101) return _ctx.Player.PlayerId.ToString();
            return configured.ToString();
        }

        private void Remind()
        {
            if (!_ctx.Samp.IsAvailable) return;
            var inventory = _ctx.Inventory;
            const string line = "{W}«------------------------------------------------------------------------»";
            _ctx.Chat.Raw(line);
            _ctx.Chat.Info("{S}Inventar {W}| Drogen: {S}" + Chat.ChatOutput.Number(inventory.Get("Drogen")) +
                           "{W}g | Kokain: {S}" + Chat.ChatOutput.Number(inventory.Get("Kokain")) + "{W}g");
            _ctx.Chat.Info("{S}Inventar {W}| Erste-Hilfe-Pakete: {S}" + inventory.Get("Erste-Hilfe-Pakete"));
            _ctx.Chat.Raw(line);
            string reminder;
            lock (_random) reminder = Reminders[_random.Next(Reminders.Length)];
            // "F11" in the tips is replaced by the configured menu key.
            _ctx.Chat.Info("{S}Erinnerung:{P} " + reminder.Replace("F11", _ctx.Settings.MenuKey));
        }

        public void Dispose()
        {
            _lotto.Dispose();
            _reminder.Dispose();
        }
    }
}
