/*
 * Holds the chat-pattern helper and the start tests. The binder is started before the game and
 * must wait, then connect when the game comes. At start it also writes befehle.txt, which lists
 * every command with its description.
 */
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Xunit;

namespace Melravel.Tests
{
    /// <summary>Chat line patterns: "~" stands for the SA-MP colour codes the binder puts between words.</summary>
    internal static class ChatText
    {
        /// <summary>
        /// Every space becomes "~ ~", and each ~ then becomes an optional run of {RRGGBB} codes.
        /// For example, "a b" matches "a{FF0000} {FFFFFF}b".
        /// </summary>
        public static string P(string pattern) => pattern.Replace(" ", "~ ~").Replace("~", @"(?:\{[0-9A-Fa-f]{6}\})*");
    }

    public class StartTests
    {
        [Fact]
        public void Binder_started_before_the_game_waits_and_connects_when_it_comes()
        {
            using (var run = new BinderRun(game: false))
            {
                // The binder follows the chat log of the player's own documents folder.
                Assert.Contains("Binder gestartet, " + run.ChatLogPath, run.LogText);
                Thread.Sleep(1500);
                // Without the game, no connection is made even after 1.5 s.
                Assert.DoesNotContain("Mit GTA verbunden", run.LogText);
                run.StartGame();
                run.WaitForLog("Mit GTA verbunden .*SA-MP 0\\.3\\.7-R1");
                run.WaitConnected();
            }
        }

        [Fact]
        public void Befehle_txt_lists_every_command_and_the_bus_lines_once()
        {
            using (var run = new BinderRun(game: false))
            {
                var file = Path.Combine(run.Dir, "Files", "befehle.txt");
                string[] lines = null;
                // Polls for up to 50 × 100 ms until the file exists and its last line is the
                // /update entry, since the file may still be being written.
                for (int i = 0; i < 50 && (lines == null || !lines.Last().StartsWith("/update\t")); i++)
                {
                    Thread.Sleep(100);
                    if (File.Exists(file)) lines = File.ReadAllLines(file, Encoding.UTF8);
                }
                Assert.NotNull(lines);
                Assert.Equal("/cshilfe\tBefehle des neuen Binders anzeigen", lines[0]);
                Assert.StartsWith("/update\t", lines.Last());
                Assert.Contains("/mülltonnen, /muelltonnen\tListe der Mülltonnen", lines);
                // All bus line commands appear together in one single line.
                Assert.Single(lines, l => Regex.IsMatch(l, "^/l\\d"));
                Assert.Contains("/l1 – /l21\tBuslinie 1 bis 21 wählen", lines);
                // Each line is one or more commands, a single tab, and a description.
                Assert.All(lines, l => Assert.Matches("^/\\S+[^\t]*\t[^\t]+$", l));
                // The first byte is not 0xEF, so the file has no UTF-8 byte order mark.
                Assert.NotEqual(0xEF, File.ReadAllBytes(file)[0]);
            }
        }
    }
}
