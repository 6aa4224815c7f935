/*
 * Checks through the host runner that the total completion of production order 1001, prepared and
 * then executed on an FaBelegManager, books only material marked for location W1 and lowers only
 * that stock row.
 */
using System.Linq;
using belnetor.Sage100.Integration.Pps;
using Xunit;

namespace Pps.Tests
{
    public class RetrogradStandortTests
    {
        // CORE-39 in location mode 2: the total completion of order 1001 at location W1 books only the material marked there
        // (M-200, 20 of 100), not M-300 (data/pps-retrograd-standort.sql).
        [Fact]
        public void GesamtRueckmeldung_StandortArtikelbezogen()
        {
            var db = TestHost.NewFile("vpps10.sql", "pps-seed.sql", "pps-retrograd-standort.sql");
            var output = TestHost.Run(db, new[] { "--plugin", typeof(belnetor.Sage100.Integration.Tools).Assembly.Location, "--plugin", typeof(FaBelegManager).Assembly.Location,
                "invoke", "belnetor.Sage100.Integration.Pps.FaBelegManager.new", "--then", "$1.PrepareGesamtRueckmeldung", "1001", "10", "false", "false", "--then", "$2.Execute" });
            Assert.Contains("rc=0", output);
            // group_concat joins every Typ 2 row of the order into one string, so a split giving
            // exactly one entry also proves no M-300 row was booked.
            Assert.Equal(new[] { "M-200:20" }, TestHost.Scalar<string>(db,
                "select group_concat(Artikelnummer || ':' || Menge) from ELBELORPpsRueckmeldungen where BelID = 1001 and Typ = 2").Split(','));
            // Taking 20 from row 1001 leaves 80 of its 100; row 1002 must still read 50 after the
            // run.
            Assert.Equal(80m, TestHost.Scalar<decimal>(db, "select Bestand from ELBELORLagerplatzbestaende where BestandsID = 1001"));
            Assert.Equal(50m, TestHost.Scalar<decimal>(db, "select Bestand from ELBELORLagerplatzbestaende where BestandsID = 1002"));
        }
    }
}
