namespace Melravel.Keybinder.Game
{
    /// <summary>
    /// The supported SA-MP 0.3.7 versions. The number is the 1-based index into the SampOffsets
    /// tables.
    /// </summary>
    internal static class SampVersions
    {
        public const int R1 = 1;
        public const int R2 = 2;
        public const int R3 = 3;
        public const int R4 = 4;

        /// <summary>
        /// Tells the version from AddressOfEntryPoint in samp.dll's PE header; 0 when unknown.
        /// </summary>
        public static int FromEntryPoint(uint entryPoint)
        {
            switch (entryPoint)
            {
                case 0x31DF13: return R1;
                case 0x3195DD: return R2;
                case 0xCC4D0: return R3;
                case 0xCBCB0: return R4;
                default: return 0;
            }
        }

        public static string Name(int version) => "0.3.7-R" + version;
    }
}
