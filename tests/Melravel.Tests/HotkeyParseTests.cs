/*
 * Checks Hotkey.Parse against the German keyboard layout used by the tests, and Hotkey.Matches
 * against GameKey events. The expected virtual-key codes are the standard Windows ones.
 */
using Melravel.Keybinder.Input;
using Xunit;

namespace Melravel.Tests
{
    /// <summary>AutoHotkey-style hotkeys from Settings.ini (German layout of the Windows API stand-in).</summary>
    public class HotkeyParseTests
    {
        [Theory]
        [InlineData("+", 0xBB, "")]            // a lone prefix is the key itself
        [InlineData("+0", 0x30, "S")]
        [InlineData("^^", 0xDC, "C")]
        [InlineData("#F24", 0x87, "W")]
        [InlineData("!+Numpad5", 0x65, "AS")]
        [InlineData("numpadenter", 0x0D, "")]
        [InlineData("P", 0x50, "")]            // the key of the character, Shift not implied
        [InlineData("!€", 0x45, "A")]          // AltGr+E: only the key counts
        public void Parse_reads_modifiers_and_key(string text, int vk, string mods)
        {
            // ^, !, + and # set Ctrl, Alt, Shift and Win. A prefix character that comes last is
            // the key itself, as in "+" and "^^".
            var hk = Hotkey.Parse(text);
            Assert.NotNull(hk);
            Assert.Equal(vk, hk.Vk);
            Assert.Equal(mods, (hk.Ctrl ? "C" : "") + (hk.Alt ? "A" : "") + (hk.Shift ? "S" : "") + (hk.Win ? "W" : ""));
        }

        [Theory]
        [InlineData(null)]
        [InlineData("F25")]
        [InlineData("^Strg")]
        [InlineData("ab")]
        [InlineData("☃")]
        public void Parse_gives_null_for_no_key(string text)
        {
            // null comes back for no input, a key name beyond F24, a modifier word such as Strg,
            // several characters that are no key name, and a character the layout has no key for.
            Assert.Null(Hotkey.Parse(text));
        }

        [Theory]
        [InlineData(0x73, true, false, false, false, true)]
        [InlineData(0x73, true, false, true, false, false)]   // an extra Shift is another hotkey
        [InlineData(0x73, true, true, false, false, false)]
        [InlineData(0x73, true, false, false, true, false)]
        [InlineData(0x73, false, false, false, false, false)]
        [InlineData(0x74, true, false, false, false, false)]
        public void Matches_needs_the_key_and_exactly_its_modifiers(int vk, bool ctrl, bool alt, bool shift, bool win, bool match)
        {
            var hk = Hotkey.Parse("^F4");
            // Matches compares the virtual key and all four modifiers. chatOpen is not varied
            // here.
            Assert.Equal(match, hk.Matches(new GameKey(vk, ctrl, alt, shift, win, chatOpen: false)));
            // A null key event never matches.
            Assert.False(hk.Matches(null));
        }
    }
}
