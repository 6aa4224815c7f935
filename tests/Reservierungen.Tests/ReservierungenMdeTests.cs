using System;
using System.IO;
using System.Linq;
using belnetor.OfficeLine.Wawi.MDE;
using Dapper;
using RenlarexHost;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;
using Xunit;

namespace Reservierungen.Tests
{
    /// <summary>RES-11: 017's GARRITIX handler on the MDE release of a sales document (list GarritixLiefConvABF), fired as
    /// the release fires its lists (Mandant.ExecuteGARRITIX by name) with the context 015 builds.</summary>
    public class ReservierungenMdeTests
    {
        private static readonly Lazy<string> Template = new Lazy<string>(() =>
        {
            var file = Path.Combine(Path.GetTempPath(), "resmde-template-" + Guid.NewGuid().ToString("N") + ".db");
            HostSession.CreateDatabase(file, 1, HostSession.DefaultUser);
            HostSession.Seed(file, new[] { "telrirel-seed.sql", "res-gx-seed.sql", "res-mde-seed.sql" }.Select(f => Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", f)).ToArray());
            GarritixDefinitionManager.Register(new belnetor.OfficeLine.Wawi.Reservierungen.Mde.GarritixHandler());
            return file;
        });

        private static string NewDatabase()
        {
            var file = Path.Combine(Path.GetTempPath(), "resmde-" + Guid.NewGuid().ToString("N") + ".db");
            File.Copy(Template.Value, file);
            return file;
        }

        // a captured line of 10 (base) referring to order 1 position 101, as the MDE scan brings it
        private static MdeBeleg Capture(Mandant man, short chargenpflicht = 0, decimal menge = 10m)
        {
            var mdeBeleg = new MdeBeleg();
            mdeBeleg.Initialize(man, 2026, "WAR");
            mdeBeleg.ReferenzTyp = "VK";
            var pos = mdeBeleg.addPosition();
            pos.Artikelnummer = "A-100";
            pos.Chargenpflicht = chargenpflicht;
            pos.MengeBasis = menge;
            pos.Menge = menge;
            var posRef = pos.addMdePositionReferenz();
            posRef.ReferenzBelId = 1;
            posRef.ReferenzBelPosId = 101;
            posRef.MengeBasis = menge;
            posRef.Menge = menge;
            return mdeBeleg;
        }

        private static bool Release(Mandant man, MdeBeleg mdeBeleg, out GarritixContextMdeBelegConverterAbf ctx)
        {
            ctx = new GarritixContextMdeBelegConverterAbf((MdeBelegConverterBase)null, mdeBeleg, null, false, new ApplicationStateInfo());
            return man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.GarritixLiefConvABF), ctx);
        }

        // RES-11: the two reservations of the order position (CH-1 6, CH-2 4) become the line's target batches, and the
        // line is split into one line per batch.
        [Fact]
        public void AbfRelease_AddsReservedBatchesAndSplits()
        {
            using (var man = HostSession.Open(NewDatabase()))
            {
                var mdeBeleg = Capture(man);
                Assert.True(Release(man, mdeBeleg, out var ctx), mdeBeleg.Errors.GetDescriptionSummary());
                Assert.False(ctx.Cancel);
                var lines = mdeBeleg.MdePositionenAll.Cast<MdeBelegPosition>().Select(p => (p.MdePosReferenzen[0].MdePosRefChargen[0].Charge, p.MengeBasis)).OrderBy(x => x.Charge).ToArray();
                Assert.Equal(new[] { ("CH-1", 6m), ("CH-2", 4m) }, lines);
            }
        }

        // With quantities cut to the reserved ones (250209340) a batch-managed line without any reservation is cut to 0
        // and removed, and the release stops with its error.
        [Fact]
        public void AbfRelease_CutToReserved_NothingReservedCancels()
        {
            var db = NewDatabase();
            using (var man = HostSession.Open(db))
            {
                man.MainDevice.RealConnection.Execute("DELETE FROM abaReservierungen; INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 250209340, 0, '*', '-1')");
            }
            using (var man = HostSession.Open(db))
            {
                var mdeBeleg = Capture(man, chargenpflicht: 3);
                Assert.False(Release(man, mdeBeleg, out var ctx));
                Assert.True(ctx.Cancel);
                Assert.Empty(mdeBeleg.MdePositionen.Cast<MdeBelegPosition>());
                Assert.Contains("Keine freizugebenden Positionen", mdeBeleg.Errors.GetDescriptionSummary());
            }
        }
    }
}
