using System;
using System.Threading.Tasks;

namespace Melravel.Keybinder.Input
{
    /// <summary>Fragt im Spiel nach einer Bestätigung mit der Taste X.</summary>
    internal sealed class KeyPrompt
    {
        private const int VK_X = 0x58;

        private readonly ChatCommandInterceptor _interceptor;
        private readonly Func<bool> _canAsk;

        public KeyPrompt(ChatCommandInterceptor interceptor, Func<bool> canAsk)
        {
            _interceptor = interceptor;
            _canAsk = canAsk;
        }

        /// <summary>
        /// True when X (without Ctrl/Alt, which belong to other hotkeys such as !x) is pressed while
        /// canAsk() holds; false when timeoutMs passes first.
        /// </summary>
        public async Task<bool> ConfirmXAsync(int timeoutMs)
        {
            var pressed = new TaskCompletionSource<bool>(TaskCreationOptions.RunContinuationsAsynchronously);
            Action<GameKey> onKey = key =>
            {
                if (key.Vk == VK_X && !key.Ctrl && !key.Alt && !key.Win && _canAsk()) pressed.TrySetResult(true);
            };
            _interceptor.GameKeyDown += onKey;
            try
            {
                Task first = await Task.WhenAny(pressed.Task, Task.Delay(timeoutMs)).ConfigureAwait(false);
                return first == pressed.Task;
            }
            finally { _interceptor.GameKeyDown -= onKey; }
        }
    }
}
