using System;
using System.Runtime.InteropServices;
using System.Text;

namespace Melravel.Keybinder.Game
{
    /// <summary>
    /// Reads and writes the memory of the game process. Game addresses are 32-bit values. Every
    /// failure throws GameMemoryException.
    /// </summary>
    internal sealed class ProcessMemory : IDisposable
    {
        private const int PageSize = 0x1000;

        /// <summary>
        /// SA-MP keeps its texts in the ANSI code page of Western Windows.
        /// </summary>
        public static readonly Encoding Ansi = Encoding.GetEncoding(1252);

        private IntPtr _handle;

        public ProcessMemory(int processId)
        {
            ProcessId = processId;
            _handle = Native.OpenProcess(Native.PROCESS_ALL_ACCESS, false, processId);
            if (_handle == IntPtr.Zero)
            {
                throw new GameMemoryException($"Prozess {processId} konnte nicht geöffnet werden (Fehler {Marshal.GetLastWin32Error()})");
            }
        }

        public int ProcessId { get; }

        internal IntPtr Handle
        {
            get
            {
                var handle = _handle;
                if (handle == IntPtr.Zero) throw new GameMemoryException($"Prozess {ProcessId} ist nicht mehr geöffnet");
                return handle;
            }
        }

        /// <summary>
        /// A 32-bit game address as a pointer, without sign extension in a 64-bit process and
        /// without overflow above 2 GB in a 32-bit one.
        /// </summary>
        internal static IntPtr Ptr(uint address)
        {
            return IntPtr.Size == 4 ? new IntPtr(unchecked((int)address)) : new IntPtr((long)address);
        }

        internal static uint Address(IntPtr pointer)
        {
            return unchecked((uint)pointer.ToInt64());
        }

        public byte[] Read(uint address, int length)
        {
            var buffer = new byte[length];
            if (length == 0) return buffer;
            if (!Native.ReadProcessMemory(Handle, Ptr(address), buffer, new IntPtr(length), out var read) || read.ToInt64() != length)
            {
                throw new GameMemoryException($"Lesen von {length} Bytes an 0x{address:X8} fehlgeschlagen (Fehler {Marshal.GetLastWin32Error()})");
            }
            return buffer;
        }

        public byte ReadByte(uint address) => Read(address, 1)[0];

        public int ReadInt32(uint address) => BitConverter.ToInt32(Read(address, 4), 0);

        public uint ReadUInt32(uint address) => BitConverter.ToUInt32(Read(address, 4), 0);

        public float ReadFloat(uint address) => BitConverter.ToSingle(Read(address, 4), 0);

        /// <summary>
        /// Reads at most maxLength bytes as ANSI text and stops at the first NUL. Reads page by
        /// page, so a short text near the end of readable memory does not fail.
        /// </summary>
        public string ReadString(uint address, int maxLength)
        {
            var bytes = new byte[Math.Max(maxLength, 0)];
            var done = 0;
            while (done < bytes.Length)
            {
                var at = address + (uint)done;
                var chunk = (int)Math.Min(bytes.Length - done, PageSize - (at % PageSize));
                var part = Read(at, chunk);
                var end = Array.IndexOf(part, (byte)0);
                Buffer.BlockCopy(part, 0, bytes, done, end < 0 ? chunk : end);
                if (end >= 0) return Ansi.GetString(bytes, 0, done + end);
                done += chunk;
            }
            return Ansi.GetString(bytes, 0, done);
        }

        /// <summary>
        /// Makes the range writable for the write (SA-MP code is patched this way) and restores
        /// the old protection afterwards.
        /// </summary>
        public void Write(uint address, byte[] data)
        {
            if (data.Length == 0) return;
            var handle = Handle;
            var size = new IntPtr(data.Length);
            var unprotected = Native.VirtualProtectEx(handle, Ptr(address), size, Native.PAGE_EXECUTE_READWRITE, out var oldProtect);
            try
            {
                if (!Native.WriteProcessMemory(handle, Ptr(address), data, size, out var written) || written.ToInt64() != data.Length)
                {
                    throw new GameMemoryException($"Schreiben von {data.Length} Bytes an 0x{address:X8} fehlgeschlagen (Fehler {Marshal.GetLastWin32Error()})");
                }
            }
            finally
            {
                if (unprotected) Native.VirtualProtectEx(handle, Ptr(address), size, oldProtect, out _);
            }
        }

        /// <summary>Reserves executable memory in the game.</summary>
        internal uint Allocate(int size)
        {
            var p = Native.VirtualAllocEx(Handle, IntPtr.Zero, new IntPtr(size),
                Native.MEM_COMMIT | Native.MEM_RESERVE, Native.PAGE_EXECUTE_READWRITE);
            if (p == IntPtr.Zero)
            {
                throw new GameMemoryException($"Reservieren von {size} Bytes im Spiel fehlgeschlagen (Fehler {Marshal.GetLastWin32Error()})");
            }
            return Address(p);
        }

        internal void Free(uint address)
        {
            var handle = _handle;
            if (handle != IntPtr.Zero) Native.VirtualFreeEx(handle, Ptr(address), IntPtr.Zero, Native.MEM_RELEASE);
        }

        /// <summary>
        /// Runs start(parameter) on a new thread in the game and waits for it. False when it did
        /// not end within the time; the thread then keeps running.
        /// </summary>
        internal bool RunThread(uint start, uint parameter, uint timeoutMs, out uint exitCode)
        {
            exitCode = 0;
            var thread = Native.CreateRemoteThread(Handle, IntPtr.Zero, IntPtr.Zero, Ptr(start), Ptr(parameter), 0, out _);
            if (thread == IntPtr.Zero)
            {
                throw new GameMemoryException($"Thread an 0x{start:X8} konnte im Spiel nicht gestartet werden (Fehler {Marshal.GetLastWin32Error()})");
            }
            try
            {
                if (Native.WaitForSingleObject(thread, timeoutMs) != Native.WAIT_OBJECT_0) return false;
                Native.GetExitCodeThread(thread, out exitCode);
                return true;
            }
            finally
            {
                Native.CloseHandle(thread);
            }
        }

        public void Dispose()
        {
            var handle = _handle;
            _handle = IntPtr.Zero;
            if (handle != IntPtr.Zero) Native.CloseHandle(handle);
        }
    }
}
