using System.Collections.Generic;
using belnetor.OfficeLine.Integration.Print;
using Renlarex.OfficeLine.Wawi.Tools;
using Xunit;

namespace Print.Tests
{
    public class PrintGrundlagenTests
    {
        // CORE-54 (012 PrintFunctionsAbf.ExportToFile reads these settings, first row first): for print document 1 of
        // invoice 4802 (kind VFX, customer D-1 of group G1) the customer's row comes before the kind's row, which comes
        // before the row for every document; the purchase row is not read.
        [Fact]
        public void ReadDruckGrundlagen_MostSpecificSettingsFirst()
        {
            var db = TestHost.NewFile("print012-seed.sql", "print012-grundlagen.sql");
            using (var man = TestHost.Open(db))
            {
                var beleg = new Renlarex.OfficeLine.Wawi.BelegEngine.Beleg(man, Erfassungsart.Verkauf);
                Assert.True(beleg.Load(4802));
                var drucker = new List<string>();
                using (var reader = BasicFunctions.ReadDruckGrundlagen(man, beleg, 1).ExecuteReader())
                    while (reader.Read())
                        drucker.Add(reader.GetString("Drucker"));
                Assert.Equal(new[] { "Kunde", "Rechnungen", "Allgemein" }, drucker);
            }
        }
    }
}
