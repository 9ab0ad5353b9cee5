using System.Text.RegularExpressions;
using Melravel.Keybinder.Features;
using Xunit;
using static Melravel.Tests.ChatText;

namespace Melravel.Tests
{
    public class ChatCommandTests
    {
        [Fact]
        public void Typed_commands_run_in_the_binder_and_other_lines_reach_the_server()
        {
            using (var run = new BinderRun())
            {
                run.WaitConnected();
                // Enter on a registered command (Backspace corrects the typed line).
                run.Console("key t");
                run.Console("type /kdx");
                run.Console("key Backspace Enter");
                run.WaitForGame(P("Kills: ~0~, Tode: ~0~, Differenz"));
                // Space right after a bare command fires it and closes the chat input.
                run.Console("key t");
                run.Console("type /overlay");
                run.Console("key Space");
                run.WaitForGame("Space vom Hook abgefangen");
                run.WaitForGame("Chat-Eingabe\\] geschlossen");
                run.WaitForGame(P("Overlay ~deaktiviert"));
                // A command that needs arguments lets the Space through and runs on Enter.
                run.Console("key t");
                run.Console("type /overlaypos 120 80");
                run.Console("key Enter");
                run.WaitForGame(P("Overlay-Position auf ~120 / 80~ gesetzt"));
                Assert.Equal("80", run.Ini("Overlay", "OverlayY"));
                // Any other line goes to the server and becomes the last sent line, which ä sends again.
                run.Say("Hallo zusammen");
                run.WaitForGame("-> Server: Hallo zusammen");
                var before = run.GameText.Length;
                run.Console("key ä");
                run.WaitForGame("-> Server: Hallo zusammen");
                // Sent as the last sent line, not typed again through the chat input.
                Assert.DoesNotContain("[Chat-Eingabe]", run.GameText.Substring(before));
                Assert.DoesNotMatch("-> Server: /(kd|overlay)", run.GameText);
            }
        }

        [Fact]
        public void Csinfo_shows_version_samp_version_and_the_current_name()
        {
            using (var run = new BinderRun())
            {
                run.WaitConnected();
                run.Console("name Erika_Muster");
                run.Say("/csinfo");
                run.WaitForGame(P("MELRAVEL-Binder ~" + Regex.Escape(InfoFeature.Version)
                    + "~ \\| SA-MP ~0\\.3\\.7-R1~ \\| Name: ~Erika_Muster~ \\| Befehle: ~\\d+"));
                Assert.DoesNotContain("-> Server: /csinfo", run.GameText);
            }
        }
    }
}
