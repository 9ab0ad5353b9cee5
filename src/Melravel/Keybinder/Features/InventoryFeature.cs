/*
 * Keeps local inventory counts and statistics in step with the game by registering regex handlers
 * on the chat log in the constructor. Each handler parses amounts with StatsStore.Parse, then
 * updates InventoryStore, Stats or the shared UseDrugs/UseCocaine flags and reports the new value
 * in the chat. Lines naming a player count only when that name is the own player's. HotkeyFeature
 * reads the drug count kept here before sending /usedrugs.
 */
using System;
using Melravel.Keybinder.Chat;
using Melravel.Keybinder.Commands;
using Melravel.Keybinder.Stats;

namespace Melravel.Keybinder.Features
{
    /// <summary>
    /// Inventar- und Statistikzähler aus den Chatmeldungen: Drogen, Kokain und Erste-Hilfe-Pakete.
    /// </summary>
    internal sealed class InventoryFeature
    {
        private readonly BinderContext _ctx;

        public InventoryFeature(BinderContext ctx)
        {
            _ctx = ctx;
            var chatLog = ctx.ChatLog;
            InventoryStore inv = ctx.Inventory;
            var state = ctx.State;

            // ---- Drogenverbrauch -------------------------------------------------------
            chatLog.On(@"\* (\S+) hat Drogen konsumiert\.", m =>
            {
                // Only the own player's use counts. Each dose is tracked as 2 g and clears
                // UseDrugs until the "wieder konsumieren" line sets it again.
                if (!IsMe(m.Groups[1].Value)) return;
                ctx.Stats.Add("CountedDrugs", 2);
                state.UseDrugs = false;
                ctx.Chat.Info("Du hast bereits {S}" + ctx.Stats.Get("CountedDrugs") + "{P}g Drogen konsumiert.");
                long left = inv.Add("Drogen", -2);
                // Warns when 1 or 2 g remain and prints the amount above 2; at 0 or below nothing
                // is said.
                if (left == 1 || left == 2) ctx.Chat.Info("Dies sind deine letzten {S}Drogen {P}im Inventar!");
                else if (left > 2) ctx.Chat.Info("Du besitzt noch {S}" + ChatOutput.Number(left) + "{P}g Drogen im Inventar!");
            });
            chatLog.On(@"\* (\S+) hat Kokain konsumiert\.", m =>
            {
                if (!IsMe(m.Groups[1].Value)) return;
                ctx.Stats.Add("CountedKokain", 1);
                state.UseCocaine = false;
                ctx.Chat.Info("Du hast bereits {S}" + ctx.Stats.Get("CountedKokain") + "{P}g Kokain konsumiert.");
                // Cocaine is tracked per gram: one dose subtracts 1, and exactly 1 g left gives
                // the last-gram warning.
                long left = inv.Add("Kokain", -1);
                if (left == 1) ctx.Chat.Info("Das ist dein letztes Gramm {S}Kokain {P}im Inventar!");
                else if (left > 1) ctx.Chat.Info("Du besitzt noch {S}" + ChatOutput.Number(left) + "{P}g Kokain im Inventar!");
            });
            // These lines only flip the shared flags; the two "mindestens" lines mark use as
            // impossible without touching the counts.
            chatLog.On(@"Du kannst nun wieder Drogen konsumieren\.", _ => state.UseDrugs = true);
            chatLog.On(@"Du kannst nun wieder Kokain konsumieren\.", _ => state.UseCocaine = true);
            chatLog.On(@"Du benötigst mindestens 2g bei dir\.", _ => state.UseDrugs = false);
            chatLog.On(@"Du benötigst mindestens 1g bei dir\.", _ => state.UseCocaine = false);

            // ---- Drogenbeschaffung -----------------------------------------------------
            chatLog.On(@"\* Du hast ([\d.]+)g Drogen gefunden\.", m =>
            {
                // A find adds to the count and to the MuellFunde/MuellDrogen stats; like every
                // gain, it also sets UseDrugs through DrugsChanged.
                long amount = Num(m.Groups[1].Value);
                ctx.Stats.Add("MuellFunde", 1, false);
                ctx.Stats.Add("MuellDrogen", amount, false);
                DrugsChanged(inv.Add("Drogen", amount), true);
            });
            chatLog.On(@"Du hast ([\d.]+)g Drogen für ([\d.]+)\$ verkauft, es befinden sich nun .*g Drogen im Haus\.", m =>
            {
                // Group 2 is the money booked as sales, and group 1 is the grams removed from the
                // count.
                ctx.Stats.Add("DrogenVerkauf", Num(m.Groups[2].Value), false);
                DrugsChanged(inv.Add("Drogen", -Num(m.Groups[1].Value)), false);
            });
            chatLog.On(@"Du hast ([\d.]+)g Drogen aus der Safebox entnommen\.", m => DrugsChanged(inv.Add("Drogen", Num(m.Groups[1].Value)), true));
            chatLog.On(@"Du hast ([\d.]+)g Drogen in die Safebox gelegt\.", m =>
            {
                long cur = inv.Get("Drogen");
                // When the tracked count is already 0, nothing is subtracted and 0 is reported, so
                // a deposit leaves an empty count at 0.
                DrugsChanged(cur == 0 ? 0 : inv.Add("Drogen", -Num(m.Groups[1].Value)), false);
            });
            // Losing drugs to another player resets the count to 0, whatever amount the message
            // names.
            chatLog.On(@"\* (\S+) hat dir deine ([\d.]+)g Drogen weggenommen\.", _ => { inv.Set("Drogen", 0); DrugsChanged(0, false); });
            chatLog.On(@"\* Du hast ([\d.]+)g Drogen für den Spraytag erhalten\.", m =>
            {
                long amount = Num(m.Groups[1].Value);
                ctx.Stats.Add("SprayDrogen", amount, false);
                DrugsChanged(inv.Add("Drogen", amount), true);
            });
            chatLog.On(@"\* (\S+) hat deine ([\d.]+)g Drogen für ([\d.]+)\$ gekauft\.", m =>
            {
                ctx.Stats.Add("DrogenVerkauf", Num(m.Groups[3].Value), false);
                DrugsChanged(inv.Add("Drogen", -Num(m.Groups[2].Value)), false);
            });
            chatLog.On(@"\* Du hast ([\d.]+)g Drogen für ([\d.]+)\$ von (\S+) gekauft\.", m =>
            {
                // Buying from another player adds the grams and books the price under
                // DrogenEinkauf.
                ctx.Stats.Add("DrogenEinkauf", Num(m.Groups[2].Value), false);
                DrugsChanged(inv.Add("Drogen", Num(m.Groups[1].Value)), true);
            });

            // ---- Kokainbeschaffung -----------------------------------------------------
            chatLog.On(@"Du hast ([\d.]+)g Kokain in die Safebox gelegt\.", m =>
            {
                long cur = inv.Get("Kokain");
                // Same zero rule as the drug deposit above.
                CocaineChanged(cur == 0 ? 0 : inv.Add("Kokain", -Num(m.Groups[1].Value)), false);
            });
            chatLog.On(@"\* Du hast ([\d.]+)g Kokain aus der Safebox entnommen\.", m => CocaineChanged(inv.Add("Kokain", Num(m.Groups[1].Value)), true));
            chatLog.On(@"\* Du hast ([\d.]+) Gramm Kokain von (\S+) für ([\d.]+)\$ gekauft\.", m =>
            {
                // In this message group 1 is the grams and group 3 the price.
                ctx.Stats.Add("KokainEinkauf", Num(m.Groups[3].Value), false);
                CocaineChanged(inv.Add("Kokain", Num(m.Groups[1].Value)), true);
            });

            // ---- Erste-Hilfe-Pakete ----------------------------------------------------
            chatLog.On(@"\* Du trägst nun ([\d.]+) Erste-Hilfe-(?:Pakete|Paket|Kits|Kit) bei dir\.", m =>
            {
                long n = Num(m.Groups[1].Value);
                // The carried count from the message overwrites the stored value instead of adding
                // to it.
                inv.Set("Erste-Hilfe-Pakete", n);
                ctx.Chat.Info("{S}Erste-Hilfe-Pakete {W}wurden auf {S}" + ChatOutput.Number(n) + "{W} gesetzt.");
            });
            chatLog.On(@"^\* (\S+) benutzt ein Erste-Hilfe-(?:Paket|Kit)\b", m =>
            {
                // Each own use subtracts one, never below 0; the ^ anchor means only lines that
                // start with "* " match.
                if (IsMe(m.Groups[1].Value)) inv.Set("Erste-Hilfe-Pakete", Math.Max(0, inv.Get("Erste-Hilfe-Pakete") - 1));
            });
            // Bei vollem Inventar antworten.
            chatLog.On(@"Du kannst nicht mehr als ([\d.]+) Pakete bei dir tragen\.", m =>
                _ctx.Chat.Send("Vielen Dank! Ich besitze bereits " + m.Groups[1].Value + " Pakete!"));
        }

        /// <summary>
        /// Case-insensitive comparison with the current player name.
        /// </summary>
        private bool IsMe(string name) => string.Equals(name, _ctx.Samp.PlayerName, StringComparison.OrdinalIgnoreCase);

        private static long Num(string value) => StatsStore.Parse(value);

        private void DrugsChanged(long now, bool canUse)
        {
            // Only gains pass canUse as true, so a loss never re-enables use; the printed value is
            // the new count passed in by the caller.
            if (canUse) _ctx.State.UseDrugs = true;
            _ctx.Chat.Info("{S}Drogen {W}wurden auf {S}" + ChatOutput.Number(now) + "g {W}gesetzt.");
        }

        private void CocaineChanged(long now, bool canUse)
        {
            if (canUse) _ctx.State.UseCocaine = true;
            _ctx.Chat.Info("{S}Kokain {W}wurde auf {S}" + now + "g {W}gesetzt.");
        }
    }
}
