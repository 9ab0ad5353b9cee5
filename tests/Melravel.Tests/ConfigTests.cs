/*
 * Tests Settings and IniFile on a temporary ini file, and BinderApp's private settings hash
 * through reflection. Each test writes its content with CRLF line ends in the ANSI code page,
 * builds a Settings over it and reads the derived values. Dispose deletes the file and restores
 * Api.Base, which Settings changes globally when it reads an [Update] Url.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using Melravel.Keybinder.App;
using Melravel.Keybinder.Config;
using Xunit;

namespace Melravel.Tests
{
    /// <summary>Settings.ini rules: colours, hotkey display, On, the Get cache, [Update] Url, the
    /// INI round trip through the Windows API and the reload hash that ignores counters.</summary>
    public class ConfigTests : IDisposable
    {
        /// <summary>
        /// A fresh name per instance. xUnit creates one instance per test case, so tests never
        /// share a file.
        /// </summary>
        private readonly string _path = Path.Combine(Path.GetTempPath(), "melravel-config-" + Guid.NewGuid().ToString("N") + ".ini");
        /// <summary>
        /// Api.Base is static and Settings can overwrite it, so its value before the test is kept
        /// for Dispose.
        /// </summary>
        private readonly string _apiBase = Api.Base;

        public void Dispose()
        {
            Api.Base = _apiBase;
            File.Delete(_path);
        }

        private Settings Load(string content)
        {
            // Lines are written with CRLF in BinderRun.Ansi, so the file reads like one saved by
            // the Windows INI functions.
            File.WriteAllText(_path, content.Replace("\n", "\r\n"), BinderRun.Ansi);
            return new Settings(new IniFile(_path));
        }

        [Theory]
        [InlineData("ChatFarbe=#ABCDEF", "ABCDEF 363837 870c81")]
        [InlineData("ChatFarb= 12ab9f ", "870c81 12ab9f 870c81")]
        [InlineData("ChatHauptFarbe=00ff00", "870c81 363837 00ff00")]
        [InlineData("ChatHauptFarbe=12345", "870c81 363837 870c81")]
        [InlineData("ChatFarbe=1234567", "870c81 363837 870c81")]
        [InlineData("ChatFarbe=GGGGGG", "870c81 363837 870c81")]
        [InlineData("ChatFarb=", "870c81 363837 870c81")]
        public void Colours_accept_six_hex_digits_else_the_default(string line, string namePrimarySecondary)
        {
            var s = Load("[Config]\n" + line + "\n");
            // ChatFarbe feeds NameColor, ChatFarb feeds PrimaryColor and ChatHauptFarbe feeds
            // SecondaryColor. A leading # and surrounding spaces are stripped, and anything other
            // than exactly six hex digits falls back to that colour's default.
            Assert.Equal(namePrimarySecondary, s.NameColor + " " + s.PrimaryColor + " " + s.SecondaryColor);
        }

        [Theory]
        [InlineData("^!k", "Strg+Alt+K")]
        [InlineData("+", "+")]
        [InlineData("^+", "Strg++")]
        [InlineData("#+F5", "Win+Shift+F5")]
        [InlineData("!numpad1", "Alt+numpad1")]
        [InlineData("", "F11")]
        [InlineData(null, "F11")]
        public void MenuKey_is_shown_readably(string value, string shown)
        {
            // ^, !, + and # show as Strg, Alt, Shift and Win. A one-letter key is upper-cased,
            // longer key names are kept as written, and a prefix standing alone is the key. An
            // empty or missing MenuTaste shows F11.
            Assert.Equal(shown, Load(value == null ? "" : "[Ingame]\nMenuTaste=" + value + "\n").MenuKey);
        }

        [Theory]
        [InlineData("Aktiv=0", false)]
        [InlineData("Aktiv=", true)]
        [InlineData("", true)]
        public void Ingame_menu_is_on_unless_0(string line, bool on)
        {
            // Only the value 0 turns the menu off. An empty value or a missing key counts as on.
            Assert.Equal(on, Load("[Ingame]\n" + line + "\n").IngameEnabled);
        }

        [Theory]
        [InlineData("K=1", true)]
        [InlineData("K= 1 ", true)]
        [InlineData("K=0", false)]
        [InlineData("K=11", false)]
        [InlineData("K=ja", false)]
        [InlineData("", false)]
        public void On_is_only_exactly_1(string line, bool on)
        {
            // Surrounding spaces are trimmed, and then only the exact text 1 counts as on.
            Assert.Equal(on, Load("[S]\n" + line + "\n").On("S", "K"));
        }

        [Fact]
        public void Get_is_cached_until_Load()
        {
            var s = Load("[S]\nK=alt\n");
            Assert.Equal("alt", s.Get("S", "K"));
            // A second IniFile writes behind the Settings' back, so still reading the old value
            // proves that Get serves its cache.
            new IniFile(_path).Write("S", "K", "neu");
            Assert.Equal("alt", s.Get("S", "K"));
            s.Load();
            Assert.Equal("neu", s.Get("S", "K"));
        }

        [Fact]
        public void Update_url_points_the_api_there_and_a_missing_one_keeps_it()
        {
            // Spaces around the Url are trimmed before it becomes both UpdateUrl and Api.Base.
            var s = Load("[Update]\nUrl= http://127.0.0.1:9/ \n");
            Assert.Equal("http://127.0.0.1:9/", s.UpdateUrl);
            Assert.Equal("http://127.0.0.1:9/", Api.Base);
            // A later Settings without an [Update] Url leaves Api.Base at the last value rather
            // than resetting it.
            Load("[Config]\n");
            Assert.Equal("http://127.0.0.1:9/", Api.Base);
        }

        [Fact]
        public void IniFile_round_trip_keeps_umlauts_in_ansi_overwrites_and_defaults()
        {
            var ini = new IniFile(_path);
            // Read returns the given default when the file or the key does not exist.
            Assert.Equal("nichts", ini.Read("Ä", "Schlüssel", "nichts"));   // no file yet
            ini.Write("Ä", "Schlüssel", "erst");
            ini.Write("Ä", "Schlüssel", "Grüße €");
            ini.Write("Ä", "Zwei", "2");
            Assert.Equal("Grüße €", ini.Read("Ä", "Schlüssel", ""));
            Assert.Equal("2", ini.Read("Ä", "Zwei", ""));
            Assert.Equal("d", ini.Read("Ä", "Fehlt", "d"));
            // Windows-1252 in the file, one line per key
            var lines = File.ReadAllLines(_path, BinderRun.Ansi).Select(l => l.Trim()).ToList();
            // The second write replaced the first value on the same line, and the umlauts and the
            // euro sign survive in the one-byte code page.
            Assert.Equal(new[] { "[Ä]", "Schlüssel=Grüße €", "Zwei=2" }, lines.Where(l => l.Length > 0));
        }

        /// <summary>
        /// SettingsHash is private, so it is called through reflection. It returns null for a file
        /// that does not exist.
        /// </summary>
        private static string Hash(string path)
            => (string)typeof(BinderApp).GetMethod("SettingsHash", BindingFlags.NonPublic | BindingFlags.Static)
                .Invoke(null, new object[] { path });

        /// <summary>
        /// Settings around the counter sections Stats and Hitman, so each case changes one line and
        /// checks whether the hash moves.
        /// </summary>
        private const string Base =
            "[Config]\nChatVar=A\nkillsPaintball=1\n[Stats]\nKills=5\n[Hitman]\nX=1\n[Ingame]\nAktiv=1\n";

        [Theory]
        [InlineData("Kills=5", "Kills=6", true)]
        [InlineData("[Hitman]", "[Stats_01012025]\nDKills=3\n[Hitman]", true)]
        [InlineData("X=1", "X=2", true)]
        [InlineData("killsPaintball=1", "KillsPaintball=9\nmaxstreakPaintball=4", true)]
        [InlineData("[Ingame]", "[Busfahrer]\nLinie=3\n[Ingame]", true)]
        [InlineData("ChatVar=A", "ChatVar=B", false)]
        [InlineData("Aktiv=1", "Aktiv=0", false)]         // a section after the counter sections counts again
        [InlineData("[Hitman]", "[Hitmann]", false)]
        public void Settings_hash_ignores_counter_sections_and_keys(string from, string to, bool same)
        {
            File.WriteAllText(_path, Base);
            var before = Hash(_path);
            File.WriteAllText(_path, Base.Replace(from, to));
            // The hash stays the same when a change touches only counters: Stats, Stats_ sections
            // with a suffix, Hitman, Busfahrer, and the Paintball counter keys in any case. A
            // renamed section such as Hitmann, or a setting that follows them, changes it.
            Assert.Equal(same, before == Hash(_path));
            Assert.Null(Hash(_path + ".fehlt"));
        }
    }
}
