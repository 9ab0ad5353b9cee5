/*
 * IniFile reads and writes single values of an INI file through Native's profile-string functions.
 * Settings builds on it: Load reads the chat name, three colors, the update URL, the in-game
 * switch and the menu hotkey into properties, while Get caches any other lookup until the next
 * Load. Load also copies the update URL into Api.Base, so it sets the address for all later API
 * requests.
 */
using System;
using System.Collections.Concurrent;
using System.Text;
using System.Text.RegularExpressions;
using Melravel.Keybinder.Game;

namespace Melravel.Keybinder.Config
{
    /// <summary>
    /// Thin wrapper around the Windows INI API.
    /// </summary>
    internal sealed class IniFile
    {
        public string Path { get; }

        public IniFile(string path) { Path = path; }

        public string Read(string section, string key, string defaultValue)
        {
            // The buffer holds 2048 characters, and longer values come back truncated by the
            // Windows API.
            var sb = new StringBuilder(2048);
            // A missing key or file yields defaultValue.
            Native.GetPrivateProfileString(section, key, defaultValue, sb, sb.Capacity, Path);
            return sb.ToString();
        }

        public void Write(string section, string key, string value) =>
            Native.WritePrivateProfileString(section, key, value, Path);
    }

    /// <summary>
    /// Typed access to the binder configuration. Lookups through Get are cached until Load runs again.
    /// </summary>
    internal sealed class Settings
    {
        private readonly IniFile _ini;
        private readonly ConcurrentDictionary<string, string> _cache = new ConcurrentDictionary<string, string>();

        public Settings(IniFile ini) { _ini = ini; Load(); }

        public string ChatName { get; private set; }
        public string NameColor { get; private set; }
        public string PrimaryColor { get; private set; }
        public string SecondaryColor { get; private set; }
        public string UpdateUrl { get; private set; }
        public bool IngameEnabled { get; private set; }
        public string MenuKey { get; private set; }

        public string Get(string section, string key, string defaultValue = "")
        {
            return _cache.GetOrAdd(section + "\u0001" + key + "\u0001" + defaultValue,
                _ => _ini.Read(section, key, defaultValue));
        }

        /// <summary>
        /// Only "1" after trimming counts as on, and a missing key reads as "0".
        /// </summary>
        public bool On(string section, string key) => Get(section, key, "0").Trim() == "1";

        public void Load()
        {
            _cache.Clear();
            ChatName = _ini.Read("Config", "ChatVar", "MELRAVEL");
            NameColor = Color(_ini.Read("Config", "ChatFarbe", "870c81"), "870c81");
            PrimaryColor = Color(_ini.Read("Config", "ChatFarb", "363837"), "363837");
            SecondaryColor = Color(_ini.Read("Config", "ChatHauptFarbe", "870c81"), "870c81");
            // The current Api.Base serves as the default, and the trimmed result is written back
            // to Api.Base.
            UpdateUrl = App.Api.Base = _ini.Read("Update", "Url", App.Api.Base).Trim();
            // Any value other than "0", including a missing key, enables the in-game part.
            IngameEnabled = _ini.Read("Ingame", "Aktiv", "1").Trim() != "0";
            MenuKey = PrettyHotkey(_ini.Read("Ingame", "MenuTaste", "F11").Trim());
        }

        /// <summary>
        /// Turns modifier prefixes into words. Examples: "^+m" becomes "Strg+Shift+M" and "!F5"
        /// becomes "Alt+F5". The last character is never read as a modifier, so "+" alone stays
        /// "+".
        /// </summary>
        private static string PrettyHotkey(string value)
        {
            if (string.IsNullOrEmpty(value)) { return "F11"; }
            var sb = new StringBuilder();
            int i = 0;
            while (i < value.Length - 1 && "^!+#".IndexOf(value[i]) >= 0)
            {
                sb.Append(value[i] == '^' ? "Strg+" : value[i] == '!' ? "Alt+" : value[i] == '+' ? "Shift+" : "Win+");
                i++;
            }

            string key = value.Substring(i);
            return sb + (key.Length == 1 ? key.ToUpperInvariant() : key);
        }

        private static string Color(string value, string fallback)
        {
            value = (value ?? "").Trim().TrimStart('#');
            // Example: " #FF00aa" gives "FF00aa", while "red" or a five-digit value gives the
            // fallback.
            return Regex.IsMatch(value, "^[0-9A-Fa-f]{6}$") ? value : fallback;
        }
    }
}
