using System;
using System.ComponentModel;
using System.Diagnostics;
using Melravel.Keybinder.App;

namespace Melravel.Keybinder.Game
{
    /// <summary>
    /// Watches for the running game. Refresh attaches to gta_sa as soon as samp.dll is loaded and
    /// its version is known, and drops the session when the game has exited.
    /// </summary>
    internal sealed class GameConnection : IDisposable
    {
        private const string ProcessName = "gta_sa";
        private const string SampModule = "samp.dll";

        private readonly object _lock = new object();
        private volatile GameSession _current;
        /// <summary>
        /// Why the last attempt gave no session; logged only when it changes.
        /// </summary>
        private string _waitReason;

        /// <summary>Raised once for every new session, on the thread that called Refresh.</summary>
        public event Action<GameSession> Connected;

        /// <summary>Raised when the game of the current session has exited.</summary>
        public event Action Disconnected;

        /// <summary>The attached game, null while there is none.</summary>
        public GameSession Current => _current;

        public void Refresh()
        {
            GameSession connected = null;
            var disconnected = false;
            lock (_lock)
            {
                var processes = Process.GetProcessesByName(ProcessName);
                try
                {
                    var session = _current;
                    if (session != null)
                    {
                        foreach (var p in processes)
                            if (p.Id == session.Memory.ProcessId) return;
                        _current = null;
                        session.Memory.Dispose();
                        disconnected = true;
                    }
                    if (processes.Length == 0) _waitReason = null;
                    foreach (var p in processes)
                    {
                        connected = Attach(p);
                        if (connected != null) break;
                    }
                    _current = connected;
                }
                finally
                {
                    foreach (var p in processes) p.Dispose();
                }
            }
            if (disconnected) Disconnected?.Invoke();
            if (connected != null) Connected?.Invoke(connected);
        }

        private GameSession Attach(Process process)
        {
            ProcessModule samp = null;
            try
            {
                foreach (ProcessModule module in process.Modules)
                {
                    if (string.Equals(module.ModuleName, SampModule, StringComparison.OrdinalIgnoreCase))
                    {
                        samp = module;
                        break;
                    }
                }
            }
            catch (Win32Exception ex)
            {
                LogWaitReason("GTA gefunden, Module nicht lesbar: " + ex.Message);
                return null;
            }
            catch (InvalidOperationException)
            {
                // Der Prozess wurde gerade beendet.
                return null;
            }
            if (samp == null)
            {
                LogWaitReason("GTA gefunden, samp.dll ist noch nicht geladen");
                return null;
            }

            var sampBase = ProcessMemory.Address(samp.BaseAddress);
            ProcessMemory memory;
            try
            {
                memory = new ProcessMemory(process.Id);
            }
            catch (GameMemoryException ex)
            {
                LogWaitReason(ex.Message);
                return null;
            }
            try
            {
                // PE-Kopf: e_lfanew bei 0x3C, AddressOfEntryPoint 0x28 dahinter.
                var peHeader = memory.ReadUInt32(sampBase + 0x3C);
                var entryPoint = memory.ReadUInt32(sampBase + peHeader + 0x28);
                var version = SampVersions.FromEntryPoint(entryPoint);
                if (version == 0)
                {
                    memory.Dispose();
                    LogWaitReason($"Unbekannte SA-MP-Version (Einsprungpunkt 0x{entryPoint:X}), unterstützt wird 0.3.7 R1 bis R4");
                    return null;
                }
                _waitReason = null;
                return new GameSession(memory, sampBase, version);
            }
            catch (GameMemoryException ex)
            {
                memory.Dispose();
                LogWaitReason("samp.dll nicht lesbar: " + ex.Message);
                return null;
            }
        }

        private void LogWaitReason(string reason)
        {
            if (reason == _waitReason) return;
            _waitReason = reason;
            Log.Info(reason);
        }

        public void Dispose()
        {
            lock (_lock)
            {
                var session = _current;
                _current = null;
                session?.Memory.Dispose();
            }
        }
    }
}
