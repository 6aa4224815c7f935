using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Rahmenvertrag;
using Renlarex.OfficeLine.Wawi.Tools;
using Xunit;

namespace Rahmenvertrag.Tests
{
    public class RahmenvertragJobTests
    {
        private const string Seed = "rv-seed.sql";

        private static RahmenvertragItem Vertrag(string kto, string artikel, decimal menge) => new RahmenvertragItem
        {
            Kto = kto, Typ = "VK", Artikelnummer = artikel, Rahmenmenge = menge, Rahmenpreis = 0.15m, Bezeichnung1 = "Vertrag " + artikel,
            Vertragsbeginn = new DateTime(2026, 1, 1), Vertragsende = new DateTime(2026, 12, 31), Aktiv = true
        };

        // CORE-44: a framework contract for 200 x S-400 becomes a contract confirmation (VRV) with its text (the text
        // block's document number placeholder filled in) and article position and is stored with the contract; the stored
        // contract of S-300 still covers 380 pieces for new orders.
        [Fact]
        public void Rahmenvertrag_CreateInsertAndReferences()
        {
            var db = TestHost.NewFile(Seed);
            using (var man = TestHost.Open(db))
            {
                man.MainDevice.Execute("insert into ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) values (1, 53502, 0, '*', 'RAHMEN')");
                man.MainDevice.Execute("update ELBELORTextbausteine set [Text] = [Text] || ', Beleg [Rahmenvertrag - Belegnummer]' where Textbaustein = 'RAHMEN'");
                var belege = RahmenvertragManager.CreateRahmenvertraege(man, new List<RahmenvertragItem> { Vertrag("D10000", "S-400", 200) });
                Assert.Single(belege);
                RahmenvertragManager.InsertBelege(man, belege, false);
                Assert.Equal(200m, man.MainDevice.QueryFirstOrDefault<decimal>("select Rahmenmenge from ELBELORRahmenvertrag where Artikelnummer = 'S-400'"));
                Assert.Equal(1, man.MainDevice.QueryFirstOrDefault<int>("select count(*) from KHKVKBelege where Belegkennzeichen = 'VRV' and A0Empfaenger = 'D10000'"));
                Assert.EndsWith(", Beleg " + belege.Single().BelegnummerFormatiert, man.MainDevice.QueryFirstOrDefault<string>("select p.Langtext from KHKVKBelegePositionen p join KHKVKBelege b on b.BelID = p.BelID where b.Belegkennzeichen = 'VRV' and p.Langtext like 'RV %'"));

                var refs = RahmenvertragManager.GetRahmenReferences(man, Erfassungsart.KHKVK, "D10000", "S-300", 0, new DateTime(2026, 6, 1), 450);
                Assert.Equal(900, refs.Single().RahmenId);
                Assert.Equal(380m, refs.Single().MengeBasis);
            }
        }

        // CORE-44 with ZK-06: the contract class carries 108's registered cost user fields (ErpSchema.sql); the README's start
        // (host runner with 029's and 036's DLLs: CreateRahmenvertraege, then InsertBelege) stores both contracts active (the
        // ERP's -1, as 029's company-open handler makes Dapper write true), their user fields empty.
        [Fact]
        public void Rahmenvertrag_InsertWithRegisteredUserFields()
        {
            var db = TestHost.NewFile(Seed);
            var output = TestHost.Run(db, "--plugin", typeof(belnetor.Sage100.Integration.GARRITIX.GarritixHandler).Assembly.Location,
                "--plugin", typeof(RahmenvertragManager).Assembly.Location, "invoke", "belnetor.Sage100.Integration.Rahmenvertrag.RahmenvertragManager.CreateRahmenvertraege",
                "{Kto=D10000;Typ=VK;Artikelnummer=S-400;Rahmenmenge=200;Rahmenpreis=0.15;Aktiv=true},{Kto=K70000;Typ=EK;Artikelnummer=S-400;Rahmenmenge=100;Rahmenpreis=0.1;Aktiv=true}",
                "--then", "belnetor.Sage100.Integration.Rahmenvertrag.RahmenvertragManager.InsertBelege", "$1", "false");
            Assert.Contains("rc=0", output);
            Assert.Equal(2, TestHost.Scalar<int>(db, "select count(*) from ELBELORRahmenvertrag where Id <> 900 and Aktiv = -1 and USER_Zk1Kostenart is null and USER_Zk1Betrag is null"));
        }

        // 036 rules: a contract without quantity makes no document; a contract for an unknown account is reported on the
        // item and the whole creation fails.
        [Fact]
        public void Rahmenvertrag_Rules()
        {
            using (var man = TestHost.Open(TestHost.NewFile(Seed)))
            {
                Assert.True(RahmenvertragManager.TryCreateRahmenvertraege(man, new List<RahmenvertragItem> { Vertrag("D10000", "S-400", 0) }, out var belege));
                Assert.Empty(belege);
                var falsch = Vertrag("D99999", "S-400", 10);
                Assert.False(RahmenvertragManager.TryCreateRahmenvertraege(man, new List<RahmenvertragItem> { falsch }, out belege));
                Assert.False(string.IsNullOrEmpty(falsch.BelegCreationFailedFehler));
                Assert.ThrowsAny<Exception>(() => RahmenvertragManager.CreateRahmenvertraege(man, new List<RahmenvertragItem> { Vertrag("D99999", "S-400", 10) }));
            }
        }
    }
}
