/*
 * ChatLogReader starts polling the SA:MP chatlog every 50 ms once Start is called. Each poll reads
 * only the bytes appended since the last one, strips timestamps and color codes, keeps the last
 * ten lines, and hands each complete line to LineReceived subscribers. On, WaitForAsync and
 * CollectAsync are shortcut subscriptions to that event. ChatOutput expands the {S}, {P} and {W}
 * color tokens from Settings and passes text to SampClient, either as a local chat message or as
 * chat sent to the server.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using Melravel.Keybinder.App;
using Melravel.Keybinder.Config;
using Melravel.Keybinder.Game;
using Melravel.Keybinder.Samp;
using Melravel.Keybinder.Stats;

namespace Melravel.Keybinder.Chat
{
    /// <summary>
    /// Follows the SA:MP chatlog file and raises an event for every new chat line.
    /// </summary>
    internal sealed class ChatLogReader : IDisposable
    {
        /// <summary>
        /// Matches a "[hh:mm:ss] " prefix only at the start of a line.
        /// </summary>
        private static readonly Regex TimeStamp = new Regex(@"^\[\d{2}:\d{2}:\d{2}\] ", RegexOptions.Compiled);
        /// <summary>
        /// Matches {RRGGBB} codes anywhere in the line.
        /// </summary>
        private static readonly Regex ColorCode = new Regex(@"\{[0-9A-Fa-f]{6}\}", RegexOptions.Compiled);
        private readonly string _path;
        private readonly Timer _timer;
        /// <summary>
        /// Holds text after the last newline that has not been terminated yet. It is carried over
        /// to the next poll.
        /// </summary>
        private readonly StringBuilder _partial = new StringBuilder();
        private readonly object _lock = new object();
        /// <summary>
        /// -1 means nothing has been read yet, and the first read then jumps to the end of the
        /// file.
        /// </summary>
        private long _position = -1;
        private const int RecentMax = 10;

        public event Action<string> LineReceived;
        private readonly LinkedList<string> _recent = new LinkedList<string>();

        /// <summary>True if one of the last chat lines contained the text.</summary>
        public bool RecentContains(string text, int count = 3)
        {
            // Walks backwards from the newest line over at most count lines, using a
            // case-sensitive ordinal Contains. With the default count of 3 only the last three
            // lines are checked, and a count of zero or less returns false.
            lock (_recent)
            {
                int i = 0;
                for (var node = _recent.Last; node != null && i < count; node = node.Previous, i++)
                {
                    if (node.Value.Contains(text)) { return true; }
                }

                return false;
            }
        }

        /// <summary>Invokes handler for every line matching pattern.</summary>
        public void On(string pattern, Action<Match> handler)
        {
            var regex = new Regex(pattern, RegexOptions.Compiled | RegexOptions.CultureInvariant);
            // The delegate stays subscribed for the reader's lifetime, because no handle to it is
            // kept.
            LineReceived += delegate (string line)
            {
                var m = regex.Match(line);
                if (m.Success) { handler(m); }
            };
        }

        /// <summary>Next chat line matching the pattern, or null after the timeout.</summary>
        public Task<Match> WaitForAsync(string pattern, int timeoutMs)
        {
            var regex = new Regex(pattern, RegexOptions.CultureInvariant);
            // Asynchronous continuations keep code awaiting the match from running inside the poll
            // loop that raised the event.
            var tcs = new TaskCompletionSource<Match>(TaskCreationOptions.RunContinuationsAsynchronously);
            Action<string> handler = null;
            handler = delegate (string line)
            {
                var m = regex.Match(line);
                if (m.Success) { tcs.TrySetResult(m); }
            };
            LineReceived += handler;
            // Whichever comes first wins, the match or the timeout, and the later TrySetResult
            // does nothing.
            var timer = new Timer(_ => tcs.TrySetResult(null), null, timeoutMs, Timeout.Infinite);
            // Runs once on completion by either path: it unsubscribes the handler and disposes the
            // timeout timer.
            tcs.Task.ContinueWith(_ => { LineReceived -= handler; timer.Dispose(); });
            return tcs.Task;
        }

        /// <summary>All chat lines received over the duration.</summary>
        public async Task<List<string>> CollectAsync(int ms)
        {
            var lines = new List<string>();
            // The lock is needed because the handler runs on the poll thread while the final copy
            // is taken on the awaiting thread.
            Action<string> handler = l => { lock (lines) { lines.Add(l); } };
            LineReceived += handler;
            await Task.Delay(ms).ConfigureAwait(false);
            LineReceived -= handler;
            lock (lines) { return new List<string>(lines); }
        }

        public ChatLogReader(string path)
        {
            _path = path;
            // The timer is created stopped, so no polling happens before Start.
            _timer = new Timer(_ => Poll(), null, Timeout.Infinite, Timeout.Infinite);
        }

        public static string DefaultPath =>
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal),
                "GTA San Andreas User Files", "SAMP", "chatlog.txt");

        /// <summary>
        /// The first tick fires at once, then every 50 ms.
        /// </summary>
        public void Start() => _timer.Change(0, 50);

        /// <summary>Removes the log timestamp and SA:MP color codes from a chat line.</summary>
        public static string Clean(string line)
        {
            // Example: "[12:34:56] {FF0000}Hallo\r" becomes "Hallo".
            line = TimeStamp.Replace(line, "");
            line = ColorCode.Replace(line, "");
            return line.TrimEnd('\r', '\n');
        }

        private void Poll()
        {
            // TryEnter does not block, so ticks that arrive during a slow read return at once
            // instead of piling up.
            if (!Monitor.TryEnter(_lock))
            {
                return; // A previous poll is still running.
            }

            try
            {
                ReadNewText();
            }
            catch (IOException)
            {
                // The file may be locked briefly. The next tick retries.
            }
            catch (UnauthorizedAccessException)
            {
                // The next tick retries.
            }
            catch (Exception ex)
            {
                Log.Error("Chatlog lesen", ex);
            }
            finally
            {
                Monitor.Exit(_lock);
            }
        }

        private void ReadNewText()
        {
            if (!File.Exists(_path)) { return; }
            string text;
            // Sharing ReadWrite and Delete lets the game keep writing to the file, or replace it,
            // while it is open here.
            using (var stream = new FileStream(_path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete))
            {
                long length = stream.Length;
                if (_position < 0 || length < _position)
                {
                    // First start: skip the existing log. Log rotation: start over.
                    _position = _position < 0 ? length : 0;
                    // Drops a half line from before a reset so it is not joined to new text.
                    _partial.Clear();
                }

                if (length == _position) { return; }
                stream.Seek(_position, SeekOrigin.Begin);
                // Reads only up to the length seen now, and later bytes wait for the next tick.
                // _position advances by the bytes actually read, so a short read resumes at the
                // right place.
                var bytes = new byte[length - _position];
                int read = stream.Read(bytes, 0, bytes.Length);
                _position += read;
                _partial.Append(ProcessMemory.Ansi.GetString(bytes, 0, read));
            }

            text = _partial.ToString();
            // Example: buffered text "a\nb\nc" dispatches "a" and "b" and keeps "c" for the next
            // poll. If there is no newline at all, everything stays buffered.
            int lastNewline = text.LastIndexOf('\n');
            if (lastNewline < 0) { return; }
            _partial.Clear();
            _partial.Append(text, lastNewline + 1, text.Length - lastNewline - 1);
            foreach (var raw in text.Substring(0, lastNewline).Split('\n'))
            {
                var line = Clean(raw);
                // Lines that are empty after cleaning are neither recorded in the recent list nor
                // dispatched.
                if (line.Length == 0) { continue; }
                lock (_recent) { _recent.AddLast(line); if (_recent.Count > RecentMax) { _recent.RemoveFirst(); } }
                var handler = LineReceived;
                if (handler != null)
                {
                    // Each subscriber is called separately, so an exception in one is logged and
                    // the remaining subscribers still get the line.
                    foreach (Action<string> sub in handler.GetInvocationList())
                    {
                        try { sub(line); }
                        catch (Exception ex) { Log.Error("Chatzeile verarbeiten: " + line, ex); }
                    }
                }
            }
        }

        public void Dispose() => _timer.Dispose();
    }

    /// <summary>
    /// Chat output with color tokens: {S} secondary, {P} primary, {W} white.
    /// </summary>
    internal sealed class ChatOutput
    {
        /// <summary>
        /// N0 with de-DE groups with dots, for example 1234567 → "1.234.567".
        /// </summary>
        private static readonly CultureInfo German = CultureInfo.GetCultureInfo("de-DE");
        private readonly SampClient _samp;
        private readonly Settings _settings;

        public ChatOutput(SampClient samp, Settings settings)
        {
            _samp = samp;
            _settings = settings;
        }

        /// <summary>Binder information message: {NAME}BINDER{P} Text.</summary>
        public string Format(string text) =>
            "{" + _settings.NameColor + "}" + _settings.ChatName + " " + Colors("{P}" + text);

        /// <summary>
        /// Tokens are replaced in the order {S}, {P}, {W}, and any other brace text is left as it
        /// is.
        /// </summary>
        public string Colors(string text) => text
            .Replace("{S}", "{" + _settings.SecondaryColor + "}")
            .Replace("{P}", "{" + _settings.PrimaryColor + "}")
            .Replace("{W}", "{FFFFFF}");

        /// <summary>
        /// Info and Raw add a message to the local chat. Send passes text to the server without
        /// expanding tokens. Each returns SampClient's result.
        /// </summary>
        public bool Info(string text) => _samp.AddChatMessage(Format(text));
        public bool Raw(string text) => _samp.AddChatMessage(Colors(text));
        public bool Send(string text) => _samp.SendChat(text);

        public static string Number(long value) => value.ToString("N0", German);
    }
}
