/*
 * CommandRouter maps slash-command names to async handlers, ignoring letter case. Features
 * register their names once, and TryParse or TryParseOnSpace turns typed input into a
 * CommandContext. Execute then runs the matching handler on the thread pool and logs any exception
 * it throws. CommandContext carries the lowercased name, the raw argument text and that text split
 * on spaces.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Melravel.Keybinder.App;

namespace Melravel.Keybinder.Commands
{
    internal sealed class CommandContext
    {
        public CommandContext(string name, string args)
        {
            Name = name;
            Args = args;
            // Empty entries are dropped, so "5  100" gives ["5", "100"], and empty args give an
            // empty array. args must not be null, and TryParse never passes null.
            ArgList = args.Length == 0 ? new string[0] : args.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
        }

        public string Name { get; }
        public string Args { get; }
        public string[] ArgList { get; }
    }

    /// <summary>
    /// Central registry of the binder's chat commands.
    /// </summary>
    internal sealed class CommandRouter
    {
        private sealed class Registration
        {
            public string[] Names;
            public string Description;
            public Func<CommandContext, Task> Handler;
        }

        private readonly Dictionary<string, Registration> _byName = new Dictionary<string, Registration>(StringComparer.OrdinalIgnoreCase);
        private readonly List<Registration> _all = new List<Registration>();
        private readonly HashSet<string> _needsArgs = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        public void Register(string description, Func<CommandContext, Task> handler, params string[] names)
        {
            // All alias names share one Registration, which lets List show them as one entry.
            var reg = new Registration { Names = names, Description = description, Handler = handler };
            foreach (var name in names)
            {
                if (!name.StartsWith("/") || name.Contains(" "))
                {
                    throw new ArgumentException("Befehle beginnen mit / und enthalten keine Leerzeichen: " + name);
                }

                // The check ignores letter case, so "/GFMAP" clashes with "/gfmap".
                if (_byName.ContainsKey(name))
                {
                    throw new ArgumentException("Befehl doppelt registriert: " + name);
                }

                _byName[name] = reg;
            }

            _all.Add(reg);
        }

        public bool TryParse(string input, out CommandContext context)
        {
            context = null;
            input = (input ?? "").Trim();
            if (!input.StartsWith("/")) { return false; }
            int sp = input.IndexOf(' ');
            // Example: "  /GFMAP on " gives the name "/gfmap" and the args "on".
            string name = (sp < 0 ? input : input.Substring(0, sp)).ToLowerInvariant();
            // Slash input that is not registered returns false and leaves context null.
            if (!_byName.ContainsKey(name)) { return false; }
            context = new CommandContext(name, sp < 0 ? "" : input.Substring(sp + 1).Trim());
            return true;
        }

        public void Execute(CommandContext context)
        {
            // The context must come from this router's parsing, otherwise the indexer throws
            // KeyNotFoundException.
            Registration reg = _byName[context.Name];
            Log.Info("Befehl " + context.Name + (context.Args.Length > 0 ? " " + context.Args : ""));
            // Runs fire-and-forget: Execute returns before the handler finishes, and handler
            // exceptions are only logged.
            Task.Run(async () =>
            {
                try { await reg.Handler(context).ConfigureAwait(false); }
                catch (Exception ex) { Log.Error("Befehl " + context.Name, ex); }
            });
        }

        /// <summary>Marks commands that only run once arguments follow.</summary>
        public void RequireArguments(params string[] names)
        {
            foreach (var name in names)
            {
                _needsArgs.Add(name);
            }
        }

        /// <summary>Parses a bare command without arguments, unless the command requires arguments.</summary>
        public bool TryParseOnSpace(string text, out CommandContext context)
        {
            context = null;
            CommandContext parsed;
            // Rejects text that contains any space, and commands marked by RequireArguments.
            // Example: "/gfmap" parses, but "/gfmap x" returns false.
            if (text == null || text.Contains(" ") || !TryParse(text, out parsed) || _needsArgs.Contains(parsed.Name))
            {
                return false;
            }

            context = parsed;
            return true;
        }

        public IEnumerable<KeyValuePair<string, string>> List()
        {
            // Entries come in registration order, with aliases joined by ", ".
            return _all.Select(r => new KeyValuePair<string, string>(string.Join(", ", r.Names), r.Description));
        }
    }
}
