/*
 * Replace substitutes each known placeholder name, written as [NAME] or <NAME> in any letter case,
 * with the current value from SampClient, GameState, StatsStore or the Paintball section of the
 * INI file. Values are computed lazily: a getter runs only when its placeholder occurs, and at
 * most once per call, even if both forms appear.
 */
using System;
using System.Collections.Generic;
using Melravel.Keybinder.Config;
using Melravel.Keybinder.Game;
using Melravel.Keybinder.Samp;
using Melravel.Keybinder.Stats;

namespace Melravel.Keybinder.Chat
{
    /// <summary>
    /// Replaces [X] and &lt;X&gt; placeholders (case-insensitive) with live game and statistics values.
    /// </summary>
    internal sealed class Placeholders
    {
        private readonly SampClient _samp;
        private readonly GameState _state;
        private readonly StatsStore _stats;
        private readonly IniFile _ini;

        public Placeholders(SampClient samp, GameState state, StatsStore stats, IniFile ini)
        {
            _samp = samp;
            _state = state;
            _stats = stats;
            _ini = ini;
        }

        public string Replace(string text)
        {
            // Without '[' or '<' no placeholder can occur, so the text comes back unchanged.
            if (string.IsNullOrEmpty(text) || text.IndexOfAny(new[] { '[', '<' }) < 0)
            {
                return text;
            }

            // Snapshot statistics once so related values stay consistent.
            long kills = _stats.Kills, deaths = _stats.Deaths;
            // KD, DIF and their daily forms use these same snapshot values.
            long dkills = _stats.DailyKills, ddeaths = _stats.DailyDeaths;

            // The brackets are part of the search string, so [KILLS] never matches inside
            // [KILLSPAINTBALL], and [VMODEL] never matches inside [VMODELID].
            foreach (var p in new Dictionary<string, Func<string>>
            {
                {"NAME", () => _samp.PlayerName},
                {"ID", () => _state.PlayerId.ToString()},
                {"PING", () => _state.Ping.ToString()},
                {"HP", () => _state.Health.ToString()},
                {"ARMOUR", () => _state.Armor.ToString()},
                {"MONEY", () => ChatOutput.Number(_samp.Money ?? 0)},
                {"ZONE", () => _state.Zone},
                {"CITY", () => _state.City},
                {"KILLS", () => kills.ToString()},
                {"DEATHS", () => deaths.ToString()},
                {"KD", () => StatsStore.Ratio(kills, deaths)},
                {"DKILLS", () => dkills.ToString()},
                {"DDEATHS", () => ddeaths.ToString()},
                {"DKD", () => StatsStore.Ratio(dkills, ddeaths)},
                {"DIF", () => Math.Abs(kills - deaths).ToString()},
                {"DDIF", () => Math.Abs(dkills - ddeaths).ToString()},
                {"KILLSPAINTBALL", () => StatsStore.Parse(_ini.Read("Paintball", "killsPaintball", "0")).ToString()},
                {"VHEALTH", () => _state.VehicleHealth.ToString()},
                {"VMODELID", () => _state.VehicleModel.ToString()},
                {"VMODEL", () => VehicleData.Name(_state.VehicleModel)},
                {"VTYPE", () => VehicleData.Type(_state.VehicleType)},
                {"VSPEED", () => _state.VehicleSpeed.ToString()},
            })
            {
                string br = "[" + p.Key + "]", ang = "<" + p.Key + ">";
                bool hasBr = text.IndexOf(br, StringComparison.OrdinalIgnoreCase) >= 0;
                bool hasAng = text.IndexOf(ang, StringComparison.OrdinalIgnoreCase) >= 0;
                if (hasBr || hasAng)
                {
                    // The value is computed once and used for both forms.
                    string value = p.Value();
                    if (hasBr) { text = ReplaceIgnoreCase(text, br, value); }
                    if (hasAng) { text = ReplaceIgnoreCase(text, ang, value); }
                }
            }

            return text;
        }

        private static string ReplaceIgnoreCase(string text, string search, string value)
        {
            int i = 0;
            // The search resumes after the inserted value, so a value that contains the
            // placeholder is not replaced again and the loop ends. Example: "[id] <ID> [ID]" with
            // value "7" gives "7 <ID> 7" in this call, and the angle form is handled by the second
            // call.
            while ((i = text.IndexOf(search, i, StringComparison.OrdinalIgnoreCase)) >= 0)
            {
                text = text.Substring(0, i) + value + text.Substring(i + search.Length);
                i += value.Length;
            }

            return text;
        }
    }
}
