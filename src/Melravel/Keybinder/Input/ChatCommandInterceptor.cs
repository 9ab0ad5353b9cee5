using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Melravel.Keybinder.App;
using Melravel.Keybinder.Commands;
using Melravel.Keybinder.Game;
using Melravel.Keybinder.Samp;

namespace Melravel.Keybinder.Input
{
    /// <summary>
    /// Low-Level-Tastaturhook: verfolgt, was der Spieler in die SA-MP-Chateingabe tippt, führt
    /// Binder-Befehle selbst aus (statt sie an den Server zu schicken), beantwortet
    /// PlayerInputAsync und meldet Tastendrücke im Spiel über GameKeyDown.
    /// </summary>
    /// <remarks>
    /// Windows entfernt Hooks, die zu langsam antworten. Der Hook entscheidet daher nur, ob eine
    /// Taste durchgeht; Befehle, Tasteneingaben und Ereignisse laufen im Thread-Pool.
    /// </remarks>
    internal sealed class ChatCommandInterceptor : IDisposable
    {
        private const int VK_BACK = 0x08, VK_SPACE = 0x20, VK_PACKET = 0xE7;
        private const int VK_SHIFT = 0x10, VK_CONTROL = 0x11, VK_MENU = 0x12, VK_LWIN = 0x5B, VK_RWIN = 0x5C;
        private const uint LLKHF_ALTDOWN = 0x20;
        /// <summary>ToUnicodeEx: Tastaturzustand nicht ändern (Tottasten des Spiels bleiben heil).</summary>
        private const uint ToUnicodeKeepState = 0x4;
        /// <summary>Mouse side buttons never reach a keyboard hook, so they are polled.</summary>
        private static readonly int[] MouseKeys = { 0x05, 0x06 };
        private const int MousePollMs = 40;

        private readonly GameConnection _game;
        private readonly SampClient _samp;
        private readonly CommandRouter _commands;
        /// <summary>Held in a field so the garbage collector keeps it while Windows calls it.</summary>
        private readonly Native.LowLevelKeyboardProc _proc;
        private readonly object _lock = new object();
        /// <summary>What the player has typed into the open chat input since it opened.</summary>
        private readonly StringBuilder _line = new StringBuilder();
        /// <summary>Keys the player holds, to tell auto-repeat from a new press.</summary>
        private readonly HashSet<int> _held = new HashSet<int>();
        /// <summary>Keys whose key-down was kept from the game; their key-up is kept too.</summary>
        private readonly HashSet<int> _swallowed = new HashSet<int>();
        private readonly bool[] _mouseDown = new bool[MouseKeys.Length];
        private TaskCompletionSource<string> _pending;
        private IntPtr _hook;
        private Timer _mouseTimer;
        private int _polling;
        private volatile string _lastSentLine;

        public ChatCommandInterceptor(GameConnection game, SampClient samp, CommandRouter commands)
        {
            _game = game;
            _samp = samp;
            _commands = commands;
            _proc = HookProc;
        }

        /// <summary>Raised on the thread pool for each key press while the game is in front.</summary>
        public event Action<GameKey> GameKeyDown;

        /// <summary>The last line the player sent to the server from the chat input.</summary>
        public string LastSentLine => _lastSentLine;

        public bool GameInForeground => ForegroundGameThread(out _);

        public void Install()
        {
            if (_hook != IntPtr.Zero) return;
            _hook = Native.SetWindowsHookEx(Native.WH_KEYBOARD_LL, _proc, IntPtr.Zero, 0);
            if (_hook == IntPtr.Zero)
                Log.Error("Tastatur-Hook konnte nicht gesetzt werden (Fehler " + Marshal.GetLastWin32Error() + ")");
            _mouseTimer = new Timer(PollMouse, null, MousePollMs, MousePollMs);
        }

        public void Dispose()
        {
            _mouseTimer?.Dispose();
            _mouseTimer = null;
            if (_hook != IntPtr.Zero)
            {
                Native.UnhookWindowsHookEx(_hook);
                _hook = IntPtr.Zero;
            }
        }

        /// <summary>
        /// Types prompt into the chat input; the next line the player enters there (the text after
        /// the prompt) is the result and is kept from the server. Escape or the timeout give null.
        /// </summary>
        public async Task<string> PlayerInputAsync(string prompt, int timeoutMs)
        {
            var answer = new TaskCompletionSource<string>(TaskCreationOptions.RunContinuationsAsynchronously);
            TaskCompletionSource<string> previous;
            lock (_lock)
            {
                previous = _pending;
                _pending = answer;
            }
            // Eine ältere, noch offene Abfrage gilt als abgebrochen.
            previous?.TrySetResult(null);
            KeySender.TypeInChat(prompt);
            Task first = await Task.WhenAny(answer.Task, Task.Delay(timeoutMs)).ConfigureAwait(false);
            if (first == answer.Task) return answer.Task.Result;
            lock (_lock)
            {
                if (_pending == answer) _pending = null;
            }
            return null;
        }

        private IntPtr HookProc(int code, IntPtr wParam, IntPtr lParam)
        {
            if (code >= 0)
            {
                try
                {
                    var key = Marshal.PtrToStructure<Native.KBDLLHOOKSTRUCT>(lParam);
                    if (OnKey(wParam.ToInt32(), key)) return (IntPtr)1;
                }
                catch (Exception e) { Task.Run(() => Log.Error("Tastatur-Hook", e)); }
            }
            return Native.CallNextHookEx(_hook, code, wParam, lParam);
        }

        /// <summary>True keeps the key from the game.</summary>
        private bool OnKey(int message, Native.KBDLLHOOKSTRUCT key)
        {
            int vk = (int)key.vkCode;
            bool injected = (key.flags & Native.LLKHF_INJECTED) != 0;
            if (message == Native.WM_KEYUP || message == Native.WM_SYSKEYUP)
            {
                if (injected) return false;
                lock (_lock)
                {
                    _held.Remove(vk);
                    return _swallowed.Remove(vk);
                }
            }
            if (message != Native.WM_KEYDOWN && message != Native.WM_SYSKEYDOWN) return false;

            if (!ForegroundGameThread(out uint gameThread)) return false;
            if (injected)
            {
                // Eigene Tasten (oder die anderer Programme) sind kein Tippen des Spielers; Enter
                // und Escape schließen die Chateingabe aber trotzdem.
                if (vk == KeySender.K_Enter || vk == KeySender.K_Escape)
                    lock (_lock) _line.Clear();
                return false;
            }

            bool chatOpen = _samp.IsChatOpen;
            bool shift = IsDown(VK_SHIFT);
            bool ctrl = IsDown(VK_CONTROL);
            bool alt = (key.flags & LLKHF_ALTDOWN) != 0 || IsDown(VK_MENU);
            bool win = IsDown(VK_LWIN) || IsDown(VK_RWIN);
            bool repeat;
            lock (_lock)
            {
                repeat = !_held.Add(vk);
                // Eine zurückgehaltene Taste bleibt es, bis sie losgelassen wird.
                if (repeat && _swallowed.Contains(vk)) return true;
            }
            // Automatische Wiederholung beim Halten löst keine Hotkeys aus.
            if (!repeat) RaiseKeyDown(new GameKey(vk, ctrl, alt, shift, win, chatOpen));

            lock (_lock)
            {
                if (!chatOpen)
                {
                    _line.Clear();
                    return false;
                }
                switch (vk)
                {
                    case KeySender.K_Enter:
                        return OnEnter();
                    case KeySender.K_Escape:
                        _line.Clear();
                        // "Esc bricht ab": eine laufende Abfrage endet ohne Antwort.
                        var pending = _pending;
                        _pending = null;
                        if (pending != null) pending.TrySetResult(null);
                        return false;
                    case VK_BACK:
                        if (_line.Length > 0) _line.Length--;
                        return false;
                    case VK_SPACE:
                        if (_pending == null && _commands.TryParseOnSpace(_line.ToString(), out CommandContext command))
                        {
                            _line.Clear();
                            Run(vk, command);
                            return true;
                        }
                        _line.Append(' ');
                        return false;
                    case VK_PACKET:
                        // Unicode-Eingabe: der Scancode ist das UTF-16-Zeichen.
                        _line.Append((char)key.scanCode);
                        return false;
                    default:
                        foreach (char c in Translate(vk, key.scanCode, shift, ctrl, alt, gameThread))
                            if (c >= ' ') _line.Append(c);
                        return false;
                }
            }
        }

        /// <summary>Enter in the open chat input; called under _lock.</summary>
        private bool OnEnter()
        {
            string line = _line.ToString();
            _line.Clear();
            var pending = _pending;
            if (pending != null)
            {
                // Antwort auf PlayerInputAsync: nicht an den Server, Eingabe schließen.
                _pending = null;
                _swallowed.Add(KeySender.K_Enter);
                Background("Eingabe", () =>
                {
                    KeySender.Press(KeySender.K_Escape);
                    pending.TrySetResult(line);
                });
                return true;
            }
            if (_commands.TryParse(line, out CommandContext command))
            {
                Run(KeySender.K_Enter, command);
                return true;
            }
            if (line.Length > 0) _lastSentLine = line;
            return false;
        }

        /// <summary>Keeps the key from the game, closes the chat input and runs the command.</summary>
        private void Run(int vk, CommandContext command)
        {
            _swallowed.Add(vk);
            Background("Befehl " + command.Name, () =>
            {
                KeySender.Press(KeySender.K_Escape);
                _commands.Execute(command);
            });
        }

        private void RaiseKeyDown(GameKey key)
        {
            var handlers = GameKeyDown;
            if (handlers == null) return;
            Task.Run(() =>
            {
                foreach (Action<GameKey> handler in handlers.GetInvocationList())
                {
                    try { handler(key); }
                    catch (Exception e) { Log.Error("Tastendruck", e); }
                }
            });
        }

        private void PollMouse(object state)
        {
            if (Interlocked.Exchange(ref _polling, 1) == 1) return;
            try
            {
                bool front = GameInForeground;
                for (int i = 0; i < MouseKeys.Length; i++)
                {
                    bool down = front && IsDown(MouseKeys[i]);
                    if (down && !_mouseDown[i])
                    {
                        RaiseKeyDown(new GameKey(MouseKeys[i], IsDown(VK_CONTROL), IsDown(VK_MENU), IsDown(VK_SHIFT),
                            IsDown(VK_LWIN) || IsDown(VK_RWIN), _samp.IsChatOpen));
                    }
                    _mouseDown[i] = down;
                }
            }
            catch (Exception e) { Log.Error("Maustasten", e); }
            finally { Interlocked.Exchange(ref _polling, 0); }
        }

        /// <summary>True when the window in front belongs to the game; gives its thread.</summary>
        private bool ForegroundGameThread(out uint thread)
        {
            thread = 0;
            var session = _game.Current;
            if (session == null) return false;
            thread = Native.GetWindowThreadProcessId(Native.GetForegroundWindow(), out uint pid);
            return (int)pid == session.Memory.ProcessId;
        }

        /// <summary>The characters the key gives in the game's keyboard layout.</summary>
        private static string Translate(int vk, uint scanCode, bool shift, bool ctrl, bool alt, uint gameThread)
        {
            var state = new byte[256];
            if (shift) state[VK_SHIFT] = 0x80;
            if (ctrl) state[VK_CONTROL] = 0x80;
            if (alt) state[VK_MENU] = 0x80;
            var buffer = new StringBuilder(8);
            int count = Native.ToUnicodeEx((uint)vk, scanCode, state, buffer, buffer.Capacity, ToUnicodeKeepState,
                Native.GetKeyboardLayout(gameThread));
            // -1: Tottaste, 0: kein Zeichen.
            return count > 0 ? buffer.ToString(0, Math.Min(count, buffer.Length)) : "";
        }

        private static bool IsDown(int vk) => (Native.GetAsyncKeyState(vk) & 0x8000) != 0;

        private static void Background(string what, Action work)
        {
            Task.Run(() =>
            {
                try { work(); }
                catch (Exception e) { Log.Error(what, e); }
            });
        }
    }
}
