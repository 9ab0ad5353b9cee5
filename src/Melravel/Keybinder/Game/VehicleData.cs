namespace Melravel.Keybinder.Game
{
    /// <summary>
    /// Names of San Andreas' vehicle models (ids 400 to 611) and vehicle types.
    /// </summary>
    internal static class VehicleData
    {
        private const int FirstModel = 400;

        /// <summary>Indexed by model id minus 400.</summary>
        private static readonly string[] Names =
        {
            "Landstalker", "Bravura", "Buffalo", "Linerunner", "Perennial", "Sentinel", "Dumper", "Firetruck",
            "Trashmaster", "Stretch", "Manana", "Infernus", "Voodoo", "Pony", "Mule", "Cheetah",
            "Ambulance", "Leviathan", "Moonbeam", "Esperanto", "Taxi", "Washington", "Bobcat", "Mr. Whoopee",
            "BF Injection", "Hunter", "Premier", "Enforcer", "Securicar", "Banshee", "Predator", "Bus",
            "Rhino", "Barracks", "Hotknife", "Article Trailer", "Previon", "Coach", "Cabbie", "Stallion",
            "Rumpo", "RC Bandit", "Romero", "Packer", "Monster", "Admiral", "Squalo", "Seasparrow",
            "Pizzaboy", "Tram", "Article Trailer 2", "Turismo", "Speeder", "Reefer", "Tropic", "Flatbed",
            "Yankee", "Caddy", "Solair", "Berkley's RC Van", "Skimmer", "PCJ-600", "Faggio", "Freeway",
            "RC Baron", "RC Raider", "Glendale", "Oceanic", "Sanchez", "Sparrow", "Patriot", "Quad",
            "Coastguard", "Dinghy", "Hermes", "Sabre", "Rustler", "ZR-350", "Walton", "Regina",
            "Comet", "BMX", "Burrito", "Camper", "Marquis", "Baggage", "Dozer", "Maverick",
            "News Chopper", "Rancher", "FBI Rancher", "Virgo", "Greenwood", "Jetmax", "Hotring", "Sandking",
            "Blista Compact", "Police Maverick", "Boxville", "Benson", "Mesa", "RC Goblin", "Hotring Racer A", "Hotring Racer B",
            "Bloodring Banger", "Rancher", "Super GT", "Elegant", "Journey", "Bike", "Mountain Bike", "Beagle",
            "Cropdust", "Stunt", "Tanker", "Roadtrain", "Nebula", "Majestic", "Buccaneer", "Shamal",
            "Hydra", "FCR-900", "NRG-500", "HPV1000", "Cement Truck", "Tow Truck", "Fortune", "Cadrona",
            "FBI Truck", "Willard", "Forklift", "Tractor", "Combine", "Feltzer", "Remington", "Slamvan",
            "Blade", "Freight", "Streak", "Vortex", "Vincent", "Bullet", "Clover", "Sadler",
            "Firetruck LA", "Hustler", "Intruder", "Primo", "Cargobob", "Tampa", "Sunrise", "Merit",
            "Utility", "Nevada", "Yosemite", "Windsor", "Monster A", "Monster B", "Uranus", "Jester",
            "Sultan", "Stratum", "Elegy", "Raindance", "RC Tiger", "Flash", "Tahoma", "Savanna",
            "Bandito", "Freight Flat", "Streak Carriage", "Kart", "Mower", "Duneride", "Sweeper", "Broadway",
            "Tornado", "AT-400", "DFT-30", "Huntley", "Stafford", "BF-400", "Newsvan", "Tug",
            "Article Trailer 3", "Emperor", "Wayfarer", "Euros", "Hotdog", "Club", "Freight Carriage", "Article Trailer 3",
            "Andromada", "Dodo", "RC Cam", "Launch", "Police Car (LSPD)", "Police Car (SFPD)", "Police Car (LVPD)", "Police Ranger",
            "Picador", "S.W.A.T. Van", "Alpha", "Phoenix", "Glendale", "Sadler", "Luggage Trailer A", "Luggage Trailer B",
            "Stair Trailer", "Boxville", "Farm Plow", "Utility Trailer"
        };

        /// <summary>
        /// Indexed by the vehicle type byte of the game's vehicle (GameState.VehicleType): 0 car,
        /// 5 boat, 6 train, 9 bike and the game's other type numbers.
        /// </summary>
        private static readonly string[] Types =
        {
            "Auto", "Monstertruck", "Quad", "Hubschrauber", "Flugzeug", "Boot", "Zug", "Hubschrauber",
            "Flugzeug", "Motorrad", "Fahrrad", "Anhänger"
        };

        /// <summary>"Unbekannt" outside 400 to 611, e.g. for 0 when not in a vehicle.</summary>
        public static string Name(int model)
        {
            int i = model - FirstModel;
            return i >= 0 && i < Names.Length ? Names[i] : "Unbekannt";
        }

        /// <summary>"Unbekannt" for -1 (no vehicle) and unknown values.</summary>
        public static string Type(int type)
        {
            return type >= 0 && type < Types.Length ? Types[type] : "Unbekannt";
        }
    }
}
