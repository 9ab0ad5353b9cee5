using Xunit;

namespace Melravel.Tests
{
    public class HotkeyTests
    {
        [Fact]
        public void Text_hotkey_and_fixed_hotkey_send_in_the_game_but_not_while_the_chat_is_open()
        {
            using (var run = new BinderRun("[Texte]\nText1=Guten Tag allerseits\nText2=Eintragen\n[Hotkeys]\nHotkey1=F7\nHotkey2=F9"))
            {
                run.WaitConnected();
                run.Console("key F7");
                run.WaitForGame("-> Server: Guten Tag allerseits");
                // Alt+P: position in the crew chat (Grove Street is Ganton, Los Santos).
                run.Console("key !p");
                run.WaitForGame("-> Server: /crew Aktuelle Position: Ganton, Los Santos - HP: 100$");
                // With the chat input open a text hotkey does nothing; "Eintragen" binds nothing.
                run.Console("key t");
                run.Console("key F7");
                run.Console("key Esc");
                run.Console("key F9");
                run.Console("key o");
                Assert.Matches("/crewmembers$", run.WaitForGame("-> Server: "));
            }
        }
    }
}
