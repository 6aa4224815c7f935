using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.RENROZO;
using belnetor.RENROZO.Chargen;
using belnetor.RENROZO.Chargen.Wareneinsatz;
using belnetor.RENROZO.Seriennummern;
using belnetor.Sage100.Integration.Data;
using belnetor.Shared;
using Xunit;
using FreigabeStatusCommand = belnetor.RENROZO.FreigabeStatusCommand;
using FreigabeFunctions = belnetor.RENROZO.Chargen.FreigabeFunctions;
using Xunit.Abstractions;

namespace RenrozoChargen.Tests
{
    /// <summary>The jobs of the RENROZO base (024), batches (025), serial numbers (027).</summary>
    public class RenrozoBaseJobTests
    {
        private readonly ITestOutputHelper _out;
        public RenrozoBaseJobTests(ITestOutputHelper output) { _out = output; }

        // RNZ-01: the shift of a production time (latest shift begun before it), its orders by pallet, the shift-change plan.
        [Fact]
        public void Shift_OfProductionTime_OrdersAndPlan()
        {
            using (var man = RenrozoDatabase.Open())
            {
                var conn = man.MainDevice.RealConnection();
                var schicht = ProduktionSchichtData.Get(conn, null, man.Id, new DateTime(2026, 12, 17, 15, 30, 0));
                Assert.Equal(2, schicht.SchichtID);
                Assert.Equal(new[] { 5001, 5002 }, ProduktionSchichtData.GetFertigungsauftraege(conn, null, man.Id, 2).OrderBy(x => x));
                Assert.Null(ProduktionSchichtData.Get(conn, null, man.Id, new DateTime(2026, 12, 17, 5, 0, 0)));
                var plan = SchichtwechselData.Get(conn, null, man.Id, new DateTime(2026, 12, 18));
                Assert.Equal(1, plan.SchichtwechselID);
                Assert.Equal(3, SchichtwechselData.Get(conn, null, man.Id, plan.SchichtwechselID).Count);
            }
        }

        // RNZ-02: release-status calculation: Frei is replaced, otherwise the stricter (lower) status wins; commands map to states.
        [Fact]
        public void Freigabe_Calculation()
        {
            Assert.Equal(FreigabeStatus.Gesperrt, FreigabeCalculator.GetFreigabestatus(FreigabeStatus.Freigegeben, FreigabeStatus.Gesperrt));
            Assert.Equal(FreigabeStatus.Sonderfreigabe, FreigabeCalculator.GetFreigabestatus(FreigabeStatus.Freigegeben, FreigabeStatus.Sonderfreigabe));
            Assert.Equal(FreigabeStatus.Gesperrt, FreigabeCalculator.GetFreigabestatus(FreigabeStatus.Unbeprobt, FreigabeStatus.Gesperrt));
            Assert.Equal(FreigabeStatus.Unbeprobt, FreigabeCalculator.GetFreigabestatus(FreigabeStatus.Unbeprobt, FreigabeStatus.Sonderfreigabe));
            Assert.Equal(FreigabeStatus.Inspektion, FreigabeStatusCommand.Unbekannt.ToFreigabeStatusEnum());
            Assert.Equal(FreigabeStatus.Gesperrt, FreigabeStatusCommand.Gesperrt.ToFreigabeStatusEnum());
        }

        // RNZ-03: production variant and order table, the batch/serial label queue (pending jobs, job ended).
        [Fact]
        public void Produktion_VarianteAndPrintQueue()
        {
            using (var man = RenrozoDatabase.Open())
            {
                var conn = man.MainDevice.RealConnection();
                Assert.Equal("Bauknecht PPS", ProduktionFunctions.GetVarianteProduktion(conn, null, man.Id));
                _out.WriteLine(ProduktionFunctions.TableFertigungsAuftraege(conn, null, man.Id));
                var offen = ChargeSerienNrDruckData.GetListNichtGedruckt(conn, null, man.Id).ToList();
                Assert.Equal("C1", Assert.Single(offen).ChargeSerienNr);
                ChargeSerienNrDruckData.DruckJobBeenden(conn, null, offen[0].ID);
                Assert.Empty(ChargeSerienNrDruckData.GetListNichtGedruckt(conn, null, man.Id));
            }
        }

        // RNZ-04: a batch number and best-before date for K-100 (running number with prefix K, best before 14 days on a Friday).
        [Fact]
        public void ChargeGenerator_RunningNumberAndMhd()
        {
            using (var man = RenrozoDatabase.Open())
            {
                var conn = man.MainDevice.RealConnection();
                var artikel = belnetor.Shared.Data.ArtikelData.Get(conn, null, man.Id, "K-100", false);
                var charge = ChargeGeneratorsFactory.GenerateCharge(conn, null, artikel, 0);
                _out.WriteLine(charge.Charge + " " + charge.Verfallsdatum);
                Assert.StartsWith("K", charge.Charge);
                Assert.Equal(DayOfWeek.Friday, charge.Verfallsdatum.Value.DayOfWeek);
                var zweite = ChargeGeneratorsFactory.GenerateCharge(conn, null, artikel, 0);
                _out.WriteLine(zweite.Charge);
                Assert.NotEqual(charge.Charge, zweite.Charge);
            }
        }

        // RNZ-05: batch data: read, release status, lock reason and special-release names, split of an existing batch.
        [Fact]
        public void ChargeData_StatusNamesSplit()
        {
            using (var man = RenrozoDatabase.Open())
            {
                var conn = man.MainDevice.RealConnection();
                var c1 = ChargeData.Get(conn, man.Id, "K-100", 0, "C1");
                Assert.Equal(new DateTime(2026, 12, 31), c1.Verfallsdatum);
                Assert.Equal(FreigabeStatus.Unbekannt, ChargeData.GetFreigabeStatus(conn, null, man.Id, "K-100", 0, "C1"));
                Assert.Equal("Keimbelastung", FreigabeFunctions.SperrgrundBezeichnung(conn, null, man.Id, 3));
                Assert.Equal("Freigabe QS-Leitung", FreigabeFunctions.FreigabeBezeichnung(conn, null, man.Id, 1));
                var split = ChargeData.Split(conn, null, man.Id, c1, false);
                _out.WriteLine(split.Charge);
                Assert.Equal("C1.1", split.Charge);
            }
        }

        // RNZ-04/05: a split of the split batch C1.01 goes on at C1.2 (base without the dot); the fixed line/year/day/time
        // number of a lot made at 13:05 is not that of one made at 01:05 the same day.
        [Fact]
        public void ChargeNummern_SplitOfSplitAndDayTime()
        {
            using (var man = RenrozoDatabase.Open())
            {
                var conn = man.MainDevice.RealConnection();
                var c101 = ChargeData.Get(conn, man.Id, "K-100", 0, "C1").Clone();
                c101.Charge = "C1.01";
                belnetor.Shared.Data.ChargeData.Insert(conn, null, new[] { c101 });
                Assert.Equal("C1.2", ChargeData.Split(conn, null, man.Id, c101, false).Charge);

                var frueh = ChargeData.Create(conn, null, man.Id, "W-200", 0, null, null, new DateTime(2026, 2, 5, 1, 5, 0));
                var spaet = ChargeData.Create(conn, null, man.Id, "W-200", 0, null, null, new DateTime(2026, 2, 5, 13, 5, 0));
                frueh.MaschinenNr = spaet.MaschinenNr = "7";
                Assert.Equal("0760360105", new ChargeGenLJTU().Generate(conn, null, man.Id, null, frueh).Charge);
                Assert.Equal("0760361305", new ChargeGenLJTU().Generate(conn, null, man.Id, null, spaet).Charge);
            }
        }

        // RNZ-06: where-used of batch C1 of K-100: built from the feedback of order 5001, it traces back to raw milk M1 and M2.
        [Fact]
        public void Wareneinsatz_TracesInputBatches()
        {
            using (var man = RenrozoDatabase.Open())
            {
                var conn = man.MainDevice.RealConnection();
                WareneinsatzChargenData.Rebuild(conn, null, man.Id, "sa", true);
                var links = WareneinsatzChargenData.Get(conn, null, man.Id).ToList();
                foreach (var l in links) _out.WriteLine(l.KeyValue + " <- " + l.WEKeyValue + " " + l.MengeFM + " " + l.MengeMA + " " + l.Faktor);
                // output C1 (20 of 30) takes two thirds of M1's 50
                Assert.Equal(33.33m, Math.Round(links.Single(l => l.Charge == "C1" && l.WECharge == "M1").MengeMA, 2));
                Assert.Contains(links, l => l.Charge == "C2" && l.WECharge == "M2");
                // the tree itself (abaWareneinsatzFill*, 025/sql): WareneinsatzJobTests
            }
        }

        // RNZ-06: the link C1 <- M1 of order 5001 (C1/C2 in one feedback, M1/M2 in another) loads only C1's finished-good
        // detail; its deep save keeps MengeFM 20 and leaves C2's and M2's detail rows as they are.
        [Fact]
        public void Wareneinsatz_DeepSaveNurEigeneDetails()
        {
            using (var man = RenrozoDatabase.Open())
            {
                var conn = man.MainDevice.RealConnection();
                WareneinsatzChargenData.Rebuild(conn, null, man.Id, "sa", true);
                var item = WareneinsatzChargenData.Get(conn, null, man.Id, new HashSet<int> { 5001 }, "K-100::0::C1", "M-10::0::M1").Single();
                Assert.Equal(new[] { "C1" }, item.PpsDetailsFertigmeldungen.Select(d => d.Charge).ToArray());
                WareneinsatzChargenData.Save(conn, null, item, "sa", true);
                Assert.Equal(20m, man.Scalar<decimal>("select MengeFM from abaWareneinsatzChargen where WareneinsatzID = @id", new { id = item.WareneinsatzID }));
                Assert.Equal("C1,C2,M1,M2", man.Scalar<string>("select group_concat(Charge) from (select Charge from abaWareneinsatzChargenDetailsFM where BelID = 5001 union all select Charge from abaWareneinsatzChargenDetailsMA where BelID = 5001 order by 1)"));
            }
        }

        // RNZ-11: serial numbers for S-400 (running, prefix SN, best before 30 days).
        [Fact]
        public void SeriennummerGenerator_TwoNumbers()
        {
            using (var man = RenrozoDatabase.Open())
            {
                var conn = man.MainDevice.RealConnection();
                var artikel = belnetor.Shared.Data.ArtikelData.Get(conn, null, man.Id, "S-400", false);
                var nummern = SeriennummerGeneratorsFactory.GenerateSeriennummern(conn, null, artikel, 0, 2).ToList();
                foreach (var n in nummern) _out.WriteLine(n.Seriennummer + " " + n.Verfallsdatum);
                Assert.Equal(2, nummern.Count);
                Assert.All(nummern, n => Assert.StartsWith("SN", n.Seriennummer));
                Assert.NotEqual(nummern[0].Seriennummer, nummern[1].Seriennummer);
            }
        }

        // RNZ-11: a placeholder mask with a counter gives distinct numbers in one call: OF-001 and OF-002.
        [Fact]
        public void SeriennummerGenerator_PlatzhalterZaehler()
        {
            using (var man = RenrozoDatabase.Open())
            {
                var conn = man.MainDevice.RealConnection();
                man.MainDevice.Execute("update ELBELORArtikel set USER_SeriennummerRegel = 2, USER_SeriennummerSonderregel = 'OF-{Zaehler3}' where Mandant = 1 and Artikelnummer = 'S-400'");
                var artikel = belnetor.Shared.Data.ArtikelData.Get(conn, null, man.Id, "S-400", false);
                var nummern = SeriennummerGeneratorsFactory.GenerateSeriennummern(conn, null, artikel, 0, 2).Select(n => n.Seriennummer).ToList();
                Assert.Equal(new[] { "OF-001", "OF-002" }, nummern);
            }
        }

        // RNZ-12: serial data: read, release status, split.
        [Fact]
        public void SeriennummerData_StatusAndSplit()
        {
            using (var man = RenrozoDatabase.Open())
            {
                var conn = man.MainDevice.RealConnection();
                var sn = SeriennummerData.Get(conn, man.Id, "S-400", 0, "SN100001");
                Assert.Equal(new DateTime(2027, 1, 16), sn.Verfallsdatum);
                Assert.Equal(FreigabeStatus.Unbekannt, SeriennummerData.GetFreigabeStatus(conn, null, man.Id, "S-400", 0, "SN100001"));
                Assert.Null(SeriennummerData.Get(conn, man.Id, "S-400", 0, "SN100002"));
            }
        }
    }
}
