namespace Melravel.Keybinder.Game
{
    /// <summary>
    /// One attached game: the gta_sa process with its loaded samp.dll. A new game start gives a
    /// new session.
    /// </summary>
    internal sealed class GameSession
    {
        public GameSession(ProcessMemory memory, uint sampBase, int sampVersion)
        {
            Memory = memory;
            Caller = new RemoteCaller(memory);
            SampBase = sampBase;
            SampVersion = sampVersion;
        }

        public ProcessMemory Memory { get; }
        public RemoteCaller Caller { get; }

        /// <summary>Load address of samp.dll in the game.</summary>
        public uint SampBase { get; }

        /// <summary>1 to 4 (SampVersions), the index into the SampOffsets tables.</summary>
        public int SampVersion { get; }

        /// <summary>E.g. "0.3.7-R1".</summary>
        public string SampVersionName => SampVersions.Name(SampVersion);
    }
}
