using System.Threading;
using Xunit;

namespace Melravel.Tests
{
    public class AutoHealTests
    {
        [Fact]
        public void Alt_X_switches_auto_heal_on_and_each_drop_of_health_eats_the_next_cooked_fish()
        {
            using (var run = new BinderRun())
            {
                run.WaitConnected();
                run.Console("key !x");
                run.WaitForGame("Auto-Heal wurde .*angeschaltet");
                Thread.Sleep(600);
                run.Console("health 50");
                run.WaitForGame("-> Server: /eat 1");
                // Healing is no hit.
                run.Console("health 90");
                Thread.Sleep(600);
                run.Console("health 70");
                run.WaitForGame("-> Server: /eat 2");
                // One drop gives exactly one /eat, so nothing more may follow within 600 ms.
                Assert.False(run.GameShows("/eat 3", 600));

                run.Console("key !x");
                run.WaitForGame("Auto-Heal wurde .*ausgeschaltet");
                run.Console("health 20");
                // Once auto-heal is off, even a large drop sends no /eat.
                Assert.False(run.GameShows("/eat", 1000));
            }
        }
    }
}
