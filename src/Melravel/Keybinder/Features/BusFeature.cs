using System.Threading.Tasks;
using Melravel.Keybinder.Input;

namespace Melravel.Keybinder.Features
{
    /// <summary>
    /// Busfahrer-Job: /l1../l21 öffnet die Linienauswahl des Servers (/linie) und wählt die
    /// Linie im Dialog. Wie oft jede Linie gewählt wurde, steht in [Busfahrer] LinieN.
    /// </summary>
    internal sealed class BusFeature
    {
        private const string Section = "Busfahrer";

        private readonly BinderContext _ctx;

        public BusFeature(BinderContext ctx) { _ctx = ctx; }

        public async Task SelectLineAsync(int line)
        {
            _ctx.Chat.Send("/linie");
            // Up to 20 × 100 ms = 2 s for the line dialog to show up.
            for (int i = 0; i < 20 && !_ctx.Samp.IsDialogOpen; i++) await Task.Delay(100).ConfigureAwait(false);
            if (!_ctx.Samp.IsDialogOpen) { _ctx.Chat.Info("Die Linienauswahl hat sich nicht geöffnet."); return; }

            // The list starts at line 1, so line n is n - 1 steps down.
            for (int i = 1; i < line; i++)
            {
                KeySender.Press(KeySender.K_Down);
                await Task.Delay(50).ConfigureAwait(false);
            }
            KeySender.Press(KeySender.K_Enter);

            string key = "Linie" + line;
            long count = _ctx.Stats.Read(Section, key) + 1;
            _ctx.Stats.Write(Section, key, count);
            _ctx.Chat.Info("Buslinie {S}" + line + "{P} gewählt ({S}" + count + "{P}. Mal).");
        }
    }
}
