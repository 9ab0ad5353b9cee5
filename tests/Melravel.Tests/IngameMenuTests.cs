using System;
using System.IO;
using System.Runtime.InteropServices;
using Melravel.Keybinder.App;
using Xunit;

namespace Melravel.Tests
{
    public class IngameMenuTests
    {
        /// <summary>
        /// PostMessageW from user32; 0xFFFF is the broadcast handle, so the message reaches every
        /// top-level window, including the binder's main form.
        /// </summary>
        [DllImport("user32.dll", EntryPoint = "PostMessageW")]
        private static extern bool PostMessage(IntPtr window, int message, IntPtr wParam, IntPtr lParam);

        /// <summary>What a second start of the binder does: asks the running one to open the menu.</summary>
        private static void AskToOpenMenu()
            => Assert.True(PostMessage(new IntPtr(0xFFFF), MainForm.OpenMenuMessage, IntPtr.Zero, IntPtr.Zero));

        [Fact]
        public void Menu_dll_is_injected_into_the_game_opens_and_closing_it_ends_the_binder()
        {
            using (var run = new BinderRun())
            {
                run.WaitConnected();
                run.WaitForGame("\\[LoadLibraryW\\] .*/binder/MelravelIngame\\.dll -> 0x");
                run.WaitForLog("Ingame-Menü bereit");
                run.WaitForDownloads();
                Assert.True(File.Exists(Path.Combine(run.Dir, "MelravelIngame.dll")));

                AskToOpenMenu();
                // The empty page name and the player's name show that the menu opened on its
                // default page for the connected player.
                Wait(() => run.BinderOutput.Contains("[Ingame-Menü] Seite \"\", Spieler \"Max_Mustermann\""));
                // Creating the empty menu-close file in the stub directory stands for the player
                // closing the menu; the binder must then log the close and exit on its own.
                File.WriteAllText(Path.Combine(run.WinstubDir, "menu-close"), "");
                run.WaitForLog("Menü geschlossen - Binder wird beendet");
                Assert.True(run.Binder.WaitForExit(10000), "the binder still runs");
            }
        }

        [Fact]
        public void Restart_button_of_the_menu_starts_a_new_binder()
        {
            using (var run = new BinderRun())
            {
                run.WaitConnected();
                run.WaitForDownloads();
                AskToOpenMenu();
                Wait(() => run.BinderOutput.Contains("[Ingame-Menü] Seite"));
                File.WriteAllText(Path.Combine(run.WinstubDir, "menu-restart"), "");
                // The restart logs its own line and then a fresh start line from the new process.
                run.WaitForLog("Neustart aus dem Menü");
                run.WaitForLog("Binder gestartet");
                Assert.True(run.Binder.WaitForExit(10000), "the old binder still runs");
                // A restart must not go through the close path, which would log "Menü
                // geschlossen".
                Assert.DoesNotContain("Menü geschlossen", run.LogText);
                run.WaitConnected();
            }
        }

        /// <summary>
        /// Polls the condition every 100 ms and fails the test after 10 seconds.
        /// </summary>
        private static void Wait(Func<bool> condition)
        {
            var end = DateTime.UtcNow.AddSeconds(10);
            while (!condition())
            {
                Assert.True(DateTime.UtcNow < end, "timed out");
                System.Threading.Thread.Sleep(100);
            }
        }
    }
}
