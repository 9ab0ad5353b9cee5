using System;
using System.IO;
using System.Threading;
using Melravel.Keybinder.App;
using Melravel.Keybinder.Game;
using Melravel.Keybinder.Stats;

namespace Melravel.Keybinder.Features
{
    /// <summary>
    /// Kampfbeobachtung: Schadens-Log + Treffersound und die zwei automatischen /usedrugs- und
    /// /usecocaine-Reaktionen. Die Lebenspunkte werden alle 100 ms abgefragt; die Drogen werden
    /// nur bei hoechstens 90 HP und gedrueckter Bewegungstaste (W, A, S, D oder P) genommen.
    /// </summary>
    internal sealed class CombatFeature : IDisposable
    {
        private readonly BinderContext _ctx;
        private readonly Timer _poll;
        private int _busy;
        private int _lastHealth = -1;

        public CombatFeature(BinderContext ctx)
        {
            _ctx = ctx;
            // The first poll runs after 2 s and then every 100 ms on pool threads, so ticks can
            // overlap.
            _poll = new Timer(_ => Poll(), null, 2000, 100);
        }

        private static bool Held(int vk)
        {
            // The high bit is set while the key is held down.
            return (Native.GetAsyncKeyState(vk) & 0x8000) != 0;
        }

        private static bool Moving
        {
            get { return Held(0x57) || Held(0x41) || Held(0x53) || Held(0x44) || Held(0x50); } // W A S D P
        }

        private void Poll()
        {
            // A tick that comes while the previous one is still running is skipped, not queued.
            if (Interlocked.Exchange(ref _busy, 1) == 1) return;
            try
            {
                if (_ctx.Game.Current == null) return;

                int health = _ctx.Player.Health;
                // A negative value means no reading. Unchanged health gives 0 damage, so the drug
                // check still runs on every tick.
                if (health < 0) return;
                // The first reading counts as 0 damage. Healing gives a negative value and is
                // never logged.
                int damage = _lastHealth < 0 ? 0 : _lastHealth - health;
                _lastHealth = health;

                Config.Settings settings = _ctx.Settings;
                BinderState state = _ctx.State;

                // UseDrugs / UseCocaine.
                if (health <= 90 && !state.PaintballMode && !state.Paused && Moving)
                {
                    InventoryStore inventory = _ctx.Inventory;
                    if (settings.On("Config", "CheckedDrogen") && state.UseDrugs && inventory.Get("Drogen") >= 2)
                    {
                        // The flag is cleared before sending, so later ticks do not send the
                        // command again until it is set once more.
                        state.UseDrugs = false;
                        _ctx.Chat.Send("/usedrugs");
                    }
                    if (settings.On("Config", "CheckedCocaine") && state.UseCocaine && inventory.Get("Kokain") >= 1)
                    {
                        state.UseCocaine = false;
                        _ctx.Chat.Send("/usecocaine");
                    }
                }

                // Schadens-Log und Treffersound (nur bei echtem Abzug).
                if (damage > 5)
                {
                    if (settings.On("Config", "DMLOG"))
                        _ctx.Chat.Info("Du hast {S}" + damage + " HP {P}verloren {S}(Waffe: " + _ctx.Player.LastDamageWeapon + "){P} HP über: {S}" + health);
                    if (settings.On("Config", "DMC"))
                        Audio.Play(Path.Combine(_ctx.Directory, "Files", "Audiodateien", "hitsound.wav"));
                }
            }
            catch (Exception ex)
            {
                Log.Error("Kampf", ex); // bewusst weiterleben
            }
            finally { Interlocked.Exchange(ref _busy, 0); }
        }

        public void Dispose()
        {
            _poll.Dispose();
        }
    }
}
