using System.Linq;
using belnetor.Sage100.Wawi.Verfuegbarkeit.GARRITIX;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Helpers;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Xunit;

namespace Pps.Tests
{
    public class VerfuegbarkeitJobTests
    {
        private static readonly string[] Seeds = { "verf-seed.sql" };

        // VERF-10: the availability licence (app 41) is checked by the licence library, which refuses it.
        [Fact]
        public void Lizenzpruefung_Refused()
        {
            var db = TestHost.NewFile(Seeds);
            using (var man = TestHost.Open(db))
            {
                var asi = new ApplicationStateInfo();
                Assert.False(BasicFunctions.Lizenzpruefung(man, null, true, asi));
            }
        }

        // VERF-01: BelegBeforeSave on order confirmation 1 (check on, mode warning) runs the sales availability manager,
        // which stops at the refused licence; the document is not saved.
        [Fact]
        public void BelegBeforeSave_StopsAtLicence()
        {
            var db = TestHost.NewFile(Seeds);
            using (var man = TestHost.Open(db))
            {
                var beleg = new Beleg(man, Erfassungsart.Verkauf);
                Assert.True(beleg.Load(1));
                var ctx = new GarritixContextBelegBeforeSave(man, GarritixDefinitionManager.GarritixListId.BelegBeforeSave, beleg);
                var ok = new GarritixHandlerAbf().Entry(ctx);
                Assert.False(ok);
                Assert.True(ctx.DoNotSave);
                Assert.Contains("Verfügbarkeitsanzeige (41) ist keine Lizenz vorhanden", ctx.Message);
            }
        }
    }
}
