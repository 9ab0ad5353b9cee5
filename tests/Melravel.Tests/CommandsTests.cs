using Xunit;

namespace Melravel.Tests
{
    public class CommandsTests
    {
        [Fact]
        public void Bus_line_is_picked_in_the_server_list_and_counted_and_sc_types_spawnchange()
        {
            using (var run = new BinderRun())
            {
                run.WaitConnected();
                run.Console("on /linie => dialog id=7 2 Linien|Linie 1\\nLinie 2\\nLinie 3\\nLinie 4|Wählen|Abbruch");
                run.Say("/l3");
                run.WaitForGame("-> Server: /linie");
                // Two steps down from line 1, then Enter: row index 2 with button 1.
                run.WaitForGame("\\[Dialog\\] #7 geschlossen: Knopf 1, Eintrag 2");
                run.WaitForGame("Buslinie .*3.* gewählt \\(.*1.*\\. Mal\\)");
                Assert.Equal("1", run.Ini("Busfahrer", "Linie3"));

                run.Say("/sc");
                run.WaitForGame("\\[Chat-Eingabe\\] »/spawnchange «");
                Assert.DoesNotContain("-> Server: /sc", run.GameText);
            }
        }

        [Fact]
        public void Neustart_starts_a_new_binder_and_ends_the_old_one()
        {
            using (var run = new BinderRun())
            {
                run.WaitConnected();
                run.WaitForDownloads();
                run.Say("/neustart");
                run.WaitForGame("Der Binder wird neu gestartet");
                run.WaitForLog("Binder wird neu gestartet");
                run.WaitForLog("Binder gestartet");
                Assert.True(run.Binder.WaitForExit(10000), "the old binder still runs");
                // The new binder attaches to the game and greets again.
                run.WaitConnected();
            }
        }
    }
}
