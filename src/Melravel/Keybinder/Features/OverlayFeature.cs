/*
 * Publishes game-state summaries into two named shared-memory blocks for another process to read.
 * OverlayFeature rebuilds a 4096-byte block from a 250 ms timer and after its chat commands run.
 * That block holds a 24-byte header of six ints (magic, 1, visibility, auto-heal flag, serial, row
 * count) followed by up to 32 rows of 64 bytes, each a zero-padded id, display text and filled
 * flag. SprayMapFeature keeps a 136-byte block with a visibility int at offset 4 and, from offset
 * 8, text naming the nearest spray tag and garbage bin, refreshed every 500 ms only while shown.
 * Both register their chat commands at construction and clear their visibility flag on dispose.
 */
using System;
using System.IO.MemoryMappedFiles;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Melravel.Keybinder.Chat;
using Melravel.Keybinder.Commands;
using Melravel.Keybinder.Stats;

namespace Melravel.Keybinder.Features
{
    internal sealed class OverlayFeature : IDisposable
    {
        public const string MapName = @"Local\MelravelKeybinderOverlay";
        private const int Magic = 0x564F4443;
        private const int MaxRows = 32;
        private const int RowSize = 64;
        /// <summary>
        /// Row layout: id at +0 (16 bytes), text at +16 (44 bytes), filled int at +60, which totals
        /// RowSize. Rows start after the six header ints.
        /// </summary>
        private const int IdSize = 16, TextSize = 44, HeaderSize = 24;
        private readonly BinderContext _ctx;
        private readonly MemoryMappedFile _map;
        private readonly MemoryMappedViewAccessor _view;
        private readonly Timer _timer;
        /// <summary>
        /// Volatile because commands flip it while timer callbacks on thread-pool threads read it.
        /// </summary>
        private volatile bool _visible;
        /// <summary>
        /// Incremented before a publish, so every settings change yields a new value at header
        /// offset 16.
        /// </summary>
        private int _serial;
        private readonly object _publishLock = new object();

        public OverlayFeature(BinderContext ctx)
        {
            _ctx = ctx;
            // Any trimmed value other than "0", including an empty one, starts the overlay
            // visible.
            _visible = ctx.Settings.Get("Overlay", "OverlayStart", "1").Trim() != "0";
            // CreateOrOpen attaches to a block of this name if one already exists instead of
            // failing.
            _map = MemoryMappedFile.CreateOrOpen(MapName, 4096);
            _view = _map.CreateViewAccessor(0, 4096);
            ctx.Commands.Register(
                "Overlay ein-/ausschalten",
                ToggleAsync,
                "/overlay");
            ctx.Commands.Register(
                "Overlay-Position setzen (/overlaypos X Y, 0-800 / 0-600)",
                PositionAsync,
                "/overlaypos");
            ctx.Commands.RequireArguments("/overlaypos");
            // Due time 0 publishes at once, then every 250 ms; the lock in Publish keeps these
            // runs from interleaving with command-triggered publishes.
            _timer = new Timer(_ => Publish(), null, 0, 250);
        }

        public void SettingsChanged()
        {
            // The serial is bumped before publishing so the new value appears in this same write.
            Interlocked.Increment(ref _serial);
            Publish();
        }

        private Task ToggleAsync(CommandContext _)
        {
            _visible = !_visible;
            _ctx.Chat.Info("Overlay {S}" + (_visible ? "aktiviert" : "deaktiviert") + "{P}.");
            // Publishes immediately rather than waiting up to 250 ms for the timer.
            Publish();
            return Task.CompletedTask;
        }

        private Task PositionAsync(CommandContext c)
        {
            // Fewer than two values, a non-numeric one or one outside 0-800 / 0-600 is refused.
            // Values after the second are ignored.
            if (c.ArgList.Length < 2 || !int.TryParse(c.ArgList[0], out int x) ||
                !int.TryParse(c.ArgList[1], out int y))
            {
                _ctx.Chat.Info("Ungültiger Parameter: {S}/overlaypos X Y{P} - du kannst nur Zahlen verwenden.");
                return Task.CompletedTask;
            }
            // Bounds are inclusive: 800 / 600 is accepted, while 801 / 0 is refused.
            if (x < 0 || x > 800 || y < 0 || y > 600)
            {
                _ctx.Chat.Info("Ungültiger Parameter: {S}X{P} muss zwischen 0 und 800, {S}Y{P} zwischen 0 und 600 liegen.");
                return Task.CompletedTask;
            }
            _ctx.Ini.Write("Overlay", "OverlayX", x.ToString());
            _ctx.Ini.Write("Overlay", "OverlayY", y.ToString());
            // Settings is reloaded after both INI writes and before SettingsChanged publishes.
            _ctx.Settings.Load();
            SettingsChanged();
            _ctx.Chat.Info("Overlay-Position auf {S}" + x + " / " + y + "{P} gesetzt.");
            return Task.CompletedTask;
        }

        private void Publish()
        {
            lock (_publishLock)
            {
                PublishLocked();
            }
        }

        private void PublishLocked()
        {
            try
            {
                // Ids are comma-separated and trimmed. For "drogen, ,kills" the blank entry takes
                // no row, so drogen becomes row 0 and kills row 1.
                var ids = _ctx.Settings.Get("Overlay", "OverlayModule", "drogen,kokain,pakete")
                    .Split(',');
                int rows = 0;
                foreach (var raw in ids)
                {
                    var id = raw.Trim();
                    // The loop continues instead of breaking, so ids past the 32nd are skipped but
                    // still scanned.
                    if (id.Length == 0 || rows >= MaxRows) continue;
                    var (text, filled) = Value(id);
                    // For example, row 2 starts at 24 + 2*64 = 152, its text at 168 and its flag
                    // at 212.
                    long row = HeaderSize + rows * RowSize;
                    WriteString(row, id, IdSize);
                    WriteString(row + IdSize, text, TextSize);
                    _view.Write(row + IdSize + TextSize, filled ? 1 : 0);
                    rows++;
                }
                // The header is written after the rows, with the row count last. Rows left over
                // from an earlier, longer list stay in memory beyond the new count.
                _view.Write(0, Magic);
                _view.Write(4, 1);
                _view.Write(8, _visible ? 1 : 0);
                _view.Write(12, _ctx.State.AutoHeal ? 1 : 0);
                _view.Write(16, _serial);
                _view.Write(20, rows);
            }
            catch (Exception e)
            {
                // A failure part-way leaves the block partly updated. The error is logged and the
                // next tick rebuilds everything.
                App.Log.Error("Overlay", e);
            }
        }

        /// <summary>
        /// At most size-1 bytes are copied, so each field keeps a trailing zero. A 50-byte text in
        /// a 44-byte field keeps 43 bytes, which may cut a multi-byte UTF-8 character. A null text
        /// yields an all-zero field.
        /// </summary>
        private void WriteString(long offset, string text, int size)
        {
            var block = new byte[size];
            var bytes = Encoding.UTF8.GetBytes(text ?? "");
            Array.Copy(bytes, block, Math.Min(bytes.Length, size - 1));
            _view.WriteArray(offset, block, 0, size);
        }

        /// <summary>
        /// Returns the display text and the filled flag. Inventory ids are flagged when the count
        /// is zero or less, countdowns while running, and stats never. Unknown ids still get a row
        /// with empty text.
        /// </summary>
        private (string, bool) Value(string id)
        {
            InventoryStore inv = _ctx.Inventory;
            StatsStore stats = _ctx.Stats;
            BinderState etat = _ctx.State;
            switch (id)
            {
                case "drogen":
                {
                    long g = inv.Get("Drogen");
                    return (ChatOutput.Number(g) + "g", g <= 0);
                }
                case "kokain":
                {
                    long g = inv.Get("Kokain");
                    return (ChatOutput.Number(g) + "g", g <= 0);
                }
                case "pakete":
                {
                    long c = inv.Get("Erste-Hilfe-Pakete");
                    return (c.ToString(), c <= 0);
                }
                case "kanister":
                {
                    long c = inv.Get("Kanister");
                    return (c.ToString(), c <= 0);
                }
                case "paketcd":
                    return Countdown(BinderState.SecondsLeft(etat.FirstAidEnd), "bereit");
                case "angelcd":
                    return Countdown(BinderState.SecondsLeft(etat.FishEnd), "bereit");
                case "drogencd":
                    return Countdown(BinderState.SecondsLeft(etat.DrugsEnd), "bereit");
                case "pflanze":
                    return Countdown(BinderState.SecondsLeft(etat.PlantEnd), "-");
                case "kette":
                    // A ChainStart of 0 means no chain. Otherwise the countdown ends five minutes
                    // (5*60*1000) after ChainStart.
                    return Countdown(etat.ChainStart == 0 ? 0 : BinderState.SecondsLeft(etat.ChainStart + 5 * 60 * 1000), "-");
                case "werbung":
                    return Countdown(BinderState.SecondsLeft(etat.AdEnd), "-");
                // Kampfstatistik
                case "kills":
                    return (ChatOutput.Number(stats.Kills), false);
                case "tode":
                    return (ChatOutput.Number(stats.Deaths), false);
                case "kd":
                    return (StatsStore.Ratio(stats.Kills, stats.Deaths), false);
                case "dkills":
                    return (ChatOutput.Number(stats.DailyKills), false);
                case "dtode":
                    return (ChatOutput.Number(stats.DailyDeaths), false);
                case "dkd":
                    return (StatsStore.Ratio(stats.DailyKills, stats.DailyDeaths), false);
                default:
                    return ("", false);
            }
        }

        /// <summary>
        /// For example, 125 seconds gives ("2:05", true), while zero or negative gives (idle,
        /// false).
        /// </summary>
        private static (string, bool) Countdown(int seconds, string idle)
        {
            return seconds > 0
                ? ((seconds / 60) + ":" + (seconds % 60).ToString("00"), true)
                : (idle, false);
        }

        public void Dispose()
        {
            _timer.Dispose();
            // Cleared under the publish lock, and _visible with it, so a publish still running
            // from the timer cannot show the panel again.
            _visible = false;
            try
            {
                // If the view is already disposed, the exception is ignored and disposal
                // continues.
                lock (_publishLock) _view.Write(8, 0);
            }
            catch (ObjectDisposedException)
            {
            }
            _view.Dispose();
            _map.Dispose();
        }
    }

    // ------------------------------------------------------------------
    // Spray-Karte
    // ------------------------------------------------------------------
    internal sealed class SprayMapFeature : IDisposable
    {
        public const string MapName = "Local\\MelravelKeybinderMap";
        private const int Magic = 0x504D4443;
        /// <summary>
        /// Two header ints (magic, visible) followed by a 128-byte text field.
        /// </summary>
        private const int Size = 8 + 128;
        private readonly BinderContext _ctx;
        private readonly MemoryMappedFile _file;
        private readonly MemoryMappedViewAccessor _view;
        private readonly Timer _update;
        private volatile bool _visible;
        private string _lastInfo = "";

        public SprayMapFeature(BinderContext ctx)
        {
            _ctx = ctx;
            _file = MemoryMappedFile.CreateOrOpen(MapName, Size);
            _view = _file.CreateViewAccessor(0, Size);
            // The header is written once here; only the visibility int and the text change
            // afterwards.
            _view.Write(0, Magic);
            _view.Write(4, 0);
            // Created stopped; only ToggleAsync starts and stops it.
            _update = new Timer(_ => Update(), null, Timeout.Infinite, Timeout.Infinite);
            ctx.Commands.Register("Spray-/Mülltonnen-Karte ein/aus",
                ToggleAsync, "/spraymap", "/smap");
        }

        private Task ToggleAsync(CommandContext _)
        {
            _visible = !_visible;
            if (_visible)
            {
                // Clearing the cached text forces Update to rewrite it even if it is unchanged
                // since the map was last shown.
                _lastInfo = "";
                Update();
                _update.Change(500, 500);
                _ctx.Chat.Info("Spray-Karte {S}eingeblendet{P} | {S}/spraymap{P} zum Ausblenden.");
            }
            else
            {
                _update.Change(Timeout.Infinite, Timeout.Infinite);
                _ctx.Chat.Info("Spray-Karte {S}ausgeblendet{P}.");
            }
            // Set after the immediate Update, so the text is already current when the flag turns
            // on.
            _view.Write(4, _visible ? 1 : 0);
            return Task.CompletedTask;
        }

        private void Update()
        {
            try
            {
                float[] pos = _ctx.Player.Position;
                // Without a position nothing is written, and the previous text stays in the block.
                if (pos == null) return;
                var spray = Nearest("Spray", Samp.Locations.SprayTags, pos);
                var garbage = Nearest("Tonne", Samp.Locations.Garbage, pos);
                var info = spray + "     " + garbage;
                // Identical text is not rewritten.
                if (info == _lastInfo) return;
                _lastInfo = info;
                var block = new byte[128];
                var bytes = Encoding.UTF8.GetBytes(info);
                // Capped at 127 bytes so the 128-byte field always ends in a zero byte.
                Array.Copy(bytes, block, Math.Min(bytes.Length, 127));
                _view.WriteArray(8, block, 0, block.Length);
            }
            catch (Exception e)
            {
                App.Log.Error("Spray-Karte", e);
            }
        }

        /// <summary>
        /// Linear scan for the closest point. For a bin 12.7 m away it returns something like
        /// "Tonne: &lt;zone&gt; (12m)", because the distance is truncated toward zero.
        /// </summary>
        private static string Nearest(string label, float[][] points, float[] pos)
        {
            int best = -1;
            float bestDistance = float.MaxValue;
            for (int i = 0; i < points.Length; i++)
            {
                float d = Samp.GameState.Distance(pos, points[i]);
                if (d < bestDistance) { bestDistance = d; best = i; }
            }
            var b = points[best];
            return label + ": " + Samp.GameState.ZoneAt(b[0], b[1], b[2]) +
                " (" + (int)bestDistance + "m)";
        }

        public void Dispose()
        {
            _update.Dispose();
            _view.Write(4, 0);
            _view.Dispose();
            _file.Dispose();
        }
    }
}
