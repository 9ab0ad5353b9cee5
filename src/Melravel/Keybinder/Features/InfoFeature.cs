/*
 * Registers two chat commands with the command registry when it is constructed. One prints every
 * registered command, and the other prints the binder version, the game client version when a
 * session exists, the player name and the number of registered commands.
 */
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using Melravel.Keybinder.Commands;

namespace Melravel.Keybinder.Features
{
    /// <summary>Hilfe- und Info-Ausgabe im Chat (/cshilfe, /csinfo).</summary>
    internal sealed class InfoFeature
    {
        private readonly BinderContext _ctx;

        public InfoFeature(BinderContext ctx)
        {
            _ctx = ctx;
            ctx.Commands.Register("Befehle des neuen Binders anzeigen", ShowHelpAsync, "/cshilfe");
            ctx.Commands.Register("Version und Verbindung pruefen", ShowInfoAsync, "/csinfo");
        }

        /// <summary>
        /// Major.minor.build of the running assembly; ToString(3) drops the revision.
        /// </summary>
        public static string Version => Assembly.GetExecutingAssembly().GetName().Version.ToString(3);

        private Task ShowHelpAsync(CommandContext _)
        {
            _ctx.Chat.Info("Befehle ({S}MELRAVEL-Binder " + Version + "{P}):");
            // Each pair from Commands.List() is printed as key - value, after a heading line with
            // the version.
            foreach (var pair in _ctx.Commands.List()) _ctx.Chat.Info("{S}" + pair.Key + "{P} - " + pair.Value);
            return Task.CompletedTask;
        }

        private Task ShowInfoAsync(CommandContext _)
        {
            // Without a current session the client version is shown as "-".
            var session = _ctx.Game.Current;
            _ctx.Chat.Info("MELRAVEL-Binder {S}" + Version + "{P} | SA-MP {S}" + (session?.SampVersionName ?? "-") +
                           "{P} | Name: {S}" + _ctx.Samp.PlayerName + "{P} | Befehle: {S}" + _ctx.Commands.List().Count());
            return Task.CompletedTask;
        }
    }
}
