using System;

namespace Melravel.Keybinder.Game
{
    /// <summary>
    /// A read, write, allocation or remote call in the game process failed.
    /// </summary>
    internal sealed class GameMemoryException : Exception
    {
        public GameMemoryException(string message) : base(message)
        {
        }
    }
}
