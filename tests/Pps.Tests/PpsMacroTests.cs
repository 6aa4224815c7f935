using System.IO;
using Xunit;

namespace Pps.Tests
{
    /// <summary>The production macros of 083/085 (PPS-07, PPS-08) through the host runner.</summary>
    public class PpsMacroTests
    {
        private static string Plugin<T>() => typeof(T).Assembly.Location;

        // PPS-07: the production quantity of order 1001 (10) is handed back as Fertigungsmenge; an unknown order gives 0.
        [Fact]
        public void CalcFertigungsmenge_ReadsTheOrder()
        {
            var db = TestHost.NewFile("vpps10.sql", "pps-seed.sql");
            var plugin = Plugin<belnetor.Sage100.Wawi.Pps.RealTimeData.Macros.CalcFertigungsmenge>();
            Assert.Contains("Fertigungsmenge = 10", TestHost.Run(db, "--plugin", plugin, "macro", "CalcFertigungsmenge", "FaBelegSource=1001"));
            Assert.Contains("Fertigungsmenge = 0", TestHost.Run(db, "--plugin", plugin, "macro", "CalcFertigungsmenge", "FaBelegSource=4711"));
        }

        // PPS-04: order 1001 (10, 2026-12-18 to 12-22) split in 5 proposes orders of 2 with the order's dates.
        [Fact]
        public void FertigungsauftraegeSplitten_ProposesOrdersWithTheDates()
        {
            var db = TestHost.NewFile("vpps10.sql", "pps-seed.sql");
            var plugin = Plugin<belnetor.Sage100.Wawi.Pps.RealTimeData.Macros.FertigungsauftraegeSplitten>();
            var output = TestHost.Run(db, "--plugin", plugin, "macro", "FertigungsauftraegeSplitten", "_BelID=1001", "_MengeTeilen=5", "_MengeJeAuftrag=0", "_Method=MengeTeilenAfterUpdate");
            Assert.DoesNotContain("cancelled", output);
            Assert.Contains("Nummer=4;BelID=1001;Starttermin=2026-12-18T00:00:00;Endtermin=2026-12-22T00:00:00;Fertigungmenge=2", output);
        }

        // PPS-08: the shipping-unit check before the total completion of order 1001 (P-100 a pallet article, blocking
        // mode 2) runs and lets it pass; without the order's id it cancels.
        [Fact]
        public void GesamtfertigmeldungValidator_Runs()
        {
            var db = TestHost.NewFile("vpps10.sql", "pps-seed.sql", "pps-ve-seed.sql");
            var plugin = Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "belnetor.Sage100.Wawi.Pps.RealTimeData.Macros.dll");
            Assert.Contains("macro GesamtfertigmeldungValidator done", TestHost.Run(db, "--plugin", plugin, "macro", "GesamtfertigmeldungValidator", "_FaBelID=1001", "_MitUnterbaugruppen=0"));
            Assert.Contains("macro GesamtfertigmeldungValidator cancelled", TestHost.Run(db, "--plugin", plugin, "macro", "GesamtfertigmeldungValidator", "_MitUnterbaugruppen=0"));
        }
    }
}
