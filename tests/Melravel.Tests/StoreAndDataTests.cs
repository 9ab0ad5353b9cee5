/*
 * Unit tests for static helpers and INI-backed stores: version comparison, number parsing, ratio
 * formatting, daily and total counters, inventory amounts, zone and city lookup by coordinates,
 * fish value and vehicle model names. xUnit creates a fresh class instance for each test, so each
 * test gets its own temporary INI path, and Dispose deletes that file afterwards. Most cases are
 * theories, where each row is one input and its expected result.
 */
using System;
using System.Globalization;
using System.IO;
using System.Threading;
using Melravel.Keybinder.App;
using Melravel.Keybinder.Config;
using Melravel.Keybinder.Features;
using Melravel.Keybinder.Game;
using Melravel.Keybinder.Samp;
using Melravel.Keybinder.Stats;
using Xunit;

namespace Melravel.Tests
{
    /// <summary>Version compare, counters, zone and city lookup, fish prices and vehicle names.</summary>
    public class StoreAndDataTests : IDisposable
    {
        /// <summary>
        /// A GUID in the name keeps repeated or parallel runs from sharing one stats file.
        /// </summary>
        private readonly string _path = Path.Combine(Path.GetTempPath(), "melravel-stats-" + Guid.NewGuid().ToString("N") + ".ini");

        /// <summary>
        /// File.Delete does not throw for a missing file, so theories that never write the INI
        /// still dispose without error.
        /// </summary>
        public void Dispose() => File.Delete(_path);

        [Theory]
        [InlineData("4.6.4.1", "4.6.4", true)]
        [InlineData("4.6.4.0", "4.6.4", false)]
        [InlineData("4.6", "4.6.4", false)]
        [InlineData(" 4.7 \n", "4.6.4", true)]
        [InlineData("4.6.4", "4.6.4.2", false)]
        [InlineData("4.6.4.3", "4.6.4.2", true)]
        [InlineData("", "4.6.4", false)]
        [InlineData(null, "4.6.4", false)]
        [InlineData("v4.7", "4.6.4", false)]
        [InlineData("5.", "4.6.4", false)]
        [InlineData("-5", "4.6.4", false)]
        public void IsNewer_compares_whole_versions(string offered, string current, bool newer)
        {
            Assert.Equal(newer, Updater.IsNewer(offered, new Version(current)));
        }

        /// <summary>
        /// Dots are thousands separators, so "1.234.567" reads as 1234567; null, empty or
        /// non-numeric text yields 0 instead of an exception.
        /// </summary>
        [Theory]
        [InlineData("1.234.567", 1234567)]
        [InlineData(" 12 ", 12)]
        [InlineData("", 0)]
        [InlineData(null, 0)]
        [InlineData("abc", 0)]
        public void Parse_reads_dotted_numbers_and_junk_as_0(string text, long value)
        {
            Assert.Equal(value, StatsStore.Parse(text));
        }

        /// <summary>
        /// Results round to two places, so 2/3 gives 0.67, and 0 kills over 0 deaths gives 0.00
        /// rather than a division error.
        /// </summary>
        [Theory]
        [InlineData(1, 3, "0.33")]
        [InlineData(2, 3, "0.67")]
        [InlineData(0, 0, "0.00")]
        [InlineData(7, 1, "7.00")]
        public void Ratio_has_two_decimals_with_a_dot_even_on_german_windows(long kills, long deaths, string ratio)
        {
            // de-DE writes decimals with a comma, so this checks that the ratio is formatted
            // independently of culture; the old culture is restored in finally so later tests on
            // this thread are unaffected.
            var culture = Thread.CurrentThread.CurrentCulture;
            Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
            try { Assert.Equal(ratio, StatsStore.Ratio(kills, deaths)); }
            finally { Thread.CurrentThread.CurrentCulture = culture; }
        }

        [Fact]
        public void Stats_Add_counts_total_and_today_and_onlyToday_leaves_the_total()
        {
            // The stored total "1.234" is read as 1234. One Add writes 1235, without the dot. The
            // onlyToday Add of 5 then raises only today's count, from 1 to 6.
            var ini = new IniFile(_path);
            ini.Write("Stats", "Morde", "1.234");
            var stats = new StatsStore(ini);
            stats.Add("Morde");
            stats.Add("Morde", 5, onlyToday: true);
            stats.AddKill();
            // Today's section is "Stats_" followed by the local date as ddMMyyyy.
            var today = "Stats_" + DateTime.Now.ToString("ddMMyyyy");
            Assert.Equal("1235", ini.Read("Stats", "Morde", ""));
            Assert.Equal("6", ini.Read(today, "Morde", ""));
            Assert.Equal("1", ini.Read("Stats", "Kills", ""));
            Assert.Equal("1", ini.Read(today, "DKills", ""));
            // A second store over the same file reads 6 back, so the daily count lives in the INI
            // and not only in memory.
            Assert.Equal(6, new StatsStore(ini).GetToday("Morde"));
        }

        [Fact]
        public void Inventory_Add_goes_from_the_stored_value_and_may_go_below_0()
        {
            // The stored "1.500" parses as 1500, so adding -200 returns and saves 1300. The
            // canister has no stored value, so it starts at 0 and drops to -2, which a new store
            // reads back.
            var ini = new IniFile(_path);
            ini.Write("Gesamt", InventoryStore.Drugs, "1.500");
            var inv = new InventoryStore(ini);
            Assert.Equal(1300, inv.Add(InventoryStore.Drugs, -200));
            Assert.Equal(-2, inv.Add(InventoryStore.Canister, -2));
            Assert.Equal("1300", ini.Read("Gesamt", InventoryStore.Drugs, ""));
            Assert.Equal(-2, new InventoryStore(ini).Get(InventoryStore.Canister));
        }

        /// <summary>
        /// Box bounds are inclusive, and a point in no box gets the fallback name.
        /// </summary>
        [Theory]
        [InlineData(1750f, -1950f, 0f, "El Corona")]              // first in the table, though Unity Station is inside
        [InlineData(-1960f, 150f, 100f, "Cranberry Station")]      // top face belongs to the box
        [InlineData(-1960f, 150f, 100.5f, "Doherty")]              // above it: the next box
        [InlineData(-1960f, 150f, 250f, "Unbekannt")]
        public void ZoneAt_takes_the_first_box_of_the_table(float x, float y, float z, string zone)
        {
            Assert.Equal(zone, GameState.ZoneAt(x, y, z));
        }

        /// <summary>
        /// Unlike ZoneAt, overlapping boxes are resolved by size and not by table order. The z 950
        /// row shows that height bounds the cities too.
        /// </summary>
        [Theory]
        [InlineData(44.6f, -1000f, 0f, "Flint County")]   // on the border with Los Santos: the smaller wins
        [InlineData(44.7f, -1000f, 0f, "Los Santos")]
        [InlineData(500f, -768f, 0f, "Red County")]
        [InlineData(-1213.9f, 1000f, 0f, "Tierra Robada")]
        [InlineData(500f, -1000f, 950f, "Unbekannt")]
        public void CityAt_takes_the_smallest_city_and_borders_count(float x, float y, float z, string city)
        {
            Assert.Equal(city, GameState.CityAt(x, y, z));
        }

        /// <summary>
        /// Value is a fixed per-pound price times the weight. At 30 lbs, 30 means 1 per pound and
        /// 240 means 8. An unknown fish is worth 0.
        /// </summary>
        [Theory]
        [InlineData("Bernfisch", 30, 30)]
        [InlineData("Zackenbarsch", 30, 60)]
        [InlineData("Forelle", 30, 90)]
        [InlineData("Hai", 30, 120)]
        [InlineData("Makrele", 30, 150)]
        [InlineData("Hecht", 30, 180)]
        [InlineData("Schildkröte", 30, 240)]
        [InlineData("Nichts", 30, 0)]
        public void FishValue_per_pound(string fish, int lbs, int value)
        {
            Assert.Equal(value, FishingFeature.FishValue(fish, lbs));
        }

        /// <summary>
        /// Names exist only for ids 400 to 611 inclusive; ids just outside that range, and 0, give
        /// the fallback.
        /// </summary>
        [Theory]
        [InlineData(400, "Landstalker")]
        [InlineData(611, "Utility Trailer")]
        [InlineData(399, "Unbekannt")]
        [InlineData(612, "Unbekannt")]
        [InlineData(0, "Unbekannt")]
        public void Vehicle_names_cover_400_to_611(int model, string name)
        {
            Assert.Equal(name, VehicleData.Name(model));
        }
    }
}
