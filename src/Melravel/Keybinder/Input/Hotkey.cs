using System;
using System.Collections.Generic;
using Melravel.Keybinder.Game;

namespace Melravel.Keybinder.Input
{
    /// <summary>
    /// Tastenkürzel im AutoHotkey-Format, wie es in Settings.ini steht: Präfixe ^ (Strg), ! (Alt),
    /// + (Shift), # (Win), danach ein Tastenname (F1, NumpadMult, XButton1, …) oder ein einzelnes
    /// Zeichen, das über das Tastaturlayout zur Taste wird.
    /// </summary>
    internal sealed class Hotkey
    {
        private static readonly Dictionary<string, int> Names = CreateNames();

        private Hotkey(int vk, bool ctrl, bool alt, bool shift, bool win)
        {
            Vk = vk;
            Ctrl = ctrl;
            Alt = alt;
            Shift = shift;
            Win = win;
        }

        public int Vk { get; }
        public bool Ctrl { get; }
        public bool Alt { get; }
        public bool Shift { get; }
        public bool Win { get; }

        /// <summary>Null for "", "ERROR" and anything that names no key.</summary>
        public static Hotkey Parse(string text)
        {
            if (string.IsNullOrEmpty(text) || text == "ERROR") return null;
            bool ctrl = false, alt = false, shift = false, win = false;
            int i = 0;
            // Präfixe zählen nur vor dem letzten Zeichen: "+" allein ist die Taste selbst, "+0" ist
            // Shift+0.
            while (i < text.Length - 1 && "^!+#".IndexOf(text[i]) >= 0)
            {
                switch (text[i])
                {
                    case '^': ctrl = true; break;
                    case '!': alt = true; break;
                    case '+': shift = true; break;
                    default: win = true; break;
                }
                i++;
            }

            string key = text.Substring(i);
            int vk;
            if (!Names.TryGetValue(key, out vk))
            {
                if (key.Length != 1) return null;
                // Einzelne Zeichen über das aktuelle Layout; nur die Taste zählt, nicht die
                // Umschaltung, die das Zeichen braucht ("P" ist die Taste p).
                short scan = Native.VkKeyScanEx(key[0], Native.GetKeyboardLayout(0));
                if (scan == -1 || (scan & 0xFF) == 0xFF) return null;
                vk = scan & 0xFF;
            }
            return new Hotkey(vk, ctrl, alt, shift, win);
        }

        /// <summary>Same key and exactly the same modifiers.</summary>
        public bool Matches(GameKey key)
        {
            return key != null && key.Vk == Vk && key.Ctrl == Ctrl && key.Alt == Alt && key.Shift == Shift && key.Win == Win;
        }

        private static Dictionary<string, int> CreateNames()
        {
            var names = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase)
            {
                {"XButton1", 0x05}, {"XButton2", 0x06},
                {"Backspace", 0x08}, {"BS", 0x08}, {"Tab", 0x09}, {"Enter", 0x0D}, {"Return", 0x0D},
                {"Pause", 0x13}, {"CapsLock", 0x14}, {"Escape", 0x1B}, {"Esc", 0x1B}, {"Space", 0x20},
                {"PgUp", 0x21}, {"PgDn", 0x22}, {"End", 0x23}, {"Home", 0x24},
                {"Left", 0x25}, {"Up", 0x26}, {"Right", 0x27}, {"Down", 0x28},
                {"PrintScreen", 0x2C}, {"Insert", 0x2D}, {"Ins", 0x2D}, {"Delete", 0x2E}, {"Del", 0x2E},
                {"AppsKey", 0x5D},
                {"NumpadMult", 0x6A}, {"NumpadAdd", 0x6B}, {"NumpadSub", 0x6D}, {"NumpadDot", 0x6E},
                {"NumpadDiv", 0x6F}, {"NumpadEnter", 0x0D},
                {"NumLock", 0x90}, {"ScrollLock", 0x91},
            };
            for (int n = 0; n <= 9; n++) names["Numpad" + n] = 0x60 + n;
            for (int n = 1; n <= 24; n++) names["F" + n] = 0x70 + n - 1;
            return names;
        }
    }
}
