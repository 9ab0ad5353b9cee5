/*
 * Tests the countdown prompt and the hourly lotto offer against a running game. The lotto test
 * makes the full hour arrive now: it starts the binder with TZ pointing at a hand-written TZif
 * file whose fixed offset cancels the current UTC minutes.
 */
using System;
using System.IO;
using System.Threading;
using Xunit;

namespace Melravel.Tests
{
    public class CountdownLottoTests
    {
        [Fact]
        public void Countdown_asks_for_the_seconds_and_counts_down_in_the_local_chat()
        {
            using (var run = new BinderRun())
            {
                run.WaitConnected();
                run.Say("/countdown");
                run.WaitForGame("\\[Chat-Eingabe\\] »Countdown: «");
                run.Console("type 3");
                run.Console("key Enter");
                run.WaitForGame("Der Countdown wurde gestartet");
                run.WaitForGame("-> Server: /l Countdown gestartet!");
                run.WaitForGame("-> Server: /l >> 3 <<");
                run.WaitForGame("-> Server: /l << 2 >>");
                run.WaitForGame("-> Server: /l << Go! >>");
                run.WaitForGame("Freigabe erhalten\\.");
                // The answer is kept from the server, and 1 is never posted.
                Assert.DoesNotContain("-> Server: 3", run.GameText);
                Assert.DoesNotContain("<< 1 >>", run.GameText);
            }
        }

        [Theory]
        [InlineData("2", "Der Countdown muss mind\\. 3 Sekunden lang sein")]
        [InlineData("31", "darf nicht über 30 Sekunden gehen")]
        [InlineData("drei", "Du kannst nur Zahlen verwenden")]
        public void Countdown_refuses_lengths_outside_3_to_30_seconds(string answer, string message)
        {
            using (var run = new BinderRun())
            {
                run.WaitConnected();
                run.Say("/cd");
                run.WaitForGame("»Countdown: «");
                run.Console("type " + answer);
                run.Console("key Enter");
                run.WaitForGame(message);
                // Nothing may be posted to the local chat within 1.5 s, so a refused answer starts
                // no countdown.
                Assert.False(run.GameShows("-> Server: /l", 1500));
            }
        }

        [Fact]
        public void At_the_full_hour_the_binder_offers_lotto_and_plays_the_set_number_after_X()
        {
            // binder: false lets TZ be set in Env before the process starts.
            using (var run = new BinderRun("[Config]\nLottosystem=1\nLottozahl=7", binder: false))
            {
                // The binder's clock runs in a zone whose hour starts now (or within 20 s).
                var utc = DateTime.UtcNow;
                // Late seconds round up to the next minute. At 12:37:50 UTC the offset becomes
                // −2280 s, the local clock reads 11:59:50, and the hour begins ten seconds later.
                // At 12:37:10 it reads 12:00:10.
                if (utc.Second > 40) utc = utc.AddMinutes(1);
                run.Env["TZ"] = ZoneFile(Path.Combine(run.Home, "tz"), -utc.Minute * 60);
                run.StartBinder();
                // The 40 s allow for an hour that began up to 40 s before the binder started, or
                // that begins up to 20 s after.
                run.WaitForGame("Du kannst jetzt Lotto spielen indem du mit .*X.* bestätigst\\.", 40000);
                run.WaitForGame("-> Server: /lotto$");
                Thread.Sleep(300);
                run.Console("key x");
                run.WaitForGame("-> Server: /lotto 7$");
            }
        }

        /// <summary>A TZif file of a zone without daylight saving, offset seconds east of UTC.</summary>
        private static string ZoneFile(string path, int offset)
        {
            using (var w = new BinaryWriter(File.Create(path)))
            {
                // The TZif magic. The 16 zero bytes after it mark version 1 and fill the reserved
                // bytes.
                w.Write(new[] { (byte)'T', (byte)'Z', (byte)'i', (byte)'f' });
                w.Write(new byte[16]);
                // Counts: UT/local flags, standard/wall flags, leap seconds, transitions, types, chars.
                foreach (var n in new[] { 0, 0, 0, 0, 1, 4, offset }) w.Write(BigEndian(n));
                // The type's DST flag 0 and abbreviation index 0, then the four abbreviation
                // characters TST including the closing NUL.
                w.Write(new byte[] { 0, 0, (byte)'T', (byte)'S', (byte)'T', 0 });
            }
            return path;
        }

        private static byte[] BigEndian(int value)
        {
            var bytes = BitConverter.GetBytes(value);
            // TZif stores integers with the most significant byte first. Reversing BitConverter's
            // bytes gives that order on a little-endian host.
            Array.Reverse(bytes);
            return bytes;
        }
    }
}
