using System.Runtime.InteropServices;
using System.Threading;
using Melravel.Keybinder.Game;

namespace Melravel.Keybinder.Input
{
    /// <summary>
    /// Sendet Tasten an das Fenster im Vordergrund (SendInput). Diese Eingaben tragen das
    /// Injected-Flag, daher hält der Tastatur-Hook sie nicht für Eingaben des Spielers.
    /// </summary>
    internal static class KeySender
    {
        public const int K_Enter = 0x0D;
        public const int K_Escape = 0x1B;
        public const int K_Down = 0x28;

        private const int K_Up = 0x26;
        /// <summary>T öffnet die Chateingabe von SA-MP.</summary>
        private const int K_T = 0x54;
        private const uint KEYEVENTF_EXTENDEDKEY = 0x0001;
        /// <summary>Spiele fragen Tasten pro Frame ab; so lange bleibt eine Taste gedrückt.</summary>
        private const int HoldMs = 30;
        /// <summary>Zeit, die das Spiel zum Öffnen der Chateingabe bekommt.</summary>
        private const int ChatOpenMs = 100;

        /// <summary>Presses and releases one key.</summary>
        public static void Press(int vk)
        {
            ushort scan = (ushort)Native.MapVirtualKeyEx((uint)vk, 0, Native.GetKeyboardLayout(0));
            uint flags = IsExtended(vk) ? KEYEVENTF_EXTENDEDKEY : 0;
            Send(Key((ushort)vk, scan, flags));
            Thread.Sleep(HoldMs);
            Send(Key((ushort)vk, scan, flags | Native.KEYEVENTF_KEYUP));
        }

        /// <summary>
        /// Opens the chat input with T and types text into it without sending it. All callers run
        /// it while the chat input is closed.
        /// </summary>
        public static void TypeInChat(string text)
        {
            Press(K_T);
            Thread.Sleep(ChatOpenMs);
            if (string.IsNullOrEmpty(text)) return;
            // Jedes UTF-16-Zeichen als Unicode-Eingabe, unabhängig vom Tastaturlayout.
            var inputs = new Native.INPUT[text.Length * 2];
            for (int i = 0; i < text.Length; i++)
            {
                inputs[2 * i] = Key(0, text[i], Native.KEYEVENTF_UNICODE);
                inputs[2 * i + 1] = Key(0, text[i], Native.KEYEVENTF_UNICODE | Native.KEYEVENTF_KEYUP);
            }
            Send(inputs);
        }

        /// <summary>Sends the last chat line again: SA-MP recalls it with Up in the chat input.</summary>
        public static void RepeatLastChat()
        {
            Press(K_T);
            Thread.Sleep(ChatOpenMs);
            Press(K_Up);
            Press(K_Enter);
        }

        private static bool IsExtended(int vk)
        {
            // Bild auf/ab, Ende, Pos1, Pfeiltasten, Einfg, Entf liegen im erweiterten Block.
            return (vk >= 0x21 && vk <= 0x28) || vk == 0x2D || vk == 0x2E;
        }

        private static Native.INPUT Key(ushort vk, ushort scan, uint flags)
        {
            return new Native.INPUT
            {
                type = Native.INPUT_KEYBOARD,
                ki = new Native.KEYBDINPUT { wVk = vk, wScan = scan, dwFlags = flags },
            };
        }

        private static void Send(params Native.INPUT[] inputs)
        {
            Native.SendInput((uint)inputs.Length, inputs, Marshal.SizeOf(typeof(Native.INPUT)));
        }
    }
}
