using System;
using System.IO;
using System.IO.MemoryMappedFiles;
using System.Text;
using System.Threading;
using Melravel.Keybinder.Chat;
using Melravel.Keybinder.Commands;
using Melravel.Keybinder.Config;
using Melravel.Keybinder.Features;
using Melravel.Keybinder.Game;
using Melravel.Keybinder.Samp;
using Melravel.Keybinder.Stats;
using Xunit;

namespace Melravel.Tests
{
    /// <summary>
    /// The maps the in-game menu reads. Mono keeps named memory maps inside the process (another
    /// process cannot open them), and the features write nothing else, so these tests run
    /// the features in the test process, against the game and API stand-ins.
    /// </summary>
    public class MapPublishingTests
    {
        /// <summary>
        /// Sets WINSTUB_DIR for the whole test process. It appends the settings, with \r\n line
        /// ends, to Settings.ini, and builds one SampClient and one Settings object that all
        /// services share.
        /// </summary>
        private static BinderContext Context(BinderRun run, GameConnection game, string settings)
        {
            // Calls into the game go through this run's game socket.
            Environment.SetEnvironmentVariable("WINSTUB_DIR", run.WinstubDir);
            var ini = new IniFile(Path.Combine(run.Dir, "Settings.ini"));
            File.AppendAllText(ini.Path, settings.Replace("\n", "\r\n") + "\r\n");
            var samp = new SampClient(game);
            var s = new Settings(ini);
            return new BinderContext
            {
                Game = game, Samp = samp, Player = new GameState(game), Chat = new ChatOutput(samp, s),
                Commands = new CommandRouter(), Settings = s, Ini = ini, Stats = new StatsStore(ini),
                Inventory = new InventoryStore(new IniFile(Path.Combine(run.Dir, "asyncstats.ini"))),
                State = new BinderState(), Directory = run.Dir,
            };
        }

        /// <summary>
        /// Asserts that the command is registered, so the feature must have added it when it was
        /// created.
        /// </summary>
        private static void Run(BinderContext ctx, string command)
        {
            Assert.True(ctx.Commands.TryParse(command, out CommandContext c));
            ctx.Commands.Execute(c);
        }

        /// <summary>
        /// Decodes a fixed-size field up to its first zero byte; a field with no zero byte makes
        /// IndexOf return −1, and GetString then throws.
        /// </summary>
        private static string Text(MemoryMappedViewAccessor view, long offset, int size)
        {
            var bytes = new byte[size];
            view.ReadArray(offset, bytes, 0, size);
            return Encoding.UTF8.GetString(bytes, 0, Array.IndexOf(bytes, (byte)0));
        }

        /// <summary>
        /// Polls every 100 ms and fails the test after ms milliseconds.
        /// </summary>
        private static void Wait(Func<bool> condition, int ms = 10000)
        {
            var end = DateTime.UtcNow.AddMilliseconds(ms);
            while (!condition())
            {
                Assert.True(DateTime.UtcNow < end, "timed out");
                Thread.Sleep(100);
            }
        }

        [Fact]
        public void Overlay_publishes_the_chosen_rows_and_its_visibility()
        {
            using (var run = new BinderRun(game: false, binder: false))
            using (var game = new GameConnection())
            {
                // A stock of 1500 g becomes the text "1.500g" in the drugs row.
                File.WriteAllText(Path.Combine(run.Dir, "asyncstats.ini"), "[Gesamt]\r\nDrogen=1500\r\n");
                // The empty entry between drogen and pakete adds no row, so five names give four
                // rows. Kills 3 and Deaths 2 give a K/D of 1.50.
                var ctx = Context(run, game, "[Overlay]\nOverlayModule=drogen,,pakete,angelcd,kd\n[Stats]\nKills=3\nDeaths=2");
                // A fishing cooldown with 125 s left, so the timer text starts with "2:0" while it
                // counts down from 2:05.
                ctx.State.FishEnd = BinderState.In(125);
                using (var overlay = new OverlayFeature(ctx))
                using (var map = MemoryMappedFile.OpenExisting(OverlayFeature.MapName))
                using (var view = map.CreateViewAccessor(0, 4096))
                {
                    // The row count at offset 20 is written last, so waiting for 4 means all rows
                    // are there.
                    Wait(() => view.ReadInt32(20) == 4);
                    Assert.Equal(0x564F4443, view.ReadInt32(0));
                    // Offset 8 holds the visibility flag, 1 while the overlay is shown.
                    Assert.Equal(1, view.ReadInt32(8));
                    // Rows of 64 bytes from 24: id, text, filled flag (an empty stock or a running timer).
                    string[,] rows = { { "drogen", "1.500g", "0" }, { "pakete", "0", "1" }, { "angelcd", "2:0", "1" }, { "kd", "1.50", "0" } };
                    for (int i = 0; i < 4; i++)
                    {
                        // Row i starts at 24 + 64·i: a 16-byte id, 44 bytes of text at +16, and an
                        // int flag at +60. Row 2 starts at 152, for example.
                        Assert.Equal(rows[i, 0], Text(view, 24 + i * 64, 16));
                        Assert.StartsWith(rows[i, 1], Text(view, 24 + i * 64 + 16, 44));
                        Assert.Equal(int.Parse(rows[i, 2]), view.ReadInt32(24 + i * 64 + 60));
                    }
                    // /overlay toggles the overlay, and the map shows it hidden.
                    Run(ctx, "/overlay");
                    Wait(() => view.ReadInt32(8) == 0);
                }
            }
        }

        [Fact]
        public void Spray_map_shows_the_nearest_tag_and_bin_while_switched_on()
        {
            using (var run = new BinderRun(binder: false))
            using (var game = new GameConnection())
            {
                var tag = Locations.SprayTags[0];
                // Places the player exactly on the first spray tag, so its distance is 0 m.
                run.Console(FormattableString.Invariant($"pos {tag[0]} {tag[1]} {tag[2]}"));
                run.WaitForGame("\\[Wert\\] Position");
                // Rereads game values so that the new position is seen before the feature starts.
                game.Refresh();
                var ctx = Context(run, game, "");
                using (var spray = new SprayMapFeature(ctx))
                using (var map = MemoryMappedFile.OpenExisting(SprayMapFeature.MapName))
                using (var view = map.CreateViewAccessor(0, 136))
                {
                    Assert.Equal(0x504D4443, view.ReadInt32(0));
                    // Offset 4 is the on flag, which is 0 until /spraymap turns the map on.
                    Assert.Equal(0, view.ReadInt32(4));
                    Run(ctx, "/spraymap");
                    Wait(() => view.ReadInt32(4) == 1);
                    // The line at offset 8 names the tag's zone with its distance, then the
                    // nearest bin with its distance in whole metres.
                    Assert.Matches("^Spray: " + GameState.ZoneAt(tag[0], tag[1], tag[2]) + " \\(0m\\)     Tonne: .+ \\(\\d+m\\)$", Text(view, 8, 128));
                    run.WaitForGame("Spray-Karte .*eingeblendet");
                }
            }
        }

        [Fact]
        public void Zone_map_publishes_the_games_gang_zones_with_owner_and_status_from_the_api()
        {
            using (var run = new BinderRun(binder: false))
            using (var game = new GameConnection())
            {
                // The first zone has two colours and the second has one; the first colour is
                // stored at offset 32.
                run.Console("zone add 2400 -1750 2550 -1650 AA0000FF 00AA00FF");
                run.Console("zone add 700 -2100 900 -1900 0000AAFF");
                run.WaitForGame("\\[Gangzone\\] #\\d+ 700");
                game.Refresh();
                var ctx = Context(run, game, "");
                using (var zones = new ZoneMapFeature(ctx))
                using (var map = MemoryMappedFile.OpenExisting(ZoneMapFeature.MapName))
                using (var view = map.CreateViewAccessor())
                {
                    Run(ctx, "/gfmap");
                    // Entries of 136 bytes from 16: X1, Y1, X2, Y2, colours, label, owner, status.
                    Wait(() => view.ReadInt32(8) == 2 && Text(view, 16 + 64, 32) != "");
                    Assert.Equal(1, view.ReadInt32(4));
                    Assert.Equal(new[] { 2400f, -1750f, 2550f, -1650f },
                        new[] { view.ReadSingle(16), view.ReadSingle(20), view.ReadSingle(24), view.ReadSingle(28) });
                    Assert.Equal(0xAA0000FFu, view.ReadUInt32(32));
                    Assert.Equal("Ganton|Grove Street|Angreifbar",
                        Text(view, 40, 40) + "|" + Text(view, 80, 32) + "|" + Text(view, 112, 40));
                    // No API entry: the game's zone name, no owner.
                    Assert.Equal("Verona Beach|", Text(view, 16 + 136 + 24, 40) + "|" + Text(view, 16 + 136 + 64, 32));
                }
            }
        }
    }
}
