using System;
using System.Collections.Concurrent;
using System.Threading.Tasks;
using Melravel.Keybinder.Commands;
using Melravel.Keybinder.Game;
using Melravel.Keybinder.Input;
using Melravel.Keybinder.Samp;
using Xunit;

namespace Melravel.Tests
{
    /// <summary>The keyboard hook's rules in this process, with the player typing on the gta_sa
    /// stand-in's console.</summary>
    public class InterceptorTests : IDisposable
    {
        private readonly BinderRun _run = new BinderRun(binder: false);
        private readonly GameConnection _conn;
        private readonly SampClient _samp;
        private readonly ChatCommandInterceptor _hook;
        /// <summary>
        /// Blocking queues are filled from the hook's side; TryTake with a timeout lets a test wait
        /// for the next entry or confirm that none came.
        /// </summary>
        private readonly BlockingCollection<string> _executed = new BlockingCollection<string>();
        private readonly BlockingCollection<GameKey> _keys = new BlockingCollection<GameKey>();

        /// <summary>
        /// Handlers are subscribed before Install, so the first key the hook reports is already
        /// recorded.
        /// </summary>
        public InterceptorTests()
        {
            _conn = GameLayerTests.Attach(_run);
            _samp = new SampClient(_conn);
            var router = new CommandRouter();
            router.Register("Test", Record, "/testbefehl", "/tb");
            router.Register("Pos", Record, "/pos");
            router.RequireArguments("/pos");
            _hook = new ChatCommandInterceptor(_conn, _samp, router);
            _hook.GameKeyDown += _keys.Add;
            _hook.Install();
        }

        /// <summary>
        /// Records "Name|Args"; the typed "/TB " arrives as "/tb|", so the name is the lower-cased
        /// alias and the args are empty.
        /// </summary>
        private Task Record(CommandContext ctx)
        {
            _executed.Add(ctx.Name + "|" + ctx.Args);
            return Task.CompletedTask;
        }

        public void Dispose()
        {
            _hook.Dispose();
            _conn.Dispose();
            _run.Dispose();
        }

        /// <summary>
        /// Returns the next executed command, or null if none arrives within ms milliseconds.
        /// </summary>
        private string Executed(int ms = 5000) => _executed.TryTake(out var c, ms) ? c : null;

        private void ChatClosed() => _run.WaitForGame(@"^\[Chat-Eingabe\] geschlossen");

        [Fact]
        public void Enter_runs_a_registered_command_and_lets_other_lines_through()
        {
            // "/pos" needs arguments, so its Space does not fire it; Enter does.
            _run.Say("/pos 5 x");
            // Everything after the command and its space becomes Args.
            Assert.Equal("/pos|5 x", Executed());
            _run.WaitForGame("Enter vom Hook abgefangen");
            ChatClosed();
            // The intercepted command line must never reach the server.
            Assert.DoesNotContain("-> Server", _run.GameText);

            _run.Say("/me winkt");
            _run.WaitForGame("^-> Server: /me winkt$");
            Assert.Equal("/me winkt", _hook.LastSentLine);
            // Typing as the game sees it: Shift, umlauts, Backspace.
            _run.Console("key t");
            // The trailing x is removed by Backspace, so the line sent is "Grüße!", with the Shift
            // and umlaut characters kept as the game receives them.
            _run.Console("type Grüße!x");
            _run.Console("key Backspace Enter");
            _run.WaitForGame("^-> Server: Grüße!$");
            Assert.Equal("Grüße!", _hook.LastSentLine);
            // Plain chat lines pass through without running any command.
            Assert.Null(Executed(200));
        }

        [Fact]
        public void Space_fires_a_bare_command_at_once()
        {
            _run.Console("key t");
            _run.Console("type /TB ");
            // A command registered without RequireArguments runs as soon as Space follows it, and
            // case is ignored.
            Assert.Equal("/tb|", Executed());
            _run.WaitForGame("Space vom Hook abgefangen");
            ChatClosed();
            Assert.DoesNotContain("-> Server", _run.GameText);
        }

        [Fact]
        public void PlayerInput_takes_the_next_line_and_gives_null_on_timeout_or_escape()
        {
            // Opens the chat with a prompt and completes with the next line the player enters,
            // within 10 seconds.
            var answer = _hook.PlayerInputAsync("Betrag: ", 10000);
            _run.WaitForGame(@"^\[Chat-Eingabe\] offen");
            _run.Console("type 500");
            _run.Console("key Enter");
            Assert.True(answer.Wait(5000));
            Assert.Equal("500", answer.Result);
            _run.WaitForGame("Enter vom Hook abgefangen");
            ChatClosed();

            var escaped = _hook.PlayerInputAsync("Name: ", 10000);
            _run.WaitForGame(@"^\[Chat-Eingabe\] offen");
            _run.Console("key Esc");
            Assert.True(escaped.Wait(5000));
            Assert.Null(escaped.Result);
            ChatClosed();

            // With no input within 500 ms, the task completes with null.
            var late = _hook.PlayerInputAsync("Ort: ", 500);
            Assert.True(late.Wait(5000));
            Assert.Null(late.Result);
            // None of the three answers, the typed one included, was sent on to the server.
            Assert.DoesNotContain("-> Server", _run.GameText);
        }

        [Fact]
        public void Keys_are_ignored_while_the_game_is_behind()
        {
            _run.Console("focus off");
            _run.WaitForGame("Hintergrund");
            // While the game is in the background, the hook neither runs commands nor raises
            // GameKeyDown.
            Assert.False(_hook.GameInForeground);
            _run.Say("/tb");
            _run.WaitForGame(@"^\[Taste\] Enter \(Spiel nicht im Vordergrund\)");
            Assert.Null(Executed(300));
            Assert.Empty(_keys);

            _run.Console("focus on");
            _run.WaitForGame("Vordergrund");
            _run.Console("key ^F5");
            // Ctrl+F5 gives two events: Ctrl itself first, then F5 (virtual key 0x74) with only
            // the Ctrl flag set.
            Assert.True(_keys.TryTake(out var key, 5000));   // Ctrl itself
            Assert.True(_keys.TryTake(out key, 5000));
            Assert.Equal(0x74, key.Vk);
            Assert.True(key.Ctrl && !key.Alt && !key.Shift && !key.ChatOpen);
        }

        [Fact]
        public void Injected_keys_are_no_typing()
        {
            // Keys injected by KeySender are not counted as typing, so the hook's line stays empty
            // even though /testbefehl is registered.
            KeySender.TypeInChat("/testbefehl");
            _run.WaitForGame(@"^\[Chat-Eingabe\] »/testbefehl«");
            _run.Console("key Enter");
            _run.WaitForGame("^-> Server: /testbefehl$");
            // The player's Enter therefore sends the line to the server instead of running the
            // command.
            Assert.Null(Executed(300));
            Assert.True(_keys.TryTake(out var key, 5000));
            Assert.Equal(KeySender.K_Enter, key.Vk);   // the player's Enter, none of the binder's keys
            Assert.True(key.ChatOpen);
            Assert.Empty(_keys);
        }

        [Fact]
        public void ConfirmX_is_true_on_X_and_false_on_timeout()
        {
            // The prompt only listens while the game is in front and the chat is closed.
            var prompt = new KeyPrompt(_hook, () => _hook.GameInForeground && !_samp.IsChatOpen);
            var withCtrl = prompt.ConfirmXAsync(1500);
            _run.Console("key ctrl+x");
            // X with Ctrl held does not confirm, so the 1.5 s wait ends with false.
            Assert.False(withCtrl.Result);
            var plain = prompt.ConfirmXAsync(5000);
            _run.Console("key x");
            Assert.True(plain.Wait(5000));
            Assert.True(plain.Result);
        }
    }
}
