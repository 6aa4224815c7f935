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
            return file;
        });

        // production order 1001 (vpps10) whose material line 2001 (M-200) reserves 20 of batch CH-1; the batch has no
        // record of its own
        private static readonly Lazy<string> PpsTemplate = new Lazy<string>(() =>
        {
            var file = Path.Combine(Path.GetTempPath(), "resmdepps-template-" + Guid.NewGuid().ToString("N") + ".db");
            HostSession.CreateDatabase(file, 1, HostSession.DefaultUser);
            HostSession.Seed(file, new[] { "vpps10.sql", "res-fa-seed.sql", "res-mde-seed.sql" }.Select(f => Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", f)).ToArray());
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

        // 017's handler alone, as the host loads it (the runner's other runs in this process load their own)
        private static void LoadHandler()
        {
            GarritixDefinitionManager.Clear();
            GarritixDefinitionManager.Register(new belnetor.OfficeLine.Wawi.Reservierungen.Mde.GarritixHandler());
        }

        private static bool Release(Mandant man, MdeBeleg mdeBeleg, out GarritixContextMdeBelegConverterAbf ctx)
        {
            LoadHandler();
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

        // PPS release: a reserved batch that has no batch record of its own (only "EK:"/"PPS:" batches may lack one) is
        // an error on the document, and the release is cancelled before the lines are split.
        [Fact]
        public void PpsRelease_ReservedBatchWithoutRecordCancels()
        {
            var file = Path.Combine(Path.GetTempPath(), "resmdepps-" + Guid.NewGuid().ToString("N") + ".db");
            File.Copy(PpsTemplate.Value, file);
            using (var man = HostSession.Open(file))
            {
                var mdeBeleg = new MdeBeleg();
                mdeBeleg.Initialize(man, 2026, "WAR");
                mdeBeleg.ReferenzTyp = "PPS";
                var pos = mdeBeleg.addPosition();
                pos.Artikelnummer = "M-200";
                pos.MengeBasis = 20m;
                var posRef = pos.addMdePositionReferenz();
                posRef.ReferenzBelId = 1001;
                posRef.ReferenzBelPosId = 2001;
                posRef.MengeBasis = 20m;
                LoadHandler();
                var ctx = new GarritixContextMdeBelegConverterPps(null, mdeBeleg, null, false, new ApplicationStateInfo());
                Assert.False(man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.GarritixLiefConvPPS), ctx));
                Assert.True(ctx.Cancel);
                Assert.Equal("CH-1", posRef.MdePosRefChargen[0].Charge);
                Assert.Contains("Die Charge M-200::0::CH-1 ist nicht vorhanden.", mdeBeleg.Errors.GetDescriptionSummary());
            }
        }
    }
}
