/*
 * Checks that the running binder reloads Settings.ini when its texts change, but not when only
 * counters and stats sections are added. The binder reloads exactly once, and the new text is then
 * sent by the existing hotkey.
 */
using System.IO;
using System.Text.RegularExpressions;
using System.Threading;
using Xunit;

namespace Melravel.Tests
{
    public class SettingsReloadTests
    {
        [Fact]
        public void Editing_Settings_ini_reloads_it_but_counter_changes_do_not()
        {
            using (var run = new BinderRun("[Texte]\nText1=Erster Text\n[Hotkeys]\nHotkey1=F7\n[Paintball]\nPBSpruch=0"))
            {
                run.WaitConnected();
                var path = Path.Combine(run.Dir, "Settings.ini");
                var text = File.ReadAllText(path, BinderRun.Ansi);
                // Adds only counter keys and stats, daily, Hitman and bus sections, which must not
                // cause a reload.
                File.WriteAllText(path, text.Replace("PBSpruch=0", "PBSpruch=0\r\nkillsPaintball=3") + "[Stats]\r\nKills=5\r\n[Stats_01012024]\r\nDKills=1\r\n[Hitman]\r\ncontracts=2\r\n"
                    + "[Busfahrer]\r\nFahrten=1\r\n", BinderRun.Ansi);
                // Gives the binder two seconds in which it could react before the test asserts
                // that no reload happened.
                Thread.Sleep(2000);
                Assert.DoesNotContain("Einstellungen neu geladen", run.LogText);

                File.WriteAllText(path, File.ReadAllText(path, BinderRun.Ansi).Replace("Erster Text", "Zweiter Text"), BinderRun.Ansi);
                run.WaitForLog("Einstellungen neu geladen");
                run.Console("key F7");
                run.WaitForGame("-> Server: Zweiter Text");
                // Exactly one reload is logged, the one caused by the text change.
                Assert.Single(Regex.Matches(run.LogText, "Einstellungen neu geladen"));
            }
        }
    }
}
