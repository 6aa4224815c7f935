using System;
using belnetor.Mde;
using belnetor.Sage100.Wawi.Mde.Builders;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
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
    }
}
