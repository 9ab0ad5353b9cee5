namespace Melravel.Keybinder.Samp
{
    // Eine Gangzone aus dem SA-MP-Pool (Ecken sortiert).
    internal sealed class GangZone
    {
        /// <summary>
        /// Slot index in the gang zone pool.
        /// </summary>
        public int Id;
        public float X1;
        public float Y1;
        public float X2;
        public float Y2;
        public uint Color;
        /// <summary>
        /// The flashing colour, shown while the zone flashes.
        /// </summary>
        public uint AltColor;
    }
}
