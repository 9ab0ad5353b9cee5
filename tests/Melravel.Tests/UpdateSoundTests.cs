/*
 * End-to-end tests of self-update and sound download, each driving a binder process through
 * BinderRun. An offered version file and exe in a temporary folder take the update path. The
 * binder announces download and install, logs the install, starts the new copy and exits, and the
 * test then checks the file swap on disk. With no newer version, /update only reports the
 * installed one and renames nothing. Each sound is checked after the API serves it, by the file's
 * WAV header.
 */
using System.IO;
using System.Text;
using Xunit;

namespace Melravel.Tests
{
    public class UpdateSoundTests
    {
        [Fact]
        public void Update_downloads_the_offered_binder_installs_it_and_restarts()
        {
            var updates = Path.Combine(Path.GetTempPath(), "melravel-updates-" + System.Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(updates);
            try
            {
                // 99.1 sits above the built binder's version, so the offer counts as newer.
                File.WriteAllText(Path.Combine(updates, "version.txt"), "99.1\n");
                // The built binder with a few bytes appended, so its file tells it apart.
                var offered = Path.Combine(updates, "Melravel.exe");
                File.Copy(Path.Combine(BinderRun.Bin, "Melravel.exe"), offered);
                File.AppendAllText(offered, "update 99.1");
                using (var run = new BinderRun(updates: updates))
                {
                    run.WaitConnected();
                    // /update is only sent after the startup downloads have finished.
                    run.WaitForDownloads();
                    run.Say("/update");
                    run.WaitForGame("Update .*99\\.1.* wird heruntergeladen");
                    run.WaitForGame("Update .*99\\.1.* wird installiert - der Binder startet neu");
                    run.WaitForLog("Update 99\\.1 installiert");
                    run.WaitForLog("Binder gestartet");
                    // The old process must exit within ten seconds once the new copy has logged
                    // its start.
                    Assert.True(run.Binder.WaitForExit(10000), "the old binder still runs");
                    // The running exe was renamed aside and the download put in its place.
                    Assert.True(File.Exists(Path.Combine(run.Dir, "Melravel.exe.old")));
                    Assert.False(File.Exists(Path.Combine(run.Dir, "Melravel.exe.new")));
                    Assert.Equal(File.ReadAllBytes(offered), File.ReadAllBytes(Path.Combine(run.Dir, "Melravel.exe")));
                    // Reconnecting shows that the swapped-in exe actually runs.
                    run.WaitConnected();
                }
            }
            finally { Directory.Delete(updates, true); }
        }

        [Fact]
        public void Update_without_a_newer_version_reports_the_installed_one()
        {
            using (var run = new BinderRun())
            {
                run.WaitConnected();
                run.Say("/update");
                run.WaitForGame("Du hast die aktuelle Version .*\\d+\\.\\d+\\.\\d+");
                // With no offer, no rename of the running exe took place.
                Assert.False(File.Exists(Path.Combine(run.Dir, "Melravel.exe.old")));
            }
        }

        [Fact]
        public void The_four_sounds_are_downloaded_into_Files_Audiodateien()
        {
            // With game: false, the test only watches the API requests and the log.
            using (var run = new BinderRun(game: false))
            {
                foreach (var name in new[] { "full.wav", "she.wav", "enemy.wav", "hitsound.wav" })
                {
                    run.WaitForApi("GET /sounds/" + name + " -> 200");
                    var path = Path.Combine(run.Dir, "Files", "Audiodateien", name);
                    run.WaitForLog("Sound geladen: " + name);
                    // A WAV file begins with "RIFF", a four-byte size and "WAVE", so the dots in
                    // the pattern stand for the size bytes.
                    var head = Encoding.ASCII.GetString(File.ReadAllBytes(path), 0, 12);
                    Assert.Matches("^RIFF....WAVE$", head);
                }
            }
        }
    }
}
