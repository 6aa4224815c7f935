using System;
using System.IO;
using System.Linq;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Wawi.Chargenkosten.Configuration;
using belnetor.Sage100.Wawi.Chargenkosten.Data;
using belnetor.Sage100.Wawi.Chargenkosten.Helper;
using belnetor.Sage100.Wawi.Chargenkosten.Logic;
using Dapper;
using RenlarexHost;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Chargenkosten.Tests
{
    /// <summary>
    /// The batch-cost jobs (CHK-01 … CHK-09) on the company of data/: goods receipt EK 2 (position 401: 30 of CH-1 and
    /// 18 of CH-2, freight 24.00 and customs 6.00 split onto it), delivery note VK 2 (position 201: 36 of CH-1), one
    /// manual batch-cost record of CH-1 (12.50).
    /// </summary>
    public class ChargenkostenJobTests
    {
        private static readonly Lazy<string> Template = new Lazy<string>(() =>
        {
            var file = Path.Combine(Path.GetTempPath(), "chk-template-" + Guid.NewGuid().ToString("N") + ".db");
            HostSession.CreateDatabase(file, 1, HostSession.DefaultUser);
            var data = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data");
            HostSession.Seed(file, new[] { "telrirel-seed.sql", "chk-seed.sql" }.Select(f => Path.Combine(data, f)));
            return file;
        });

        private static string NewDatabase()
        {
            var file = Path.Combine(Path.GetTempPath(), "chk-" + Guid.NewGuid().ToString("N") + ".db");
            File.Copy(Template.Value, file);
            return file;
        }

        /// <summary>The host runner with the GARRITIX and RealTimeData plug-ins of the batch costs (each run registers its handlers anew).</summary>
        private static int Run(string db, params string[] args)
        {
            GarritixDefinitionManager.Clear();
            var plugins = new[] { typeof(belnetor.Sage100.Wawi.Chargenkosten.GARRITIX.GarritixHandler), typeof(belnetor.Sage100.Wawi.Chargenkosten.RealTimeData.Macros.CalculateChargenkosten) }
                .SelectMany(t => new[] { "--plugin", t.Assembly.Location });
            return Program.Main(new[] { "--db", db }.Concat(plugins).Concat(args).ToArray());
        }

        private static decimal Charge(Mandant man, string charge, string column) =>
            man.MainDevice.RealConnection.QueryFirst<decimal>("SELECT " + column + " FROM ELBELORChargen WHERE Mandant = 1 AND Artikel = 'A-100' AND Charge = @charge", new { charge });

        // CHK-01: saving the delivery-note position sets the batch price of its batch CH-1 (mode 1, the position's own
        // batches) with the manual batch costs, and records the old prices in dalnoViaKostenTracking.
        [Fact]
        public void BelegPosSave_SetsBatchPrice()
        {
            var db = NewDatabase();
            Assert.Equal(0, Run(db, "garritix", "BelegPos_Save", "BelID=2", "Erfassungsart=VK", "Position=1"));
            using (var man = HostSession.Open(db))
            {
                Assert.Equal(0.5m, Charge(man, "CH-1", "USER_PreisEK"));
                Assert.Equal(12.5m, Charge(man, "CH-1", "USER_KostenManuellGesamt"));
                Assert.Equal(3.2m, man.MainDevice.RealConnection.QueryFirst<decimal>("SELECT USER_PreisVK FROM dalnoViaKostenTracking WHERE Charge = 'CH-1'"));
                Assert.Equal(5m, Charge(man, "CH-2", "USER_PreisEK"));
            }
        }

        // CHK-01 after CHK-05: the purchase recalculation gave CH-1 its additional costs (0.625 per unit); saving the
        // delivery-note position keeps them in the batch and in its price: 0.50 + 0.625 = 1.125.
        [Fact]
        public void BelegPosSave_KeepsTheBatchsAdditionalCosts()
        {
            var db = NewDatabase();
            Assert.Equal(0, Run(db, "macro", "CalculateChargenkosten", "EinkaufKalkulation=true", "EinkaufBelegjahrVon=2026", "EinkaufBelegjahrBis=2026"));
            Assert.Equal(0, Run(db, "garritix", "BelegPos_Save", "BelID=2", "Erfassungsart=VK", "Position=1"));
            using (var man = HostSession.Open(db))
            {
                Assert.Equal(0.625m, Charge(man, "CH-1", "USER_Zusatzkosten"));
                Assert.Equal(1.125m, Charge(man, "CH-1", "USER_EK"));
            }
        }

        // CHK-02: after the sales prices are calculated, the position's mean purchase price comes from its batch's sales
        // cost price (3.20 per unit, per listing unit of 12) and the gross margin is the internal total minus it.
        [Fact]
        public void AfterCalcPreiseVk_SetsGrossMargin()
        {
            using (var man = HostSession.Open(NewDatabase()))
            {
                GarritixDefinitionManager.Clear();
                GarritixDefinitionManager.Register(new belnetor.Sage100.Wawi.Chargenkosten.GARRITIX.GarritixHandler());
                var beleg = new Beleg(man, Erfassungsart.Verkauf);
                Assert.True(beleg.Load(2));
                var pos = beleg.Positionen.First();
                Assert.True(GarritixDefinitionManager.Fire(new GarritixContextBelegPosition(man, GarritixDefinitionManager.GarritixListId.BelegPosAEP_AfterCalcPreiseVk, pos)));
                Assert.Equal(38.4m, pos.VKMittlererEKPreis);
                Assert.Equal(18m - 38.4m * 36m, pos.VKRoherloes);
            }
        }

        // CHK-05: the purchase recalculation sets each batch's cost price to its purchase price plus the additional costs
        // per delivered unit: (24.00 + 6.00) / 48 = 0.625.
        [Fact]
        public void CalculateChargenkosten_Einkauf_AddsAdditionalCostsPerUnit()
        {
            var db = NewDatabase();
            Assert.Equal(0, Run(db, "macro", "CalculateChargenkosten", "EinkaufKalkulation=true", "EinkaufBelegjahrVon=2026", "EinkaufBelegjahrBis=2026"));
            using (var man = HostSession.Open(db))
            {
                Assert.Equal(0.625m, Charge(man, "CH-1", "USER_Zusatzkosten"));
                Assert.Equal(3.625m, Charge(man, "CH-1", "USER_EK"));
                Assert.Equal(5.625m, Charge(man, "CH-2", "USER_EK"));
            }
        }

        // CHK-05 rules: a batch with manual costs is left, and documents outside the year range count for nothing.
        [Fact]
        public void RecalculateChargenpreisEinkauf_SkipsManualBatchesAndOtherYears()
        {
            using (var man = HostSession.Open(NewDatabase()))
            {
                man.MainDevice.RealConnection.Execute("UPDATE ELBELORChargen SET USER_IstKostenManuell = -1 WHERE Charge = 'CH-2'");
                new BelegKostenManager(man, new KostenConfig(man)).RecalculateChargenpreisEinkauf(new RecalcOptions { RecalcChargenkostenEinkauf = true, BelegjahrVon = 2026, BelegjahrBis = 2026 });
                Assert.Equal(3.625m, Charge(man, "CH-1", "USER_EK"));
                Assert.Equal(5m, Charge(man, "CH-2", "USER_EK"));
            }
            using (var man = HostSession.Open(NewDatabase()))
            {
                new BelegKostenManager(man, new KostenConfig(man)).RecalculateChargenpreisEinkauf(new RecalcOptions { RecalcChargenkostenEinkauf = true, BelegjahrVon = 2025, BelegjahrBis = 2025 });
                Assert.Equal(3m, Charge(man, "CH-1", "USER_EK"));
            }
        }

        // CHK-08: the stored batch-cost records of a batch, and the additional costs of the purchase documents shared onto
        // the batch by its part of the position quantity (30 of 48).
        [Fact]
        public void BatchCostRecordsAndAdditionalCostsPerBatch()
        {
            using (var man = HostSession.Open(NewDatabase()))
            {
                var records = ChargenKostenDataItemData.GetList(man, "A-100", 0, "CH-1");
                Assert.Equal(12.5m, records.Single().Betrag);
                var costs = ChargenkostenData.GetBelegeChargenkosten(man, "A-100", 0, "CH-1", Erfassungsart.Einkauf);
                Assert.All(costs, c => Assert.Equal(0.625m, c.FaktorChargenmenge));
                Assert.Equal(15m, costs.Single(c => c.Kostenart == "FRACHT").KostenBetragEwCharge);
                Assert.Equal(3.75m, costs.Single(c => c.Kostenart == "ZOLL").KostenBetragEwCharge);
                Assert.Empty(ChargenkostenData.GetBelegeChargenkosten(man, "A-100", 0, "CH-9", Erfassungsart.Einkauf));
            }
        }

        // CHK-09: the licence of the batch costs (app 68, revision 4) that the licence edit opens is refused by the
        // licence library (read silently: the edit itself shows the refusal in a message box).
        [Fact]
        public void License_IsRefused()
        {
            using (var man = HostSession.Open(NewDatabase()))
            {
                var errors = new ApplicationStateInfo();
                Security.GetLicense(man, (short)68, "Chargenkosten", (short)4, false, false, true, errors);
                Assert.NotEqual(0, errors.NumberOfErrors);
            }
        }

        /// <summary>A company of data/ with the production feedback of chk-pps-seed.sql.</summary>
        private static string NewPpsDatabase()
        {
            var file = NewDatabase();
            HostSession.Seed(file, new[] { Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "chk-pps-seed.sql") });
            return file;
        }

        /// <summary>A company with the production order FA 5002 of chk-fa-seed.sql too.</summary>
        private static string NewFaDatabase()
        {
            var file = NewPpsDatabase();
            HostSession.Seed(file, new[] { Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "chk-fa-seed.sql") });
            return file;
        }

        // CHK-03: saving the production order FA 5002 (host runner, FA_SaveBeleg) calculates its batch costs (029's licence
        // check answers true as written): the made batch P-2 costs its material, 10 of CH-2 at 5.00 for 5 pieces = 10.00 per
        // piece, and the finish report gets that price.
        [Fact]
        public void FaSaveBeleg_CostsMadeBatchFromMaterial()
        {
            var db = NewFaDatabase();
            Assert.Equal(0, Run(db, "garritix", "FA_SaveBeleg", "FaBelID=5002"));
            using (var man = HostSession.Open(db))
            {
                var c = man.MainDevice.RealConnection;
                Assert.Equal(10m, c.QueryFirst<decimal>("SELECT USER_EK FROM ELBELORChargen WHERE Artikel = 'F-100' AND Charge = 'P-2'"));
                Assert.Equal(10m, c.QueryFirst<decimal>("SELECT USER_KostenMaterial FROM ELBELORChargen WHERE Artikel = 'F-100' AND Charge = 'P-2'"));
                Assert.Equal(50m, c.QueryFirst<decimal>("SELECT IstGesamtpreis FROM ELBELORPpsRueckmeldungen WHERE RueckmeldungID = 9012"));
            }
        }

        // CHK-04: with the batch price configured as the calculated purchase price (250201000 = 1) and the PPS costing
        // not on the average purchase price, saving FA 5002 writes the order's unit price (10.00) into that field of F-100.
        [Fact]
        public void FaSaveBeleg_SetsTheConfiguredPriceOfTheMadeArticle()
        {
            var db = NewFaDatabase();
            using (var man = HostSession.Open(db))
                man.MainDevice.RealConnection.Execute("INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 250201000, 0, '*', '1'); "
                    + "INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID) VALUES ('F-100', 1, 0)");
            Assert.Equal(0, Run(db, "garritix", "FA_SaveBeleg", "FaBelID=5002"));
            using (var man = HostSession.Open(db))
                Assert.Equal(10m, man.MainDevice.RealConnection.QueryFirst<decimal>("SELECT KalkulatorischerEK FROM ELBELORArtikelVarianten WHERE Artikelnummer = 'F-100'"));
        }

        /// <summary>A company with FA 5002 and the sales lines of its batch P-2 (chk-vk-seed.sql).</summary>
        private static string NewSalesDatabase()
        {
            var file = NewFaDatabase();
            HostSession.Seed(file, new[] { Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "chk-vk-seed.sql") });
            return file;
        }

        // CHK-03: with sales costing on, saving FA 5002 gives each sales line of the made batch P-2 (10.00) its mean purchase price
        // over its batches by quantity and its gross margin: 601 (4 of P-2) 10.00 and 60 - 40 = 20; 602 (1 of P-2, 4 of P-1 at
        // 8.00) 42 / 5 = 8.40 and 75 - 42 = 33. A second save leaves the lines alone (a margin changed in between stays).
        [Fact]
        public void FaSaveBeleg_SetsMeanPriceAndMarginOfTheBatchSalesLines()
        {
            var db = NewSalesDatabase();
            const string lines = "SELECT BelPosID || ':' || MittlererEK || ':' || Roherloes FROM ELBELORVKBelegePositionen WHERE BelID = 6 ORDER BY BelPosID";
            Assert.Equal(0, Run(db, "garritix", "FA_SaveBeleg", "FaBelID=5002"));
            using (var man = HostSession.Open(db))
            {
                Assert.Equal(new[] { "601:10:20", "602:8.4:33" }, man.MainDevice.RealConnection.Query<string>(lines).ToArray());
                man.MainDevice.RealConnection.Execute("UPDATE ELBELORVKBelegePositionen SET Roherloes = 0 WHERE BelPosID = 601");
            }
            Assert.Equal(0, Run(db, "garritix", "FA_SaveBeleg", "FaBelID=5002"));
            using (var man = HostSession.Open(db))
                Assert.Equal(new[] { "601:10:0", "602:8.4:33" }, man.MainDevice.RealConnection.Query<string>(lines).ToArray());
        }

        /// <summary>The production feedback <paramref name="id"/> as the PPS engine (188) loads it, handed to the batch costs'
        /// handler under <paramref name="list"/> in the parameter bag, as the host fires the feedback events.</summary>
        private static bool FireRueckmeldung(Mandant man, GarritixDefinitionManager.GarritixListId list, Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung rm)
        {
            GarritixDefinitionManager.Clear();
            GarritixDefinitionManager.Register(new belnetor.Sage100.Wawi.Chargenkosten.GARRITIX.GarritixHandler());
            var bag = new ParameterBag();
            bag.ObjectValues["Rueckmeldung"] = rm;
            return man.ExecuteGARRITIX(list, new Renlarex.OfficeLine.Pps.RueckmeldungEngine.GarritixContextParameterBag(bag));
        }

        // CHK-04: the cost tree of FA 5002 has the order itself as its root; calculated, its prices are written only when the
        // calculations are saved (finish report 9012: 10.00). When the material feedback 9011 is deleted
        // (FA_AfterRueckmeldungSave) its unit price is kept for the connection; CHK-03: the price event of the feedback entered
        // again (FA_AfterCalcPreiseRueckmeldung) finds that price unchanged, so prices it from its batch CH-2 (5.00), and drops it.
        [Fact]
        public void FeedbackDeleteKeepsPriceForRecalculation()
        {
            using (var man = HostSession.Open(NewFaDatabase()))
            {
                var mgr = new AuftragKostenManager(man, new KostenConfig(man), null);
                mgr.InitAuftrag(5002);
                Assert.Equal(new[] { 5002 }, mgr.RootAuftraege.ToArray());
                Assert.Equal(1, mgr.CalculateAuftrage(true));
                Assert.Equal(0m, man.MainDevice.RealConnection.QueryFirst<decimal>("SELECT IstEinzelpreis FROM ELBELORPpsRueckmeldungen WHERE RueckmeldungID = 9012"));
                mgr.SaveCalculations(true);
                Assert.Equal(10m, man.MainDevice.RealConnection.QueryFirst<decimal>("SELECT IstEinzelpreis FROM ELBELORPpsRueckmeldungen WHERE RueckmeldungID = 9012"));

                var rm = new Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung();
                rm.Init(man);
                Assert.True(rm.Load(9011, 0));
                rm.EinzelpreisIst = 0.75m;
                Assert.True(FireRueckmeldung(man, GarritixDefinitionManager.GarritixListId.FA_AfterRueckmeldungSave, rm));
                var c = man.MainDevice.RealConnection;
                Assert.Equal(0.75m, c.QueryFirst<decimal>("SELECT IstEinzelpreis FROM abatmpChargenPreisPPS WHERE RueckmeldungId = 9011"));
                Assert.True(FireRueckmeldung(man, GarritixDefinitionManager.GarritixListId.FA_AfterCalcPreiseRueckmeldung, rm));
                Assert.Equal(5m, rm.EinzelpreisIst);
                Assert.Equal(0, c.QueryFirst<int>("SELECT COUNT(*) FROM abatmpChargenPreisPPS"));
            }
        }

        // CHK-07: the next level of batch CH-1 (macro InitChargenPreisNextLevel, production orders: type 7) is the batch
        // P-1 of F-100 that FA 5001 made from it, with its material and work costs per unit and in total; a call
        // without a connection writes nothing.
        [Fact]
        public void InitChargenPreisNextLevel_FindsBatchesMadeFromSource()
        {
            var db = NewPpsDatabase();
            Assert.Equal(0, Run(db, "macro", "InitChargenPreisNextLevel", "ConnID=0", "Artikelnummer=A-100", "AuspraegungID=0", "ersterZugang=2026-12-01", "letzterZugang=2026-12-31", "Typ=7"));
            using (var man = HostSession.Open(db))
                Assert.Equal(0, man.MainDevice.RealConnection.QueryFirst<int>("SELECT COUNT(*) FROM abaTmpChargenPreisNextLevel"));
            Assert.Equal(0, Run(db, "macro", "InitChargenPreisNextLevel", "ConnID=7", "Artikelnummer=A-100", "AuspraegungID=0", "ersterZugang=2026-12-01", "letzterZugang=2026-12-31", "Typ=7"));
            using (var man = HostSession.Open(db))
            {
                var row = man.MainDevice.RealConnection.QuerySingle("SELECT Artikelnummer, Charge, BelID, Menge, MaKostenGesamt, ApKostenGesamt FROM abaTmpChargenPreisNextLevel WHERE ConnID = 7");
                Assert.Equal("F-100", (string)row.Artikelnummer);
                Assert.Equal("P-1", (string)row.Charge);
                Assert.Equal(5001L, (long)row.BelID);
                Assert.Equal(60m, Convert.ToDecimal(row.MaKostenGesamt));
                Assert.Equal(15m, Convert.ToDecimal(row.ApKostenGesamt));
            }
        }

        // CHK-06: the accounting hand-over of the finished production order FA 5001 (macro FibuUebergabe; 029's licence check
        // answers true as written) takes the order's finished batch P-1 (finish report, type 6) with the order's cost unit and
        // posts each cost type with an amount from F100 to its statistic account: work place 10 x 1.50, material 10 x 6.00,
        // and the finished quantity 10 itself; the hand-over rows keep each posting's Tan.
        [Fact]
        public void FibuUebergabe_PostsBatchCostsToCostUnit()
        {
            var db = NewPpsDatabase();
            using (var man = HostSession.Open(db))
            {
                Assert.Equal(new[] { 5001 }, belnetor.Sage100.Wawi.Chargenkosten.DataAccess.FaBelegeData.GetFaBelegePelriroUebergabe(man, 0, 0, DateTime.MinValue, DateTime.MinValue).ToArray());
                var chargen = belnetor.Sage100.Wawi.Chargenkosten.DataAccess.FaChargeBuchungenData.GetFaChargen(man, 5001);
                Assert.Equal(new[] { "P-1" }, chargen.Select(c => c.Charge).ToArray());
                Assert.All(chargen, c => Assert.Equal("F100", c.KostenTraeger));
            }
            Assert.Equal(0, Run(db, "macro", "FibuUebergabe", "Buchungsperiode=2026012"));
            using (var man = HostSession.Open(db))
            {
                var c = man.MainDevice.RealConnection;
                var rows = c.Query("SELECT KontoSoll, KontoHaben, Betrag, Tan FROM ELBELORBuchungserfassung WHERE BelegNummer = '5001' ORDER BY KontoHaben").ToList();
                Assert.Equal(new[] { "8910:15", "8920:60", "8990:10" }, rows.Select(r => (string)r.KontoHaben + ":" + Convert.ToDecimal(r.Betrag).ToString("0.##")).ToArray());
                Assert.All(rows, r => Assert.Equal("F100", (string)r.KontoSoll));
                Assert.Equal(rows.Select(r => (long)Convert.ToInt64(r.Tan)).ToArray<long>(), c.Query<long>("SELECT FibuTan FROM abaPPSFaBelegeFibu WHERE FaBelId = 5001 AND FibuTan > 0 ORDER BY KtoHaben").ToArray());
            }
        }

        // CHK-06 rule: without statistic accounts every posting of the order fails, all are rolled back, no hand-over row is written
        // and the macro cancels with the errors.
        [Fact]
        public void FibuUebergabe_WithoutAccounts_PostsNothing()
        {
            var db = NewPpsDatabase();
            using (var man = HostSession.Open(db))
                man.MainDevice.RealConnection.Execute("DELETE FROM ELBELORMandanten WHERE Eigenschaft IN (250201004, 250201007, 250201038)");
            Assert.Equal(3, Run(db, "macro", "FibuUebergabe", "Buchungsperiode=2026012"));
            using (var man = HostSession.Open(db))
            {
                Assert.Equal(0, man.MainDevice.RealConnection.QueryFirst<int>("SELECT COUNT(*) FROM ELBELORBuchungserfassung"));
                Assert.Equal(0, man.MainDevice.RealConnection.QueryFirst<int>("SELECT COUNT(*) FROM abaPPSFaBelegeFibu"));
            }
        }
    }
}
