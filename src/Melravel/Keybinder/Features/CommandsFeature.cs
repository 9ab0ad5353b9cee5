/*
 * Registers the binder's chat commands, each with a description, a handler and one or more
 * aliases, on the shared command router. Handlers either send text to the game chat, type text
 * into the chat box or press keys, or start a short async flow. Those flows wait for an expected
 * chat answer, read the chat log, place map checkpoints, or patch client memory. Two of the flows
 * run in loops and are stopped through the token sources in _repeat and _ads. Those loops are
 * cancelled by the StopAutomatics event, by a new start of the same kind, or by Dispose.
 */
using System;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using Melravel.Keybinder.App;
using Melravel.Keybinder.Chat;
using Melravel.Keybinder.Commands;
using Melravel.Keybinder.Game;
using Melravel.Keybinder.Input;
using Melravel.Keybinder.Samp;
using Microsoft.Win32;

namespace Melravel.Keybinder.Features
{
    /// <summary>
    /// The command table: every chat command the binder knows, registered on the
    /// command router.
    /// </summary>
    internal sealed class CommandsFeature : IDisposable
    {
        /// <summary>
        /// Shared binder services: settings, chat, player state, input prompts, chat log, game
        /// session and command router; every handler reads from it.
        /// </summary>
        private readonly BinderContext _ctx;
        /// <summary>
        /// Provides the refuel routine used by /fill.
        /// </summary>
        private readonly SystemsFeature _systems;
        /// <summary>
        /// Owns bus-line selection; the /l1 to /l21 commands only forward to it.
        /// </summary>
        private readonly BusFeature _bus;

        /// <summary>
        /// Token source for the running auto search or show loop; replaced on each new start so at
        /// most one loop is driven by it.
        /// </summary>
        private CancellationTokenSource _repeat;
        /// <summary>
        /// Token source for the running ad retry loop, handled the same way as _repeat.
        /// </summary>
        private CancellationTokenSource _ads;
        /// <summary>
        /// Bytes read at the FPS patch address before the first unlock; null until then, and
        /// /fpslock restores them.
        /// </summary>
        private byte[] _fpsOriginal;

        /// <summary>
        /// Registers every command with the router at construction, so the router knows all aliases
        /// once this object exists.
        /// </summary>
        public CommandsFeature(BinderContext ctx, SystemsFeature systems, BusFeature bus)
        {
            _ctx = ctx;
            _systems = systems;
            _bus = bus;
            var cmd = ctx.Commands;

            /* ---- chat shortcuts ---- */
            Simple("Paket annehmen", "/accept paket", "/ap", "/pak");
            Simple("Ticket annehmen", "/accept ticket", "/at");
            Simple("Paintball", "/paintball", "/pb");
            Simple("Contracts", "/contracts", "/cts");
            Simple("Gangfights anzeigen", "/gangfights", "/gfs");
            Simple("Gangfight starten", "/gangfight", "/gf");
            Simple("Kette einnehmen", "/kette", "/rr");
            Simple("Laden ausrauben", "/robstore", "/rs");

            // Sets the backup flag before sending, so other features reading the state see the
            // call as already made.
            cmd.Register("Verstärkung rufen", x => { ctx.State.BackupCalled = true; ctx.Chat.Send("/bk"); return Task.CompletedTask; }, "/bk");
            // Types instead of sending, and the trailing space leaves the cursor ready for the
            // player to enter the rest.
            cmd.Register("/spawnchange eintippen", x => { KeySender.TypeInChat("/spawnchange "); return Task.CompletedTask; }, "/sc");
            // Random.Next(1, 101) has an exclusive upper bound, giving a number from 1 to 100.
            cmd.Register("Lotto mit Zufallszahl", x => { ctx.Chat.Send("/lotto " + Rng.Next(1, 101)); return Task.CompletedTask; }, "/alotto");
            // City and zone come from the player state at the moment the command runs.
            cmd.Register("Abholung im F-Chat anfordern", x => { ctx.Chat.Send("/f Ich benötige eine Abholung in " + ctx.Player.City + ", " + ctx.Player.Zone); return Task.CompletedTask; }, "/abholung");

            /* ---- /fg : fixed deposit ---- */
            cmd.Register("Festgeld anlegen", FixedDepositAsync, "/fg");

            /* ---- /cc : clear chat ---- */
            cmd.Register("Chat leeren", ClearChatAsync, "/cc");

            /* ---- /afk ---- */
            cmd.Register("AFK im F-Chat melden", AfkAsync, "/afk");

            /* ---- /fan : autograph ---- */
            cmd.Register("Autogramm geben", FanAsync, "/fan");

            /* ---- /cbuy : weapon purchase (2x down) ---- */
            cmd.Register("Waffeneinkauf (2x runter)", BuyAsync, "/cbuy");

            /* ---- /fill /tanken : fuel with money ---- */
            cmd.Register("Tanken", FillAsync, "/fill", "/tanken");

            /* ---- /musik ---- */
            cmd.Register("Musik abspielen", MusicAsync, "/musik");

            /* ---- /time /ctime /ftime : jail time ---- */
            cmd.Register("Knastzeit anzeigen", x => JailTimeAsync(null), "/time");
            // The channel is used as a chat prefix; null in /time means the result stays a local
            // info line.
            cmd.Register("Knastzeit im Crew-Chat", x => JailTimeAsync("/crew"), "/ctime");
            cmd.Register("Knastzeit im F-Chat", x => JailTimeAsync("/f"), "/ftime");

            /* ---- drug & weapon sales (buyer asked for by name or ID) ---- */
            Sell("/sldr", "Drogen verkaufen (4g)", "/selldrugs {0} 4 1");
            Sell("/sgm", "Messer verkaufen", "/sellgun {0} messer 1");
            Sell("/sgd", "Deagle verkaufen", "/sellgun {0} deagle 1");
            Sell("/sgmp", "MP5 verkaufen", "/sellgun {0} mp5 1");
            Sell("/sgs", "Shotgun verkaufen", "/sellgun {0} shotgun 1");
            Sell("/sgr", "Rifle verkaufen", "/sellgun {0} rifle 1");
            Sell("/sga", "AK47 verkaufen", "/sellgun {0} ak47 1");

            /* ---- bus lines L1..L21 ---- */
            for (int line = 1; line <= 21; line++)
            {
                // A for-loop variable is shared by all iterations, so each lambda captures this
                // copy to keep its own line number.
                int l = line;
                cmd.Register("Buslinie " + l + " wählen", x => SelectLineAsync(l), "/l" + l);
            }

            /* ---- automatic player search (/af, /fshow) ---- */
            cmd.Register("Spieler automatisch suchen", x => RepeatAsync(x, "Spieler-ID oder Name: ", "/find {0}", "Suchen"), "/af", "/afind");
            cmd.Register("Position automatisch zeigen", x => RepeatAsync(x, "Spieler-ID oder Name: ", "/showpos {0}", "Zeigen"), "/as", "/ashow");
            cmd.Register("Spieler suchen und Position im F-Chat teilen", x => RepeatAsync(x, "Spieler-ID oder Name: ", "/find {0}", "Suchen", shareInF: true), "/fshow");
            // One hook stops both kinds of automatic loops at once; a null source means nothing is
            // running.
            ctx.State.StopAutomatics += () => { _repeat?.Cancel(); _ads?.Cancel(); };

            /* ---- ads (advertising with a pause) ---- */
            cmd.Register("Werbung (eigener Text 1)", x => AdvertAsync("DAD"), "/fad");
            cmd.Register("Werbung (eigener Text 2)", x => AdvertAsync("DADE"), "/wad");

            /* ---- phone: call or SMS by name ---- */
            cmd.Register("Spieler anrufen (per Name)", x => NumberAsync(x, true), "/kcall");
            cmd.Register("SMS an Spieler (per Name)", x => NumberAsync(x, false), "/ksms");

            /* ---- /re : answer the last received SMS ---- */
            cmd.Register("Auf letzte SMS antworten", ReplySmsAsync, "/re", "/resms");

            /* ---- /nmt /nsp /dcp : nearest bin / tag / disable checkpoint ---- */
            cmd.Register("Nächste Mülltonne markieren", x => NearestAsync(Locations.Garbage, false), "/nmt");
            cmd.Register("Nächsten Spraytag markieren", x => NearestAsync(Locations.SprayTags, true), "/nsp");
            cmd.Register("Checkpoint entfernen", x => { ctx.Samp.DisableCheckpoint(); return Task.CompletedTask; }, "/dcp");
            cmd.Register("Liste der Spraytags", x => ListAsync(Locations.SprayTags, true), "/spraytags");
            cmd.Register("Liste der Mülltonnen", x => ListAsync(Locations.Garbage, false), "/mülltonnen", "/muelltonnen");

            /* ---- fps limit ---- */
            cmd.Register("FPS freigeben", x => FpsAsync(true), "/fpsunlock");
            cmd.Register("FPS begrenzen", x => FpsAsync(false), "/fpslock");
            cmd.Register("Neu verbinden", RelogAsync, "/relog");
            cmd.Register("Binder neu starten", RestartBinderAsync, "/neustart");
        }

        /// <summary>
        /// Without arguments only the fixed text is sent; with arguments they follow after one
        /// space.
        /// </summary>
        private void Simple(string description, string text, params string[] names)
            => _ctx.Commands.Register(description, x => { _ctx.Chat.Send(x.Args.Length > 0 ? text + " " + x.Args : text); return Task.CompletedTask; }, names);

        /// <summary>
        /// Asks the player for an input when the args are empty.
        /// </summary>
        private async Task<string> Input(CommandContext c, string prompt)
        {
            // A null context or empty args falls through to an interactive prompt, which times out
            // after 60000 ms.
            if (c != null && c.Args.Length > 0)
                return c.Args;
            // A timed-out or cancelled prompt yields null, which becomes an empty string, so
            // callers only need to test Length == 0.
            return ((await _ctx.Input.PlayerInputAsync(prompt, 60000).ConfigureAwait(false)) ?? "").Trim();
        }

        /* ---------------------------------------------------------------- */
        /*  features                                                        */
        /* ---------------------------------------------------------------- */

        private void Sell(string command, string description, string format)
            => _ctx.Commands.Register(description, async c =>
            {
                string id = await Input(c, "/Käufer ID: ").ConfigureAwait(false);
                // An empty input ends the command without sending anything.
                if (id.Length == 0) return;
                string name = _ctx.Players.FullName(id);
                _ctx.Chat.Send(string.Format(format, name.Length > 0 ? name : id));
            }, command);

        private Task FixedDepositAsync(CommandContext c)
        {
            // The amount defaults to 1250000 when the setting is missing and is trimmed before it
            // is sent.
            if (_ctx.Settings.On("Config", "Festgeldsystem"))
                _ctx.Chat.Send("/festgeld " + _ctx.Settings.Get("Config", "Festgeld", "1250000").Trim());
            else
                _ctx.Chat.Info("Das Festgeldsystem ist in den Einstellungen ausgeschaltet.");
            return Task.CompletedTask;
        }

        private Task ClearChatAsync(CommandContext c)
        {
            // Twenty-five filler lines plus the closing line push earlier messages out of the
            // visible chat; they are local info lines and not sent to the server.
            for (int i = 0; i < 25; i++) _ctx.Chat.Info("|{FF8200}HIER GIBTS NICHTS ZU SEHEN{P}| ");
            _ctx.Chat.Info("|{FF8200}HIER GIBTS NICHTS ZU SEHEN{P}| Der Chat wurde erfolgreich gelöscht.");
            return Task.CompletedTask;
        }

        private async Task AfkAsync(CommandContext c)
        {
            // The hint appears only when no argument was given, just before the prompt opens.
            if (c.Args.Length == 0) _ctx.Chat.Info("Gebe die AFK-Zeit in Minuten wieder.");
            string time = await Input(c, "AFK-Zeit: ").ConfigureAwait(false);
            if (time.Length == 0) { _ctx.Chat.Info("Fehlender Parameter."); return; }
            // Any value double.TryParse accepts passes, including decimals, and the original text
            // is sent unchanged.
            if (!double.TryParse(time, out _)) { _ctx.Chat.Info("Ungültiger Parameter: Du kannst nur Zahlen verwenden."); return; }
            _ctx.Chat.Send("/f Ich melde mich nun für " + time + " Minuten AFK.");
        }

        private async Task FanAsync(CommandContext c)
        {
            string id = await Input(c, "Fan-ID: ").ConfigureAwait(false);
            if (id.Length == 0) return;
            string name = _ctx.Players.FullName(id);
            if (name.Length == 0) { _ctx.Chat.Info("Spieler {S}" + id + "{P} ist nicht online."); return; }
            _ctx.Chat.Send("/me gibt " + name + " ein Autogramm.");
        }

        private async Task BuyAsync(CommandContext c)
        {
            // The delays give the server time to open the buy menu and each key press time to
            // register; the sequence is down, select, down, select, then close.
            await Task.Delay(100).ConfigureAwait(false);
            _ctx.Chat.Send("/buy");
            await Task.Delay(150).ConfigureAwait(false);
            KeySender.Press(KeySender.K_Down); await Task.Delay(50).ConfigureAwait(false);
            KeySender.Press(KeySender.K_Enter); await Task.Delay(100).ConfigureAwait(false);
            KeySender.Press(KeySender.K_Down); await Task.Delay(50).ConfigureAwait(false);
            KeySender.Press(KeySender.K_Enter); await Task.Delay(100).ConfigureAwait(false);
            KeySender.Press(KeySender.K_Escape);
        }

        private async Task FillAsync(CommandContext c)
        {
            var p = _ctx.Player;
            float[] pos = p.Position;
            // The player counts as at a station when any station lies within 12 units; an unknown
            // position counts as not at a station.
            bool atStation = false;
            if (pos != null)
                foreach (var s in Locations.GasStations)
                    if (GameState.Distance(pos, s) <= 12f) atStation = true;
            if (!atStation) { _ctx.Chat.Info("Du bist an keiner Tankstelle."); return; }
            // Checks run in order, so only the first failing one is reported.
            if (!p.InVehicle || !p.IsDriver) { _ctx.Chat.Info("Du bist nicht der Fahrer eines Fahrzeuges."); return; }
            if (p.VehicleSpeed >= 15) { _ctx.Chat.Info("Du fährst zu schnell."); return; }
            await _systems.RefuelAsync(9000).ConfigureAwait(false);
        }

        private Task MusicAsync(CommandContext c)
        {
            string dir = Path.Combine(_ctx.Directory, "Files", "Audiodateien");
            // Three fixed files plus a configurable one; the configured entry defaults to she.wav,
            // so that file is then twice as likely.
            string[] files =
            {
                Path.Combine(dir, "enemy.wav"),
                Path.Combine(dir, "she.wav"),
                Path.Combine(dir, "full.wav"),
                _ctx.Settings.Get("General", "SelectedFilePath", Path.Combine(dir, "she.wav")).Trim()
            };
            // Random.Next(4) picks an index from 0 to 3 with equal odds.
            Audio.Play(files[Rng.Next(files.Length)]);
            return Task.CompletedTask;
        }

        /// <summary>/time : ask the server for the remaining jail time.</summary>
        private async Task JailTimeAsync(string channel)
        {
            // The 300 ms wait gives the answer time to appear before the game text is read; if the
            // pattern is not found, nothing is shown.
            _ctx.Chat.Send("/time");
            await Task.Delay(300).ConfigureAwait(false);
            var remaining = Regex.Match(_ctx.Player.GameText(1, 128), @"Knastzeit: ([0-9]+) Sekunden");
            if (!remaining.Success) return;
            int seconds = int.Parse(remaining.Groups[1].Value);
            // For example, 135 seconds gives "2 Minuten und 15 Sekunden", and 45 seconds stays in
            // the seconds-only form.
            string jailTime = seconds < 60
                ? "sitzt noch " + seconds + " Sekunden im Knast."
                : "sitzt noch " + (seconds / 60) + " Minuten und " + (seconds % 60) + " Sekunden im Knast.";
            // For the local line, the lowercase leading "s" of "sitzt" is replaced by "S" so the
            // line starts capitalized; sent lines keep it lowercase after the channel prefix.
            if (channel == null) _ctx.Chat.Info("S" + jailTime.Substring(1));
            else _ctx.Chat.Send(channel + " " + jailTime);
        }

        private Task SelectLineAsync(int line) => _bus.SelectLineAsync(line);

        /// <summary>One /find + /F share. Returns false when the search should stop.</summary>
        private async Task<bool> FindAndShareAsync(string target)
        {
            // The waiter is created before the command is sent so a fast answer is not missed; a
            // null result after 2000 ms counts as no answer and keeps the loop running.
            var waiter = _ctx.ChatLog.WaitForAsync(FindAnswer, 2000);
            _ctx.Chat.Send("/find " + target);
            var m = await waiter.ConfigureAwait(false);
            if (m == null) return true;
            string msg = m.Value;
            if (msg.StartsWith("Der Spieler befindet sich in "))
            {
                string name;
                int id;
                // A numeric target is resolved to a name by ID; an empty lookup falls back to the
                // raw target.
                name = int.TryParse(target, out id) ? _ctx.Players.NameById(id) : target;
                if (name.Length == 0) name = target;
                // The optional parenthetical group is appended only when present and non-empty,
                // for example "A (B)" stays "A (B)" while a bare "A" stays "A".
                string zone = m.Groups[1].Value + (m.Groups[2].Success && m.Groups[2].Value.Length > 0 ? " (" + m.Groups[2].Value + ")" : "");
                _ctx.Chat.Send("/f " + name + " befindet sich in " + zone);
                return true;
            }
            // Every other FindAnswer alternative ends the search; only a hospital answer gets its
            // own message, and all others report the player as offline.
            _ctx.Chat.Send(msg.Contains("Krankenhaus")
                ? "/f Der Spieler liegt im Krankenhaus. | Die automatische Suche wurde gestoppt."
                : "/f Der gesuchte Spieler ist nicht Online. | Die automatische Suche wurde gestoppt.");
            return false;
        }

        /// <summary>/af /as /fshow : repeat /find or /showpos every 6 seconds.</summary>
        private async Task RepeatAsync(CommandContext c, string prompt, string format, string what, bool shareInF = false)
        {
            // With no argument, a hint explains the input and shows that Esc cancels the prompt.
            if (c.Args.Length == 0)
                _ctx.Chat.Info("Gib die {S}ID{P} oder den {S}Namen{P} " + (what == "Suchen" ? "des Spielers ein, den du suchen möchtest." : "des Spielers ein, dem du deine Position zeigen möchtest.") + " {S}Esc{P} bricht ab.");
            string target = await Input(c, prompt).ConfigureAwait(false);
            if (target.Length == 0) return;

            // Any earlier loop is cancelled first, so starting a new search replaces the old one.
            _repeat?.Cancel();
            var cts = _repeat = new CancellationTokenSource();
            string key = _ctx.Settings.Get("Hotkeys", "Hotkey49", "").Trim();
            // The stop key comes from the Hotkey49 setting; an empty value or "ERROR" shows "<"
            // instead.
            _ctx.Chat.Info("Du kannst das automatische " + what + " mit {S}" + (key.Length == 0 || key == "ERROR" ? "<" : key) + "{P} beenden.");
            try
            {
                while (!cts.IsCancellationRequested)
                {
                    if (shareInF)
                    {
                        if (!await FindAndShareAsync(target).ConfigureAwait(false)) break;
                    }
                    else _ctx.Chat.Send(string.Format(format, target));
                    // The token-aware delay wakes at once on cancel and throws
                    // TaskCanceledException, which is swallowed to end quietly.
                    await Task.Delay(6000, cts.Token).ConfigureAwait(false);
                }
            }
            catch (TaskCanceledException) { }
        }

        /// <summary>/fad /wad : post the configured ad, pause when the server blocked it.</summary>
        private async Task AdvertAsync(string key)
        {
            string text = _ctx.Settings.Get("Config", key, "").Trim();
            // An empty text or one still starting with the settings placeholder counts as unset.
            if (text.Length == 0 || text.StartsWith("Trage hier")) { _ctx.Chat.Info("Trage zuerst deinen Werbetext in den Einstellungen ein."); return; }
            _ads?.Cancel();
            var cts = _ads = new CancellationTokenSource();
            try
            {
                // Up to five tries; the waiter matches either the block message with its remaining
                // seconds or the ad's own [Werbung] line.
                for (int attempt = 0; attempt < 5 && !cts.IsCancellationRequested; attempt++)
                {
                    var waiter = _ctx.ChatLog.WaitForAsync(@"Die Werbung ist zurzeit noch (\d+) Sekunden gesperrt\.|\[Werbung\]", 1500);
                    _ctx.Chat.Send("/ad " + text);
                    var m = await waiter.ConfigureAwait(false);
                    // A timeout, or the [Werbung] match where group 1 is absent, means no block
                    // was reported, so AdEnd is cleared and the loop ends.
                    if (m == null || !m.Groups[1].Success) { _ctx.State.AdEnd = 0; return; }
                    int wait = int.Parse(m.Groups[1].Value);
                    // The notice is shown only once, on the first block.
                    if (attempt == 0) _ctx.Chat.Info("Die Werbung startet gleich erneut.");
                    _ctx.State.AdEnd = BinderState.In(wait);
                    // Waits the blocked time plus half a second before retrying, for example 30
                    // seconds gives 30500 ms.
                    await Task.Delay(wait * 1000 + 500, cts.Token).ConfigureAwait(false);
                }
            }
            catch (TaskCanceledException) { _ctx.State.AdEnd = 0; }
        }

        /// <summary>/kcall /ksms : run /number to find the phone, then /call or open /sms.</summary>
        private async Task NumberAsync(CommandContext c, bool call)
        {
            string name = await Input(c, "Name: ").ConfigureAwait(false);
            if (name.Length == 0) return;
            // Group 2, the phone number, only succeeds on the first alternative, so the "not
            // exists" answer and a timeout both fall into the failure branch.
            var waiter = _ctx.ChatLog.WaitForAsync("Name: (.*), Ph: (\\S+)|Diesen Spieler gibt es nicht!", 3000);
            _ctx.Chat.Send("/number " + name);
            var m = await waiter.ConfigureAwait(false);
            if (m == null || !m.Groups[2].Success) { _ctx.Chat.Info(call ? "Anruf fehlgeschlagen!" : "Versendung nicht möglich!"); return; }
            if (call) _ctx.Chat.Send("/call " + m.Groups[2].Value);
            else KeySender.TypeInChat("/sms " + m.Groups[2].Value + " ");
        }

        /// <summary>/re /resms : read the last received SMS from the chat log and answer it.</summary>
        private Task ReplySmsAsync(CommandContext c)
        {
            // Groups: 1 hour, 2 minute, 3 message text, 4 sender name, 5 sender number.
            var sms = new Regex(@"^\[(\d+):(\d+):\d+\] SMS: (.*), Sender: (.*) \((\d+)\)");
            string own = _ctx.Samp.PlayerName;
            Match last = null;
            var log = ChatLogReader.DefaultPath;
            try
            {
                // The share flags let the file be opened while the game still writes to it.
                using (var fs = File.Open(log, FileMode.Open, FileAccess.Read, FileShare.Read | FileShare.Write | FileShare.Delete))
                using (var reader = new StreamReader(fs, ProcessMemory.Ansi))
                {
                    string line;
                    while ((line = reader.ReadLine()) != null)
                    {
                        // Colour codes of the form {RRGGBB} are removed first so they cannot break
                        // the match.
                        var m = sms.Match(Regex.Replace(line, @"\{[0-9A-Fa-f]{6}\}", ""));
                        // The whole log is scanned and each later match replaces the earlier one,
                        // so the newest SMS not sent by the player wins; names compare
                        // case-insensitively.
                        if (m.Success && !string.Equals(m.Groups[4].Value, own, StringComparison.OrdinalIgnoreCase)) last = m;
                    }
                }
            }
            catch (IOException) { }
            if (last == null) { _ctx.Chat.Info("Du hast keine SMS erhalten."); return Task.CompletedTask; }
            string name = last.Groups[4].Value;
            // A negative ID means the sender is not in the player list and is shown as offline.
            int id = _ctx.Players.IdByName(name);
            _ctx.Chat.Info("Letzte SMS erhalten von {S}" + name + " (" + (id < 0 ? "Offline" : "ID " + id) + ") {P}um " + last.Groups[1].Value + ":" + last.Groups[2].Value + " Uhr.");
            _ctx.Chat.Info("Nachricht: {S}" + last.Groups[3].Value);
            // type the reply after a short delay
            Task.Delay(150).ContinueWith(_ => KeySender.TypeInChat("/sms " + last.Groups[5].Value + " "));
            return Task.CompletedTask;
        }

        /// <summary>
        /// A linear scan keeps the first point with the strictly smallest distance; an empty array
        /// returns -1 with distance float.MaxValue.
        /// </summary>
        private static int Nearest(float[][] points, float[] pos, out float distance)
        {
            int index = -1;
            distance = float.MaxValue;
            for (int i = 0; i < points.Length; i++)
            {
                float d = GameState.Distance(pos, points[i]);
                if (d < distance) { distance = d; index = i; }
            }
            return index;
        }

        private async Task MarkAsync(float[] p)
        {
            // Clears any existing checkpoint and waits 150 ms before setting the new one with
            // radius 5.
            _ctx.Samp.DisableCheckpoint();
            await Task.Delay(150).ConfigureAwait(false);
            _ctx.Samp.SetCheckpoint(p[0], p[1], p[2], 5f);
        }

        /// <summary>/nmt /nsp : mark the nearest bin or tag, or use it right away.</summary>
        private async Task NearestAsync(float[][] points, bool spray)
        {
            float[] pos = _ctx.Player.Position;
            if (pos == null) return;
            float distance;
            int i = Nearest(points, pos, out distance);
            // Within 6 units the nearest spot is used directly by /spray or /search instead of
            // being marked.
            if (distance < 6f) { _ctx.Chat.Send(spray ? "/spray" : "/search"); return; }
            var p = points[i];
            await MarkAsync(p).ConfigureAwait(false);
            string zone = GameState.ZoneAt(p[0], p[1], p[2]);
            // IDs are shown 1-based, matching the numbering in the /spraytags and /mülltonnen
            // lists.
            if (spray) _ctx.Chat.Info("Dir wurde der SprayTag in {S}" + zone + " (ID: " + (i + 1) + "){P} markiert. Entfernung:{S} " + (int)distance + "m");
            else _ctx.Chat.Info("Die Mülltonne in {S}" + zone + " (ID: " + (i + 1) + "){P} wurde Rot auf der Map markiert!");
        }

        /// <summary>/spraytags /mülltonnen : list, double-click marks the chosen spot.</summary>
        private async Task ListAsync(float[][] points, bool spray)
        {
            float[] pos = _ctx.Player.Position;
            if (pos == null) return;
            string caption = spray ? "Übersicht der SprayTags" : "Übersicht der Mülltonnen";
            // Rows are tab-separated columns: 1-based ID, zone and whole-unit distance.
            var text = new StringBuilder("ID\tOrt\tEntfernung\n");
            for (int i = 0; i < points.Length; i++)
                text.Append(i + 1).Append('\t').Append(GameState.ZoneAt(points[i][0], points[i][1], points[i][2]))
                    .Append('\t').Append((int)GameState.Distance(pos, points[i])).Append("m\n");
            _ctx.Chat.Info(spray ? "Mit Doppelklick kannst du eine Spraytag markieren!" : "Mit Doppelklick kannst du eine Mülltonne markieren!");
            await Task.Delay(100).ConfigureAwait(false);
            // If the dialog does not open, the command ends without waiting for clicks.
            if (!_ctx.Samp.ShowDialog(5, caption, text.ToString(), "Ok", "", 1)) return;
            // A double-click is detected by edge checking: a press counts only when the button was
            // up on the previous poll, and two presses within 400 ms mark the selected row.
            bool wasDown = false;
            int lastClick = 0;
            await Task.Delay(300).ConfigureAwait(false);
            // Polls every 20 ms while the dialog is open with this caption; closing it or opening
            // another dialog ends the loop.
            while (_ctx.Samp.IsDialogOpen && _ctx.Samp.DialogCaption == caption)
            {
                // The high bit 0x8000 of GetAsyncKeyState is set while the key is held down.
                bool down = (Native.GetAsyncKeyState(Native.VK_LBUTTON) & 0x8000) != 0;
                if (down && !wasDown)
                {
                    int now = Environment.TickCount;
                    if (now - lastClick < 400)
                    {
                        // The short delay lets the dialog update its selected row before
                        // DialogIndex is read.
                        await Task.Delay(100).ConfigureAwait(false);
                        int index = _ctx.Samp.DialogIndex;
                        // Index 1 maps to points[0]; anything outside 1 to points.Length stops
                        // without marking.
                        if (index < 1 || index > points.Length) break;
                        var p = points[index - 1];
                        await MarkAsync(p).ConfigureAwait(false);
                        string zone = GameState.ZoneAt(p[0], p[1], p[2]);
                        _ctx.Chat.Info((spray ? "Der SprayTag in {S}" : "Die Mülltonne in {S}") + zone + " (ID: " + index + "){P} wurde Rot auf der Map markiert!");
                        // Escape closes the dialog once the spot is marked.
                        KeySender.Press(KeySender.K_Escape);
                        break;
                    }
                    lastClick = now;
                }
                wasDown = down;
                await Task.Delay(20).ConfigureAwait(false);
            }
        }

        /// <summary>/fpsunlock : raise the SA-MP frame-rate cap (only in R1).</summary>
        private Task FpsAsync(bool unlock)
        {
            var session = _ctx.Game.Current;
            if (session == null) return Task.CompletedTask;
            // The patch is applied only for the R1 client version; other versions get a pointer to
            // /fpslimit.
            if (session.SampVersion != SampVersions.R1)
            {
                _ctx.Chat.Info("Das geht nur mit SA-MP 0.3.7 R1. Nutze stattdessen {S}/fpslimit{P}.");
                return Task.CompletedTask;
            }
            try
            {
                uint addr = session.SampBase + 0x9D9D0;
                if (unlock)
                {
                    // The original bytes are saved only on the first unlock, so repeated unlocks
                    // cannot overwrite them with already patched bytes.
                    if (_fpsOriginal == null) _fpsOriginal = session.Memory.Read(addr, 4);
                    session.Memory.Write(addr, BitConverter.GetBytes(0x5051FF15));
                    _ctx.Chat.Info("Deine FPS wurden freigegeben");
                }
                else if (_fpsOriginal != null)
                {
                    session.Memory.Write(addr, _fpsOriginal);
                    _ctx.Chat.Info("Deine FPS wurden eingeschränkt");
                }
                else _ctx.Chat.Info("Es ist ein Fehler aufgetreten! Versuche es erneut!");
            }
            catch (GameMemoryException) { _ctx.Chat.Info("Es ist ein Fehler aufgetreten! Versuche es erneut!"); }
            return Task.CompletedTask;
        }

        /// <summary>StartFPSUnlock : unlocks the FPS when enabled in the settings.</summary>
        public void StartupFps()
        {
            if (!_ctx.Settings.On("Config", "StartFPSUnlock")) return;
            // FpsAsync finishes synchronously, so its returned task can be dropped here.
            if (_ctx.Game.Current?.SampVersion == SampVersions.R1) FpsAsync(true);
        }

        /// <summary>/relog : type 1 = SA-MP time out (R1 only), type 2 = close and reconnect.</summary>
        private async Task RelogAsync(CommandContext c)
        {
            _ctx.Chat.Info("Wie möchtest du nun reloggen?");
            _ctx.Chat.Info("{S}1:{P} Timeout geben (nur R1), {S}2:{P} Game schließen & neustart");
            string type = await Input(c, "Relognummer: ").ConfigureAwait(false);
            if (type.Length == 0) return;
            // Only type 2 does anything; type 1 only prints a notice.
            if (type == "1")
                _ctx.Chat.Info("Typ 1 wird vom neuen Binder nicht unterstützt. Nutze {S}Typ 2{P}.");
            else if (type == "2")
            {
                // Types /q and confirms with Enter, then waits 3 seconds before starting the
                // client again.
                await Task.Delay(200).ConfigureAwait(false);
                KeySender.TypeInChat("/q");
                await Task.Delay(100).ConfigureAwait(false);
                KeySender.Press(KeySender.K_Enter);
                await Task.Delay(3000).ConfigureAwait(false);
                ConnectRpg();
            }
            else _ctx.Chat.Info("Ungültiger Relog-Typ! Du kannst nur Typ 1 oder 2 anwenden!");
        }

        private static void ConnectRpg()
        {
            try
            {
                // A registered omp protocol handler under HKCU is preferred and launched through
                // its URL.
                using (var omp = Registry.CurrentUser.OpenSubKey(@"Software\Classes\omp\shell\open\command"))
                {
                    if (omp != null) { System.Diagnostics.Process.Start("omp://samp.rpg-city.de:7777"); return; }
                }
                // Otherwise the game executable path stored under Software\SAMP locates samp.exe,
                // which is started in that folder with the server host as argument; a missing path
                // ends silently.
                using (var samp = Registry.CurrentUser.OpenSubKey(@"Software\SAMP"))
                {
                    string exe = samp?.GetValue("gta_sa_exe") as string;
                    if (string.IsNullOrEmpty(exe)) return;
                    string folder = Path.GetDirectoryName(exe);
                    System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo(
                        Path.Combine(folder, "samp.exe"), "samp.rpg-city.de") { WorkingDirectory = folder });
                }
            }
            catch (Exception ex) { Log.Error("Neu verbinden", ex); }
        }

        /// <summary>/neustart : relaunch the whole binder.</summary>
        private Task RestartBinderAsync(CommandContext c)
        {
            // The notice is posted before Program.Restart so it can still reach the chat.
            _ctx.Chat.Info("Der Binder wird neu gestartet ...");
            Program.Restart();
            return Task.CompletedTask;
        }

        /// <summary>
        /// Cancels any running search or ad loop; null sources are skipped.
        /// </summary>
        public void Dispose()
        {
            _repeat?.Cancel();
            _ads?.Cancel();
        }

        /// <summary>
        /// One shared generator for /alotto and /musik.
        /// </summary>
        private static readonly Random Rng = new Random();

        /// <summary>
        /// Group 1 is the zone and group 2 the optional parenthetical; the lazy groups with the end
        /// anchor keep a trailing "(…)" out of group 1.
        /// </summary>
        private static readonly string FindAnswer =
            @"^Der Spieler befindet sich in (.*?)(?: \((.*?)\))?$|^Dieser Spieler kann nicht gesucht werden\.|^Der Spieler ist nicht online\.|^Der Spieler liegt im Krankenhaus\.";
    }
}
