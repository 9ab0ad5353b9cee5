using System;
using System.Threading;
using System.Threading.Tasks;
using Melravel.Keybinder.App;

namespace Melravel.Keybinder.Features
{
    /// <summary>
    /// Auto-Heal: isst nach jedem Treffer den nächsten gekochten Fisch (/eat 1..5). Die Fische
    /// kocht FastFishCook bzw. das Koch-System (/cook fish 1..5); nach dem fünften ist Schluss.
    /// </summary>
    internal sealed class AutoHealFeature : IDisposable
    {
        /// <summary>Cooking fills the cooked slots 1..5.</summary>
        private const int Slots = 5;

        private readonly BinderContext _ctx;
        private readonly Timer _poll;
        private readonly object _lock = new object();
        /// <summary>Next cooked slot to eat; 1 after switching on.</summary>
        private int _slot;
        private int _lastHealth = -1;
        private int _busy;

        public AutoHealFeature(BinderContext ctx)
        {
            _ctx = ctx;
            // "Alle automatischen Systeme deaktivieren" includes auto-heal.
            ctx.State.StopAutomatics += () => { lock (_lock) ctx.State.AutoHeal = false; };
            _poll = new Timer(_ => Poll(), null, 1000, 200);
        }

        /// <summary>Switches auto-heal on (starting at cooked slot 1) or off.</summary>
        public Task ToggleAsync()
        {
            bool on;
            lock (_lock)
            {
                on = _ctx.State.AutoHeal = !_ctx.State.AutoHeal;
                _slot = 1;
                _lastHealth = -1;
            }
            _ctx.Chat.Info(on
                ? "Auto-Heal wurde {33AA33}angeschaltet{P}: nach jedem Treffer wird ein gekochter Fisch gegessen."
                : "Auto-Heal wurde {S}ausgeschaltet{P}.");
            return Task.CompletedTask;
        }

        private void Poll()
        {
            // A tick that comes while the previous one is still running is skipped.
            if (Interlocked.Exchange(ref _busy, 1) == 1) return;
            try
            {
                BinderState state = _ctx.State;
                if (!state.AutoHeal || state.Paused || _ctx.Game.Current == null || !_ctx.Samp.IsAvailable)
                {
                    _lastHealth = -1;
                    return;
                }
                int health = _ctx.Player.Health;
                if (health < 0) return;
                // Only a drop counts; the first reading, healing and the dead player do not.
                bool hit = _lastHealth > 0 && health > 0 && health < _lastHealth;
                _lastHealth = health;
                if (!hit) return;

                bool last;
                lock (_lock)
                {
                    if (!state.AutoHeal) return;
                    _ctx.Chat.Send("/eat " + _slot);
                    last = ++_slot > Slots;
                    if (last) state.AutoHeal = false;
                }
                if (last) _ctx.Chat.Info("Alle gekochten Fische gegessen - Auto-Heal wurde {S}ausgeschaltet{P}.");
            }
            catch (Exception ex) { Log.Error("Auto-Heal", ex); }
            finally { Interlocked.Exchange(ref _busy, 0); }
        }

        public void Dispose() => _poll.Dispose();
    }
}
