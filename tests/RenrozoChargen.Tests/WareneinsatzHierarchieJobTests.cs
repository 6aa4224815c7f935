using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using belnetor.RENROZO.Chargen;
using belnetor.RENROZO.Seriennummern;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Macros.Charge;
using belnetor.Sage100.Wawi.RENROZO.Freigaben;
using Dapper;
using Renlarex.OfficeLine.Engine;
using Renlarex.Shared.RealTimeData.Common;
using RenlarexHost;
using Xunit;

namespace RenrozoChargen.Tests
{
    /// <summary>The where-used trees of batches and serial numbers (abaRvbWareneinsatz*In/Out of 025/027), on the two-level
    /// chains of data\rnzc-hierarchie-seed.sql after the goods-usage rebuild of their orders.</summary>
    public class WareneinsatzHierarchieJobTests
    {
        private static Mandant OpenChain()
        {
            var file = RenrozoDatabase.NewFile();
            HostSession.Seed(file, new[] { Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "rnzc-hierarchie-seed.sql") });
            var man = RenrozoDatabase.Open(file);
            var conn = man.MainDevice.RealConnection();
            WareneinsatzChargenData.Rebuild(conn, man.MainDevice.RealTransaction(), man.Id, new HashSet<int> { 5001, 5003 }, true, "sa", true);
            WareneinsatzSeriennummernData.Rebuild(conn, man.MainDevice.RealTransaction(), man.Id, new HashSet<int> { 5004, 5005 }, true, "sa", true);
            return man;
        }

        // RNZ-12: the ovens made from part P-A1 (first level) and what was made from oven N-01 (second level).
        [Fact]
        public void SeriennummernHierarchieOut_TwoLevels()
        {
            using (var man = OpenChain())
            {
                var rows = WareneinsatzSeriennummernData.GetHierarchieOut(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, "S-400::0::P-A1", 0)
                    .Select(r => (r.Seriennummer, r.WESeriennummer, r.Ebene)).OrderBy(r => r.Ebene).ThenBy(r => r.Seriennummer).ToList();
                Assert.Equal(new[] { ("N-01", "P-A1", "1"), ("N-02", "P-A1", "1"), ("Z-01", "N-01", "1.1") }, rows);
            }
        }

        // RNZ-12: the link N-01 <- P-A1 of order 5004 (two ovens in one feedback) loads only N-01's finished-good detail; its
        // deep save keeps MengeFM 1 and leaves N-02's and P-A2's detail rows as they are.
        [Fact]
        public void SeriennummernGet_DeepSaveNurEigeneDetails()
        {
            using (var man = OpenChain())
            {
                var conn = man.MainDevice.RealConnection();
                var item = WareneinsatzSeriennummernData.Get(conn, man.MainDevice.RealTransaction(), man.Id, new HashSet<int> { 5004 }, "S-400::0::P-A1", true).First(w => w.Seriennummer == "N-01");
                Assert.Equal(new[] { "N-01" }, item.PpsDetailsFertigmeldungen.Select(d => d.Seriennummer).ToArray());
                WareneinsatzSeriennummernData.Save(conn, man.MainDevice.RealTransaction(), item, "sa", true);
                Assert.Equal(1m, man.Scalar<decimal>("select MengeFM from abaWareneinsatzSeriennummern where WareneinsatzID = @id", new { id = item.WareneinsatzID }));
                Assert.Equal("N-01,N-02,P-A1,P-A2", man.Scalar<string>("select group_concat(Seriennummer) from (select Seriennummer from abaWareneinsatzSeriennummernDetailsFM where BelID = 5004 union all select Seriennummer from abaWareneinsatzSeriennummernDetailsMA where BelID = 5004 order by 1)"));
            }
        }

        // RNZ-20: the recursive lock of material batch M-10/M2 locks the batches made from it, on both levels.
        [Fact]
        public void ChargeSperren_RekursivSperrtDaraus()
        {
            using (var man = OpenChain())
            {
                ChargenFreigabeManager.ChargeSperren(man, "M-10", 0, "M2", 3, "", "Ruecklauf", "Metall", false, false, true, false, "sa", null);
                var locked = man.MainDevice.RealConnection().Query<string>("select Artikel + '/' + Charge from ELBELORChargen where abaFreigabeStatus = 1 order by Artikel, Charge",
                    transaction: man.MainDevice.RealTransaction()).ToList();
                Assert.Equal(new[] { "K-100/C1", "K-100/C2", "M-10/M2", "W-200/W7" }, locked);
            }
        }

        // RNZ-21: W-200/W7 has a locked material batch in its tree (M-10/M1, two levels down) only once M1 is locked.
        [Fact]
        public void GetChargeGesperrterWareneinsatzVorhanden_LockedMaterialInTree()
        {
            using (var man = OpenChain())
            {
                string Gesperrt()
                {
                    var prms = new NamedParameters { new NamedParameter("_Artikelnummer", "W-200"), new NamedParameter("_AuspraegungID", "0"), new NamedParameter("_Charge", "W7") };
                    var res = new GetChargeGesperrterWareneinsatzVorhanden().Run(man, prms, out var cancel, out var message);
                    Assert.False(cancel, message);
                    return res.TryGetItem("_AnzahlGesperrt").Value;
                }
                Assert.Equal("0", Gesperrt());
                man.MainDevice.RealConnection().Execute("update ELBELORChargen set abaFreigabeStatus = 1 where Artikel = 'M-10' and Charge = 'M1'", transaction: man.MainDevice.RealTransaction());
                Assert.Equal("1", Gesperrt());
            }
        }

        // RNZ-19: the recipients of M-10/M1, accumulated over its where-used tree: the K-100 batches and W-200/W7 made from C1.
        [Fact]
        public void PrepareChargenEmpfaenger_KumuliertUeberHierarchie()
        {
            using (var man = OpenChain())
            {
                var prms = new NamedParameters { new NamedParameter("Artikelnummer", "M-10"), new NamedParameter("AuspraegungID", "0"), new NamedParameter("ChargeVon", "M1"),
                    new NamedParameter("ChargeBis", "M1"), new NamedParameter("MitPpsRueckmeldungen", "True"), new NamedParameter("Kumuliert", "True") };
                new PrepareChargenEmpfaenger().Run(man, prms, out var cancel, out var message);
                Assert.False(cancel, message);
                var rows = man.MainDevice.RealConnection().Query<string>("select distinct Artikelnummer + '/' + Charge from tdalnoViaNachweis order by 1",
                    transaction: man.MainDevice.RealTransaction()).ToList();
                Assert.Equal(new[] { "K-100/C1", "K-100/C2", "M-10/M1", "W-200/W7" }, rows);
            }
        }

        // RNZ-13: the deep load of K-100/C1 holds its material batches (In) and the batch made from it (Out), one level each.
        [Fact]
        public void GetChargeMainContainer_DeepMitWareneinsatz()
        {
            using (var man = OpenChain())
            {
                var container = belnetor.Sage100.Wawi.RENROZO.Chargen.Helper.ChargeHelper.GetChargeMainContainer(man, "K-100", 0, "C1", true);
                Assert.NotNull(container);
                Assert.Equal(new[] { "M1", "M2" }, container.WareneinsatzIn.Select(w => w.WECharge).OrderBy(c => c).ToArray());
                Assert.Equal(new[] { "W7" }, container.WareneinsatzOut.Select(w => w.Charge).ToArray());
            }
        }
    }
}
