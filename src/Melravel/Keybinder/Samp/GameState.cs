/*
 * Reads live player, vehicle, location and SA-MP client values out of the attached game's memory.
 * Each instance property goes through Read, which takes whatever session GameConnection currently
 * holds. It returns a per-property fallback (-1, 0, false, null or "Unbekannt") when there is no
 * session or a GameMemoryException is thrown. No state is cached between calls, so every property
 * access re-reads memory. The static helpers for weapon names, distance and zone and city lookup
 * work on plain values and need no session.
 */
using System;
using System.Linq;
using static System.BitConverter;

namespace Melravel.Keybinder.Samp
{
    internal sealed class GameState
    {
        /// <summary>
        /// Indexed by weapon id. The empty entries are ids with no name, and both WeaponName and
        /// LastDamageWeapon map them to "Unbekannt" just like out-of-range ids.
        /// </summary>
        private static readonly string[] WeaponNames =
        {
            "Fist", "Brass Knuckles", "Golf Club", "Nightstick", "Knife", "Baseball Bat", "Shovel",
            "Pool Cue", "Katana", "Chainsaw", "Purple Dildo", "Dildo", "Vibrator", "Silver Vibrator",
            "Flowers", "Cane", "Grenade", "Tear Gas", "Molotov Cocktail", "", "", "",
            "9mm", "Silenced 9mm", "Desert Eagle", "Shotgun", "Sawnoff Shotgun", "Combat Shotgun",
            "Micro SMG/Uzi", "MP5", "AK-47", "M4", "Tec-9", "Country Rifle", "Sniper Rifle", "RPG",
            "HS Rocket", "Flamethrower", "Minigun", "Satchel Charge", "Detonator", "Spraycan",
            "Fire Extinguisher", "Camera", "Night Vis Goggles", "Thermal Goggles", "Parachute"
        };

        private readonly Game.GameConnection _game;

        public GameState(Game.GameConnection game)
        {
            _game = game;
        }

        public static string WeaponName(int id)
        {
            return id >= 0 && id < WeaponNames.Length && WeaponNames[id].Length > 0 ? WeaponNames[id] : "Unbekannt";
        }

        /// <summary>
        /// Takes the session once, so a single getter's reads all use the same session. Only
        /// GameMemoryException is turned into the fallback; any other exception from the lambda
        /// still propagates.
        /// </summary>
        private T Read<T>(Func<Game.GameSession, T> read, T fallback)
        {
            Game.GameSession s = _game.Current;
            if (s == null)
            {
                return fallback;
            }
            try
            {
                return read(s);
            }
            catch (Game.GameMemoryException)
            {
                return fallback;
            }
        }

        /// <summary>
        /// Returns the raw pointer stored at PedPtr; 0 means there is no ped, and callers check for
        /// that before adding field offsets.
        /// </summary>
        private uint Ped(Game.GameSession s)
        {
            return s.Memory.ReadUInt32(GtaAddresses.PedPtr);
        }

        private uint Vehicle(Game.GameSession s)
        {
            return s.Memory.ReadUInt32(GtaAddresses.VehiclePtr);
        }

        public int Health
        {
            // The float health is rounded to the nearest int, so 99.6 gives 100. The value is -1
            // both when there is no ped and when there is no session.
            get { return Read(s => { uint p = Ped(s); return p != 0 ? (int)Math.Round(s.Memory.ReadFloat(p + GtaAddresses.PedHealth)) : -1; }, -1); }
        }

        public int Armor
        {
            get { return Read(s => { uint p = Ped(s); return p != 0 ? (int)Math.Round(s.Memory.ReadFloat(p + GtaAddresses.PedArmor)) : -1; }, -1); }
        }

        public int Interior
        {
            get { return Read(s => s.Memory.ReadInt32(GtaAddresses.Interior), -1); }
        }

        public bool InMenu
        {
            // The fallback here is true, so with no game attached the player is treated as being
            // in a menu.
            get { return Read(s => s.Memory.ReadByte(0xBA67A4u) != 0, true); }
        }

        public bool IsForeground
        {
            get
            {
                return Read(s =>
                {
                    uint pid;
                    Game.Native.GetWindowThreadProcessId(Game.Native.GetForegroundWindow(), out pid);
                    // Compares the process that owns the foreground window with the game's process
                    // id, so this is true only while the game window has focus.
                    return (int)pid == s.Memory.ProcessId;
                }, false);
            }
        }

        public float[] Position
        {
            // Reads 12 bytes in one call and splits them into three floats, so x, y and z come
            // from the same snapshot; null means no position is available.
            get { return Read(s => { byte[] b = s.Memory.Read(GtaAddresses.PositionX, 12); return new[] { ToSingle(b, 0), ToSingle(b, 4), ToSingle(b, 8) }; }, null); }
        }

        /// <summary>
        /// This is a per-axis box test with strict less-than, not a sphere. Offsets (3, 3, 0) with
        /// radius 4 pass, even though the true distance is about 4.24.
        /// </summary>
        public bool IsInRange(float x, float y, float z, float radius)
        {
            float[] p = Position;
            return p != null && Math.Abs(p[0] - x) < radius && Math.Abs(p[1] - y) < radius && Math.Abs(p[2] - z) < radius;
        }

        /// <summary>
        /// Same box test as IsInRange, but on caller-supplied arrays; both need at least three
        /// elements.
        /// </summary>
        public static bool InRange(float[] pos, float[] point, float radius)
        {
            return Math.Abs(pos[0] - point[0]) < radius && Math.Abs(pos[1] - point[1]) < radius && Math.Abs(pos[2] - point[2]) < radius;
        }

        public static float Distance(float[] a, float[] b)
        {
            return (float)Math.Sqrt(((a[0] - b[0]) * (a[0] - b[0])) + ((a[1] - b[1]) * (a[1] - b[1])) + ((a[2] - b[2]) * (a[2] - b[2])));
        }

        public static string ZoneAt(float x, float y, float z)
        {
            // Returns the first area in ZoneData.Zones order that contains the point, so list
            // order decides overlaps.
            Area hit = ZoneData.Zones.FirstOrDefault(a => a.Contains(x, y, z));
            return hit != null ? hit.Name : "Unbekannt";
        }

        public static string CityAt(float x, float y, float z)
        {
            // Among all containing city areas, the one with the smallest Volume wins, so a nested
            // area beats the area that encloses it.
            Area hit = ZoneData.Cities.Where(a => a.Contains(x, y, z)).OrderBy(a => a.Volume).FirstOrDefault();
            return hit != null ? hit.Name : "Unbekannt";
        }

        public string Zone
        {
            get { float[] p = Position; return p != null ? ZoneAt(p[0], p[1], p[2]) : "Unbekannt"; }
        }

        public string City
        {
            get { float[] p = Position; return p != null ? CityAt(p[0], p[1], p[2]) : "Unbekannt"; }
        }

        public bool InVehicle
        {
            get { return Read(s => Vehicle(s) != 0, false); }
        }

        public bool IsDriver
        {
            // The player is the driver when the driver pointer stored in the vehicle equals the
            // current ped pointer.
            get { return Read(s => { uint v = Vehicle(s); return v != 0 && s.Memory.ReadUInt32(v + GtaAddresses.VehicleDriver) == Ped(s); }, false); }
        }

        public int VehicleModel
        {
            // Reads two bytes as a signed Int16; 0 means no vehicle.
            get { return Read(s => { uint v = Vehicle(s); return v != 0 ? ToInt16(s.Memory.Read(v + GtaAddresses.VehicleModel, 2), 0) : 0; }, 0); }
        }

        public int VehicleType
        {
            get { return Read(s => { uint v = Vehicle(s); return v != 0 ? s.Memory.ReadByte(v + 0x590u) : -1; }, -1); }
        }

        public int VehicleHealth
        {
            get { return Read(s => { uint v = Vehicle(s); return v != 0 ? (int)Math.Round(s.Memory.ReadFloat(v + GtaAddresses.VehicleHealth)) : 0; }, 0); }
        }

        public bool VehicleLightOn
        {
            get { return Read(s => { uint v = Vehicle(s); return v != 0 && s.Memory.ReadInt32(v + GtaAddresses.VehicleLight) > 0; }, false); }
        }

        public bool VehicleLocked
        {
            // Only a stored value of exactly 2 counts as locked.
            get { return Read(s => { uint v = Vehicle(s); return v != 0 && s.Memory.ReadInt32(v + GtaAddresses.VehicleLocked) == 2; }, false); }
        }

        public bool VehicleEngineOn
        {
            get
            {
                return Read(s =>
                {
                    uint v = Vehicle(s);
                    if (v == 0)
                    {
                        return false;
                    }
                    byte flags = s.Memory.ReadByte(v + GtaAddresses.VehicleEngine);
                    // Only these four byte values of the engine field count as running; any other
                    // value reads as off.
                    return flags == 0x18 || flags == 0x38 || flags == 0x58 || flags == 0x78;
                }, false);
            }
        }

        public int VehicleSpeed
        {
            get
            {
                return Read(s =>
                {
                    uint v = Vehicle(s);
                    if (v == 0)
                    {
                        return 0;
                    }
                    byte[] b = s.Memory.Read(v + GtaAddresses.VehicleSpeed, 12);
                    float x = ToSingle(b, 0), y = ToSingle(b, 4), z = ToSingle(b, 8);
                    // Takes the length of the velocity vector and scales it by 143. A velocity of
                    // (0.5, 0, 0) gives 71.5, which Math.Round turns into 72.
                    return (int)Math.Round(Math.Sqrt(x * x + y * y + z * z) * 143.0);
                }, 0);
            }
        }

        public string LastDamageWeapon
        {
            get
            {
                return Read(s =>
                {
                    uint p = Ped(s);
                    if (p == 0)
                    {
                        return "Unbekannt";
                    }
                    int w = s.Memory.ReadInt32(p + GtaAddresses.PedLastDamageWeapon);
                    return w >= 0 && w < WeaponNames.Length && WeaponNames[w].Length > 0 ? WeaponNames[w] : "Unbekannt";
                }, "Unbekannt");
            }
        }

        public string GameText(int index, int maxLength)
        {
            // The index counts from 1, so index 1 reads the first entry of GtaAddresses.GameText.
            // The string read is limited to maxLength.
            return Read(s => s.Memory.ReadString(GtaAddresses.GameText[index - 1], maxLength), "");
        }

        /// <summary>
        /// Follows three pointers (info, then pools, then player pool), each offset chosen by the
        /// session's SA-MP version. It returns 0 as soon as a link is null, so callers only test
        /// the final value.
        /// </summary>
        private uint PlayerPool(Game.GameSession s)
        {
            uint info = s.Memory.ReadUInt32(s.SampBase + SampOffsets.Get(SampOffsets.InfoPtr, s.SampVersion));
            if (info == 0)
            {
                return 0;
            }
            uint pools = s.Memory.ReadUInt32(info + SampOffsets.Get(SampOffsets.PoolsOffset, s.SampVersion));
            if (pools == 0)
            {
                return 0;
            }
            return s.Memory.ReadUInt32(pools + SampOffsets.Get(SampOffsets.PlayerPoolOffset, s.SampVersion));
        }

        public int PlayerId
        {
            // The local player id is read as a signed 16-bit value; -1 means the pool could not be
            // reached.
            get { return Read(s => { uint pool = PlayerPool(s); return pool != 0 ? ToInt16(s.Memory.Read(pool + SampOffsets.Get(SampOffsets.LocalPlayerIdOffset, s.SampVersion), 2), 0) : -1; }, -1); }
        }

        public int Ping
        {
            get { return Read(s => { uint pool = PlayerPool(s); return pool != 0 ? s.Memory.ReadInt32(pool + SampOffsets.Get(SampOffsets.LocalPlayerPingOffset, s.SampVersion)) : -1; }, -1); }
        }
    }
}
