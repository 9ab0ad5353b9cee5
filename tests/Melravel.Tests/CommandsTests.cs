/*
 * End-to-end tests for binder commands against a running game: a bus line picked from a scripted
 * server dialog and counted in Settings.ini, /sc turned into chat input, /relog type 2 quitting
 * and restarting the game, and /neustart replacing the binder process. Each step waits for game,
 * log or binder output matched as a regular expression.
 */
using System.IO;
using System.Text.RegularExpressions;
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
                // Scripts the game to answer /linie with list dialog 7 of four rows. The \n in the
                // text separates the rows.
                run.Console("on /linie => dialog id=7 2 Linien|Linie 1\\nLinie 2\\nLinie 3\\nLinie 4|Wählen|Abbruch");
                run.Say("/l3");
                run.WaitForGame("-> Server: /linie");
                // Two steps down from line 1, then Enter: row index 2 with button 1.
                run.WaitForGame("\\[Dialog\\] #7 geschlossen: Knopf 1, Eintrag 2");
                run.WaitForGame("Buslinie .*3.* gewählt \\(.*1.*\\. Mal\\)");
                Assert.Equal("1", run.Ini("Busfahrer", "Linie3"));

                run.Say("/sc");
                // /sc is handled locally. The binder puts "/spawnchange " into the chat input for
                // the player to finish and sends nothing to the server.
                run.WaitForGame("\\[Chat-Eingabe\\] »/spawnchange «");
                Assert.DoesNotContain("-> Server: /sc", run.GameText);
            }
        }

        [Fact]
        public void Relog_type_2_quits_the_game_and_the_binder_connects_to_the_restarted_one()
        {
            using (var run = new BinderRun())
            {
                // HKCU\Software\SAMP\gta_sa_exe, kept by Mono under HOME, at the stand-in's folder.
                var key = Path.Combine(run.Home, ".mono/registry/CurrentUser/software/samp");
                Directory.CreateDirectory(key);
                // The binder needs this path to start the game again after quitting it.
                File.WriteAllText(Path.Combine(key, "values.xml"), "<values><value name=\"gta_sa_exe\" type=\"string\">"
                    + Path.Combine(BinderRun.Root, "stubs/bin/gta_sa.exe") + "</value></values>");
                run.WaitConnected();
                run.WaitForLog("Mit GTA verbunden");
                run.Say("/relog");
                run.WaitForGame("\\[Chat-Eingabe\\] »Relognummer: «");
                run.Console("type 2");
                run.Console("key Enter");
                run.WaitForGame("gta_sa beendet");
                run.WaitForLog("GTA wurde beendet");
                // samp.exe starts the new game; its console is the binder's.
                var pid = Regex.Match(run.WaitForBinder("gta_sa bereit \\(PID \\d+", 20000), "\\d+").Value;
                run.WaitForLog("Mit GTA verbunden \\(PID " + pid + ",");
                run.WaitForBinder("aktiv\\. Befehle", 15000);
            }
        }

        [Fact]
        public void Neustart_starts_a_new_binder_and_ends_the_old_one()
        {
            using (var run = new BinderRun())
            {
                run.WaitConnected();
                // The restart is only issued after the binder's downloads are done.
                run.WaitForDownloads();
                run.Say("/neustart");
                run.WaitForGame("Der Binder wird neu gestartet");
                run.WaitForLog("Binder wird neu gestartet");
                run.WaitForLog("Binder gestartet");
                // The new binder has already logged its start, and the old process must still end
                // within 10 s.
                Assert.True(run.Binder.WaitForExit(10000), "the old binder still runs");
                // The new binder attaches to the game and greets again.
                run.WaitConnected();
            }
        }
    }
}
