namespace Melravel.Keybinder.Input
{
    /// <summary>
    /// Ein Tastendruck im Spiel: virtueller Tastencode, Zustand der Umschalttasten beim Druck und
    /// ob die SA-MP-Chateingabe dabei offen war.
    /// </summary>
    internal sealed class GameKey
    {
        public GameKey(int vk, bool ctrl, bool alt, bool shift, bool win, bool chatOpen)
        {
            Vk = vk;
            Ctrl = ctrl;
            Alt = alt;
            Shift = shift;
            Win = win;
            ChatOpen = chatOpen;
        }

        public int Vk { get; }
        public bool Ctrl { get; }
        public bool Alt { get; }
        public bool Shift { get; }
        public bool Win { get; }
        public bool ChatOpen { get; }
    }
}
