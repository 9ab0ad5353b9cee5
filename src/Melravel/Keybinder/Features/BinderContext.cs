using Melravel.Keybinder.Chat;
using Melravel.Keybinder.Commands;
using Melravel.Keybinder.Config;
using Melravel.Keybinder.Game;
using Melravel.Keybinder.Input;
using Melravel.Keybinder.Samp;
using Melravel.Keybinder.Stats;

namespace Melravel.Keybinder.Features
{
    /// <summary>
    /// Everything a feature needs, filled in once by BinderApp and shared by all features.
    /// </summary>
    internal sealed class BinderContext
    {
        public GameConnection Game { get; set; }
        public SampClient Samp { get; set; }
        public GameState Player { get; set; }
        public PlayerList Players { get; set; }
        public ChatOutput Chat { get; set; }
        public ChatLogReader ChatLog { get; set; }
        public CommandRouter Commands { get; set; }
        public Settings Settings { get; set; }
        public IniFile Ini { get; set; }
        public StatsStore Stats { get; set; }
        public InventoryStore Inventory { get; set; }
        public Placeholders Placeholders { get; set; }
        public KeyPrompt Keys { get; set; }
        public ChatCommandInterceptor Input { get; set; }
        public BinderState State { get; set; }
        /// <summary>The binder's folder (Settings.ini, Files\...).</summary>
        public string Directory { get; set; }
    }
}
