/*
 * Tests kill and death counting in the running binder. A ped killed by the player is held as a
 * pending kill until the server's chat line confirms it. The kill is then counted in the overall
 * and today's sections, and an optional line built from the template is posted. The /stats and
 * /sync commands take kills, deaths and stocks from server dialogs instead.
 */
using System.Threading;
using Melravel.Keybinder.Stats;
using Xunit;
using static Melravel.Tests.ChatText;

namespace Melravel.Tests
{
    public class KillStatsTests
    {
        [Fact]
        public void A_confirmed_kill_and_a_death_are_counted_and_announced()
        {
            // The kill line template uses placeholders for the victim, the weapon and the kill
            // count.
            using (var run = new BinderRun("[Config]\nKillspruchon=1\n[Killcounter]\nKillspruch=[OPFER] erledigt mit [WAFFE], Kills: [KILLS]"))
            {
                run.WaitConnected();
                run.Console("player add 12 Opfer_Eins 100");
                Thread.Sleep(2500);
                // The ped dies from the player's damage; the kill waits for the server's line.
                run.Console("ped p12 state=55 weapon=24 damager=me");
                // A kill read from memory is only logged as waiting until the server's line
                // confirms it.
                run.WaitForLog("Kill \\(Speicher, wartet auf Bestaetigung\\): Opfer_Eins mit Desert Eagle");
                run.Console("chat Opfer_Eins wurde von Max_Mustermann getötet.");
                // With 1 kill and 0 deaths, the daily K/D is shown as 1.00.
                run.WaitForGame(P("Tagesstatistik~ Kills: ~1~ Tode: ~0~ Tages-KD: ~1\\.00~ Opfer: ~Opfer_Eins~ \\(~Desert Eagle~\\)"));
                run.WaitForGame("-> Server: /f Opfer_Eins erledigt mit Desert Eagle, Kills: 1$");
                Assert.Equal("1", run.Ini("Stats", "Kills"));
                // Today's kill is counted in its own dated section as well as in Stats.
                Assert.Equal("1", run.Ini(StatsStore.TodaySection, "DKills"));

                // The player's health reaching 0 counts as a death.
                run.Console("health 0");
                // One kill and one death give a daily K/D of 1.00.
                run.WaitForGame(P("Tagesstatistik~ Tode: ~1~ Kills: ~1~ Tages-KD: ~1\\.00"));
                Assert.Equal("1", run.Ini("Stats", "Deaths"));
            }
        }

        [Fact]
        public void Stats_takes_kills_and_deaths_from_the_dialog_and_sync_reads_it_invisibly()
        {
            using (var run = new BinderRun())
            {
                run.WaitConnected();
                // Scripts /stats to answer with a message dialog listing kills, deaths and drugs.
                run.Console("on /stats => dialog 0 Statistik|Morde: 1.012\\nGestorben: 3\\nDrogen: 7g");
                run.Say("/stats");
                // The thousands dot is removed, so "1.012" is stored as 1012.
                run.WaitForGame(P("Deine Kills: ~1012~ und Tode: ~3~ wurden aktualisiert"));
                Assert.Equal("1012", run.Ini("Stats", "Kills"));
                Assert.Equal("3", run.Ini("Stats", "Deaths"));
                Assert.Equal("7", run.Ini("Gesamt", "Drogen", "asyncstats.ini"));
                // /stats leaves the server's dialog open for the player.
                run.Console("close");
                run.Say("/kd");
                // 1012 − 3 = 1009, and 1012 / 3 = 337.33 to two places.
                run.WaitForGame(P("Kills: ~1\\.012~, Tode: ~3~, Differenz: ~1009~, K/D: ~337\\.33"));

                run.Console("on /stats => dialog 0 Statistik|Morde: 20\\nGestorben: 4\\nDrogen: 5g\\nKokain: 2g");
                run.Console("on /inv => dialog 0 Inventar|Erste-Hilfe-Pakete 2\\nBenzin Kanister 1");
                // /sync opens /stats and /inv itself and reads both dialogs without showing them.
                run.Say("/sync");
                run.WaitForGame(P("Synchronisieren wurde abgeschlossen"));
                Assert.Contains("[Dialog] (unsichtbar", run.GameText);
                // The inventory dialog must not show up in the visible dialog log.
                Assert.DoesNotMatch("\\[Dialog\\] #\\d+ Stil 0 \"Inventar\"", run.GameText);
                Assert.Equal("20", run.Ini("Stats", "Kills"));
                Assert.Equal("2", run.Ini("Gesamt", "Kokain", "asyncstats.ini"));
                Assert.Equal("2", run.Ini("Gesamt", "Erste-Hilfe-Pakete", "asyncstats.ini"));
                // The line "Benzin Kanister" is stored under the key Kanister.
                Assert.Equal("1", run.Ini("Gesamt", "Kanister", "asyncstats.ini"));
                run.Say("/kd");
                // 20 / 4 = 5.00, and 20 − 4 = 16.
                run.WaitForGame(P("Kills: ~20~, Tode: ~4~, Differenz: ~16~, K/D: ~5\\.00"));
            }
        }
    }
}
