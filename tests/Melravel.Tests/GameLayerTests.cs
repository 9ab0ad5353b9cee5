/*
 * Uses the game layer classes directly in the test process. GameConnection finds and attaches to
 * the gta_sa process that BinderRun starts, the session's memory object reads and writes that
 * process, SampClient calls functions inside it, and DllInjector loads a library into it. Attach
 * points the Windows API layer at the run through WINSTUB_DIR and refreshes once, so callers get
 * an already attached session.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Melravel.Keybinder.Game;
using Melravel.Keybinder.Samp;
using Xunit;

namespace Melravel.Tests
{
    /// <summary>The game layer in this process against the gta_sa stand-in: attaching, memory,
    /// the three call forms of the remote caller, DLL injection and the game's end.</summary>
    public class GameLayerTests
    {
        /// <summary>Starts API + game and attaches a GameConnection of this process to it.</summary>
        internal static GameConnection Attach(BinderRun run)
        {
            // The Windows API stand-in in this process finds the game through WINSTUB_DIR.
            Environment.SetEnvironmentVariable("WINSTUB_DIR", run.WinstubDir);
            // Refresh searches for the game and attaches. If none is found, Current stays null and
            // the assertion fails the test.
            var conn = new GameConnection();
            conn.Refresh();
            Assert.NotNull(conn.Current);
            return conn;
        }

        [Fact]
        public void Connection_attaches_once_reads_and_writes_memory_and_drops_the_ended_game()
        {
            using (var run = new BinderRun(binder: false))
            {
                // The variable is set here instead of through Attach, so the event counters are
                // hooked before the first Refresh.
                Environment.SetEnvironmentVariable("WINSTUB_DIR", run.WinstubDir);
                using (var conn = new GameConnection())
                {
                    int connected = 0, disconnected = 0;
                    conn.Connected += _ => connected++;
                    conn.Disconnected += () => disconnected++;
                    conn.Refresh();
                    // A second Refresh while attached must not raise Connected again.
                    conn.Refresh();
                    var session = conn.Current;
                    Assert.Equal(1, connected);
                    Assert.Equal("0.3.7-R1", session.SampVersionName);
                    Assert.Equal(run.Game.Id, session.Memory.ProcessId);

                    var mem = session.Memory;
                    uint block = mem.Allocate(64);
                    // "Grüße" is five ANSI bytes followed by a NUL and more text, so ReadString
                    // stops at the NUL.
                    mem.Write(block, BinderRun.Ansi.GetBytes("Grüße\0Rest"));
                    mem.Write(block + 16, BitConverter.GetBytes(-5));
                    mem.Write(block + 20, BitConverter.GetBytes(2.5f));
                    Assert.Equal("Grüße", mem.ReadString(block, 64));
                    // The length limit counts bytes, and with one byte per character three bytes
                    // give "Grü".
                    Assert.Equal("Grü", mem.ReadString(block, 3));
                    Assert.Equal(-5, mem.ReadInt32(block + 16));
                    // The same four bytes read unsigned: −5 in two's complement is 0xFFFFFFFB.
                    Assert.Equal(0xFFFFFFFBu, mem.ReadUInt32(block + 16));
                    Assert.Equal(2.5f, mem.ReadFloat(block + 20));
                    // A short text at the very end of the game's heap: read page by page.
                    const uint end = 0x03000000 - 8;
                    mem.Write(end, BinderRun.Ansi.GetBytes("Ende\0"));
                    Assert.Equal("Ende", mem.ReadString(end, 100));
                    // A plain Read of 100 bytes runs past the readable end and throws
                    // GameMemoryException. So do a read and a write at address 0x10.
                    Assert.Throws<GameMemoryException>(() => mem.Read(end, 100));
                    Assert.Throws<GameMemoryException>(() => mem.ReadInt32(0x10));
                    Assert.Throws<GameMemoryException>(() => mem.Write(0x10, new byte[] { 1 }));

                    run.Console("quit");
                    Assert.True(run.Game.WaitForExit(5000));
                    // Once the game has exited, Refresh drops the session and raises Disconnected
                    // exactly once.
                    conn.Refresh();
                    Assert.Null(conn.Current);
                    Assert.Equal(1, disconnected);
                }
            }
        }

        [Fact]
        public void Caller_runs_cdecl_stdcall_and_thiscall_functions_in_the_game()
        {
            using (var run = new BinderRun(binder: false))
            using (var conn = Attach(run))
            {
                var samp = new SampClient(conn);
                // cdecl: AddToChatWindow
                Assert.True(samp.AddChatMessage("{FF0000}Hallo Wält"));
                run.WaitForGame(@"^\[Chat\] \{FF0000\}Hallo Wält$");

                // stdcall: SendSay / SendCommand, blocked with "ret 4" (twice: the originals stay)
                Assert.True(samp.SendChat("Moin"));
                run.WaitForGame("^-> Server: Moin$");
                Assert.True(samp.SendChat("/fsell 5"));
                run.WaitForGame("^-> Server: /fsell 5$");
                Assert.True(samp.BlockChatInput());
                Assert.True(samp.BlockChatInput());
                Assert.True(samp.SendChat("/geheim"));
                run.WaitForGame(@"^\[Senden gesperrt\] /geheim$");
                run.Say("hallo");
                // Text the player types is blocked the same way as the binder's own SendChat.
                run.WaitForGame(@"^\[Senden gesperrt\] hallo$");
                // One unblock after two blocks restores both commands and chat.
                Assert.True(samp.UnblockChatInput());
                Assert.True(samp.SendChat("frei"));
                run.WaitForGame("^-> Server: frei$");
                Assert.True(samp.SendChat("/frei"));
                run.WaitForGame("^-> Server: /frei$");

                // thiscall: ShowDialog on the dialog struct
                Assert.True(samp.ShowDialog(2, "Titel", "a\nb", "OK", "Abbruch", 7));
                run.WaitForGame(@"^\[Dialog\] #7 Stil 2 ""Titel"" \[OK\] \[Abbruch\]");
                Assert.True(samp.IsDialogOpen);
                Assert.Equal("Titel", samp.DialogCaption);
                // BeginSilentDialog returns false while a dialog is visible.
                Assert.False(samp.BeginSilentDialog());       // refused while a dialog is open
                run.Console("close");
                run.WaitForGame("geschlossen: Knopf 0");
                Assert.True(samp.BeginSilentDialog());
                // In silent mode the dialog is not shown: the game logs it as invisible and
                // IsDialogOpen stays false, yet its text can be read through DialogText.
                Assert.True(samp.ShowDialog(0, "Statistik", "Morde: 12", "OK"));
                run.WaitForGame(@"^\[Dialog\] \(unsichtbar");
                Assert.False(samp.IsDialogOpen);
                Assert.Equal("Morde: 12", samp.DialogText);
                samp.EndSilentDialog();
                // After EndSilentDialog, dialogs are shown normally again.
                Assert.True(samp.ShowDialog(0, "Wieder", "x", "OK"));
                run.WaitForGame(@"^\[Dialog\] #1 Stil 0 ""Wieder""");
                Assert.True(samp.IsDialogOpen);
            }
        }

        [Fact]
        public void DllInjector_loads_once_and_reports_a_missing_file()
        {
            using (var run = new BinderRun(binder: false))
            using (var conn = Attach(run))
            {
                var mem = conn.Current.Memory;
                var dll = Path.Combine(run.Dir, "MelravelIngame.dll");
                // A missing file comes back as a message starting with "Datei nicht gefunden"
                // rather than as an exception. null means the library is loaded.
                Assert.StartsWith("Datei nicht gefunden", DllInjector.EnsureLoaded(mem, dll));
                // Once a file exists at the path, loading is confirmed by the game's LoadLibraryW
                // line and its module list.
                File.WriteAllBytes(dll, new byte[4096]);
                Assert.Null(DllInjector.EnsureLoaded(mem, dll));
                run.WaitForGame(@"^\[LoadLibraryW\] .*MelravelIngame\.dll -> 0x");
                using (var game = Process.GetProcessById(mem.ProcessId))
                    Assert.Contains("MelravelIngame.dll", game.Modules.Cast<ProcessModule>().Select(m => m.ModuleName));
                // With the module already in the game, a second call returns null without calling
                // LoadLibraryW again, which the 500 ms check confirms.
                Assert.Null(DllInjector.EnsureLoaded(mem, dll));
                Assert.False(run.GameShows("LoadLibraryW", 500));
            }
        }
    }
}
