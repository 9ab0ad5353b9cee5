using System;

namespace Melravel.Keybinder.Features
{
    /// <summary>
    /// Flags and deadlines shared by the features. They are read and written from several
    /// threads (timers, chat log, hotkeys), hence volatile. Deadlines are Environment.TickCount
    /// values; 0 means "not running".
    /// </summary>
    internal sealed class BinderState
    {
        /// <summary>Binder paused with the Pause key: hotkeys and systems do nothing.</summary>
        public volatile bool Paused;
        /// <summary>Background systems (gates, fishing, fuel, ...) stay off until this deadline.</summary>
        public volatile int SystemsPausedUntil;
        public volatile bool PaintballMode;
        public volatile bool CountKills = true;
        /// <summary>Shown by the overlay; switched by AutoHealFeature.</summary>
        public volatile bool AutoHeal;
        /// <summary>Drugs / cocaine may be taken now (no cooldown, enough in the inventory).</summary>
        public volatile bool UseDrugs = true;
        public volatile bool UseCocaine = true;
        public volatile bool InQuarterFight;
        public volatile bool BackupCalled;

        public volatile int FishEnd;
        public volatile int FirstAidEnd;
        public volatile int DrugsEnd;
        public volatile int PlantEnd;
        /// <summary>TickCount at the start of a chain capture (not a deadline).</summary>
        public volatile int ChainStart;
        public volatile int TowerEnd;
        public volatile int AdEnd;

        /// <summary>True until SystemsPausedUntil has passed.</summary>
        public bool SystemsPaused => SystemsPausedUntil != 0 && Environment.TickCount - SystemsPausedUntil < 0;

        /// <summary>Raised by the "disable all automatic systems" hotkey.</summary>
        public event Action StopAutomatics;

        public void RaiseStopAutomatics() => StopAutomatics?.Invoke();

        /// <summary>Deadline the given number of seconds from now.</summary>
        public static int In(int seconds) => Environment.TickCount + seconds * 1000;

        /// <summary>
        /// Whole seconds (rounded up) until the deadline; 0 when it has passed or is 0.
        /// </summary>
        public static int SecondsLeft(int deadline)
        {
            if (deadline == 0) return 0;
            int ms = deadline - Environment.TickCount;
            return ms <= 0 ? 0 : (ms + 999) / 1000;
        }
    }
}
