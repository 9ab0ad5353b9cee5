/*
 * End-to-end test that runs the binder through BinderRun and moves the player near a tower. The
 * binder first asks in chat and sends nothing. Pressing X then sends the tower command to the
 * server.
 */
using Xunit;

namespace Melravel.Tests
{
    public class SystemsTests
    {
        [Fact]
        public void Near_a_tower_the_binder_asks_and_X_takes_it()
        {
            using (var run = new BinderRun("[XSystem]\nATower=1"))
            {
                run.WaitConnected();
                run.Console("pos 339.979 -1843.14 3.5331");
                run.WaitForGame("Möchtest du diesen Tower einnehmen\\? \\[mit '.*X.*' bestätigen\\]");
                // Until X is pressed, the command must not reach the server.
                Assert.DoesNotContain("/robtower", run.GameText);
                // The question is in the chat a moment before the binder listens for X.
                System.Threading.Thread.Sleep(300);
                run.Console("key x");
                run.WaitForGame("-> Server: /robtower");
            }
        }
    }
}
