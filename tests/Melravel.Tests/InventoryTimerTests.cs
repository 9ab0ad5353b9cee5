/*
 * Drives the running binder with server chat lines and checks what it records. Inventory changes
 * are written to asyncstats.ini and counters to Settings.ini. The drugs key reads the stored
 * stock. A tower capture is announced to the faction, and a first-aid use is counted.
 */
using Xunit;
using static Melravel.Tests.ChatText;

namespace Melravel.Tests
{
    public class InventoryTimerTests
    {
        [Fact]
        public void Server_lines_change_the_inventory_and_the_drugs_key_reads_it()
        {
            using (var run = new BinderRun())
            {
                run.WaitConnected();
                // The dot in "1.005g" is a thousands separator, so the stock becomes 1005 g.
                run.Console("chat * Du hast 1.005g Drogen gefunden.");
                run.WaitForGame(P("Drogen ~wurden auf ~1\\.005g ~gesetzt"));
                run.Console("chat * Max_Mustermann hat Drogen konsumiert.");
                // Consuming takes 2 g: 1005 − 2 = 1003, shown as "1.003".
                run.WaitForGame(P("Du besitzt noch ~1\\.003~g Drogen im Inventar!"));
                // The stock is stored without separators in the Gesamt section of asyncstats.ini.
                Assert.Equal("1003", run.Ini("Gesamt", "Drogen", "asyncstats.ini"));
                Assert.Equal("2", run.Ini("Stats", "CountedDrugs"));
                run.Console("chat Du hast 1.002g Drogen in die Safebox gelegt.");
                // Putting 1002 g into the safebox leaves 1003 − 1002 = 1 g.
                run.WaitForGame(P("Drogen ~wurden auf ~1g ~gesetzt"));
                run.Console("chat * Du trägst nun 3 Erste-Hilfe-Pakete bei dir.");
                run.WaitForGame(P("Erste-Hilfe-Pakete ~wurden auf ~3~ gesetzt"));
                Assert.Equal("3", run.Ini("Gesamt", "Erste-Hilfe-Pakete", "asyncstats.ini"));
                // Key 3 takes drugs only with 2 g in the inventory.
                run.Console("key 3");
                // The key needs 2 g; with 1 g stored it refuses and shows both amounts.
                run.WaitForGame(P("nicht genug Drogen dabei \\(Inventar: ~1g~, nötig: 2g\\)"));
            }
        }

        [Fact]
        public void Tower_timer_announces_the_minutes_and_erstehilfe_counts_the_used_packet()
        {
            using (var run = new BinderRun())
            {
                run.WaitConnected();
                run.Console("chat Bleibe 3 Minuten im Bereich des Funkmasten um ihn zu übernehmen.");
                run.WaitForGame(P("Der Tower wird eingenommen\\. Position: ~Ganton, Los Santos~ \\| Zeit: ~3~ Minuten"));
                // The capture is also posted to the faction chat with the zone and the minutes.
                run.WaitForGame("-> Server: /f Towereinnahme! Position: Ganton, Los Santos \\| Zeit: 3 Minuten$");
                run.Console("chat Du hast den Funkmasten erfolgreich eingenommen.");
                run.WaitForGame(P("Die Towereinnahme wurde beendet!"));
                run.WaitForGame("-> Server: /f Der Tower wurde erfolgreich eingenommen\\. Position: Ganton, Los Santos$");
                Assert.Equal("1", run.Ini("Stats", "Funkmasten"));

                run.Console("chat * Du trägst nun 2 Erste-Hilfe-Pakete bei dir.");
                run.WaitForGame(P("Erste-Hilfe-Pakete ~wurden auf ~2"));
                run.Console("health 60");
                run.Console("on /erstehilfe => chat * Max_Mustermann benutzt ein Erste-Hilfe-Paket.");
                run.Say("/erstehilfe");
                // The packet count drops from 2 to 1, and the use counter goes up.
                run.WaitForGame(P("Du hast bereits ~1~ Erste-Hilfe-Pakete verwendet\\."));
                Assert.Equal("1", run.Ini("Gesamt", "Erste-Hilfe-Pakete", "asyncstats.ini"));
                Assert.Equal("1", run.Ini("Stats", "FirstAidUse"));
            }
        }
    }
}
