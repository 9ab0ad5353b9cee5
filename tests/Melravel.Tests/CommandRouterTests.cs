/*
 * Unit tests for CommandRouter, run without a game. A shared router with an aliased command, a
 * command that differs only in case, a plain command and one name marked as needing arguments is
 * checked for name validation, parsing of the command word and its arguments, the bare-command
 * path fired on space, listing order, and execution with logging of failures.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using Melravel.Keybinder.App;
using Melravel.Keybinder.Commands;
using Xunit;

namespace Melravel.Tests
{
    /// <summary>The rules of the command registry that SelfTest does not pin.</summary>
    public class CommandRouterTests
    {
        /// <summary>
        /// A handler that does nothing, for commands whose effect is not under test.
        /// </summary>
        private static readonly Func<CommandContext, Task> Nothing = _ => Task.CompletedTask;

        private static CommandRouter Router()
        {
            var router = new CommandRouter();
            router.Register("Verkaufen", Nothing, "/fsell", "/asell");
            router.Register("Position", Nothing, "/Pos");
            router.Register("Hilfe", Nothing, "/cshilfe");
            // Marked in a different case from its registration, which shows that RequireArguments
            // matches names regardless of case.
            router.RequireArguments("/POS");
            return router;
        }

        [Theory]
        [InlineData("fsell")]      // no slash
        [InlineData("/f sell")]    // space inside
        [InlineData("/FSELL")]     // taken, case ignored
        [InlineData("/cshilfe")]   // taken
        public void Register_refuses_bad_or_taken_names(string name)
        {
            var router = Router();
            // The bad name is the second alias after a valid one, so a single bad alias is enough
            // to raise the ArgumentException.
            Assert.Throws<ArgumentException>(() => router.Register("X", Nothing, "/neu", name));
        }

        [Theory]
        [InlineData(null, null, null)]
        [InlineData("/", null, null)]
        [InlineData("/fsell ", "/fsell", "")]
        [InlineData("/pos  1   2 ", "/pos", "1   2")]
        [InlineData("\t/CsHilfe\t", "/cshilfe", "")]
        [InlineData("/fsell\t5", null, null)]     // only a space ends the command word
        public void TryParse_finds_the_command_word(string input, string name, string args)
        {
            // A false result comes with a null context. The name comes back lower-cased
            // ("/CsHilfe" gives "/cshilfe", and the registered "/Pos" comes back as "/pos"). The
            // arguments are trimmed at both ends but keep their inner spaces.
            Assert.Equal(name != null, Router().TryParse(input, out var ctx));
            Assert.Equal(name, ctx?.Name);
            Assert.Equal(args, ctx?.Args);
        }

        [Fact]
        public void Repeated_spaces_give_no_empty_arguments()
        {
            Router().TryParse("/pos  1   2 ", out var ctx);
            // ArgList splits Args on spaces and drops the empty pieces, so "1   2" gives two
            // entries.
            Assert.Equal(new[] { "1", "2" }, ctx.ArgList);
        }

        [Theory]
        [InlineData("/asell", true)]
        [InlineData("/fsell ", false)]    // a trailing space is no bare command
        [InlineData("/pos", false)]       // registered "/Pos", required as "/POS": case ignored
        [InlineData(null, false)]
        public void TryParseOnSpace_fires_only_bare_commands_without_required_arguments(string text, bool fires)
        {
            Assert.Equal(fires, Router().TryParseOnSpace(text, out var ctx));
            Assert.Equal(fires, ctx != null);
        }

        [Fact]
        public void List_keeps_registration_order_and_joins_aliases()
        {
            var list = Router().List().ToList();
            // Each key joins a command's aliases with ", " in their registered case, and each
            // value is that command's description.
            Assert.Equal(new[] { "/fsell, /asell", "/Pos", "/cshilfe" }, list.Select(e => e.Key));
            Assert.Equal(new[] { "Verkaufen", "Position", "Hilfe" }, list.Select(e => e.Value));
        }

        [Fact]
        public void Execute_runs_the_handler_with_its_arguments_and_logs_a_failing_one()
        {
            var router = new CommandRouter();
            var got = new TaskCompletionSource<string>();
            var logged = new TaskCompletionSource<string>();
            router.Register("A", ctx => { got.TrySetResult(ctx.Args); return Task.CompletedTask; }, "/a");
            router.Register("B", _ => throw new InvalidOperationException("kaputt"), "/b");
            Action<string> onLog = line => { if (line.Contains("FEHLER") && line.Contains("kaputt")) logged.TrySetResult(line); };
            // Log.Written is a static event, so the handler is removed in finally to keep it from
            // seeing lines from other tests.
            Log.Written += onLog;
            try
            {
                router.TryParse("/b", out var b);
                // Both outcomes are awaited through TaskCompletionSource because a handler need
                // not have finished when Execute returns. The failure is expected as a log line
                // with FEHLER, the exception message and the command name.
                router.Execute(b);   // must not throw into the caller
                router.TryParse("/A 7 x", out var a);
                router.Execute(a);
                Assert.True(got.Task.Wait(5000));
                Assert.Equal("7 x", got.Task.Result);
                Assert.True(logged.Task.Wait(5000));
                Assert.Contains("Befehl /b", logged.Task.Result);
            }
            finally { Log.Written -= onLog; }
        }
    }
}
