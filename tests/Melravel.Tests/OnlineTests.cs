using System.Text.RegularExpressions;
using System.Threading;
using Xunit;

namespace Melravel.Tests
{
    public class OnlineTests
    {
        [Fact]
        public void Binder_chat_shows_messages_of_others_stores_kchat_and_lists_active_users()
        {
            using (var run = new BinderRun("[Settings]\nKChatAktiv=1"))
            {
                run.WaitConnected();
                run.WaitForGame("Keybinderchat .*aktiviert", 20000);
                var api = "http://127.0.0.1:" + run.Port + "/";
                // Every API call needs the key that securekey.php returns.
                var key = BinderRun.Get(api + "securekey.php").Trim();
                BinderRun.Get(api + "add_message.php?sender=Anna_Lena&message=Treffen%20um%208&securekey=" + key);
                run.WaitForGame("MELRAVEL-Chat: .*Anna_Lena: Treffen um 8");

                run.Say("/kchat");
                run.WaitForGame("»Nachricht: «");
                run.Console("type hallo");
                // Another player writes right after a poll, before the own message goes out.
                var polls = Regex.Matches(run.ApiText, "get_newmessages").Count;
                SpinWait.SpinUntil(() => Regex.Matches(run.ApiText, "get_newmessages").Count > polls, 10000);
                BinderRun.Get(api + "add_message.php?sender=Anna_Lena&message=Bin%20dabei&securekey=" + key);
                run.Console("key Enter");
                run.WaitForGame("MELRAVEL-Chat: .*Max_Mustermann: hallo");
                run.WaitForApi("add_message\\.php.*hallo");
                // The other player's message must still arrive after the player's own message went
                // out.
                run.WaitForGame("MELRAVEL-Chat: .*Anna_Lena: Bin dabei");
                // The API now has the player's own message for other users to read.
                Assert.Matches("\"sender\": \"Max_Mustermann\", \"message\": \"hallo\"",
                    BinderRun.Get(api + "get_newmessages.php?last_id=0&securekey=" + key + "&username=Anna_Lena"));

                run.Say("/conline");
                run.WaitForGame("\\[Chat\\] .*Max_Mustermann$");
                // The player is the only active member, so the total is 1.
                run.WaitForGame("Gesamtanzahl aktiver Mitglieder: .*1$");
            }
        }

        [Fact]
        public void Gebiete_gk_befehle_and_changelog_show_what_the_api_serves()
        {
            using (var run = new BinderRun())
            {
                run.WaitConnected();
                run.Say("/gebiete");
                // Style 5 is SA-MP's tab-list dialog with a header row.
                run.WaitForGame("\\[Dialog\\] #1 Stil 5 \"Aktuelle Gangfightgebiete\"");
                run.WaitForGame("\\| Idlewood\t\\{9400d3\\}Ballas\tGesperrt bis 20:00 Uhr");
                run.Console("close");

                run.Say("/gk");
                run.WaitForGame("»GK: «");
                run.Console("type 2");
                run.Console("key Enter");
                // The GK number typed at the prompt picks the entry, and the till amount is shown
                // with a thousands dot.
                run.WaitForGame("GK 2: Tankstelle Idlewood - Besitzer: Ballas - Kasse: 4\\.300\\$");

                run.Say("/befehle");
                run.WaitForGame("\"Aktuelle MELRAVEL-Binder Befehle\"");
                run.WaitForGame("\\| /gk \\[Nr\\]\tGK abfragen");
                run.Console("close");

                run.Say("/changelog");
                run.WaitForGame("Stil 0 \"MELRAVEL-Binder Changelog\"");
                run.WaitForGame("\\| Version 2\\.3\\.1 \\(14\\.05\\.2024\\)");
                // Only the newest three entries are asked for.
                run.WaitForGame("\\| Version 2\\.2\\.4");
                // Only the three newest changelog entries are requested, so older versions never
                // appear.
                Assert.DoesNotContain("Version 2.2.0", run.GameText);
            }
        }
    }
}
