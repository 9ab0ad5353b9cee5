/*
 * Turns server chat lines into stat counters, info messages, sent commands and API calls, using
 * regex handlers registered on the chat log reader in the constructor. Handlers that wait for an x
 * confirmation run in Task.Run so the reader is not held up for the wait. Two int flags switched
 * with Interlocked stop a first-aid offer or the anti-spam block from running twice at once.
 * Paycheck values from separate lines are kept in fields and then summed and cleared when the
 * separator line arrives, so those lines must come before it.
 */
using System;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using Melravel.Keybinder.App;
using Melravel.Keybinder.Chat;
using Melravel.Keybinder.Stats;

namespace Melravel.Keybinder.Features
{
    /// <summary>
    /// Serverseitige Chat-Ereignisse. Die meisten sind Statistik-Zaehler; einige antworten aber
    /// mit einer x-Bestaetigung des Spielers - Wheelman-Auftraege, das Erste-Hilfe-Paket, der
    /// Fraktionsgruss. Da die wartet (bis zu zehn Sekunden), darf sie den Lesevorgang nicht
    /// blockieren: jeder Ablauf ist ein eigener Task.
    /// </summary>
    internal sealed class ChatEventsFeature
    {
        private readonly BinderContext _ctx;
        /// <summary>
        /// Shared by greeting tasks that may run at the same time, which is why it is only used
        /// under lock.
        /// </summary>
        private readonly Random _random = new Random();

        /// <summary>
        /// Set to 1 while a first-aid offer is being answered and back to 0 in the task's finally
        /// block.
        /// </summary>
        private int _paketOffer;
        /// <summary>
        /// Paycheck parts in whole dollars; rent and taxes may be negative, and all four are reset
        /// to 0 after each summary.
        /// </summary>
        private long _wage, _rent, _wageTax, _carTax;
        /// <summary>
        /// Set to 1 while chat input is blocked, so a second warning during the 1.5 s block is
        /// ignored.
        /// </summary>
        private int _spamBlocked;

        /// <summary>
        /// Every handler is registered here, once per instance; nothing in this class removes them
        /// again.
        /// </summary>
        public ChatEventsFeature(BinderContext ctx)
        {
            _ctx = ctx;
            ChatLogReader log = ctx.ChatLog;

            // Hitman: ein ausgefuehrter Auftrag mit seinem Geldeingang.
            log.On(@"^<< \S+ (\S+) hat den Auftrag ausgeführt und (\S+) für ([\d.,]+)\$ (getötet|entführt)\. >>$", m =>
            {
                // Only counts contracts carried out by the local player; the name comparison
                // ignores case.
                if (!IsMe(m.Groups[1].Value)) return;
                // The regex only allows "getötet" or "entführt", so anything other than a kill is
                // a kidnapping.
                bool kill = m.Groups[4].Value == "getötet";
                string countKey = kill ? "contracts" : "kidnapps";
                string moneyKey = kill ? "contractMoney" : "kidnappMoney";
                // Commas are removed rather than cut off, as Money does, before the text goes to
                // StatsStore.Parse.
                long amount = StatsStore.Parse(m.Groups[3].Value.Replace(",", ""));
                // Each counter is read, increased and written back, and the new values are then
                // shown in the two info lines.
                long count = ctx.Stats.Read("Hitman", countKey) + 1;
                long gained = ctx.Stats.Read("Hitman", moneyKey) + amount;
                ctx.Stats.Write("Hitman", countKey, count);
                ctx.Stats.Write("Hitman", moneyKey, gained);
                // The amount also goes into the separate ContractGeld total, which holds contracts
                // and kidnappings together.
                ctx.Stats.Add("ContractGeld", amount, false);
                ctx.Chat.Info((kill ? "Durchgeführte Contracts: {S}" : "Durchgeführte Entführungen: {S}") + ChatOutput.Number(count));
                ctx.Chat.Info((kill ? "Verdienst durch Contracts: {S}" : "Verdienst durch Entführungen: {S}") + ChatOutput.Number(gained) + "{P}$");
            });

            // Wheelman-Auftrag annehmen? - per x bestaetigen.
            log.On(@"^\*\* (\S+) braucht einen Wheelman, Wanteds: (\d+), Standort: (.+?) \(/accept wheelman zum annehmen\)\.$", _ =>
            {
                // ConfirmXAsync can wait up to 10,000 ms, so the prompt and the reply run off the
                // reader's thread.
                Task.Run(async () =>
                {
                    ctx.Chat.Info("Möchtest du diesen Auftrag annehmen? [mit '{S}X{P}' bestätigen]");
                    if (await ctx.Keys.ConfirmXAsync(10_000).ConfigureAwait(false))
                        ctx.Chat.Send("/accept wheelman");
                });
            });

            // Erste-Hilfe-Paket vom Sanitäter: annehmen, dann wird geheilt. Ein zweites
            // Angebot waehrend der Beantwortung wird verworfen.
            log.On(@"^\* (?:.* )?(\S+) bietet dir ein Erste-Hilfe-(?:Paket|Kit) für \$([\d.,]+) an\.", m =>
            {
                // Exchange returns the old value; a 1 means an earlier offer is still open, so
                // this one is dropped without a prompt.
                if (Interlocked.Exchange(ref _paketOffer, 1) == 1) return;
                string medic = m.Groups[1].Value;
                Task.Run(async () =>
                {
                    try
                    {
                        ctx.Chat.Info("Du kannst jetzt das Erste-Hilfe-Paket vom Sanitäter {S}" + medic + "{P} für {S}" + m.Groups[2].Value + "${P} mit {S}X{P} kaufen.");
                        // After 5,000 ms without x the method returns, and the finally block still
                        // clears the flag.
                        if (!await ctx.Keys.ConfirmXAsync(5_000).ConfigureAwait(false)) return;
                        // Schon vor dem Annehmen auf die Heilungsmeldung warten, damit sie nicht verpasst wird.
                        Task<Match> heal = ctx.ChatLog.WaitForAsync(@"kannst du deine Wunden [Vv]ersorgen", 2_000);
                        ctx.Chat.Send("/accept paket");
                        // A null result means no heal message came within 2,000 ms, so no thanks
                        // is sent.
                        if (await heal.ConfigureAwait(false) != null)
                            ctx.Chat.Send("Vielen Dank, " + medic);
                    }
                    finally { Interlocked.Exchange(ref _paketOffer, 0); }
                });
            });

            // Fraktionsmitglied ist online -> gruessen, nach Bestaetigung mit x.
            log.On(@"^\[Fraktion(?:/Crew)?\]: (\S+) hat sich eingeloggt\.$", m =>
            {
                Task.Run(async () =>
                {
                    string name = m.Groups[1].Value;
                    ctx.Chat.Info("Möchtest du {S}" + name + "{P} begrüßen? Du kannst mit mit {S}X{P} bestätigen.");
                    if (!await ctx.Keys.ConfirmXAsync(10_000).ConfigureAwait(false)) return;
                    string greeting;
                    // With 11 greetings, Next(11) gives an index from 0 to 10, so each greeting
                    // can be picked.
                    lock (_random) greeting = Greetings[_random.Next(Greetings.Length)]; // Random ist nicht thread-sicher
                    ctx.Chat.Send("/f " + greeting + " " + name);
                });
            });

            // Gang-Fight: Meldung an den API-Dienst des Projekts.
            log.On(@"\*Gangfight\* (.+?) startet einen Angriff auf das Gebiet (.+?) von (.+)\.", m =>
                Api.GetAsync(Api.Base + "gfmessage.php?gang=" + Api.Encode(m.Groups[1].Value)
                    + "&gebiet=" + Api.Encode(m.Groups[2].Value) + "&fraktion=" + Api.Encode(m.Groups[3].Value)));

            // Viertelfight ausgebrochen: Meldung; Ein-/Austritt schaltet FLAGGENTASTE auf /takeflag.
            log.On(@"Es ist ein Viertelfight in (.+) ausgebrochen\.", m => Api.GetAsync(Api.Base + "vfmessage.php?zone=" + Api.Encode(m.Groups[1].Value)));
            log.On(@"Du hast den aktiven Viertelfight betreten\.", _ =>
            {
                // Because of this guard, repeated enter messages change nothing and print the info
                // only once.
                if (ctx.State.InQuarterFight) return;
                ctx.State.InQuarterFight = true;
                ctx.Chat.Info("Viertelfight betreten: Die Flaggen-Taste sendet jetzt {S}/takeflag{P}.");
            });
            // Leaving the fight and the end of the fight both clear the flag, and the guard keeps
            // the message from appearing twice.
            log.On(@"Du hast den aktiven Viertelfight verlassen\.|Der Viertelfight in .+ ist vorüber\.", _ =>
            {
                if (!ctx.State.InQuarterFight) return;
                ctx.State.InQuarterFight = false;
                ctx.Chat.Info("Viertelfight verlassen: Die Flaggen-Taste sendet wieder {S}/flag{P}.");
            });
            // A disconnect clears the flag without a message, so the flag key goes back to /flag
            // after reconnecting.
            ctx.Game.Disconnected += () => ctx.State.InQuarterFight = false;

            // Graffiti: Sprays zaehlen, optional im Fraktionschat melden.
            log.On(@"Du hast ein Graffiti in (.*)", m =>
            {
                // Adding before Get means the shown total already includes this spray.
                ctx.Stats.Add("CountedSprays", 1, false);
                string zone = m.Groups[1].Value;
                long total = ctx.Stats.Get("CountedSprays");
                ctx.Chat.Info("Du hast ein Spray in " + zone + "{P} | Du hast bereits {S}" + total + "{P} Sprays erstellt!");
                if (ctx.Settings.On("Config", "SprayFChat")) ctx.Chat.Send("/f Spraytag in " + zone + " | Gesamte Anzahl: " + total);
            });

            // Ketten-Einnahme.
            log.On(@"Belohnung für die Einnahme der Kette .+?: ([\d.]+)\$", m => ctx.Stats.Add("KettenGeld", StatsStore.Parse(m.Groups[1].Value), false));
            log.On(@"Du hast ein Verbrechen begangen \( Übernahme (?:Kette )?(.*?) \)\. Zeuge\: Niemand\.", m =>
            {
                ctx.Stats.Add("CountedKetten", 1, false);
                ctx.Chat.Info("Du hast die Kette " + m.Groups[1].Value + "{P} eingenommen. | Du hast bereits {S}" + ctx.Stats.Get("CountedKetten") + "{P} Ketten eingenommen!");
            });

            // Lottoscheine.
            log.On(@"Sichere jetzt dein Lotto Ticket mit /lotto für nur \$([\d.]+)", m => ctx.Stats.Write("Stats", "LottoPreis", StatsStore.Parse(m.Groups[1].Value)));
            log.On(@"Du hast dir einen Lottoschein mit der Nummer \d+ gekauft\.", _ =>
            {
                long price = ctx.Stats.Read("Stats", "LottoPreis");
                ctx.Stats.Add("Lottoscheine", 1, false);
                // If no price was stored (Read gives 0 or less), 2000 is booked per ticket
                // instead.
                ctx.Stats.Add("LottoAusgaben", price > 0 ? price : 2000, false);
                ctx.Chat.Info("Du hast bereits {S}" + ChatOutput.Number(ctx.Stats.Get("Lottoscheine")) + "{P} Lottoscheine für {S}" + ChatOutput.Number(ctx.Stats.Get("LottoAusgaben")) + "${P} gekauft!");
            });

            // Gehaltsscheck: drei Zeilen (Lohn/Steuer/Miete) -> als Protokollzeile zusammenfassen.
            log.On(@"Lohn:\s*([\d.,]+)\$\s*\(davon\s*([\d.,]+)\$\s*durch Upgrade\)\s*Miete:\s*(-?[\d.,]+)\$\s*Lohnsteuer:\s*(-?[\d.,]+)\$", m =>
            {
                // Group 2, the upgrade share, is not stored; it is only captured by the pattern.
                _wage = Money(m.Groups[1].Value);
                _rent = Money(m.Groups[3].Value);
                _wageTax = Money(m.Groups[4].Value);
            });
            log.On(@"KFZ Steuer:\s*(-?[\d.,]+)\$", m => _carTax = Money(m.Groups[1].Value));
            log.On(@"\|=================\|\|============\|\|=================\|", _ =>
            {
                // Example: wage 5000, rent -300, wage tax -500, car tax -100 gives 4100. Paydays
                // are only counted when a wage was seen, but the summary is always printed.
                long total = _wage + _rent + _wageTax + _carTax;
                if (_wage != 0) { ctx.Stats.Add("Paydays", 1, false); ctx.Stats.Add("Lohn", total, false); }
                ctx.Chat.Info("Gehaltsscheck: {S}" + ChatOutput.Number(total) + "$");
                _wage = _rent = _wageTax = _carTax = 0;
            });

            // "WARNUNG: Hoer auf zu Spamen" ist kein Clientchat, sondern eine serverseitige Meldung.
            log.On(@"WARNUNG: Hör auf zu Spamen", m =>
            {
                // Returns when the setting is off, when the line holds " sagt: " (another player's
                // chat containing the warning text), or when a block is already running.
                if (!ctx.Settings.On("Config", "Spamsystem") || m.Result("$_").Contains(" sagt: ") || Interlocked.Exchange(ref _spamBlocked, 1) == 1) return;
                Task.Run(async () =>
                {
                    ctx.Chat.Info("Antispamschutz wurde {05FF00}aktiviert{P}.");
                    ctx.Samp.BlockChatInput();
                    // Chat input stays blocked for 1,500 ms before being released and the flag
                    // cleared.
                    await Task.Delay(1500).ConfigureAwait(false);
                    ctx.Samp.UnblockChatInput();
                    ctx.Chat.Info("Antispamschutz wurde {CC0000}deaktiviert{P}.");
                    Interlocked.Exchange(ref _spamBlocked, 0);
                });
            });

            // Weihnachtsarena beendet -> Abschuss-Zaehler fuer Geschenktonnen darf wieder hoch.
            log.On(@"Die Weihnachtsarena ist damit nun beendet\. Vielen Dank für eure Teilnahme!", _ => ctx.State.CountKills = true);
        }

        private bool IsMe(string name)
        {
            // The name is compared with the player name reported by ctx.Samp.
            return string.Equals(name, _ctx.Samp.PlayerName, StringComparison.OrdinalIgnoreCase);
        }

        private static long Money(string value)
        {
            // Everything from the first comma on is dropped, so "1.234,56" becomes "1.234" and
            // "-300,00" becomes "-300" before StatsStore.Parse.
            int comma = value.IndexOf(',');
            return StatsStore.Parse(comma >= 0 ? value.Substring(0, comma) : value);
        }

        private static readonly string[] Greetings = { "Grüße", "Hallo", "Mahlzeit", "Moin", "Heyho", "Hi", "gumo", "Hello", "GuMi", "GuMo", "GuAb" };
    }
}
