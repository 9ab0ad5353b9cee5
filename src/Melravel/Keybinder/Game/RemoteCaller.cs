using System;
using System.Collections.Generic;
using Melravel.Keybinder.App;

namespace Melravel.Keybinder.Game
{
    /// <summary>
    /// Calls functions inside the game on a remote thread. Arguments are uint values, strings
    /// (copied into the game as ANSI with a closing NUL) or byte arrays (copied as they are); the
    /// last two are passed as pointers to their copies.
    /// </summary>
    internal sealed class RemoteCaller
    {
        private const uint TimeoutMs = 5000;

        private readonly ProcessMemory _memory;
        private readonly object _lock = new object();

        public RemoteCaller(ProcessMemory memory) => _memory = memory;

        /// <summary>
        /// stdcall when cdecl is false (the callee removes the arguments), cdecl when true. True
        /// when the call ran to its end.
        /// </summary>
        public bool Call(uint function, bool cdecl, params object[] args) => Run(function, null, cdecl, args);

        /// <summary>thiscall: thisPtr goes into ECX, the callee removes the arguments.</summary>
        public bool CallThis(uint function, uint thisPtr, params object[] args) => Run(function, thisPtr, false, args);

        private bool Run(uint function, uint? thisPtr, bool cdecl, object[] args)
        {
            args = args ?? new object[0];
            // Daten der Argumente, jeweils auf 4 Bytes ausgerichtet.
            var data = new List<byte[]>();
            var dataSize = 0;
            foreach (var arg in args)
            {
                byte[] bytes;
                if (arg is uint) bytes = null;
                else if (arg is string s) bytes = ProcessMemory.Ansi.GetBytes(s + "\0");
                else if (arg is byte[] b) bytes = b;
                else throw new ArgumentException("Nicht unterstützter Argumenttyp: " + (arg?.GetType().Name ?? "null"));
                data.Add(bytes);
                if (bytes != null) dataSize += (bytes.Length + 3) & ~3;
            }
            var codeSize = 5 * args.Length + (thisPtr.HasValue ? 5 : 0) + 5 + 2 + (cdecl && args.Length > 0 ? 3 : 0) + 3;
            if (cdecl && args.Length * 4 > 127) throw new ArgumentException("Zu viele Argumente für cdecl");

            lock (_lock)
            {
                // Code first, the argument data behind it.
                var block = _memory.Allocate(((codeSize + 3) & ~3) + dataSize);
                var running = false;
                try
                {
                    var values = new uint[args.Length];
                    var offset = (uint)((codeSize + 3) & ~3);
                    for (var i = 0; i < args.Length; i++)
                    {
                        if (data[i] == null)
                        {
                            values[i] = (uint)args[i];
                            continue;
                        }
                        values[i] = block + offset;
                        _memory.Write(block + offset, data[i]);
                        offset += (uint)((data[i].Length + 3) & ~3);
                    }

                    var code = new List<byte>(codeSize);
                    for (var i = args.Length - 1; i >= 0; i--)
                    {
                        code.Add(0x68); // push imm32
                        code.AddRange(BitConverter.GetBytes(values[i]));
                    }
                    if (thisPtr.HasValue)
                    {
                        code.Add(0xB9); // mov ecx, imm32
                        code.AddRange(BitConverter.GetBytes(thisPtr.Value));
                    }
                    code.Add(0xB8); // mov eax, imm32
                    code.AddRange(BitConverter.GetBytes(function));
                    code.Add(0xFF); code.Add(0xD0); // call eax
                    if (cdecl && args.Length > 0)
                    {
                        code.Add(0x83); code.Add(0xC4); code.Add((byte)(4 * args.Length)); // add esp, 4n
                    }
                    code.Add(0xC2); code.Add(0x04); code.Add(0x00); // ret 4 (Thread-Routine)
                    _memory.Write(block, code.ToArray());

                    var finished = _memory.RunThread(block, 0, TimeoutMs, out _);
                    if (!finished)
                    {
                        running = true;
                        Log.Error($"Aufruf von 0x{function:X8} im Spiel nicht beendet (Zeitüberschreitung)");
                    }
                    return finished;
                }
                finally
                {
                    // A thread that is still running keeps its code and data.
                    if (!running) _memory.Free(block);
                }
            }
        }
    }
}
