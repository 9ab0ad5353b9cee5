/*
 * Keeps the binder updated: a timer runs CheckAsync on the thread pool 15 s after start and then
 * every 15 minutes; it asks Updater for a newer version, downloads it, raises Ready and announces
 * it in chat. An Interlocked flag stops checks from overlapping. AnnounceIngame reports each
 * pending version once, and only while the game and SA-MP are available, which is why it is also
 * retried 20 s after each game connection. The /update command checks and downloads on demand when
 * nothing is pending, then installs and shuts the program down.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using Melravel.Keybinder.App;
using Melravel.Keybinder.Commands;
using Melravel.Keybinder.Game;

namespace Melravel.Keybinder.Features
{
    /// <summary>
    /// Binder auto-update (XIS /update equivalent): checks for an update in the background (15 s after start,
    /// then every 15 min), downloads it and announces it ingame; /update installs it right away and restarts the
    /// binder. The ingame menu is updated on the next GTA start.
    /// </summary>
    internal sealed class UpdateFeature : IDisposable
    {
        private readonly BinderContext _ctx;
        private readonly IDisposable _timer;
        /// <summary>
        /// 0 = idle, 1 = a check is running; changed only with Interlocked.Exchange.
        /// </summary>
        private int _busy;
        /// <summary>
        /// Version already announced in chat, so a pending update is reported once.
        /// </summary>
        private string _announcedIngame;

        /// <summary>Raised once an update is downloaded and ready to install.</summary>
        public static event Action<string> Ready;

        public UpdateFeature(BinderContext ctx)
        {
            _ctx = ctx;
            ctx.Commands.Register("Update installieren / nach Updates suchen", UpdateAsync, "/update");
            // Gives the game 20 s after connecting before retrying the announcement.
            ctx.Game.Connected += s => Task.Delay(20000).ContinueWith(_ => AnnounceIngame());
            // 15000 ms to the first check, then every 900000 ms (15 minutes).
            _timer = new Timer(_ => Task.Run(() => CheckAsync()), null, 15000, 900000);
        }

        private async Task CheckAsync()
        {
            // Exchange returns the old value; 1 means another check is still running, so this one
            // returns at once, and finally resets the flag to 0.
            if (Interlocked.Exchange(ref _busy, 1) == 1) return;
            try
            {
                // An already downloaded update is only re-announced, with no new request.
                if (Updater.Pending != null) { AnnounceIngame(); return; }
                string version = await Updater.CheckAsync(_ctx.Settings.UpdateUrl).ConfigureAwait(false);
                // A null version is treated as nothing newer available.
                if (version == null) return;
                Log.Info("Update " + version + " gefunden (installiert: " + Updater.Current.ToString(3) + ")");
                if (!await Updater.DownloadAsync(_ctx.Settings.UpdateUrl, version).ConfigureAwait(false)) return;
                Ready?.Invoke(version);
                AnnounceIngame();
            }
            catch (Exception ex) { Log.Error("Update-Pruefung", ex); }
            finally { Interlocked.Exchange(ref _busy, 0); }
        }

        private void AnnounceIngame()
        {
            string pending = Updater.Pending;
            // Returns early without recording the version, so a later call can still announce it.
            if (pending == null || pending == _announcedIngame || _ctx.Game.Current == null || !_ctx.Samp.IsAvailable) return;
            _announcedIngame = pending;
            _ctx.Chat.Info("{S}Update " + pending + "{P} ist bereit (installiert: " + Updater.Current.ToString(3) + ").");
            _ctx.Chat.Info("{S}/update{P} installiert es jetzt (Binder startet kurz neu), sonst beim nächsten Start. Neuigkeiten: {S}" + _ctx.Settings.MenuKey + "{P} → Infos & Gebiete.");
        }

        private async Task UpdateAsync(CommandContext c)
        {
            // With nothing pending, checks and downloads first, reporting each outcome in chat.
            if (Updater.Pending == null)
            {
                _ctx.Chat.Info("Suche nach Updates ...");
                string version = await Updater.CheckAsync(_ctx.Settings.UpdateUrl).ConfigureAwait(false);
                if (version == null) { _ctx.Chat.Info("Du hast die aktuelle Version {S}" + Updater.Current.ToString(3) + "{P}."); return; }
                _ctx.Chat.Info("Update {S}" + version + "{P} wird heruntergeladen ...");
                if (!await Updater.DownloadAsync(_ctx.Settings.UpdateUrl, version).ConfigureAwait(false))
                { _ctx.Chat.Info("Das Update konnte nicht heruntergeladen werden. Versuche es später erneut."); return; }
            }
            _ctx.Chat.Info("Update {S}" + Updater.Pending + "{P} wird installiert - der Binder startet neu. Das Ingame-Menü wird beim nächsten GTA-Start aktualisiert.");
            await Task.Delay(500).ConfigureAwait(false);
            // Shuts the program down only if InstallNow reports success; otherwise the binder
            // keeps running.
            if (Updater.InstallNow()) Program.Shutdown();
            else _ctx.Chat.Info("Das Update konnte nicht installiert werden (Details im Log).");
        }

        public void Dispose() => _timer.Dispose();
    }
}
