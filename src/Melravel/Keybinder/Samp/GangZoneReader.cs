/*
 * Finds the gang-zone pool of the SA-MP client and returns its active zones. The pool's position
 * among the pointers in the pools structure is found by probing. Read checks each candidate
 * pointer with TryRead, which accepts a block only if every slot is internally consistent and
 * every zone has plausible coordinates. The winning byte offset is cached in _slot and reused on
 * later calls. The cache is dropped when SampBase changes or when the cached pool stops
 * validating.
 */
using System;
using System.Collections.Generic;
using static System.BitConverter;

namespace Melravel.Keybinder.Samp
{
    internal sealed class GangZoneReader
    {
        private const int MaxZones = 1024;
        private readonly Game.GameConnection _game;
        /// <summary>
        /// Holds the SampBase the cached slot belongs to; a different base means a new session, so
        /// the slot is searched again.
        /// </summary>
        private uint _sessionBase;
        /// <summary>
        /// Byte offset of the gang-zone pool pointer inside the pools structure, or -1 when not yet
        /// found.
        /// </summary>
        private int _slot = -1;

        public GangZoneReader(Game.GameConnection game)
        {
            _game = game;
        }

        public int Slot { get { return _slot; } }

        /// <summary>
        /// Returns null when there is no session, no pools pointer, or a memory read fails. It
        /// returns an empty list when no probed offset yields any zones.
        /// </summary>
        public List<GangZone> Read()
        {
            Game.GameSession s = _game.Current;
            if (s == null)
            {
                return null;
            }
            if (_sessionBase != s.SampBase)
            {
                _sessionBase = s.SampBase;
                _slot = -1;
            }
            try
            {
                Game.ProcessMemory m = s.Memory;
                uint info = m.ReadUInt32(s.SampBase + SampOffsets.Get(SampOffsets.InfoPtr, s.SampVersion));
                uint pools = info == 0 ? 0 : m.ReadUInt32(info + SampOffsets.Get(SampOffsets.PoolsOffset, s.SampVersion));
                if (pools == 0)
                {
                    return null;
                }
                if (_slot >= 0)
                {
                    // A cached slot is kept even when it now yields an empty list; only a failed
                    // validation (null) clears it.
                    List<GangZone> cached = TryRead(m, m.ReadUInt32(pools + (uint)_slot));
                    if (cached != null)
                    {
                        return cached;
                    }
                    _slot = -1;
                }
                // Probes the 17 offsets from 0 through 64 in steps of 4. A candidate is accepted
                // only if it has at least one zone, so an empty but valid pool is never cached.
                for (int off = 0; off <= 64; off += 4)
                {
                    uint pool;
                    try
                    {
                        pool = m.ReadUInt32(pools + (uint)off);
                    }
                    catch (Game.GameMemoryException)
                    {
                        // A failed read at one offset skips just that candidate instead of ending
                        // the search.
                        continue;
                    }
                    List<GangZone> zones = TryRead(m, pool);
                    if (zones != null && zones.Count > 0)
                    {
                        _slot = off;
                        return zones;
                    }
                }
                return new List<GangZone>();
            }
            catch (Game.GameMemoryException)
            {
                return null;
            }
        }

        private static List<GangZone> TryRead(Game.ProcessMemory m, uint pool)
        {
            // Values below 0x10000 are rejected as pointers before any memory is read.
            if (pool < 0x10000)
            {
                return null;
            }
            byte[] block;
            try
            {
                // The block is MaxZones zone pointers followed by MaxZones uint flags, 8192 bytes
                // in total.
                block = m.Read(pool, MaxZones * 8);
            }
            catch (Game.GameMemoryException)
            {
                return null;
            }
            List<GangZone> list = new List<GangZone>();
            for (int i = 0; i < MaxZones; i++)
            {
                uint zonePtr = ToUInt32(block, i * 4);
                uint flag = ToUInt32(block, MaxZones * 4 + i * 4);
                // A flag must be 0 or 1, and it must be 1 exactly when the pointer is non-zero. A
                // single mismatch rejects the whole candidate, which is how wrong offsets are told
                // apart from the real pool.
                if (flag > 1 || (zonePtr != 0) != (flag == 1))
                {
                    return null;
                }
                if (zonePtr == 0)
                {
                    continue;
                }
                byte[] raw;
                try
                {
                    // Each zone record is 24 bytes: four corner floats, then two colour values.
                    raw = m.Read(zonePtr, 24);
                }
                catch (Game.GameMemoryException)
                {
                    return null;
                }
                float a = ToSingle(raw, 0), b = ToSingle(raw, 4), c = ToSingle(raw, 8), d = ToSingle(raw, 12);
                // Any corner that is NaN or outside ±3100, or a zone with zero width or height,
                // rejects the whole pool, not only that zone.
                if (!OnMap(a) || !OnMap(b) || !OnMap(c) || !OnMap(d) || a == c || b == d)
                {
                    return null;
                }
                list.Add(new GangZone
                {
                    Id = i,
                    X1 = Math.Min(a, c),
                    X2 = Math.Max(a, c),
                    Y1 = Math.Min(b, d),
                    Y2 = Math.Max(b, d),
                    Color = ToUInt32(raw, 16),
                    AltColor = ToUInt32(raw, 20)
                });
            }
            return list;
        }

        private static bool OnMap(float v)
        {
            return !float.IsNaN(v) && v >= -3100f && v <= 3100f;
        }
    }
}
