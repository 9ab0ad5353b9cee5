/*
 * Walks the game's ped pool in process memory through the current session. It returns one entry
 * per occupied slot other than the local ped, with its state index, last damage weapon and damage
 * source. The 12-byte pool header gives the item array base, the address of a per-slot flag byte
 * array and the slot count, and slot i lives at items + i*1988. A failed header read yields null,
 * while a failed read of one ped only skips that ped.
 */
using System;
using System.Collections.Generic;
using Melravel.Keybinder.Game;

namespace Melravel.Keybinder.Samp
{
    // Lebende Ped-Instanzen ueber den allgemeinen GTA-Ped-Pool.
    // Zustand, letzte Schadenswaffe und Schadensquelle stehen
    // in einem Block je Ped.
    internal sealed class PedPool
    {
        /// <summary>
        /// Address of the pointer to the pool header; Scan reads the header as items, flags and
        /// size, each 4 bytes.
        /// </summary>
        private const uint PoolPtr = 0x00B74490;
        /// <summary>
        /// Stride in bytes between consecutive ped records in the item array.
        /// </summary>
        private const int PedSize = 1988;

        private const uint StateOffset = 1328;   // uint32 Zustands-Index
        private const uint WeaponOffset = 1888;  // uint32 letzte Schadenswaffe
        private const uint DamagerOffset = 1892; // uint32 Schadenquelle (0 = kein Spieler)
        /// <summary>
        /// Upper bound for the slot count read from memory, so a damaged header cannot request an
        /// oversized flag read.
        /// </summary>
        private const int MaxSize = 1000;

        private readonly GameConnection _game;

        public PedPool(GameConnection game) => _game = game;

        // Eigener Ped.
        public uint LocalPed
        {
            // Returns 0 both when no session is attached and when the read fails, so callers
            // cannot tell those cases from a null pointer.
            get
            {
                var session = _game.Current;
                if (session == null) return 0;
                try { return session.Memory.ReadUInt32(GtaAddresses.PedPtr); }
                catch (GameMemoryException) { return 0; }
            }
        }

        // Alle belegten Eintraege. Null bei ungueltiger Pool-Struktur;
        // der Eigene PED ist nie enthalten.
        public List<PedEntry> Scan()
        {
            var session = _game.Current;
            if (session == null) return null;
            try
            {
                var memory = session.Memory;
                var head = memory.ReadUInt32(PoolPtr);
                if (head == 0) return null;
                var header = memory.Read(head, 12);
                var items = BitConverter.ToUInt32(header, 0);
                var flags = BitConverter.ToUInt32(header, 4);
                var size = BitConverter.ToInt32(header, 8);
                // Any zero pointer, a non-positive count or a count above 1000 makes the whole
                // scan return null rather than an empty list.
                if (items == 0 || flags == 0 || size <= 0 || size > MaxSize) return null;
                var localPed = memory.ReadUInt32(GtaAddresses.PedPtr);
                var slots = memory.Read(flags, size);
                var result = new List<PedEntry>();
                for (var i = 0; i < size; i++)
                {
                    // Slots whose flag byte has the high bit set are skipped as unoccupied.
                    if ((slots[i] & 0x80) != 0) continue;
                    // Example: slot 3 lies at items + 3*1988 = items + 5964.
                    var ped = items + (uint)(i * PedSize);
                    if (ped == localPed) continue;
                    try
                    {
                        // Ein zusammenhaengender Block vom Zustand bis zum
                        // Ende der Schadensquelle.
                        var block = memory.Read(ped + StateOffset, 568);
                        result.Add(new PedEntry
                        {
                            Ped = ped,
                            State = BitConverter.ToInt32(block, 0),
                            Weapon = BitConverter.ToInt32(block, (int)(WeaponOffset - StateOffset)),
                            Damager = BitConverter.ToUInt32(block, (int)(DamagerOffset - StateOffset))
                        });
                    }
                    catch (GameMemoryException) { }
                }
                return result;
            }
            catch (GameMemoryException) { return null; }
        }
    }
}
