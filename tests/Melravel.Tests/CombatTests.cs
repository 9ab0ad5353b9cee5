/*
 * Runs a binder with the damage log and drug use switched on, and feeds it health, weapon, key and
 * chat events through the game console. It then checks the chat lines and the /usedrugs commands
 * that reach the game.
 */
using System.IO;
using System.Text.RegularExpressions;
using System.Threading;
using Xunit;
using static Melravel.Tests.ChatText;

namespace Melravel.Tests
{
    public class CombatTests
    {
        [Fact]
        public void Damage_is_logged_and_drugs_are_taken_once_per_cooldown_while_moving()
        {
            // binder: false keeps the binder from starting until asyncstats.ini has been written
            // into its folder.
            using (var run = new BinderRun("[Config]\nDMLOG=1\nCheckedDrogen=1", binder: false))
            {
                File.WriteAllText(Path.Combine(run.Dir, "asyncstats.ini"), "[Gesamt]\r\nDrogen=6\r\n");
                run.StartBinder();
                run.WaitConnected();
                Thread.Sleep(2500); // the health poll starts 2 s after the binder
                run.Console("weapon 24");
                // Standing still: only the damage log.
                run.Console("health 70");
                run.WaitForGame(P("Du hast ~30 HP ~verloren ~\\(Waffe: Desert Eagle\\)~ HP über: ~70"));
                // Moving later, with health unchanged, takes the drugs.
                run.Console("hold w");
                run.WaitForGame("-> Server: /usedrugs$");
                run.Console("health 60");
                run.WaitForGame(P("HP über: ~60"));
                // No second dose until the server allows it again.
                run.Console("health 50");
                run.WaitForGame(P("HP über: ~50"));
                // The server's cooldown message allows the next dose. The pause lets the binder
                // take it in before the next health drop.
                run.Console("chat Du kannst nun wieder Drogen konsumieren.");
                Thread.Sleep(300);
                run.Console("health 40");
                run.WaitForGame("-> Server: /usedrugs$");
                run.Console("release w");
                // One dose before the message and one after it, so exactly two.
                Assert.Equal(2, Regex.Matches(run.GameText, "-> Server: /usedrugs").Count);
            }
        }
    }
}
