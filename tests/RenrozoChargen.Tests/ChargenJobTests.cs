using System;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.Chargen;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Helper;
using Renlarex.OfficeLine.Shared;
using Xunit;
using Xunit.Abstractions;

namespace RenrozoChargen.Tests
{
    /// <summary>The jobs of the Wawi RENROZO batch handlers (086).</summary>
    public class ChargenJobTests
    {
        private readonly ITestOutputHelper _out;
        public ChargenJobTests(ITestOutputHelper output) { _out = output; }

        // RNZ-13: load a batch (raises GX belnetorChargeMainContainerLoad) and save it; the details (deep) stop at the missing table abaKomBelege.
        [Fact]
        public void ChargeMainContainer_LoadSave()
        {
            using (var man = RenrozoDatabase.Open())
            {
                var c = ChargeHelper.GetChargeMainContainer(man, "K-100", 0, "C1", false);
                _out.WriteLine(c.Charge + " " + c.Verfallsdatum + " " + c.Matchcode + " " + c.AbaArtikelCharge);
                Assert.Equal("BERGKAESE", c.Matchcode);
                Assert.Equal(new DateTime(2026, 12, 31), c.Verfallsdatum);
                // saved with a changed best-before date (the user fields read with it are empty: null, not DBNull)
                c.Verfallsdatum = new DateTime(2027, 1, 31);
                Assert.True(ChargeHelper.Save(man, c, true, new ApplicationStateInfo(), out _));
                Assert.Equal(new DateTime(2027, 1, 31), man.Scalar<DateTime>("SELECT Verfallsdatum FROM ELBELORChargen WHERE Artikel = 'K-100' AND Charge = 'C1'"));
                // an existing batch gets no first analysis again; a new batch gets K-100's two active characteristics
                Assert.Equal(0, man.Scalar<int>("SELECT COUNT(*) FROM dalnoViaAnalysen WHERE Charge = 'C1' AND AnalysenID IN (1, 2)"));
                c.Charge = "C8";
                Assert.True(ChargeHelper.Save(man, c, true, new ApplicationStateInfo(), out _));
                Assert.Equal(2, man.Scalar<int>("SELECT COUNT(*) FROM dalnoViaAnalysen WHERE Charge = 'C8' AND AnalysenID IN (1, 2)"));
                // an unknown batch gives no container
                Assert.Null(ChargeHelper.GetChargeMainContainer(man, "K-100", 0, "C9", false));
            }
        }

        // RNZ-17: batch number and best-before date for production order 5001: the batch generator needs its licence,
        // which the licence library refuses.
        [Fact]
        public void FaBeleg_GenerateChargeMhd_LicenceRefused()
        {
            using (var man = RenrozoDatabase.Open())
            {
                var fa = new FaBelegHelper(man, 5001);
                var ex = Assert.Throws<OfficeLineException>(() => fa.GenerateChargeMhd());
                Assert.Contains("keine Lizenz", ex.Message);
                Assert.Null(man.Scalar<string>("SELECT USER_ChargePalVorlage FROM ELBELORPpsFaBelege WHERE BelID = 5001"));
            }
        }

        // RNZ-18: release permission checks: the batch release needs the RENROZO licence (refused); changing a lock reason
        // needs the update right on the lock-reason form.
        [Fact]
        public void FreigabeManager_LicenceAndRights()
        {
            using (var man = RenrozoDatabase.Open())
            {
                Assert.False(FreigabeManager.HatBerechtigungChargeFreigeben(man, "sa", false, out var lic));
                Assert.Contains("keine Lizenz", lic.GetDescriptionSummary());
                var e1 = new ApplicationStateInfo();
                Assert.True(FreigabeManager.HatBerechtigungChargeSperrgrundAendern(man, "sa", true, e1));
                var e2 = new ApplicationStateInfo();
                Assert.False(FreigabeManager.HatBerechtigungChargeSperrgrundAendern(man, "lager", true, e2));
                Assert.StartsWith("Keine Berechtigung", e2.GetDescriptionSummary());
            }
        }

        // RNZ-16: batch label print of the pending print job.
        [Fact]
        public void PrintChargenEtikett()
        {
            using (var man = RenrozoDatabase.Open())
            {
                var conn = man.MainDevice.RealConnection();
                var job = belnetor.RENROZO.ChargeSerienNrDruckData.GetListNichtGedruckt(conn, null, man.Id).Single();
                Assert.True(ChargePrintFunctions.PrintChargenEtikett(man, job));
            }
        }
    }
}
