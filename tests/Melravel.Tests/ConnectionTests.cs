/*
 * With a running game, checks that the binder attaches and logs the SA-MP version, answers
 * /cshilfe in the chat without forwarding it, and logs the game's end.
 */
using Xunit;

namespace Melravel.Tests
{
    public class ConnectionTests
    {
        [Fact]
        public void Binder_connects_greets_and_answers_cshilfe_without_the_server_seeing_it()
        {
            using (var run = new BinderRun())
            {
                run.WaitConnected();
                run.WaitForLog("Mit GTA verbunden .*SA-MP 0\\.3\\.7-R1");
                run.Say("/cshilfe");
                run.WaitForGame("/csinfo");
                Assert.DoesNotContain("-> Server: /cshilfe", run.GameText);
                run.Console("quit");
                run.WaitForLog("GTA wurde beendet");
            }
        }
    }
}
