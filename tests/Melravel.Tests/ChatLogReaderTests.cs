/*
 * Tests ChatLogReader on a temporary file of its own: first the static Clean on single lines, then
 * a started reader that follows appended bytes. The constructor builds a reader whose LineReceived
 * fills a blocking queue, and Next takes from that queue with a timeout. Settle appends marker
 * lines until one arrives, so that later appends are read as new lines.
 */
using System;
using System.Collections.Concurrent;
using System.IO;
using Melravel.Keybinder.App;
using Melravel.Keybinder.Chat;
using Xunit;

namespace Melravel.Tests
{
    /// <summary>Cleaning chat lines and following the chat log file as SA-MP writes it.</summary>
    public class ChatLogReaderTests : IDisposable
    {
        /// <summary>
        /// xunit makes a new instance for each test, so every test gets its own file and reader.
        /// </summary>
        private readonly string _path = Path.Combine(Path.GetTempPath(), "melravel-chatlog-" + Guid.NewGuid().ToString("N") + ".txt");
        private readonly BlockingCollection<string> _lines = new BlockingCollection<string>();
        private readonly ChatLogReader _reader;

        public ChatLogReaderTests()
        {
            _reader = new ChatLogReader(_path);
            _reader.LineReceived += _lines.Add;
        }

        public void Dispose()
        {
            _reader.Dispose();
            File.Delete(_path);
        }

        [Theory]
        [InlineData("[12:34:56] Hallo", "Hallo")]
        [InlineData("[1:34:56] Hallo", "[1:34:56] Hallo")]
        [InlineData("Er: [12:34:56] x", "Er: [12:34:56] x")]                 // only a leading stamp
        [InlineData("{FF0000}rot{ffffff} und {00Aa00}", "rot und ")]
        [InlineData("{12345} {GGGGGG} {1234567}", "{12345} {GGGGGG} {1234567}")]
        [InlineData("Zeile\r\n", "Zeile")]
        public void Clean_removes_the_stamp_and_colour_codes_only(string raw, string clean)
        {
            Assert.Equal(clean, ChatLogReader.Clean(raw));
        }

        private void Append(params byte[] bytes)
        {
            // FileShare.ReadWrite lets this write open the file even while another handle has it
            // open.
            using (var f = new FileStream(_path, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)) f.Write(bytes, 0, bytes.Length);
        }

        private void Append(string text) => Append(BinderRun.Ansi.GetBytes(text));

        private string Next(int ms = 3000) => _lines.TryTake(out var line, ms) ? line : null;

        /// <summary>Waits until the started reader has opened the file and taken in all of it (the
        /// first poll skips what is there, so markers are appended until one comes through).</summary>
        private void Settle()
        {
            string line = null;
            for (int i = 0; i < 20 && line == null; i++)
            {
                Append("[00:00:00] marke\r\n");
                line = Next(250);
            }
            Assert.Equal("marke", line);
            // Drains any further markers, so the next Next sees only what the test appends itself.
            while (Next(300) != null) { }
        }

        [Fact]
        public void Skips_the_old_log_waits_for_whole_lines_and_decodes_ansi()
        {
            Append("[10:00:00] alt\r\n");
            _reader.Start();
            Settle();
            Append("[10:00:01] {FF9900}Grü");
            // A line without its CRLF ending must not be delivered yet.
            Assert.Null(Next(300));
            Append(0xDF, 0x65, 0x20, 0x80, 0x0D, 0x0A); // "ße €\r\n" in Windows-1252
            Append("\r\n[10:00:02] zwei\r\n");             // the empty line is no chat line
            Assert.Equal("Grüße €", Next());
            Assert.Equal("zwei", Next());
            Assert.Null(Next(300));
            Assert.True(_reader.RecentContains("Grüße", 2));
        }

        [Fact]
        public void A_shorter_file_is_read_from_its_start()
        {
            Append("[10:00:00] eine lange alte Zeile, die vor dem Neustart stand\r\n");
            _reader.Start();
            Settle();
            // The rewritten file is shorter than the old read position, so the reader must start
            // again at its beginning.
            File.WriteAllText(_path, "[11:00:00] neu\r\n", BinderRun.Ansi);
            Assert.Equal("neu", Next());
        }

        [Fact]
        public void A_failing_handler_does_not_stop_the_others()
        {
            var errors = new BlockingCollection<string>();
            Action<string> onLog = l => { if (l.Contains("FEHLER")) errors.Add(l); };
            Log.Written += onLog;
            try
            {
                // Uses a reader of its own; the one from the constructor is never started here and
                // is only disposed.
                var reader = new ChatLogReader(_path);
                // The first handler throws on every line, and the markers must still reach the
                // second handler for Settle to pass.
                reader.LineReceived += _ => throw new InvalidOperationException("kaputt");
                reader.LineReceived += _lines.Add;
                reader.Start();
                Settle();
                reader.Dispose();
                // The thrown error shows up in the log as an error line that names the chat line
                // it failed on.
                Assert.True(errors.TryTake(out var error, 3000));
                Assert.Contains("Chatzeile verarbeiten: marke", error);
            }
            finally { Log.Written -= onLog; }
        }
    }
}
