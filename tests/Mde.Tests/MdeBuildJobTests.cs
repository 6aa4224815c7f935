using System;
using belnetor.Mde;
using belnetor.Sage100.Wawi.Mde.Builders;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;
using Xunit;

namespace Mde.Tests
{
    /// <summary>The posting jobs of 074 (MDE-04…10) on data/mde-seed.sql: the goods receipt MDE01/7/2612180001 (type WE)
    /// is given to a builder as 076's VerarbeitungMdeBelegeJob does (Initialize, Prepare, Execute).</summary>
    public class MdeBuildJobTests
    {
        private const long Wareneingang = 2612180001;

        private static MdeBuildAbf Run(Mandant man)
        {
            var conn = man.MainDevice.RealConnection;
            var beleg = MdeBelegeData.Get(conn, null, 1, 7, "MDE01", Wareneingang, TableMode.Standard);
            var builder = new MdeBuildAbf();
            builder.Initialize(man, 2026, beleg, new ApplicationStateInfo(), true);
            builder.Prepare();
            builder.Execute();
            return builder;
        }

        // MDE-04: posting the goods receipt as purchase document stops at the licence of "mobile Datenerfassung" (the
        // licence library refuses): the error is the builder's, no ERP document is made, the MDE document stays open.
        [Fact]
        public void MdeBuildAbf_StopsAtLicence()
        {
            using (var man = MdeDatabase.Open())
            {
                var builder = Run(man);
                Assert.Contains("mobile Datenerfassung", builder.Errors.GetDescriptionSummary());
                Assert.Contains("keine Lizenz", builder.Errors.GetDescriptionSummary());
                Assert.Equal(0L, Convert.ToInt64(MdeDatabase.Scalar(man, "SELECT COUNT(*) FROM KHKEKBelege")));
                Assert.Equal(0L, Convert.ToInt64(MdeDatabase.Scalar(man, "SELECT IstVerarbeitet FROM abaMdeBelege WHERE MdeBelID = " + Wareneingang)));
            }
        }

        // MDE-04 (rule): a document type marked istVerarbeitenNOP is only set processed, without licence, document or
        // transaction.
        [Fact]
        public void MdeBuild_NopType_OnlyMarksProcessed()
        {
            using (var man = MdeDatabase.Open())
            {
                MdeDatabase.Scalar(man, "UPDATE abaMdeBelegarten SET istVerarbeitenNOP = -1 WHERE Kennzeichen = 'WE'");
                var builder = Run(man);
                Assert.Equal(0, builder.Errors.NumberOfErrors);
                Assert.NotEqual(0L, Convert.ToInt64(MdeDatabase.Scalar(man, "SELECT IstVerarbeitet FROM abaMdeBelege WHERE MdeBelID = " + Wareneingang)));
                Assert.Equal(0L, Convert.ToInt64(MdeDatabase.Scalar(man, "SELECT COUNT(*) FROM KHKEKBelege")));
            }
        }

        // MDE-13: the take-over of count list 3 is vetoed (GARRITIX 140, BeforeInventurUebernahme) while an MDE count
        // document addressed to it is unprocessed; once it is processed the take-over goes ahead.
        [Fact]
        public void GarritixBeforeInventurUebernahme_VetoWhileMdeCountOpen()
        {
            using (var man = MdeDatabase.Open())
            {
                MdeDatabase.Scalar(man, "INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstInventur, Aktiv, Anzeigeindex, Command) VALUES ('INV', 'Inventur', -1, -1, 3, '')");
                MdeDatabase.Scalar(man, "INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr) " +
                                        "VALUES ('MDE01', 1, 8, 2612180002, 'INV', '3', '2026-12-18', 'mde1', 0, 0, 0, 0, 0, 2026)");
                var handler = new belnetor.Sage100.Wawi.Mde.GARRITIX.GarritixHandler();
                var inventur = new Renlarex.OfficeLine.Wawi.LagerEngine.Inventur(man, new DateTime(2026, 12, 31), 2026);
                var ctx = new Renlarex.OfficeLine.Wawi.Inventur.GarritixContextBeforeInventurUebernahme(man, (GarritixDefinitionManager.GarritixListId)140, 3, inventur);
                Assert.False(handler.Entry(ctx));
                Assert.True(ctx.Cancel);
                Assert.Contains("unverarbeitete MDE-Belege", inventur.Errors.GetDescriptionSummary());

                MdeDatabase.Scalar(man, "UPDATE abaMdeBelege SET IstVerarbeitet = -1 WHERE MdeBelID = 2612180002");
                var ctx2 = new Renlarex.OfficeLine.Wawi.Inventur.GarritixContextBeforeInventurUebernahme(man, (GarritixDefinitionManager.GarritixListId)140, 3, inventur);
                Assert.True(handler.Entry(ctx2));
            }
        }
    }
}
