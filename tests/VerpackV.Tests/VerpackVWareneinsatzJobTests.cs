using System;
using System.IO;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.VerpackVerordnung.RealTimeData.Macros;
using Dapper;
using Renlarex.Shared.RealTimeData.Common;
using RenlarexHost;
using Xunit;

namespace VerpackV.Tests
{
    /// <summary>VPV-03 by usage quantities: the ingredients of a batch come through its input chain (the view
    /// abaRvbWareneinsatzChargenIn over 025's goods usage rows).</summary>
    public class VerpackVWareneinsatzJobTests
    {
        // VPV-03: 4 pieces VPV-200/W7 hold the 10 g paper of raw material VPV-RM, two levels down at 0.5 x 2 = 1 per piece.
        [Fact]
        public void HistorieExecute_ingredients_through_the_batch_chain()
        {
            var file = VpvDatabase.NewFile();
            HostSession.Seed(file, new[] { Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "vpv-wareneinsatz.sql") });
            using (var man = VpvDatabase.Open(file))
            {
                new HistorieExecute().Run(man, new NamedParameters(), out var cancel, out var message);
                Assert.False(cancel, message);

                var stoff = man.MainDevice.RealConnection().QuerySingle(
                    "SELECT i.Inhaltsstoff, i.MengeInGramm, i.HerkunftArtikelnummer, i.WareneinsatzMenge FROM abaVerpackVerordnungHistorie h "
                    + "JOIN abaVerpackVerordnungHistorieInhaltsstoffe i ON i.HistorieID = h.ID WHERE h.Artikelnummer = 'VPV-200' AND h.Charge = 'W7'");
                Assert.Equal("PAPIER", (string)stoff.Inhaltsstoff);
                Assert.Equal(10m, Convert.ToDecimal(stoff.MengeInGramm));
                Assert.Equal("VPV-RM", (string)stoff.HerkunftArtikelnummer);
                Assert.Equal(1m, Convert.ToDecimal(stoff.WareneinsatzMenge));
            }
        }
    }
}
