using System;
using System.Collections.Generic;
using System.Globalization;
using Melravel.Keybinder.Config;

namespace Melravel.Keybinder.Stats
{
    /// <summary>Kills und Tode: gesamt und eine Sektion je Tag</summary>
    internal sealed class StatsStore
    {
        private readonly IniFile _ini;
        private readonly object _lock = new object();
        /// <summary>
        /// Values are cached under "section|key".
        /// </summary>
        private readonly Dictionary<string, long> _cache = new Dictionary<string, long>();

        public StatsStore(IniFile ini) { _ini = ini; }

        /// <summary>
        /// Fixed day pattern, independent of culture; each day gets its own section "Stats_" plus
        /// this string.
        /// </summary>
        public static string Today { get { return DateTime.Now.ToString("ddMMyyyy", CultureInfo.InvariantCulture); } }
        public static string TodaySection { get { return "Stats_" + Today; } }

        /// <summary>Zahlen liegen mit Tausenderpunkten gespeichert ("28.534")</summary>
        public static long Parse(string value)
        {
            long result;
            // Empty or unparsable text leaves result at 0, so it reads as 0.
            long.TryParse((value ?? "").Replace(".", "").Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out result);
            return result;
        }

        public long Read(string section, string key)
        {
            lock (_lock)
            {
                string cacheKey = section + "|" + key;
                long value;
                // Only the first read of a key goes to the file; later changes made to the file by
                // other code are not seen.
                if (!_cache.TryGetValue(cacheKey, out value)) _cache[cacheKey] = value = Parse(_ini.Read(section, key, "0"));
                return value;
            }
        }

        public void Write(string section, string key, long value)
        {
            lock (_lock)
            {
                // Values are written without dots; Parse reads both forms.
                _ini.Write(section, key, value.ToString(CultureInfo.InvariantCulture));
                _cache[section + "|" + key] = value;
            }
        }

        public long Get(string key) { return Read("Stats", key); }
        public long GetToday(string key) { return Read(TodaySection, key); }

        /// <summary>
        /// With onlyToday the total is left alone and only the daily section grows. The lock is
        /// re-entrant, so the nested Get and Write calls take it again on the same thread.
        /// </summary>
        public void Add(string key, long amount = 1, bool onlyToday = false)
        {
            lock (_lock)
            {
                if (!onlyToday) Write("Stats", key, Get(key) + amount);
                Write(TodaySection, key, GetToday(key) + amount);
            }
        }

        public long Kills { get { return Get("Kills"); } }
        public long Deaths { get { return Get("Deaths"); } }
        public long DailyKills { get { return GetToday("DKills"); } }
        public long DailyDeaths { get { return GetToday("DDeaths"); } }

        public void AddKill()
        {
            lock (_lock)
            {
                // Holding the lock across read and write keeps concurrent kills from being lost.
                Write("Stats", "Kills", Kills + 1);
                Write(TodaySection, "DKills", DailyKills + 1);
            }
        }

        public void AddDeath()
        {
            lock (_lock)
            {
                Write("Stats", "Deaths", Deaths + 1);
                Write(TodaySection, "DDeaths", DailyDeaths + 1);
            }
        }

        /// <summary>
        /// Zero deaths count as 1, so the ratio then equals kills.
        /// </summary>
        public static string Ratio(long kills, long deaths) { return (kills / (double)(deaths > 0 ? deaths : 1)).ToString("0.00", CultureInfo.InvariantCulture); }
    }
}
