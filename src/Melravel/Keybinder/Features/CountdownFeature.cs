/*
 * Posts a countdown of 3 to 30 seconds to local chat, one number per second and then "Go!". It
 * runs under /cd and /countdown. RunAsync validates the argument and cancels any countdown still
 * running. It keeps its own token source in _running, which Cancel uses to stop it from outside.
 */
using System.Threading;
using System.Threading.Tasks;
using Melravel.Keybinder.Commands;

namespace Melravel.Keybinder.Features
{
    /// <summary>3–30-Sekunden-Countdown im Local-Chat, abbrechbar per Taste.</summary>
    internal sealed class CountdownFeature
    {
        private readonly BinderContext _ctx;
        private CancellationTokenSource _running;

        public CountdownFeature(BinderContext ctx)
        {
            _ctx = ctx;
            ctx.Commands.Register("Countdown im Local-Chat (3-30 Sekunden)", RunAsync,
                                  "/cd", "/countdown");
        }

        public void Cancel() { _running?.Cancel(); }

        private async Task RunAsync(CommandContext c)
        {
            // Without an argument the player is prompted. An empty or null reply ends at the
            // missing-parameter message below.
            string arg = c.ArgList.Length > 0
                ? c.ArgList[0]
                : await _ctx.Input.PlayerInputAsync("Countdown: ", 60000).ConfigureAwait(false);

            if (string.IsNullOrWhiteSpace(arg)) { _ctx.Chat.Info("  Fehlender Parameter."); return; }
            if (!int.TryParse(arg, out int count))
                { _ctx.Chat.Info("  Ungültiger Parameter: Du kannst nur Zahlen verwenden."); return; }
            if (count < 3) { _ctx.Chat.Info("  Ungültiger Parameter: Der Countdown muss mind. 3 Sekunden lang sein."); return; }
            if (count > 30) { _ctx.Chat.Info("  Ungültiger Parameter: Der Countdown darf nicht über 30 Sekunden gehen."); return; }

            _running?.Cancel();
            // The local copy lets this run keep checking its own token after a later run has
            // replaced _running.
            var cts = _running = new CancellationTokenSource();

            _ctx.Chat.Info("  Der Countdown wurde gestartet, dieser kann mit {S}<{P} abgebrochen werden.");
            _ctx.Chat.Send("/l Countdown gestartet!");
            await Task.Delay(700).ConfigureAwait(false);
            if (cts.IsCancellationRequested) return;
            _ctx.Chat.Send($"/l >> {count} <<");

            // Cancelling ends the countdown silently. A countdown cancelled during the 700 ms
            // delay above does not post its start value either.
            try
            {
                // The start value is already posted, so the loop posts count-1 down to 2. For 5
                // the chat shows 5, 4, 3, 2, Go. The minimum of 3 keeps the decrement able to stop
                // at 1.
                while (--count != 1)
                {
                    await Task.Delay(1000, cts.Token).ConfigureAwait(false);
                    _ctx.Chat.Send($"/l << {count} >>");
                }
                await Task.Delay(700, cts.Token).ConfigureAwait(false);
                _ctx.Chat.Send("/l << Go! >>");
                // This delay has no token, so once Go is posted the closing message still follows
                // a later Cancel.
                await Task.Delay(1000).ConfigureAwait(false);
                _ctx.Chat.Info("Freigabe erhalten.");
            }
            catch (TaskCanceledException) { }
        }
    }
}
