using System.Threading;
using Melravel.Keybinder.Stats;
using Xunit;
using static Melravel.Tests.ChatText;

namespace Melravel.Tests
{
    public class ChatEventTests
    {
        [Fact]
        public void Server_lines_count_contracts_and_a_wheelman_offer_is_accepted_with_x()
        {
            using (var run = new BinderRun("[Stats]\nContractGeld=1.000"))
            {
                run.WaitConnected();
                // Another hitman's contract is not counted.
                run.Console("chat << Hitman Tom_Tester hat den Auftrag ausgeführt und Opfer_Eins für 9.000$ getötet. >>");
                // Only this contract is counted, by max_mustermann; the line before, by another
                // hitman, is not.
                run.Console("chat << Hitman max_mustermann hat den Auftrag ausgeführt und Opfer_Zwei für 25.000$ getötet. >>");
                run.WaitForGame(P("Durchgeführte Contracts: ~1$"));
                run.WaitForGame(P("Verdienst durch Contracts: ~25\\.000~\\$"));
                // The seeded 1.000, read as 1000, plus the 25.000 earned gives 26000. The day's
                // section holds only the 25000 from this run.
                Assert.Equal("26000", run.Ini("Stats", "ContractGeld"));
                Assert.Equal("25000", run.Ini(StatsStore.TodaySection, "ContractGeld"));
                Assert.Equal("1", run.Ini("Hitman", "contracts"));

                run.Console("chat ** Tom_Tester braucht einen Wheelman, Wanteds: 3, Standort: Ganton (/accept wheelman zum annehmen).");
                run.WaitForGame(P("Möchtest du diesen Auftrag annehmen\\? \\[mit '~X~' bestätigen\\]"));
                Thread.Sleep(300);
                // An x typed into the open chat input is no confirmation.
                run.Console("key t x Esc");
                run.WaitForGame("Chat-Eingabe\\] geschlossen");
                // Text is checked only after this point, so the /accept must come from the bare x
                // that follows, not from the x typed into the chat input.
                var before = run.GameText.Length;
                run.Console("key x");
                run.WaitForGame("-> Server: /accept wheelman$");
                Assert.Contains("/accept", run.GameText.Substring(before));
            }
        }
    }
}
