/*
 * Runs the self-test in this process without a game running and expects exit code 0 with a passing
 * report, deleting the temp file afterwards.
 */
using System.IO;
using Melravel.Keybinder;
using Xunit;

namespace Melravel.Tests
{
    public class SelfTestTests
    {
        [Fact]
        public void SelfTest_without_game_passes_and_writes_its_report()
        {
            var report = Path.GetTempFileName();
            try
            {
                Assert.Equal(0, SelfTest.Run(report));
                Assert.Contains("ERGEBNIS: alles OK", File.ReadAllText(report));
            }
            finally { File.Delete(report); }
        }
    }
}
