/*
 * Publishes the game's gang zones, with owner and status from the web API added, into a named
 * shared memory block. A timer calls Update every two seconds, starting after three seconds.
 * Update starts a background reload of the API list at most once a minute, reads the zones, and
 * Publish writes each zone as a fixed-size record before setting the count and a serial number in
 * the header. /gfmap and /gebietskarte toggle a visibility flag in the header, and Dispose clears
 * the flag and count before releasing the map.
 */
using System;
using System.Collections.Generic;
using System.IO.MemoryMappedFiles;
using System.Text;
using System.Threading;
using System.Web.Script.Serialization;
using Melravel.Keybinder.App;
using Melravel.Keybinder.Commands;
using Melravel.Keybinder.Samp;
using Melravel.Keybinder.Stats;

namespace Melravel.Keybinder.Features
{
    /// <summary>
    /// Shares gang zones and API information with the in-game binder through a memory mapped file.
    /// </summary>
    internal sealed class ZoneMapFeature : IDisposable
    {
        public const string MapName = "Local\\MelravelKeybinderZones";
        private const int Magic = 0x4E5A4443;
        private const int MaxEntries = 256;
        /// <summary>
        /// Header layout: magic at 0, visibility flag at 4, entry count at 8, serial at 12.
        /// </summary>
        private const int HeaderSize = 16;
        private const int LabelSize = 40;
        private const int OwnerSize = 32;
        private const int StatusSize = 40;
        /// <summary>
        /// 24 bytes of coordinates and colors at 4-byte spacing, then label, owner and status text,
        /// 136 bytes in all.
        /// </summary>
        private const int EntrySize = 24 + LabelSize + OwnerSize + StatusSize;

        private readonly BinderContext _ctx;
        private readonly GangZoneReader _reader;
        private readonly MemoryMappedFile _file;
        private readonly MemoryMappedViewAccessor _view;
        private readonly Timer _timer;
        private readonly JavaScriptSerializer _json = new JavaScriptSerializer();
        /// <summary>
        /// Replaced as a whole by the background load and never changed afterwards. volatile lets
        /// the timer thread see the new list.
        /// </summary>
        private volatile List<ApiZone> _api = new List<ApiZone>();
        /// <summary>
        /// TickCount when the last API load started, with 0 meaning never.
        /// </summary>
        private int _apiLoadedAt;
        private int _busy;
        private int _serial;
        private volatile bool _visible;

        /// <summary>
        /// Initializes a new instance of the <see cref="ZoneMapFeature"/> class.
        /// </summary>
        /// <param name="ctx">The shared binder context.</param>
        public ZoneMapFeature(BinderContext ctx)
        {
            _ctx = ctx;
            _reader = new GangZoneReader(ctx.Game);
            // Capacity is 16 + 256 * 136 = 34832 bytes. If the map already exists, it is opened as
            // it is.
            _file = MemoryMappedFile.CreateOrOpen(MapName, HeaderSize + MaxEntries * EntrySize);
            _view = _file.CreateViewAccessor();
            // The header is reset even when the map already existed, so visibility and count start
            // at 0.
            _view.Write(0, Magic);
            _view.Write(4, 0);
            _view.Write(8, 0);
            ctx.Commands.Register("Gebietskarte (Gangzones) ein/aus", ToggleAsync, "/gfmap", "/gebietskarte");
            _timer = new Timer(_ => Update(), null, 3000, 2000);
        }

        private System.Threading.Tasks.Task ToggleAsync(CommandContext c)
        {
            // Any command arguments are ignored, and each call flips the flag.
            _visible = !_visible;
            _view.Write(4, _visible ? 1 : 0);
            _ctx.Chat.Info(_visible
                ? "Gebietskarte {S}eingeblendet{P} | {S}/gfmap{P} zum Ausblenden."
                : "Gebietskarte {S}ausgeblendet{P}.");
            // Publishes at once. If a timer Update is already running, this call returns without
            // doing anything.
            Update();
            return System.Threading.Tasks.Task.CompletedTask;
        }

        private void Update()
        {
            // Exchange returns the previous value, so 1 means another Update holds the flag.
            if (Interlocked.Exchange(ref _busy, 1) == 1)
            {
                return;
            }

            try
            {
                // Keep API information available without blocking the timer.
                if (Environment.TickCount - _apiLoadedAt > 60000 || _apiLoadedAt == 0)
                {
                    _apiLoadedAt = Environment.TickCount;
                    System.Threading.Tasks.Task.Run(() => LoadApiAsync());
                }

                // Without a game process, or when the reader returns null, an empty list is
                // published and the count becomes 0.
                var zones = _ctx.Game.Current == null ? null : _reader.Read();
                Publish(zones ?? new List<GangZone>());
            }
            catch (Exception ex)
            {
                Log.Error("Gebietskarte", ex);
            }
            finally
            {
                Interlocked.Exchange(ref _busy, 0);
            }
        }

        private async System.Threading.Tasks.Task LoadApiAsync()
        {
            // A null or blank response keeps the previous list.
            var json = await Api.GetAsync(Api.Base + "getCurrentZones.php").ConfigureAwait(false);
            if (string.IsNullOrWhiteSpace(json))
            {
                return;
            }

            var zones = new List<ApiZone>();
            try
            {
                var rows = _json.DeserializeObject(json) as System.Collections.IEnumerable;
                // JSON arrays come back enumerable, a string is excluded, and items that are not
                // JSON objects are skipped.
                if (rows != null && !(rows is string))
                {
                    foreach (var item in rows)
                    {
                        var row = item as Dictionary<string, object>;
                        if (row != null)
                        {
                            zones.Add(new ApiZone
                            {
                                Name = Str(row, "gebiet"),
                                Owner = Str(row, "besitzer"),
                                Status = Str(row, "sperre"),
                            });
                        }
                    }
                }
            }
            catch (ArgumentException)
            {
                // On a parse error the previous list is kept. Only a successful parse replaces it,
                // even with an empty result.
                return;
            }
            catch (InvalidOperationException)
            {
                return;
            }

            _api = zones;
        }

        private static string Str(Dictionary<string, object> d, string key)
        {
            object v;
            // A missing or null field yields "".
            return d.TryGetValue(key, out v) && v != null ? Convert.ToString(v).Trim() : "";
        }

        private static readonly Dictionary<string, string> Aliases =
            new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
            {
                { "Golfplatz", "Yellow Bell Gol Course" },
                { "Flugzeugfriedhof", "Verdant Meadows" },
                { "Suburbs Jefferson", "Jefferson" },
            };

        /// <summary>
        /// Matches on an equal name, ignoring case, or on the GTA name the Aliases table gives for
        /// the API name.
        /// </summary>
        private static bool SameArea(ApiZone a, string gtaZone)
        {
            string alias;
            return string.Equals(a.Name, gtaZone, StringComparison.OrdinalIgnoreCase)
                   || (Aliases.TryGetValue(a.Name, out alias) && string.Equals(alias, gtaZone, StringComparison.OrdinalIgnoreCase));
        }

        private ApiZone Match(GangZone z, List<ApiZone> api)
        {
            float cx = (z.X1 + z.X2) / 2f;
            float cy = (z.Y1 + z.Y2) / 2f;
            // Probes the center, then the midpoints between the center and each corner. Example:
            // the zone (0,0)-(100,100) probes (50,50), (25,25), (75,75), (25,75) and (75,25). The
            // first probe whose place matches any API entry decides the result.
            float[,] probes = { { cx, cy }, { (z.X1 + cx) / 2f, (z.Y1 + cy) / 2f }, { (z.X2 + cx) / 2f, (z.Y2 + cy) / 2f }, { (z.X1 + cx) / 2f, (z.Y2 + cy) / 2f }, { (z.X2 + cx) / 2f, (z.Y1 + cy) / 2f } };
            for (int i = 0; i < probes.GetLength(0); i++)
            {
                string place = GameState.ZoneAt(probes[i, 0], probes[i, 1], 20f);
                foreach (var a in api)
                {
                    if (SameArea(a, place))
                    {
                        return a;
                    }
                }
            }

            return null;
        }

        private void Publish(List<GangZone> zones)
        {
            var api = _api;
            // Zones beyond 256 are not published.
            int count = Math.Min(zones.Count, MaxEntries);
            for (int i = 0; i < count; i++)
            {
                var z = zones[i];
                long o = HeaderSize + (long)i * EntrySize;
                _view.Write(o, z.X1);
                _view.Write(o + 4, z.Y1);
                _view.Write(o + 8, z.X2);
                _view.Write(o + 12, z.Y2);
                _view.Write(o + 16, z.Color);
                _view.Write(o + 20, z.AltColor);
                var info = Match(z, api);
                // Without an API match, the label is the GTA zone at the center, and owner and
                // status are empty.
                string label = info != null ? info.Name : GameState.ZoneAt((z.X1 + z.X2) / 2f, (z.Y1 + z.Y2) / 2f, 20f);
                WriteText(o + 24, label, LabelSize);
                WriteText(o + 24 + LabelSize, info != null ? info.Owner : "", OwnerSize);
                WriteText(o + 24 + LabelSize + OwnerSize, info != null ? info.Status : "", StatusSize);
            }

            // Count and serial are written only after all entries. Records past the count keep
            // older data.
            _view.Write(8, count);
            _view.Write(12, ++_serial);
        }

        private void WriteText(long offset, string text, int size)
        {
            var buffer = new byte[size];
            var bytes = Encoding.UTF8.GetBytes(text ?? "");
            // At most size−1 bytes are copied, so at least one zero byte always ends the text.
            Array.Copy(bytes, buffer, Math.Min(bytes.Length, size - 1));
            // The whole field is written, which clears any longer text left from before.
            _view.WriteArray(offset, buffer, 0, size);
        }

        public void Dispose()
        {
            _timer.Dispose();
            // Clearing the flag and count before disposal leaves the shared map showing nothing
            // visible.
            _view.Write(4, 0);
            _view.Write(8, 0);
            _view.Dispose();
            _file.Dispose();
        }

        private sealed class ApiZone
        {
            public string Name;
            public string Owner;
            public string Status;
        }
    }
}
