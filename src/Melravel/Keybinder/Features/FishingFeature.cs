/*
 * Automates fishing by sending game commands, reading the replies from the chat log and reporting
 * HP and sale values computed from fish weight. AutoFishAsync loops on /fish until the cooldown
 * reply, a missing fishing spot or a stop. It releases catches under 20 lbs, and releases the
 * lightest fish when all five slots are full. OnChatLine watches every line for the cooldown
 * message, stores the deadline in the shared State.FishEnd and starts a one-second timer that
 * posts warnings and the end notice. SellFishAsync totals earnings from sale confirmations, and
 * Dispose detaches the chat handler and the timer.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using Melravel.Keybinder.Chat;
using Melravel.Keybinder.Commands;
using Melravel.Keybinder.Stats;

namespace Melravel.Keybinder.Features
{
    /// <summary>Fisch-Automatik: /afish, /fische /hp, /verkaufen, /kochen.</summary>
    internal sealed class FishingFeature : IDisposable
    {
        // Verkaufswert pro Gewichts-Stufe (Pfund)
        public static int FishValue(string name, int lbs)
        {
            // Multiplies the weight by a per-species factor; for example, a 30 lbs Makrele is
            // worth 150. Names not listed, including the list's "Nichts" entries, are worth 0. The
            // callers treat a zero total as "no fish".
            switch (name)
            {
                case "Bernfisch":
                case "Blauer Fächerfisch":
                    return lbs;
                case "Roter Schnapper":
                case "Schwertfisch":
                case "Zackenbarsch":
                    return lbs * 2;
                case "Katzenfisch":
                case "Forelle":
                    return lbs * 3;
                case "Delphin":
                case "Hai":
                case "Segelfisch":
                    return lbs * 4;
                case "Makrele":
                    return lbs * 5;
                case "Aal":
                case "Hecht":
                    return lbs * 6;
                case "Thunfisch":
                case "Schildkröte":
                case "Wolfbarsch":
                    return lbs * 8;
                default:
                    return 0;
            }
        }
        /// <summary>
        /// Floors 30 % of the weight, so 25 lbs gives 7 HP and anything under 4 lbs gives 0.
        /// </summary>
        private static int FishHp(int lbs) { return (int)Math.Floor(lbs * 0.3); }

        /// <summary>
        /// Accepts minutes with a comma or dot decimal. OnChatLine normalises the comma before
        /// parsing.
        /// </summary>
        private static readonly Regex CooldownMessage = new Regex(
            @"Du kannst erst in (\d+(?:[.,]\d+)?) Minuten wieder angeln\.", RegexOptions.Compiled);
        private static readonly Regex Caught = new Regex(
            @"Du hast ein/e (.*) mit ([0-9]+) LBS gefangen\.", RegexOptions.Compiled);
        private static readonly Regex FishLine = new Regex(
            @"\*\* \(([0-9]+)\) Fisch: (.*) \(([0-9]+) LBS\)", RegexOptions.Compiled);
        private static readonly Regex CookedLine = new Regex(
            @"\*\* \(([0-9]+)\) Hergestellt: (.*) \(([0-9]+) LBS\)", RegexOptions.Compiled);
        private static readonly Regex SoldLine = new Regex(
            @"^Du hast \S+ .+ \(\d+ LBS\) für ([\d.]+)\$ verkauft\.", RegexOptions.Compiled);

        private readonly BinderContext _ctx;
        /// <summary>
        /// Created stopped. It runs only between a cooldown message and the end of that cooldown.
        /// </summary>
        private readonly Timer _cooldownTimer;
        /// <summary>
        /// Each flag makes its warning fire once per cooldown. OnChatLine clears both flags when a
        /// new cooldown starts.
        /// </summary>
        private bool _warned120, _warned60;
        /// <summary>
        /// Grows with every successful sale for the lifetime of this object. The sale message
        /// reports it as the running total.
        /// </summary>
        private long _sessionSellMoney;
        /// <summary>
        /// Volatile because the loop reads it while a second /afish call or the StopAutomatics
        /// handler clears it from elsewhere.
        /// </summary>
        private volatile bool _autoFishing;

        public FishingFeature(BinderContext ctx)
        {
            _ctx = ctx;
            _cooldownTimer = new Timer(_ => CooldownTick(), null, Timeout.Infinite, Timeout.Infinite);

            ctx.Commands.Register("Alle Fische im 24/7 verkaufen", SellFishAsync,
                                  "/fsell", "/asell", "/verkaufen");
            ctx.Commands.Register("Alle 5 Fische kochen", CookFishAsync, "/kochen", "/acook");
            ctx.Commands.Register("Automatisch angeln an/aus", c => AutoFishAsync(), "/afish", "/fischen");
            ctx.Commands.Register("Fische: HP und Verkaufswert", ShowFishesAsync, "/fische", "/fishes");
            ctx.Commands.Register("Gekochte Fische: HP", ShowCookedAsync, "/hp", "/cooked");

            // Clearing the flag only ends the loop at its next check, after the current /fish
            // reply or timeout.
            ctx.State.StopAutomatics += () => _autoFishing = false;
            ctx.ChatLog.LineReceived += OnChatLine;
        }

        /// <summary>Liste per Befehl (/fishes bzw. /cooked) auslesen.</summary>
        private async Task<List<Match>> ReadListAsync(string command, Regex pattern)
        {
            // Collection starts before the command is sent so that replies arriving right after it
            // are not missed.
            var buffer = _ctx.ChatLog.CollectAsync(600);
            _ctx.Chat.Send(command);
            var result = new List<Match>();
            foreach (string line in await buffer.ConfigureAwait(false))
            {
                var m = pattern.Match(line);
                if (m.Success) result.Add(m);
            }
            return result;
        }

        /// <summary>Schleife: angeln, bis die Angel-Sperre greift oder abgeschaltet wird.</summary>
        public async Task AutoFishAsync()
        {
            // A running cooldown blocks the start. For example, 150 seconds left is shown as 2
            // minutes and 30 seconds.
            int left = BinderState.SecondsLeft(_ctx.State.FishEnd);
            if (left > 0)
            {
                _ctx.Chat.Info(left >= 60
                    ? $"Du kannst erst wieder in {{S}}{left / 60} {{P}}Minuten und {{S}}{left % 60}{{P}} Sekunden fischen."
                    : $"Du kannst erst wieder in {{S}}{left}{{P}} Sekunden fischen.");
                return;
            }

            // A second call while the loop runs works as the off switch. The running loop then
            // exits on its flag check and posts the stop message.
            if (_autoFishing) { _autoFishing = false; return; }
            _autoFishing = true;
            _ctx.Chat.Info("Das automatische Fischsystem wurde {33AA33}angeschaltet{P}.");

            // Slot number that the newest catch is taken to occupy. /releasefish addresses fish by
            // this number, so it starts after the fish already carried.
            int count = 0;
            try
            {
                // Each entry that is not "Nichts" is an occupied slot. The count therefore starts
                // at the number of fish already carried.
                foreach (var f in await ReadListAsync("/fishes", FishLine).ConfigureAwait(false))
                    if (f.Groups[2].Value != "Nichts") count++;
                while (_autoFishing)
                {
                    // The waiter is armed before /fish is sent. Its pattern covers every reply the
                    // branches below handle.
                    var wait = _ctx.ChatLog.WaitForAsync(
                        @"LBS gefangen\.|Du kannst nur 5 Fische bei dir tragen\.|Du kannst erst in |gefangen und .* weggeworfen|Pfandflasche|Du bist an keinem Angelplatz", 800);
                    _ctx.Chat.Send("/fish");
                    var reply = await wait.ConfigureAwait(false);
                    if (!_autoFishing) break;
                    // A timeout yields null and simply sends /fish again.
                    if (reply == null) continue;
                    // "$_" substitutes the whole input string, so line is the full chat line
                    // rather than just the matched part.
                    string line = reply.Result("$_");

                    var got = Caught.Match(line);
                    if (got.Success)
                    {
                        string name = got.Groups[1].Value;
                        int lbs = int.Parse(got.Groups[2].Value);
                        _ctx.Chat.Info(
                            $"Ein/e {name} bringt dir {{S}}{FishHp(lbs)}{{P}}HP oder {{S}}{ChatOutput.Number(FishValue(name, lbs))}{{P}}$ im Supermarkt.");
                        count++;
                        // A light catch is released by the slot it was counted into, which undoes
                        // the increment. For example, carrying 2 fish and catching 15 lbs sends
                        // /releasefish 3 and leaves the count at 2.
                        if (lbs < 20)
                        {
                            _ctx.Chat.Send($"/releasefish {count}");
                            count--;
                        }
                    }
                    else if (line.Contains("Du kannst nur 5"))
                    {
                        var fishes = await ReadListAsync("/fishes", FishLine).ConfigureAwait(false);
                        Match lightest = null;
                        foreach (var f in fishes)
                            if (lightest == null || int.Parse(f.Groups[3].Value) <= int.Parse(lightest.Groups[3].Value))
                                lightest = f;
                        if (lightest != null)
                        {
                            _ctx.Chat.Send($"/releasefish {lightest.Groups[1].Value}");
                            _ctx.Chat.Info($"Du hast ein/e {lightest.Groups[2].Value} mit " +
                                           $"{lightest.Groups[3].Value} LBS weggefeuert.");
                        }
                        // One slot of five has just been freed, so four are taken.
                        count = 4;
                    }
                    else if (line.Contains("Du kannst erst in "))
                    {
                        var fishes = await ReadListAsync("/fishes", FishLine).ConfigureAwait(false);
                        // The cooldown reply ends the session with a summary of the fish carried.
                        // The return leaves through finally, which skips the stop message below.
                        var (totalHp, totalMoney) = Sum(fishes);
                        if (totalMoney != 0)
                        {
                            _ctx.Chat.Info($"Du kannst mit den Fischen {{S}}{totalHp}{{P}} HP regenerieren.");
                            _ctx.Chat.Info($"Du bekommst für deine Fische {{S}}{ChatOutput.Number(totalMoney)}{{P}}$ im Supermarkt.");
                        }
                        else
                        {
                            _ctx.Chat.Info("Es konnten keine Fische geangelt werden, bitte warte noch etwas.");
                        }
                        return;
                    }
                    else if (line.Contains("Du bist an keinem Angelplatz"))
                    {
                        return;
                    }
                    else
                    {
                        // The other awaited replies, such as a thrown-away catch or a deposit
                        // bottle, leave the state unchanged, so the loop fishes on.
                        continue;
                    }
                }
                // Reached only when the flag was cleared by a second call or by StopAutomatics.
                _ctx.Chat.Info("Automatische Fischschleife wurde {S}gestoppt{P}.");
            }
            finally
            {
                _autoFishing = false;
            }
        }

        private static (int Hp, long Money) Sum(IEnumerable<Match> fishes)
        {
            int hp = 0;
            long money = 0;
            foreach (var f in fishes)
            {
                int lbs = int.Parse(f.Groups[3].Value);
                string name = f.Groups[2].Value;
                // Uses the same 20 lbs threshold as the auto-release, so only fish the loop would
                // keep are counted.
                if (lbs >= 20 && name != "Nichts")
                {
                    hp += FishHp(lbs);
                    money += FishValue(name, lbs);
                }
            }
            return (hp, money);
        }

        private async Task ShowFishesAsync(CommandContext _)
        {
            var (hp, money) = Sum(await ReadListAsync("/fishes", FishLine).ConfigureAwait(false));
            // A zero total covers an empty list and also lists holding only light or unpriced
            // fish.
            if (money == 0) { _ctx.Chat.Info("Du hast keine Fische dabei."); return; }

            _ctx.Chat.Info($"Die Fische bringen dir {{S}}{hp}{{P}} HP oder {{S}}{ChatOutput.Number(money)}{{P}}$");
            if (_ctx.Settings.On("Config", "CheckRoleplay"))
                _ctx.Chat.Send("/me schaut im Rucksack nach seinen Fischen.");
        }

        private async Task ShowCookedAsync(CommandContext _)
        {
            int hp = 0;
            // Unlike Sum, every cooked entry other than "Nichts" counts, whatever its weight.
            foreach (var f in await ReadListAsync("/cooked", CookedLine).ConfigureAwait(false))
                if (f.Groups[2].Value != "Nichts")
                    hp += FishHp(int.Parse(f.Groups[3].Value));

            if (hp == 0) { _ctx.Chat.Info("Du hast keine Fische dabei."); return; }

            _ctx.Chat.Info($"Die Fische bringen dir {{S}}{hp}{{P}} HP.");
            if (_ctx.Settings.On("Config", "CheckRoleplay"))
                _ctx.Chat.Send("/me schaut im Rucksack nach seinen gekochten Fischen.");
        }

        /// <summary>
        /// Passes a null context; CookFishAsync never reads it.
        /// </summary>
        public Task CookAllAsync() { return CookFishAsync(null); }   // alle 5 Fische kochen

        private void OnChatLine(string line)
        {
            var m = CooldownMessage.Match(line);
            if (!m.Success) return;
            // For example, "2,5" becomes 2.5 minutes. That adds 150000 ms to the current tick
            // count as the deadline in FishEnd.
            double minutes = double.Parse(m.Groups[1].Value.Replace(',', '.'), CultureInfo.InvariantCulture);
            _ctx.State.FishEnd = Environment.TickCount + (int)(minutes * 60000);
            _warned120 = _warned60 = false;
            // The first tick fires immediately, then one follows every second.
            _cooldownTimer.Change(0, 1000);
        }

        private void CooldownTick()
        {
            int left = BinderState.SecondsLeft(_ctx.State.FishEnd);
            // At the deadline the shared FishEnd is reset and the timer stops until the next
            // cooldown message.
            if (left <= 0)
            {
                _ctx.State.FishEnd = 0;
                _cooldownTimer.Change(Timeout.Infinite, Timeout.Infinite);
                _ctx.Chat.Info("Du kannst nun wieder Angeln!");
            }
            else if (left <= 120 && left > 60 && !_warned120)
            {
                _warned120 = true;
                _ctx.Chat.Info("Du kannst in {S}2 Minuten {P}wieder Angeln!");
            }
            else if (left <= 60 && !_warned60)
            {
                // Setting both flags also suppresses the two-minute notice when a cooldown starts
                // with 60 seconds or less. For example, a cooldown of 3 minutes warns at 120 and
                // at 60 seconds.
                _warned60 = _warned120 = true;
                _ctx.Chat.Info("Du kannst in {S}einer Minute {P}wieder Angeln!");
            }
        }

        private async Task SellFishAsync(CommandContext _)
        {
            long won = 0;
            int sold = 0;
            int lastSale = Environment.TickCount;
            var gate = new object();
            // Runs on whatever thread raises LineReceived, so its totals are guarded by gate
            // together with the wait loop below.
            Action<string> handler = line =>
            {
                var m = SoldLine.Match(line);
                if (!m.Success) return;
                lock (gate)
                {
                    won += StatsStore.Parse(m.Groups[1].Value);
                    sold++;
                    lastSale = Environment.TickCount;
                }
            };
            // Subscribed before the sell commands go out, so that no confirmation is missed.
            _ctx.ChatLog.LineReceived += handler;
            try
            {
                await Task.Delay(100).ConfigureAwait(false);
                for (int i = 1; i <= 5; i++)
                    _ctx.Chat.Send($"/sell fish {i}");
                // anhand der tatsächlichen Antworten warten, nicht starr 4 s
                int start = Environment.TickCount;
                // Waits at most 4 seconds. It stops early after 5 sales, after 2 seconds with no
                // sale at all, or 800 ms after the last sale. For example, sales at 300 and 500 ms
                // end the wait about 1300 ms after the start.
                while (Environment.TickCount - start < 4000)
                {
                    await Task.Delay(100).ConfigureAwait(false);
                    lock (gate)
                    {
                        if (sold >= 5) break;
                        if (Environment.TickCount - (sold > 0 ? lastSale : start) > (sold > 0 ? 800 : 2000))
                            break;
                    }
                }
            }
            finally
            {
                // Unsubscribed in finally, so a failed wait does not leave the handler counting
                // later sales.
                _ctx.ChatLog.LineReceived -= handler;
            }
            // Nothing is recorded or announced when no sale was confirmed.
            lock (gate) if (won <= 0) return;
            _sessionSellMoney += won;
            _ctx.Stats.Add("SellMoney", won, false);
            _ctx.Chat.Info($"Du hast {{S}}{ChatOutput.Number(won)}{{P}}$ verdient, " +
                           $"gesamter Verdienst: {{S}}{ChatOutput.Number(_sessionSellMoney)}{{P}}$");
        }

        private Task CookFishAsync(CommandContext _)
        {
            // All five slots are addressed, whether or not each one holds a fish.
            for (int i = 1; i <= 5; i++)
                _ctx.Chat.Send($"/cook fish {i}");
            return Task.CompletedTask;
        }

        public void Dispose()
        {
            // Detaches the cooldown watcher and stops the timer.
            _ctx.ChatLog.LineReceived -= OnChatLine;
            _cooldownTimer.Dispose();
        }
    }
}
