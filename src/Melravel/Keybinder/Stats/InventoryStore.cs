using System.Collections.Generic;
using System.Globalization;
using Melravel.Keybinder.Config;

namespace Melravel.Keybinder.Stats
{
    /// <summary>Gesamtinventar: Drogen, Kokain, Erste-Hilfe-Pakete, Kanister</summary>
    internal sealed class InventoryStore
    {
        /// <summary>
        /// Keys in section "Gesamt".
        /// </summary>
        public const string Drugs = "Drogen";
        public const string Cocaine = "Kokain";
        public const string FirstAid = "Erste-Hilfe-Pakete";
        public const string Canister = "Kanister";

        private readonly IniFile _ini;
        private readonly object _lock = new object();
        private readonly Dictionary<string, long> _cache = new Dictionary<string, long>();

        public InventoryStore(IniFile ini) { _ini = ini; }

        public long Get(string key)
        {
            lock (_lock)
            {
                long value;
                // Each key is read from the file only once; stored values may contain thousands
                // dots.
                if (!_cache.TryGetValue(key, out value)) _cache[key] = value = StatsStore.Parse(_ini.Read("Gesamt", key, "0"));
                return value;
            }
        }

        public void Set(string key, long value)
        {
            lock (_lock)
            {
                _ini.Write("Gesamt", key, value.ToString(CultureInfo.InvariantCulture));
                _cache[key] = value;
            }
        }

        /// <summary>
        /// Returns the new total. delta may be negative and the result is not limited. Get and Set
        /// run under the same re-entrant lock, so concurrent Adds do not lose updates.
        /// </summary>
        public long Add(string key, long delta)
        {
            lock (_lock)
            {
                long value = Get(key) + delta;
                Set(key, value);
                return value;
            }
        }
    }
}
