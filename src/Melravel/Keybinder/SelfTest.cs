using System;
using System.Collections.Generic;
using System.Web.Script.Serialization;
using Melravel.Keybinder.App;
using Melravel.Keybinder.Chat;
using Melravel.Keybinder.Commands;
using Melravel.Keybinder.Config;
using Melravel.Keybinder.Features;
using Melravel.Keybinder.Game;
using Melravel.Keybinder.Input;
using Melravel.Keybinder.Samp;
using Melravel.Keybinder.Stats;

namespace Melravel.Keybinder
{
    /// <summary>Prüft zur Laufzeit, ob Adressen, Offsets und Tabellen zur laufenden Version passen.
    ///          Läuft SA-MP, werden Spielerliste und Chat mitgeprüft.</summary>
    internal static class SelfTest
    {
        /// <summary>
        /// Runs every check, writes one line per result to outputFile and returns 0 only when no
        /// check failed, otherwise 1. INFO lines are reports and never count as failures.
        /// </summary>
        public static int Run(string outputFile)
        {
            // lines and failed are captured by the local function Check, so both must exist before
            // its first call.
            var lines = new List<string>();
            int failed = 0;

            // --- Texte ---------------------------------------------------------
            Check("Zeitstempel/Farben entfernen",
                ChatLogReader.Clean("[12:34:56] {FF9900}Du hast {FFFFFF}5 Fische\r") == "Du hast 5 Fische");
            // A brace group that is not a colour code must survive cleaning unchanged.
            Check("Zeile ohne Zeitstempel bleibt",
                ChatLogReader.Clean("Hallo {zz}") == "Hallo {zz}");

            // --- Befehlsweiche -------------------------------------------------
            var router = new CommandRouter();
            // Both aliases share one handler that does nothing, so only parsing is tested here.
            router.Register("Test", ctx => System.Threading.Tasks.Task.CompletedTask, "/fsell", "/asell");
            CommandContext cmd;
            // Without arguments Args must be an empty string, not null.
            Check("Befehl erkannt", router.TryParse("/fsell", out cmd) && cmd.Name == "/fsell" && cmd.Args == "");
            // Surrounding blanks are dropped, the name is matched regardless of case and reported
            // as registered, and the arguments are trimmed and split into two words.
            Check("Gross/klein egal, Argumente", router.TryParse("  /ASELL  5 x ", out cmd) && cmd.Name == "/asell"
                  && cmd.Args == "5 x" && cmd.ArgList.Length == 2);
            // Unregistered commands and text without a leading slash must return false, so they go
            // to the server.
            Check("Fremder Befehl geht an den Server", !router.TryParse("/me", out cmd));
            Check("Normale Nachricht geht an den Server", !router.TryParse("fsell", out cmd));
            // Matching covers the whole command word, so "/fsellen" must not hit "/fsell".
            Check("Praefix reicht nicht", !router.TryParse("/fsellen", out cmd));

            // Nach Leertaste: erst mit Argument
            router.Register("Test2", ctx => System.Threading.Tasks.Task.CompletedTask, "/pos");
            // Commands marked this way do not fire on space alone, because they need an argument
            // first.
            router.RequireArguments("/pos");
            Check("Leertaste loest Befehl aus", router.TryParseOnSpace("/FSELL", out cmd) && cmd.Name == "/fsell");
            Check("Leertaste: Befehl mit Pflichtangaben wartet", !router.TryParseOnSpace("/pos", out cmd));
            // Neither a partial command name nor plain text may fire on space.
            Check("Leertaste: fremder Text bleibt", !router.TryParseOnSpace("/fsel", out cmd) && !router.TryParseOnSpace("hallo", out cmd));

            // --- Aktualisierung --------------------------------------------------
            var current = new Version(4, 6, 4);
            Check("4.6.5 > 4.6.4", Updater.IsNewer("4.6.5", current));
            // Components compare as numbers: 10 > 6, where a plain string comparison would rank
            // "4.10.0" below "4.6.4".
            Check("4.10.0 > 4.6.4", Updater.IsNewer("4.10.0", current));
            // Trailing line breaks from a download must be ignored, and an equal version is not
            // newer.
            Check("4.6.4 nicht neuer", !Updater.IsNewer("4.6.4\r\n", current));
            Check("4.5.3 nicht neuer", !Updater.IsNewer("4.5.3", current));
            // Text that is not a version, such as an error page, must count as not newer.
            Check("HTML-Fehlerseite ignoriert", !Updater.IsNewer("<html>404</html>", current));
            // A single number counts as the major version.
            Check("5 > 4.6.4", Updater.IsNewer("5", current));

            // Thousands are grouped with dots: 1234567 -> "1.234.567".
            Check("Tausenderpunkte", ChatOutput.Number(1234567) == "1.234.567", ChatOutput.Number(1234567));

            // --- Einstellungen und Chatausgabe -----------------------------------
            string path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "melravel-selftest-" + Guid.NewGuid().ToString("N") + ".ini");
            // A fresh temporary file per run keeps runs apart; finally deletes it even when
            // reading or writing throws.
            try
            {
                var ini = new IniFile(path);
                ini.Write("Config", "ChatVar", "TESTÄ");
                ini.Write("Config", "ChatFarbe", "#ff0000");
                // The invalid value here is expected to make PrimaryColor fall back to "363837",
                // as checked below.
                ini.Write("Config", "ChatFarb", "kaputt");
                var settings = new Settings(ini);
                // The umlaut checks that the INI file keeps non-ASCII text.
                Check("INI lesen/schreiben mit Umlaut", settings.ChatName == "TESTÄ", settings.ChatName);
                // A leading # is dropped and the colour kept as six hex digits.
                Check("Farbe mit # wird angenommen", settings.NameColor == "ff0000", settings.NameColor);
                Check("Ungueltige Farbe -> Standard", settings.PrimaryColor == "363837", settings.PrimaryColor);

                // Format is tested without a first constructor argument.
                string formatted = new ChatOutput(null, settings).Format("Du hast {S}5{P} Fische");
                // Expected layout: the name in NameColor, the text in PrimaryColor; {S} switches
                // to "870c81" and {P} back to the primary colour.
                Check("Chatformat", formatted == "{ff0000}TESTÄ {363837}Du hast {870c81}5{363837} Fische", formatted);
            }
            finally { System.IO.File.Delete(path); }

            // --- Orte ------------------------------------------------------------
            Check("Zone Grove Street", GameState.ZoneAt(2495, -1680, 13) == "Ganton", GameState.ZoneAt(2495, -1680, 13));
            Check("Stadt Los Santos", GameState.CityAt(2495, -1680, 13) == "Los Santos", GameState.CityAt(2495, -1680, 13));
            Check("Stadt San Fierro", GameState.CityAt(-2000, 500, 30) == "San Fierro", GameState.CityAt(-2000, 500, 30));
            // A point outside every table entry must yield "Unbekannt".
            Check("Ausserhalb = Unbekannt", GameState.ZoneAt(9000, 9000, 0) == "Unbekannt");

            // --- Fahrzeuge -------------------------------------------------------
            Check("Fahrzeug 411", VehicleData.Name(411) == "Infernus", VehicleData.Name(411));

            // --- Stats / K-D -------------------------------------------------------
            Check("Zahl mit Tausenderpunkt", StatsStore.Parse("28.534") == 28534);
            // The minus sign survives removing the dots: "-1.250" -> -1250.
            Check("Negative Zahl", StatsStore.Parse("-1.250") == -1250);
            // 28534 / 20042 = 1.4237..., printed with two decimals and a dot.
            Check("K/D", StatsStore.Ratio(28534, 20042) == "1.42", StatsStore.Ratio(28534, 20042));
            // Zero deaths divide by 1, so 5 kills give "5.00".
            Check("K/D ohne Tode", StatsStore.Ratio(5, 0) == "5.00");

            // --- Datentabellen ---------------------------------------------------
            Check("100 Spraytags, 80 Muelltonnen", Locations.SprayTags.Length == 100 && Locations.Garbage.Length == 80);
            // Table sizes are pinned so that a lost or extra entry shows up.
            Check("X-Orte vollstaendig",
                Locations.Towers.Length == 17 && Locations.GasStations.Length == 16 && Locations.Customs.Length == 24
                && Locations.Gates.Length == 5 && Locations.Chains.Length == 4);
            Check("Fischpreis Thunfisch 50 LBS", FishingFeature.FishValue("Thunfisch", 50) == 400);

            // --- Tastenkürzel ----------------------------------------------
            var hk = Hotkey.Parse("^!F4");
            // ^ stands for Ctrl and ! for Alt; F4 is virtual key 0x73.
            Check("Hotkey ^!F4", hk != null && hk.Vk == 0x73 && hk.Ctrl && hk.Alt && !hk.Shift);
            // Key names are matched regardless of case.
            Check("Hotkey XButton1", Hotkey.Parse("xButton1")?.Vk == 5);
            Check("Hotkey NumpadMult", Hotkey.Parse("NumpadMult")?.Vk == 0x6A);
            Check("Hotkey p", Hotkey.Parse("p")?.Vk == 0x50);
            // The low 10 bits of the layout handle hold the primary language; the two checks below
            // run only on a German layout.
            long layout = Native.GetKeyboardLayout(0).ToInt64() & 0x3FF;
            if (layout == 0x07)
            {
                var ae = Hotkey.Parse("ä");
                // The detail shows the virtual key found in hex, so a wrong mapping can be read
                // from the report.
                Check("Hotkey ä (deutsche Tastatur)", ae != null && ae.Vk == 0xDE, ae == null ? "-" : "vk" + ae.Vk.ToString("X2"));
                Check("Hotkey < (deutsche Tastatur)", Hotkey.Parse("<")?.Vk == 0xE2, "vk" + (Hotkey.Parse("<")?.Vk ?? 0).ToString("X2"));
            }
            else lines.Add("INFO   Hotkeys ä / < nicht geprueft (Tastatur nicht deutsch, Sprache 0x" + layout.ToString("X2") + ")");
            // Both an empty string and "ERROR" must parse to null.
            Check("Leerer Hotkey", Hotkey.Parse("") == null && Hotkey.Parse("ERROR") == null);

            // --- Spieltest, falls das Spiel läuft --------------------------------
            using (var conn = new GameConnection())
            {
                // Refresh has to run before Current is read; Current stays null when the game is
                // not found.
                conn.Refresh();
                var session = conn.Current;
                if (session == null)
                {
                    lines.Add("INFO   GTA:SA:MP nicht gefunden - Spieltest uebersprungen");
                }
                else
                {
                    var client = new SampClient(conn);
                    // A base of 0 counts as not found; the detail prints it as eight hex digits.
                    Check("samp.dll gefunden", session.SampBase != 0, "0x" + session.SampBase.ToString("X8"));
                    lines.Add("INFO   SA-MP " + session.SampVersionName + ", PID " + session.Memory.ProcessId);
                    lines.Add("INFO   Chat bereit: " + client.IsAvailable + ", Chat offen: " + client.IsChatOpen + ", Dialog offen: " + client.IsDialogOpen);

                    string name = client.PlayerName;
                    Check("Spielername lesbar", name.Length > 0, name);
                    long? money = client.Money;
                    Check("Geld lesbar", money != null, money == null ? "-" : money.ToString());

                    var state = new GameState(conn);
                    float[] pos = state.Position;
                    lines.Add("INFO   Leben " + state.Health + ", Ruestung " + state.Armor + ", Interior " + state.Interior
                              + ", ID " + state.PlayerId + ", Ping " + state.Ping);
                    lines.Add("INFO   Position " + (pos == null ? "-" : string.Join(" / ", Array.ConvertAll(pos, v => v.ToString("0.0"))))
                              + " = " + state.Zone + ", " + state.City);
                    lines.Add("INFO   Fahrzeug: " + (state.InVehicle
                              ? VehicleData.Name(state.VehicleModel) + " (" + state.VehicleModel + "), Fahrer: " + state.IsDriver
                                + ", Zustand " + state.VehicleHealth + ", Motor " + state.VehicleEngineOn + ", " + state.VehicleSpeed + " km/h"
                              : "zu Fuss"));
                    lines.Add("INFO   GameText 3: \"" + state.GameText(3, 28) + "\"");
                    // Health from 0 to 200 counts as plausible.
                    Check("Leben plausibel", state.Health >= 0 && state.Health <= 200, state.Health.ToString());
                    // Player IDs must lie in 0..1003.
                    Check("Spieler-ID plausibel", state.PlayerId >= 0 && state.PlayerId < SampOffsets.MaxPlayers, state.PlayerId.ToString());

                    var players = new PlayerList(conn);
                    var all = players.All;
                    int streamed = 0;
                    // Players with a negative Skin are not streamed and are not counted.
                    foreach (var p in all) if (p.Skin >= 0) streamed++;
                    lines.Add("INFO   Spieler online: " + all.Count + ", davon gestreamt: " + streamed);
                    lines.Add("INFO   Ingame-Pruefung (Sync): GTA vorne " + state.IsForeground + ", Pausenmenue " + state.InMenu + ", andere Spieler " + players.RemoteCount());
                    // All includes the local player, so the remote count must be one less.
                    Check("Andere Spieler ohne SA-MP-Aufruf gezaehlt", players.RemoteCount() == all.Count - 1, players.RemoteCount() + " / " + (all.Count - 1));
                    Check("Eigener Name per ID", players.NameById(state.PlayerId) == name, players.NameById(state.PlayerId));
                    // The last list entry serves as another player; with one entry or none that
                    // check is skipped.
                    var someone = all.Count > 1 ? all[all.Count - 1] : null;
                    if (someone != null) Check("Fremder Spieler: Name -> ID", players.IdByName(someone.Name) == someone.Id, someone.Name + " = " + someone.Id);

                    // --- Dialog ---
                    lines.Add("INFO   Dialog-Ueberschrift zuletzt: \"" + client.DialogCaption + "\"");
                    Check("Dialog-Sperre gefunden (/sync liest /stats unsichtbar)", client.SilentDialogAvailable);

                    // --- Gangzones ---
                    var zones = new GangZoneReader(conn);
                    var readZones = zones.Read();
                    lines.Add("INFO   Gangzones: " + (readZones == null ? "nicht lesbar" : readZones.Count + " gefunden, Stelle 0x" + zones.Slot.ToString("X")));
                    // At most 25 zones are listed; each is named after the centre of its
                    // rectangle, at height 20.
                    if (readZones != null)
                        for (int i = 0; i < Math.Min(readZones.Count, 25); i++)
                        {
                            var z = readZones[i];
                            lines.Add("INFO     #" + z.Id + " " + GameState.ZoneAt((z.X1 + z.X2) / 2, (z.Y1 + z.Y2) / 2, 20)
                                      + " (" + (int)z.X1 + "/" + (int)z.Y1 + " - " + (int)z.X2 + "/" + (int)z.Y2 + ") Farbe 0x"
                                      + z.Color.ToString("X8") + " / 0x" + z.AltColor.ToString("X8"));
                        }

                    // --- Ped-Pool ---
                    var pool = new PedPool(conn);
                    var peds = pool.Scan();
                    Check("Ped-Pool lesbar", peds != null, peds == null ? "-" : peds.Count + " Figuren");
                    if (peds != null)
                    {
                        int dead = 0, mine = 0, assigned = 0;
                        uint local = pool.LocalPed;
                        var states = new Dictionary<int, int>();
                        foreach (var p in peds)
                        {
                            if (p.Dead) dead++;
                            // Counts figures whose Damager is the local player's figure.
                            if (p.Damager == local) mine++;
                            int c; states[p.State] = states.TryGetValue(p.State, out c) ? c + 1 : 1;
                            // A figure counts as assigned when any player in the list points to
                            // the same figure.
                            foreach (var q in all) if (q.Ped == p.Ped) { assigned++; break; }
                        }
                        var stateSummary = new List<string>();
                        foreach (var kv in states) stateSummary.Add(kv.Key + "x" + kv.Value);
                        lines.Add("INFO   Figuren: " + peds.Count + ", davon Spielern zugeordnet: " + assigned + ", tot: " + dead
                                  + ", zuletzt von dir getroffen: " + mine + ", Status: " + string.Join(" ", stateSummary.ToArray()));
                        // With no streamed players, zero assignments is accepted; otherwise at
                        // least one must match.
                        Check("Gestreamte Spieler im Ped-Pool gefunden", streamed == 0 || assigned > 0, assigned + " von " + streamed);
                    }

                    // --- Gegnerdatenbank der API ---
                    string data = Api.GetAsync(Api.Base + "enemylist.php?securekey=" + Api.Encode(
                        (Api.GetAsync(Api.Base + "securekey.php").Result ?? "").Trim())).Result;
                    // Only a reply starting with "[" is taken as a list; anything else fails here
                    // and skips the comparison below.
                    Check("Gegnerliste der API erreichbar", data != null && data.StartsWith("["), data == null ? "keine Antwort" : data.Length + " Zeichen");
                    if (data != null && data.StartsWith("["))
                    {
                        // Online names are compared regardless of case.
                        var online = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                        foreach (var p in all) online.Add(p.Name);
                        // The length limit is lifted so that a long list can still be
                        // deserialized.
                        var list = (object[])new JavaScriptSerializer { MaxJsonLength = int.MaxValue }.DeserializeObject(data);
                        var matches = new List<string>();
                        foreach (Dictionary<string, object> e in list)
                        {
                            string n = Convert.ToString(e["gegnername"]).Trim();
                            if (online.Contains(n)) matches.Add(n + " (" + Convert.ToString(e["fraktion"]).Trim() + ")");
                        }
                        lines.Add("INFO   Gegner online: " + matches.Count + (matches.Count > 0 ? " - " + string.Join(", ", matches.ToArray()) : ""));

                        // Skin-Erkennung mit den Daten des Computers prüfen, ohne eine Meldung zu verschicken
                        var factions = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                        // A name listed twice keeps the faction of its last entry.
                        foreach (Dictionary<string, object> e in list) factions[Convert.ToString(e["gegnername"]).Trim()] = Convert.ToString(e["fraktion"]).Trim();
                        int checkedCount = 0, agreed = 0;
                        foreach (var p in all)
                        {
                            // Skips players without a streamed skin and the local player.
                            if (p.Skin < 0 || p.Name == name) continue;
                            checkedCount++;
                            string f = OnlineFeature.FactionOfSkin(p.Skin);
                            // Names missing from the database show as "(fehlt)".
                            string expected; factions.TryGetValue(p.Name, out expected); expected = expected ?? "(fehlt)";
                            bool same = expected == f;
                            if (same) agreed++;
                            lines.Add("INFO     " + p.Name + ": Skin " + p.Skin + " -> " + f + ", Datenbank: " + expected + (same ? "" : "  <- abweichend"));
                        }
                        lines.Add("INFO   Gegner-Erkennung: " + agreed + " von " + checkedCount + " Spielern in der Naehe stimmen mit der Datenbank ueberein");
                    }
                }
            }

            // --- Ergebnis --------------------------------------------------------
            lines.Add(failed == 0 ? "ERGEBNIS: alles OK" : "ERGEBNIS: " + failed + " Fehler");
            // The report file is overwritten on every run.
            System.IO.File.WriteAllLines(outputFile, lines);
            return failed == 0 ? 0 : 1;

            // Counts a failure and adds one OK or FEHLER line. The detail, which must not be null,
            // is appended in parentheses only when it is not empty.
            void Check(string name, bool ok, string detail = "")
            {
                if (!ok) failed++;
                lines.Add((ok ? "OK    " : "FEHLER") + " " + name + (detail.Length > 0 ? "  (" + detail + ")" : ""));
            }
        }
    }
}
