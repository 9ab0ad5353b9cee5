/*
 * Registers chat commands that query a web service, and runs background timers that keep the
 * player known to that service once a game session is up. Only the start timer ticks at first:
 * once the game is connected, a player name is known and health is above zero, it fetches the
 * secure key and the newest chat message id, then starts the active-user, enemy-report and
 * chat-poll timers. A disconnect clears the started flag, so the next start tick repeats this.
 * Each command and timer callback fetches a response, parses JSON arrays of objects and shows the
 * result in chat or a dialog.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Script.Serialization;
using Melravel.Keybinder.App;
using Melravel.Keybinder.Chat;
using Melravel.Keybinder.Commands;
using Melravel.Keybinder.Game;
using Melravel.Keybinder.Samp;

namespace Melravel.Keybinder.Features;

/// <summary>Players marked by the online API as followers of a rival faction.</summary>
internal sealed class OnlineFeature : IDisposable
{
    /// <summary>
    /// Sent as is in every enemy report, not passed through Api.Encode like the secure key.
    /// </summary>
    private const string EnemyKey = "YOUR_ENEMY_KEY";

    /// <summary>
    /// Each name yields two commands in the constructor and filters the /gegner list; matching
    /// against service data ignores case.
    /// </summary>
    private static readonly string[] Factions =
    [
        "Vagos", "Rifa", "Yakuza", "Ballas", "Grove", "Russen", "Triaden", "LCM"
    ];

    private readonly BinderContext _ctx;

    /// <summary>
    /// No skin number appears under two keys, so FactionOfSkin finds at most one faction per skin
    /// whatever the dictionary's order.
    /// </summary>
    private static readonly Dictionary<string, int[]> FactionSkins = new()
    {
        ["Cops"] = [163, 164, 265, 266, 267, 280, 281, 283, 284, 288, 165, 166, 240, 286, 294, 11, 172, 194,
                    211, 282],
        ["Grove"] = [105, 106, 107, 269, 270, 271, 65, 149, 86],
        ["Vagos"] = [108, 109, 110, 91],
        ["Ballas"] = [102, 103, 104, 293, 13, 28, 296],
        ["LCM"] = [46, 47, 48, 98, 185, 223, 249, 214],
        ["Rifa"] = [114, 115, 116, 173, 174, 175, 184, 273, 195, 298, 292, 30],
        ["Triaden"] = [49, 117, 118, 120, 208, 263],
        ["Yakuza"] = [121, 122, 123, 186, 203, 204, 228, 169, 224],
        ["Russen"] = [43, 111, 112, 113, 124, 125, 126, 127, 258, 272, 40]
    };
    /// <summary>
    /// The size limit is raised to its maximum so a long reply from the service is not rejected for
    /// length.
    /// </summary>
    private readonly JavaScriptSerializer _json = new() { MaxJsonLength = int.MaxValue };

    private readonly Timer _messages;    // CheckMessagesAsync (5 s)
    private readonly Timer _activeUser;  // ReportActiveAsync (2 min)
    private readonly Timer _enemies;     // UpdateEnemiesAsync (20 s)
    /// <summary>
    /// The only timer built with a due time; the other three stay stopped until StartAsync sets
    /// their schedules.
    /// </summary>
    private readonly Timer _start;       // waits for a connected, spawned, alive session

    /// <summary>
    /// Cursor for chat polling: the id of the last message shown, sent as last_id so only newer
    /// ones come back.
    /// </summary>
    private long _lastMessageId;
    /// <summary>
    /// 1 while a chat poll runs, 0 otherwise; changed only through Interlocked so overlapping polls
    /// see it at once.
    /// </summary>
    private int _polling;
    /// <summary>
    /// Fetched once and kept across reconnects, since EnsureKeyAsync returns early when it is not
    /// empty.
    /// </summary>
    private string _secureKey = "";
    private bool _started;
    /// <summary>
    /// Makes the success note in the log appear once per instance, while every failing round is
    /// logged.
    /// </summary>
    private bool _enemyReported;

    public OnlineFeature(BinderContext ctx)
    {
        _ctx = ctx;
        var commands = ctx.Commands;
        commands.Register("Aktuelle Gangfightgebiete", ZonesAsync, ["/gebiete"]);
        commands.Register("Gegnerliste (online)", (_) => EnemiesAsync(), ["/gegner"]);

        foreach (var faction in Factions)
        {
            // For "Vagos" this registers /vagos for the local view and /fvagos for posting to the
            // F chat.
            commands.Register($"Mitglieder {faction}", _ => FactionAsync(faction, false), [$"/{faction.ToLowerInvariant()}"]);
            commands.Register($"Mitglieder {faction} im F-Chat", _ => FactionAsync(faction, true), [$"/f{faction.ToLowerInvariant()}"]);
        }

        commands.Register("Aktive Binder-Nutzer", ActiveUsersAsync, ["/conline"]);
        commands.Register("Keybinderchat an/aus", ToggleChatAsync, ["/togglechat"]);
        commands.Register("Keybinderchat-Nachricht", SendChatMessageAsync, ["/kchat"]);
        commands.Register("GK abfragen", GkAsync, ["/gk"]);
        commands.Register("Befehlsliste", CommandListAsync, ["/befehle"]);
        commands.Register("Changelog", ChangelogAsync, ["/changelog"]);

        // Dueless and periodless timers: they exist but never fire until Change is called.
        _messages = new Timer(_ => Run(CheckMessagesAsync), null, Timeout.Infinite, Timeout.Infinite);
        _activeUser = new Timer(_ => Run(ReportActiveAsync), null, Timeout.Infinite, Timeout.Infinite);
        _enemies = new Timer(_ => Run(UpdateEnemiesAsync), null, Timeout.Infinite, Timeout.Infinite);
        // Resetting the flag makes the next start tick run the whole start sequence again for the
        // new session.
        ctx.Game.Disconnected += () => _started = false;
        _start = new Timer(_ => Run(StartAsync), null, 5000, 5000);
    }

    /// <summary>
    /// Turns each timer tick into a fire-and-forget task, so a failing request is logged under
    /// "Online" instead of lost as an unobserved task exception.
    /// </summary>
    private static void Run(Func<Task> action) => Task.Run(async () =>
    {
        try { await action().ConfigureAwait(false); }
        catch (Exception ex) { Log.Error("Online", ex); }
    });

    private bool KChatOn => _ctx.Settings.On("Settings", "KChatAktiv");

    private async Task StartAsync()
    {
        if (_started || _ctx.Game.Current == null || _ctx.Samp.PlayerName.Length == 0 || _ctx.Player.Health <= 0)
        {
            return;
        }
        // Set before the awaits, so a start tick that comes while the key and message id are still
        // loading returns at once.
        _started = true;
        await EnsureKeyAsync().ConfigureAwait(false);
        await LoadLastMessageIdAsync().ConfigureAwait(false);
        _ctx.Chat.Info("Keybinderchat " + (KChatOn ? "{00FF00}aktiviert" : "{CC0000}deaktiviert"));
        // Due time 0 reports the player as active right away, then every two minutes.
        _activeUser.Change(0, 120_000);
        _enemies.Change(20_000, 20_000);
        // With the chat off the poll timer stays stopped; /togglechat can start it later.
        _messages.Change(KChatOn ? 5000 : Timeout.Infinite, 5000);
    }

    private async Task EnsureKeyAsync()
    {
        if (_secureKey.Length > 0)
        {
            return;
        }
        var key = await Api.GetAsync(Api.Base + "securekey.php").ConfigureAwait(false);
        // An empty or blank answer leaves the key empty, so the next call tries again.
        if (!string.IsNullOrWhiteSpace(key)) _secureKey = key.Trim();
    }

    private async Task LoadLastMessageIdAsync()
    {
        var responseText = await Api.GetAsync(Api.Base + "get_latest_message_id.php").ConfigureAwait(false);
        // A missing or non-numeric answer keeps the cursor where it is.
        if (long.TryParse((responseText ?? "").Trim(), out var n)) _lastMessageId = n;
    }

    /// <summary>
    /// With no game session nothing is sent and a completed task is returned.
    /// </summary>
    private Task ReportActiveAsync() => _ctx.Game.Current == null
        ? Task.CompletedTask
        : Api.GetAsync(Api.Base + $"update_active_user.php?name={Api.Encode(_ctx.Samp.PlayerName)}&securekey={Api.Encode(_secureKey)}");

    private async Task CheckMessagesAsync()
    {
        // A poll that comes while the previous one is still running is skipped, so no message is
        // fetched twice.
        if (!KChatOn || _ctx.Game.Current == null || Interlocked.Exchange(ref _polling, 1) == 1)
        {
            return;
        }
        try
        {
            var response = await Api.GetAsync(Api.Base + $"get_newmessages.php?last_id={_lastMessageId}&securekey={Api.Encode(_secureKey)}&username={Api.Encode(_ctx.Samp.PlayerName)}").ConfigureAwait(false);
            foreach (var msg in Objects(response))
            {
                _ctx.Chat.Raw($"{{{_ctx.Settings.NameColor}}}{_ctx.Settings.ChatName}-Chat: {{P}}{Str(msg, "sender")}: {Str(msg, "message")}");
                // Messages are taken in the order the service returns them, so the cursor ends on
                // the id of the last one that parses; an unparsable id leaves it unchanged.
                if (long.TryParse(Str(msg, "id"), out var id))
                {
                    _lastMessageId = id;
                }
            }
        }
        finally { Interlocked.Exchange(ref _polling, 0); }
    }

    /// <summary>Maps a player's skin to its faction.</summary>
    public static string FactionOfSkin(int skin)
    {
        foreach (var pair in FactionSkins)
        {
            if (Array.IndexOf(pair.Value, skin) >= 0) return pair.Key;
        }
        // A skin not in any list comes back as its own number, e.g. 0 gives "0".
        return skin.ToString();
    }

    /// <summary>
    /// Reports every streamed player other than the own one, with their skin, to the online enemy service.
    /// </summary>
    private async Task UpdateEnemiesAsync()
    {
        // Skips the round when there is no session, when the player's interior is 69, or when
        // another window has focus.
        if (_ctx.Game.Current == null || _ctx.Player.Interior == 69 || !GameInForeground()) return;
        var own = _ctx.Samp.PlayerName;
        var sent = 0;
        var failed = 0;
        string? error = null;
        foreach (var player in _ctx.Players.All)
        {
            // Players with a negative skin and the player's own name are not reported.
            if (player.Skin < 0 || player.Name == own) continue;
            var response = await Api.GetAsync(
                Api.Base + $"enemys.php?name={Api.Encode(player.Name)}&fraktion={player.Skin}&securekey={EnemyKey}").ConfigureAwait(false);
            sent++;
            // Only the exact answer "1" counts as success; anything else, or no answer, is a
            // failure.
            if (response?.Trim() != "1")
            {
                failed++;
                // Keeps the first failure text only, so a round with three failures logs one
                // sample reason.
                error ??= (response ?? "keine Antwort").Trim();
            }
        }
        if (failed > 0)
        {
            Log.Info($"Gegner-Erkennung: {failed} von {sent} Meldungen fehlgeschlagen: {error}");
        }
        else if (sent > 0 && !_enemyReported)
        {
            _enemyReported = true;
            Log.Info($"Gegner-Erkennung läuft: {sent} Spieler in der Nähe gemeldet");
        }
    }

    private static bool GameInForeground()
    {
        var window = Native.GetForegroundWindow();
        var text = new StringBuilder(64);
        Native.GetWindowText(window, text, text.Capacity);
        // True only when the focused window's title is exactly "GTA:SA:MP"; the title is read into
        // a 64-character buffer.
        return text.ToString() == "GTA:SA:MP";
    }

    /// <summary>
    /// Yields the objects of a top-level JSON array; blank input, a parse error, a bare object or a
    /// bare string all yield nothing.
    /// </summary>
    private IEnumerable<Dictionary<string, object>> Objects(string? json)
    {
        if (string.IsNullOrWhiteSpace(json)) yield break;
        object? parsed;
        try { parsed = _json.DeserializeObject(json); }
        catch (ArgumentException) { yield break; }
        catch (InvalidOperationException) { yield break; }
        // A JSON string also implements IEnumerable, so it is excluded here to avoid walking its
        // characters.
        if (parsed is IEnumerable list and not string)
        {
            foreach (var item in list) if (item is Dictionary<string, object> d) yield return d;
        }
    }

    /// <summary>
    /// A missing key or a null value gives "". Invariant culture keeps numbers such as ids free of
    /// local formatting, so they parse back with long.TryParse.
    /// </summary>
    private static string Str(Dictionary<string, object> d, string key) =>
        d.TryGetValue(key, out var v) && v != null ? Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture)! : "";

    /// <summary>/gebiete — current gang zones, retried up to five times.</summary>
    private async Task ZonesAsync(CommandContext c)
    {
        List<Dictionary<string, object>>? rows = null;
        // Stops after five tries or at the first non-empty list; the body always runs once, so
        // rows is not null after the loop.
        for (var attempt = 0; attempt < 5 && (rows == null || rows.Count == 0); attempt++)
        {
            var response = await Api.GetAsync(Api.Base + "getCurrentZones.php").ConfigureAwait(false);
            rows = Objects(response).ToList();
        }
        if (rows.Count == 0) { _ctx.Chat.Info("Fehler! Bitte probiere es erneut."); return; }

        var factionColors = new Dictionary<string, string>
        {
            ["Triaden"] = "FFA500", ["San Fierro Rifa"] = "00ffff", ["Los Chickos Malos"] = "00008b",
            ["Grove Street"] = "006400", ["Russen Mafia"] = "696969", ["Los Santos Vagos"] = "ff8c00",
            ["Ballas"] = "9400d3"
        };
        var text = new StringBuilder("Gebiet\tFraktion\tStatus\n");
        foreach (var row in rows)
        {
            // Owner names are matched case-sensitively against the color table; any other owner is
            // shown uncolored.
            var name = Str(row, "besitzer");
            text.Append(Str(row, "gebiet")).Append('\t')
                .Append(factionColors.TryGetValue(name, out var color) ? $"{{{color}}}{name}" : name)
                .Append('\t').Append(Str(row, "sperre")).Append('\n');
        }
        _ctx.Samp.ShowDialog(5, "Aktuelle Gangfightgebiete", text.ToString(), "Schließen", "", 1);
    }

    /// <summary>
    /// Enemy list of the server, resolved to in-game ids by name. Only enemies found in the current
    /// player list are returned.
    /// </summary>
    private async Task<List<(string Name, string Faction, int Id)>> OnlineEnemiesAsync()
    {
        var result = new List<(string Name, string Faction, int Id)>();
        await EnsureKeyAsync().ConfigureAwait(false);
        var list = await Api.GetAsync(Api.Base + $"enemylist.php?securekey={Api.Encode(_secureKey)}").ConfigureAwait(false);
        // After this message the method goes on; Objects yields nothing for null, so the result is
        // empty.
        if (list == null) _ctx.Chat.Info("Die Gegnerliste konnte nicht geladen werden.");

        // Case-insensitive lookup of in-game ids by player name; if two players share a name, the
        // last one listed wins.
        var byName = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
        foreach (var player in _ctx.Players.All) byName[player.Name] = player.Id;

        foreach (var row in Objects(list))
        {
            var name = Str(row, "gegnername").Trim();
            var id = byName.TryGetValue(name, out var existing) ? existing : -1;
            // Rows whose name is not among the current players are dropped.
            if (id >= 0) result.Add((name, Str(row, "fraktion").Trim(), id));
        }
        return result;
    }

    /// <summary>/gegner</summary>
    private async Task EnemiesAsync()
    {
        var text = new StringBuilder("Name\tFraktion\tStatus\n");
        var count = 0;
        foreach (var (name, faction, id) in await OnlineEnemiesAsync().ConfigureAwait(false))
        {
            // Keeps only enemies whose faction is one of the eight in Factions; the title's count
            // covers just these.
            if (Array.FindIndex(Factions, f => string.Equals(f, faction, StringComparison.OrdinalIgnoreCase)) < 0) continue;
            count++;
            text.Append(name).Append(" (").Append(id).Append(")\t").Append(faction).Append("\t{00FF00}Online\n");
        }
        _ctx.Samp.ShowDialog(5, $"Gegnerliste ({count} Mitglieder)", text.ToString(), "Schließen", "", 1);
    }

    /// <summary>/rifa etc. — online members of the chosen faction, as F message or dialog.</summary>
    private async Task FactionAsync(string faction, bool fChat)
    {
        var online = await OnlineEnemiesAsync().ConfigureAwait(false);
        var members = online.FindAll(m => string.Equals(m.Faction, faction, StringComparison.OrdinalIgnoreCase));
        var dialog = _ctx.Settings.On("Config", "GegnerDialog");

        // With no members, the F-chat variant tells the faction chat and the local variant tells
        // only the player.
        if (members.Count == 0)
        {
            if (fChat) _ctx.Chat.Send($"/f Es ist kein Mitglied der Fraktion {faction} Online.");
            else _ctx.Chat.Info($"Es ist kein Mitglied der Fraktion {{S}}{faction}{{P}} Online.");
            return;
        }

        // The F-chat option takes priority over the dialog setting.
        if (fChat)
        {
            // One line per member, paced 550 ms apart.
            foreach (var m in members)
            {
                _ctx.Chat.Send($"/f ID: {m.Id} | Name: {m.Name} | Fraktion: {m.Faction}");
                // Paces the lines so they are sent one by one, not in one burst.
                await Task.Delay(550).ConfigureAwait(false);
            }
            _ctx.Chat.Send($"/f Mitglieder Online: {members.Count}");
            return;
        }

        if (dialog)
        {
            var text = new StringBuilder("Name\tStatus\n");
            foreach (var m in members) text.Append(m.Name).Append(" (").Append(m.Id).Append(")\t{00FF00}Online\n");
            _ctx.Samp.ShowDialog(5, $"{faction} Mafia ({members.Count} Mitglieder, {members.Count} online)",
                text.ToString(), "Schließen", "", 1);
            return;
        }

        foreach (var m in members)
        {
            _ctx.Chat.Info($"ID: {{S}}{m.Id} {{P}}| Name: {{S}}{m.Name} {{P}}| Fraktion: {{S}}{m.Faction}");
        }
        _ctx.Chat.Info($"Mitglieder Online: {{S}}{members.Count}");
    }

    /// <summary>/conline</summary>
    private async Task ActiveUsersAsync(CommandContext c)
    {
        var response = await Api.GetAsync(Api.Base + "get_active_users.php").ConfigureAwait(false);
        if (string.IsNullOrWhiteSpace(response))
        {
            _ctx.Chat.Info("Fehler: Keine Antwort vom Server erhalten.");
            return;
        }
        var count = 0;
        try
        {
            // Each array element is printed with Convert.ToString; a reply that is not an array
            // prints nothing and ends in the "none found" line.
            if (_json.DeserializeObject(response) is IEnumerable users and not string)
                foreach (var user in users) { count++; _ctx.Chat.Info(Convert.ToString(user)!); }
        }
        catch (ArgumentException) { _ctx.Chat.Info("Fehler: Ungültige Antwort vom Server erhalten."); return; }
        _ctx.Chat.Info(count > 0 ? $"Gesamtanzahl aktiver Mitglieder: {{S}}{count}" : "Keine aktiven Benutzer gefunden.");
    }

    /// <summary>/togglechat</summary>
    private async Task ToggleChatAsync(CommandContext c)
    {
        var on = !KChatOn;
        // The new value is written to the ini first, then settings are reloaded so KChatOn reads
        // it.
        _ctx.Ini.Write("Settings", "KChatAktiv", on ? "1" : "0");
        _ctx.Settings.Load();
        if (on)
        {
            // Moving the cursor to the newest id before polling means messages posted while the
            // chat was off are not replayed.
            await LoadLastMessageIdAsync().ConfigureAwait(false);
            _messages.Change(5000, 5000);   // pull only when the chat is enabled
        }
        else
        {
            _messages.Change(Timeout.Infinite, Timeout.Infinite);  // pull no messages
        }
        _ctx.Chat.Info("Keybinderchat " + (on ? "{00FF00}aktiviert" : "{CC0000}deaktiviert"));
    }

    /// <summary>/kchat [message]</summary>
    private async Task SendChatMessageAsync(CommandContext c)
    {
        var prefix = $"{{{_ctx.Settings.NameColor}}}{_ctx.Settings.ChatName}-Chat:";
        if (!KChatOn)
        {
            _ctx.Chat.Raw($"{prefix}{{P}} Chat nicht aktiviert!");
            return;
        }
        // Arguments win; otherwise the player is prompted for up to 60 seconds, and a null answer
        // counts as empty.
        var text = c.Args.Length > 0
            ? c.Args
            : (await _ctx.Input.PlayerInputAsync("Nachricht: ", 60_000).ConfigureAwait(false) ?? "").Trim();
        if (text.Length == 0) { _ctx.Chat.Raw($"{prefix}{{P}} Abbruch"); return; }

        var sender = _ctx.Samp.PlayerName;
        _ctx.Chat.Raw($"{prefix} {{P}}{sender}: {text}");
        // The message is echoed locally before it is sent, so it shows even if the request fails.
        await Api.GetAsync(Api.Base + $"add_message.php?sender={Api.Encode(sender)}&message={Api.Encode(text)}&securekey={Api.Encode(_secureKey)}").ConfigureAwait(false);
        // Messages of others posted since the last poll are pulled now. The service leaves out the
        // own ones, which were echoed above.
        await CheckMessagesAsync().ConfigureAwait(false);
    }

    /// <summary>/gk [code]</summary>
    private async Task GkAsync(CommandContext c)
    {
        var entered = c.Args.Length > 0
            ? c.Args
            : (await _ctx.Input.PlayerInputAsync("GK: ", 60_000).ConfigureAwait(false) ?? "").Trim();
        // An empty code ends the command without any message.
        if (entered.Length == 0) return;

        var response = await Api.GetAsync(Api.Base + $"gk.php?gk={Api.Encode(entered)}").ConfigureAwait(false);
        _ctx.Chat.Info(string.IsNullOrWhiteSpace(response) ? "Es ist ein Problem aufgetreten. Bitte versuche es erneut." : response.Trim());
    }

    /// <summary>/befehle — command list, shown as a table dialog.</summary>
    private async Task CommandListAsync(CommandContext c)
    {
        var response = await Api.GetAsync(Api.Base + "Befehle.txt").ConfigureAwait(false);
        // A reply that holds "<html" is taken as an error page, not the list.
        if (string.IsNullOrWhiteSpace(response) || response.Contains("<html"))
        {
            _ctx.Chat.Info("Die Befehle konnten nicht geladen werden.");
            return;
        }
        // Each "command=description" line becomes two tab-separated columns; every "=" in a line
        // becomes a tab.
        _ctx.Samp.ShowDialog(5, "Aktuelle MELRAVEL-Binder Befehle", "Befehl\tAusführung\n" + response.Replace("\r", "").Replace("=", "\t"),
            "Schließen", "", 1);
    }

    /// <summary>/changelog — cut to at most 4000 characters.</summary>
    private async Task ChangelogAsync(CommandContext c)
    {
        var response = await Api.GetAsync(Api.Base + "changelog.php?n=3").ConfigureAwait(false);
        if (string.IsNullOrWhiteSpace(response) || response.Contains("<html") || response.Contains("<!DOCTYPE"))
        {
            _ctx.Chat.Info("Der Changelog konnte nicht geladen werden. Versuche es später erneut!");
            return;
        }
        response = response.Replace("\r", "");
        // A 5000-character changelog shows only its first 4000 characters.
        _ctx.Samp.ShowDialog(0, "MELRAVEL-Binder Changelog", response.Length > 4000 ? response.Substring(0, 4000) : response,
            "Schließen", "", 1);
    }

    /// <summary>
    /// Stops all four timers; a callback already handed to Run keeps running until it finishes.
    /// </summary>
    public void Dispose()
    {
        _messages.Dispose();
        _activeUser.Dispose();
        _enemies.Dispose();
        _start.Dispose();
    }
}
