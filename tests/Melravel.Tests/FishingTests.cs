/*
 * Tests the fishing commands against a running game whose answers to /fishes, /fish and /sell fish
 * are scripted with on rules. It checks the binder's chat summaries, the commands it sends and the
 * SellMoney counter in Settings.ini.
 */
using Xunit;

namespace Melravel.Tests
{
    public class FishingTests
    {
        [Fact]
        public void Afish_fishes_until_the_cooldown_and_then_sums_up_the_fish_of_20_lbs_and_more()
        {
            using (var run = new BinderRun())
            {
                run.WaitConnected();
                // The player already carries a fish in slot 1.
                run.Console("on /fishes => chat ** (1) Fisch: Hai (30 LBS)");
                // The three /fish answers are expected in this order: a keeper, a fish under 20
                // LBS, then the cooldown that ends the loop.
                run.Console("on /fish => chat Du hast ein/e Thunfisch mit 25 LBS gefangen.");
                run.Console("on /fish => chat Du hast ein/e Forelle mit 12 LBS gefangen.");
                run.Console("on /fish => chat Du kannst erst in 5 Minuten wieder angeln.");
                run.Say("/afish");
                run.WaitForGame("Das automatische Fischsystem wurde .*angeschaltet");
                run.WaitForGame("Ein/e Thunfisch bringt dir .*7.*HP oder .*200.*\\$ im Supermarkt");
                // Fish under 20 LBS go back into the water at once, from the slot after the carried ones.
                run.WaitForGame("-> Server: /releasefish 3");
                run.WaitForGame("-> Server: /fishes");
                // The inventory after fishing is fed as chat lines, and the summary below is built
                // from these three.
                run.Console("chat ** (1) Fisch: Thunfisch (25 LBS)");
                run.Console("chat ** (2) Fisch: Nichts (30 LBS)");
                run.Console("chat ** (3) Fisch: Stiefel (40 LBS)");
                // Thunfisch 7 HP + 200 $; an unknown fish heals (12 HP) but is worth nothing.
                run.WaitForGame("Du kannst mit den Fischen .*19.* HP regenerieren");
                run.WaitForGame("Du bekommst für deine Fische .*200.*\\$ im Supermarkt");

                // During the cooldown /afish only tells the time left.
                run.Say("/afish");
                // The 5-minute cooldown is already running, so the time left reads 4 or 5 minutes.
                run.WaitForGame("Du kannst erst wieder in .*[45] .*Minuten und .*Sekunden fischen");
                Assert.DoesNotContain("Fischschleife wurde", run.GameText);
            }
        }

        [Fact]
        public void Fsell_sells_the_five_slots_and_adds_up_the_earnings()
        {
            using (var run = new BinderRun())
            {
                run.WaitConnected();
                run.Console("on /sell fish 1 => chat Du hast einen Thunfisch (25 LBS) für 200$ verkauft.");
                run.Console("on /sell fish 2 => chat Du hast eine Forelle (400 LBS) für 1.200$ verkauft.");
                run.Say("/fsell");
                // All five slots are sold, even though only slots 1 and 2 answer.
                run.WaitForGame("-> Server: /sell fish 5");
                // 200 $ plus 1.200 $ is 1.400 $, printed with a dot as the thousands separator.
                // The total equals it because nothing was earned before, and the stored value is
                // the plain 1400.
                run.WaitForGame("Du hast .*1\\.400.*\\$ verdient, gesamter Verdienst: .*1\\.400.*\\$");
                Assert.Equal("1400", run.Ini("Stats", "SellMoney"));
                Assert.DoesNotContain("-> Server: /fsell", run.GameText);
            }
        }

        [Fact]
        public void Fishing_cooldown_from_the_server_warns_and_announces_its_end()
        {
            using (var run = new BinderRun())
            {
                run.WaitConnected();
                // A decimal comma: 0,05 minutes are 3 seconds.
                run.Console("chat Du kannst erst in 0,05 Minuten wieder angeln.");
                // The 3 seconds are announced as one minute.
                run.WaitForGame("Du kannst in .*einer Minute .*wieder Angeln!");
                // The 8 s wait covers the 3 s cooldown and the binder's delay.
                run.WaitForGame("Du kannst nun wieder Angeln!", 8000);
            }
        }
    }
}
