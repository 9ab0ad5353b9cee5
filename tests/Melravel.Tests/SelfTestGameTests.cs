using System.IO;
using Xunit;

namespace Melravel.Tests
{
    public class SelfTestGameTests
    {
        [Fact]
        public void Selftest_with_the_game_running_checks_the_game_and_exits_0()
        {
            using (var run = new BinderRun(binder: false))
            {
                run.Console("player add 12 Carlos_Vega 108");
                run.Console("zone add 2400 -1750 2550 -1650 AA0000FF");
                run.Console("status");
                run.WaitForGame("Carlos_Vega");
                // Runs the binder until it exits; exit code 0 means every check passed.
                Assert.Equal(0, run.RunToEnd("--selftest report.txt"));
                var report = File.ReadAllText(Path.Combine(run.Dir, "report.txt"));
                Assert.Contains("OK     samp.dll gefunden  (0x10000000)", report);
                Assert.Contains("INFO   SA-MP 0.3.7-R1", report);
                Assert.Contains("OK     Spielername lesbar  (Max_Mustermann)", report);
                Assert.Contains("OK     Fremder Spieler: Name -> ID  (Carlos_Vega = 12)", report);
                Assert.Matches("INFO     #\\d+ Ganton \\(2400/-1750 - 2550/-1650\\) Farbe 0xAA0000FF", report);
                Assert.Contains("OK     Gestreamte Spieler im Ped-Pool gefunden  (1 von 1)", report);
                Assert.Contains("INFO   Gegner online: 1 - Carlos_Vega (Vagos)", report);
                Assert.Contains("ERGEBNIS: alles OK", report);
            }
        }
    }
}
