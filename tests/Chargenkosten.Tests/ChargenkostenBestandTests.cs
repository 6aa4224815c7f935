using System;
using System.IO;
using System.Linq;
using Dapper;
using RenlarexHost;
using Renlarex.OfficeLine.Shared.Customizing;
using Xunit;

namespace Chargenkosten.Tests
{
    /// <summary>CHK-05 limited to the batches in stock (abaVwChargenBestandForKosten) on data/ plus chk-bestand-seed.sql: CH-1 in stock, CH-2 used up.</summary>
    public class ChargenkostenBestandTests
    {
        // CHK-05 with KalkulationChargenNurBestand: only CH-1 (12 in stock) gets its share of the additional costs,
        // CH-2 (stock 0) keeps its cost price.
        [Fact]
        public void CalculateChargenkosten_NurBestand_OnlyBatchesInStock()
        {
            var db = Path.Combine(Path.GetTempPath(), "chk-bestand-" + Guid.NewGuid().ToString("N") + ".db");
            HostSession.CreateDatabase(db, 1, HostSession.DefaultUser);
            var data = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data");
            HostSession.Seed(db, new[] { "telrirel-seed.sql", "chk-seed.sql", "chk-bestand-seed.sql" }.Select(f => Path.Combine(data, f)));
            GarritixDefinitionManager.Clear();
            var plugin = typeof(belnetor.Sage100.Wawi.Chargenkosten.RealTimeData.Macros.CalculateChargenkosten).Assembly.Location;
            Assert.Equal(0, Program.Main(new[] { "--db", db, "--plugin", plugin, "macro", "CalculateChargenkosten", "EinkaufKalkulation=true",
                "KalkulationChargenNurBestand=true", "EinkaufBelegjahrVon=2026", "EinkaufBelegjahrBis=2026" }));
            using (var man = HostSession.Open(db))
            {
                Assert.Equal(3.625m, man.MainDevice.RealConnection.QueryFirst<decimal>("SELECT USER_EK FROM ELBELORChargen WHERE Charge = 'CH-1'"));
                Assert.Equal(5m, man.MainDevice.RealConnection.QueryFirst<decimal>("SELECT USER_EK FROM ELBELORChargen WHERE Charge = 'CH-2'"));
            }
        }
    }
}
