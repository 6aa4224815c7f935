using System.IO;
using belnetor.Sage100.Integration.Data;
using Xunit;

namespace Pps.Tests
{
    /// <summary>The production macros of 083/085 (PPS-05, PPS-07, PPS-08) through the host runner.</summary>
    public class PpsMacroTests
    {
        private static string Plugin<T>() => typeof(T).Assembly.Location;

        // PPS-07: the production quantity of order 1001 (10, then 2.5) is handed back as Fertigungsmenge; an unknown order gives 0.
        [Fact]
        public void CalcFertigungsmenge_ReadsTheOrder()
        {
            var db = TestHost.NewFile("vpps10.sql", "pps-seed.sql");
            var plugin = Plugin<belnetor.Sage100.Wawi.Pps.RealTimeData.Macros.CalcFertigungsmenge>();
            Assert.Contains("Fertigungsmenge = 10", TestHost.Run(db, "--plugin", plugin, "macro", "CalcFertigungsmenge", "FaBelegSource=1001"));
            Assert.Contains("Fertigungsmenge = 0", TestHost.Run(db, "--plugin", plugin, "macro", "CalcFertigungsmenge", "FaBelegSource=4711"));
            // a fractional quantity comes back whole, not rounded to an integer
            using (var man = TestHost.Open(db))
                man.MainDevice.Execute("UPDATE ELBELORPpsFaBelege SET Fertigungmenge = 2.5 WHERE Mandant = 1 AND BelID = 1001");
            Assert.Contains("Fertigungsmenge = 2.5", TestHost.Run(db, "--plugin", plugin, "macro", "CalcFertigungsmenge", "FaBelegSource=1001"));
        }

        // PPS-05: the withdrawal place chosen for order 1001 (place 2) goes to its material line of M-200, whose article asks
        // for it; the order's head keeps its variant and text.
        [Fact]
        public void FertigungsauftragEntnahmeLagerplatz_SetsTheMaterialPlace()
        {
            var db = TestHost.NewFile("vpps10.sql", "pps-seed.sql");
            using (var man = TestHost.Open(db))
            {
                man.MainDevice.Execute("UPDATE ELBELORArtikel SET USER_PpsMaLagerplatzSetzen = -1 WHERE Mandant = 1 AND Artikelnummer = 'M-200'");
                man.MainDevice.Execute("UPDATE ELBELORPpsFaBelege SET Variante = 'gross', Bezeichnung1 = 'Produkt gross' WHERE Mandant = 1 AND BelID = 1001");
            }
            var plugin = Plugin<belnetor.Sage100.Wawi.Pps.RealTimeData.Macros.FertigungsauftragEntnahmeLagerplatz>();
            Assert.Contains("macro FertigungsauftragEntnahmeLagerplatz done", TestHost.Run(db, "--plugin", plugin, "macro", "FertigungsauftragEntnahmeLagerplatz", "_Method=ExecuteEntnahmeLagerplatz", "BelID=1001", "Lagerplatz=2"));
            Assert.Equal(2, TestHost.Scalar<int>(db, "SELECT PlatzID FROM ELBELORPpsFaBelegePositionen WHERE BelPosID = 2001"));
            Assert.Equal("gross", TestHost.Scalar<string>(db, "SELECT Variante FROM ELBELORPpsFaBelege WHERE BelID = 1001"));
            Assert.Equal("Produkt gross", TestHost.Scalar<string>(db, "SELECT Bezeichnung1 FROM ELBELORPpsFaBelege WHERE BelID = 1001"));
        }

        // PPS-04: order 1001 (10, 2026-12-18 to 12-22) split in 5 proposes orders 2 to 5 of 2 with the order's dates.
        [Fact]
        public void FertigungsauftraegeSplitten_ProposesOrdersWithTheDates()
        {
            var db = TestHost.NewFile("vpps10.sql", "pps-seed.sql");
            var plugin = Plugin<belnetor.Sage100.Wawi.Pps.RealTimeData.Macros.FertigungsauftraegeSplitten>();
            var output = TestHost.Run(db, "--plugin", plugin, "macro", "FertigungsauftraegeSplitten", "_BelID=1001", "_MengeTeilen=5", "_MengeJeAuftrag=0", "_Method=MengeTeilenAfterUpdate");
            Assert.DoesNotContain("cancelled", output);
            Assert.Contains("Nummer=5;BelID=1001;Starttermin=2026-12-18T00:00:00;Endtermin=2026-12-22T00:00:00;Fertigungmenge=2", output);
        }

        // PPS-08: the shipping-unit check before the total completion of order 1001 (P-100 a pallet article, blocking
        // mode 2) with its sub-assembly cancels with 084's message for each short line (P-200: none of 12 on PR-02,
        // P-100: 9 of 14 on PR-01); without the order's id it cancels.
        [Fact]
        public void GesamtfertigmeldungValidator_ReportsEveryShortLine()
        {
            var db = TestHost.NewFile("vpps10.sql", "pps-seed.sql", "pps-ve-seed.sql", "pps-ve-fehlmenge.sql");
            var plugin = Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "belnetor.Sage100.Wawi.Pps.RealTimeData.Macros.dll");
            var output = TestHost.Run(db, "--plugin", plugin, "macro", "GesamtfertigmeldungValidator", "_FaBelID=1001", "_MitUnterbaugruppen=1");
            Assert.Contains("macro GesamtfertigmeldungValidator cancelled: Ressource P-200:0: Nicht genügend Menge (benötigt: 12.00) auf Lager PR-02 vorhanden.", output);
            Assert.Contains("Ressource P-100:0: Nicht genügend Menge (benötigt: 14.00) auf Lager PR-01 vorhanden.", output);
            Assert.Contains("macro GesamtfertigmeldungValidator cancelled", TestHost.Run(db, "--plugin", plugin, "macro", "GesamtfertigmeldungValidator", "_MitUnterbaugruppen=0"));
        }
    }
}
