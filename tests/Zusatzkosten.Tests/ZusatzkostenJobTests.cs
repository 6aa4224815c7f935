using System;
using System.IO;
using System.Linq;
using System.Reflection;
using belnetor.Sage100.Wawi.Zusatzkosten.Helper;
using Dapper;
using RenlarexHost;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Xunit;
using L = Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Zusatzkosten.Tests
{
    /// <summary>
    /// The additional-cost jobs (ZK-01 … ZK-10) on the company of data/: goods receipt EK 2 (type EEW with additional
    /// costs, position 401 of 48 pieces in the batches CH-1 (30) and CH-2 (18)), its freight 24.00 and customs 6.00 split
    /// onto the position, the cost types FRACHT and ZOLL of one area for all documents.
    /// </summary>
    public class ZusatzkostenJobTests
    {
        private static readonly Lazy<string> Template = new Lazy<string>(() =>
        {
            // the ERP's booleans (-1/0) for Dapper, as 029's handler registers them when the host opens a company
            belnetor.Shared.Data.Bootstrap.BoostrapDapper();
            var file = Path.Combine(Path.GetTempPath(), "zk-template-" + Guid.NewGuid().ToString("N") + ".db");
            HostSession.CreateDatabase(file, 1, HostSession.DefaultUser);
            var data = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data");
            HostSession.Seed(file, new[] { "telrirel-seed.sql", "chk-seed.sql", "zk-seed.sql" }.Select(f => Path.Combine(data, f)));
            return file;
        });

        private static string NewDatabase()
        {
            var file = Path.Combine(Path.GetTempPath(), "zk-" + Guid.NewGuid().ToString("N") + ".db");
            File.Copy(Template.Value, file);
            return file;
        }

        /// <summary>The host runner with the GARRITIX plug-in of the additional costs (each run registers its handlers anew).</summary>
        private static int Run(string db, params string[] args)
        {
            GarritixDefinitionManager.Clear();
            var plugin = typeof(belnetor.Sage100.Wawi.Zusatzkosten.GARRITIX.GarritixHandler).Assembly.Location;
            return Program.Main(new[] { "--db", db, "--plugin", plugin }.Concat(args).ToArray());
        }

        /// <summary>The host runner with the RealTimeData plug-in of the additional costs (macros).</summary>
        private static int RunMacro(string db, params string[] args)
        {
            GarritixDefinitionManager.Clear();
            var plugin = typeof(belnetor.Sage100.Wawi.Zusatzkosten.RealTimeData.Macros.BelegZuordnung.BelegZuordnungChargeInsertChargenToErfassung).Assembly.Location;
            return Program.Main(new[] { "--db", db, "--plugin", plugin, "macro" }.Concat(args).ToArray());
        }

        /// <summary>The goods receipt with the handler of the additional costs registered, as the runner fires its events.</summary>
        private static Beleg GoodsReceipt(Mandant man)
        {
            GarritixDefinitionManager.Clear();
            GarritixDefinitionManager.Register(new belnetor.Sage100.Wawi.Zusatzkosten.GARRITIX.GarritixHandler());
            var beleg = new Beleg(man, Erfassungsart.Einkauf);
            Assert.True(beleg.Load(2));
            return beleg;
        }

        // ZK-01: loading the document loads its additional costs with their cost types and the split onto the position.
        [Fact]
        public void BelegLoad_LoadsCostsWithTypesAndSplit()
        {
            using (var man = HostSession.Open(NewDatabase()))
            {
                var beleg = GoodsReceipt(man);
                Assert.True(GarritixDefinitionManager.Fire(new GarritixContextBeleg(man, L.BelegLoad, beleg)));
                var kosten = BasicFunctions.GetBelegZusatzkosten(man, beleg);
                Assert.Equal(new[] { "FRACHT", "ZOLL" }, kosten.Select(k => k.Kostenart).OrderBy(k => k).ToArray());
                Assert.Equal(24m, kosten.Single(k => k.Kostenart == "FRACHT").GesamtBetragEw);
                Assert.Equal("Zoll", kosten.Single(k => k.Kostenart == "ZOLL").ZusatzkostenArt.Bezeichnung);
                Assert.Equal(30m, kosten.SelectMany(k => k.ZusatzkostenSplit).Sum(s => s.BetragEW));
            }
        }

        // ZK-01: before the save the document's calculated costs ask for the price-calculation licence (app 10), which
        // the licence library refuses: the save is cancelled with the licence's errors on the document.
        [Fact]
        public void BelegBeforeSave_StopsAtLicence()
        {
            using (var man = HostSession.Open(NewDatabase()))
            {
                var beleg = GoodsReceipt(man);
                Assert.True(GarritixDefinitionManager.Fire(new GarritixContextBeleg(man, L.BelegLoad, beleg)));
                Assert.False(GarritixDefinitionManager.Fire(new GarritixContextBelegBeforeSave(man, L.BelegBeforeSave, beleg)));
                Assert.NotEqual(0, beleg.Errors.NumberOfErrors);
            }
        }

        // ZK-01 rules: recalculating sets the position's accounting total and its share of the costs (24.00 + 6.00, totals
        // entered by hand) only on a document type with additional costs; a type without them (mode 0) is left as it is.
        [Fact]
        public void BelegRecalculate_OnlyOnTypesWithCosts()
        {
            using (var man = HostSession.Open(NewDatabase()))
            {
                var beleg = GoodsReceipt(man);
                Assert.True(GarritixDefinitionManager.Fire(new GarritixContextBeleg(man, L.BelegLoad, beleg)));
                Assert.True(GarritixDefinitionManager.Fire(new GarritixContextBeleg(man, L.BelegRecalculate, beleg)));
                Assert.Equal(12m, Convert.ToDecimal(beleg.Positionen.First().UserProperties["USER_GesamtpreisInternEwFibu"].Value));
                Assert.Equal(30m, Convert.ToDecimal(beleg.Positionen.First().UserProperties["USER_ZusatzKostenGesamtEW"].Value));
            }
            var db = NewDatabase();
            using (var man = HostSession.Open(db))
            {
                man.MainDevice.RealConnection.Execute("UPDATE ELBELOREKBelegarten SET USER_ZusatzkostenModus = 0 WHERE Kennzeichen = 'EEW'");
                var beleg = GoodsReceipt(man);
                Assert.True(GarritixDefinitionManager.Fire(new GarritixContextBeleg(man, L.BelegRecalculate, beleg)));
                Assert.Null(beleg.Positionen.First().UserProperties["USER_GesamtpreisInternEwFibu"].Value as decimal?);
            }
        }

        // ZK-01 price finding by shipping method and delivery terms: the zone's only price list, without a start date, gives
        // the freight its tier price on recalculating.
        [Fact]
        public void BelegRecalculate_TakesUndatedZonePriceList()
        {
            using (var man = HostSession.Open(NewDatabase()))
            {
                var c = man.MainDevice.RealConnection;
                c.Execute("UPDATE abaZusatzkostenArten SET Preisfindung = 2 WHERE Kostenart = 'FRACHT'");
                c.Execute("UPDATE abaEKBelegeZusatzkosten SET Preisfindung = 2, IstGesamtBetragManuell = 0 WHERE BelID = 2 AND Kostenart = 'FRACHT'");
                c.Execute("INSERT INTO abaZusatzkostenKreditorZonen (ID, Mandant, Kreditor, Zone, Bezeichnung, Gruppe) VALUES (1, 1, '*', 'Z1', 'Zone 1', 'G')");
                c.Execute("INSERT INTO abaZusatzkostenKreditorZonenPlz (ID, Mandant, ZonenID, Land, PlzVon) VALUES (1, 1, 1, '*', '*')");
                c.Execute("INSERT INTO abaZusatzkostenKreditorZonenPreislisten (ID, Mandant, ZonenID, Bezeichnung, Gruppe, GueltigVon, Preiseinheit) VALUES (1, 1, 1, 'Fracht', 'G', NULL, 1)");
                c.Execute("INSERT INTO abaZusatzkostenKreditorZonenPreislistenPos (ID, Mandant, PreislistenID, Kostenart, AbMenge, Einzelpreis) VALUES (1, 1, 1, 'FRACHT', 0, 0.5)");
                var beleg = GoodsReceipt(man);
                Assert.True(GarritixDefinitionManager.Fire(new GarritixContextBeleg(man, L.BelegLoad, beleg)));
                Assert.True(GarritixDefinitionManager.Fire(new GarritixContextBeleg(man, L.BelegRecalculate, beleg)));
                Assert.Equal(0.5m, BasicFunctions.GetBelegZusatzkosten(man, beleg).Single(k => k.Kostenart == "FRACHT").Betrag);
            }
        }

        // ZK-01 allocation by sales quantity: the position entered in its base unit (48 pieces, 12 to the sales unit) has a
        // base of 4 sales units.
        [Fact]
        public void SplitCalculator_SalesQuantityOfBaseUnitPosition()
        {
            using (var man = HostSession.Open(NewDatabase()))
            {
                var pos = GoodsReceipt(man).Positionen.First();
                pos.Mengenart = Renlarex.OfficeLine.Data.Entities.ArtikelMengenart.Basismengenart;
                pos.UmrechnungsfaktorHandelME = 12m;
                var art = belnetor.Sage100.Wawi.Zusatzkosten.DataAccess.ZusatzkostenArtItemData.Get(man, "FRACHT");
                art.Umlageverfahren = belnetor.Sage100.Wawi.Zusatzkosten.ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachMengeVerkauf;
                var calc = new ZusatzkostenSplitCalculator(art);
                calc.Initialize(man, pos, 0);
                Assert.Equal(4m, calc.UmlageBasis);
            }
        }

        // ZK-03: deleting the document deletes its additional costs and their split (host runner, garritix BelegDelete).
        [Fact]
        public void BelegDelete_DeletesCostsAndSplit()
        {
            var db = NewDatabase();
            Assert.Equal(0, Run(db, "garritix", "BelegDelete", "BelID=2", "Erfassungsart=EK"));
            using (var man = HostSession.Open(db))
            {
                Assert.Equal(0, man.MainDevice.RealConnection.QueryFirst<int>("SELECT COUNT(*) FROM abaEKBelegeZusatzkosten WHERE BelID = 2"));
                Assert.Equal(0, man.MainDevice.RealConnection.QueryFirst<int>("SELECT COUNT(*) FROM abaEKBelegeZusatzkostenSplit WHERE BelID = 2"));
            }
        }

        // ZK-08: the service call on the selected purchase position opens an assignment session for it.
        // ZK-07: the session's macros add the article's batches to it and remove them again while they carry no amount.
        [Fact]
        public void BatchAssignmentSession_OpenFillEmpty()
        {
            var db = NewDatabase();
            Assert.Equal(0, Run(db, "garritix", "BelegServiceBeforeServiceCall", "BelID=2", "Erfassungsart=EK", "Position=1",
                "ServiceCall=BelnetorZusatzkostenBelegzuordnungChargenPrepareBelegPositionErfassungSitzung"));
            int sitzung;
            using (var man = HostSession.Open(db))
            {
                sitzung = man.MainDevice.RealConnection.QueryFirst<int>("SELECT Sitzung FROM abaTmpZusatzkostenBelegZrdngChargenSitzungen WHERE BelID = 2 AND BelPosID = 401");
                Assert.Equal("A-100", man.MainDevice.RealConnection.QueryFirst<string>("SELECT Artikelnummer FROM abaTmpZusatzkostenBelegZrdngChargenSitzungen WHERE Sitzung = @sitzung", new { sitzung }));
            }
            Assert.Equal(0, RunMacro(db, "BelegZuordnungChargeInsertChargenToErfassung", "_FilterErfassungsID=" + sitzung, "_FilterArtikelnummer=A-100"));
            using (var man = HostSession.Open(db))
                Assert.Equal(new[] { "CH-1", "CH-2" }, man.MainDevice.RealConnection.Query<string>("SELECT Charge FROM abaTmpZusatzkostenBelegZrdngChargen WHERE ErfassungsID = @sitzung ORDER BY Charge", new { sitzung }).ToArray());
            Assert.Equal(0, RunMacro(db, "BelegZuordnungChargeRemoveEmptyChargenFromErfassung", "_FilterErfassungsID=" + sitzung));
            using (var man = HostSession.Open(db))
                Assert.Equal(0, man.MainDevice.RealConnection.QueryFirst<int>("SELECT COUNT(*) FROM abaTmpZusatzkostenBelegZrdngChargen WHERE ErfassungsID = @sitzung", new { sitzung }));
        }

        // ZK-07: inserting with a cost type filter gives the added batches that cost type.
        [Fact]
        public void BatchAssignmentSession_InsertWithCostType()
        {
            var db = NewDatabase();
            Assert.Equal(0, Run(db, "garritix", "BelegServiceBeforeServiceCall", "BelID=2", "Erfassungsart=EK", "Position=1",
                "ServiceCall=BelnetorZusatzkostenBelegzuordnungChargenPrepareBelegPositionErfassungSitzung"));
            Assert.Equal(0, RunMacro(db, "BelegZuordnungChargeInsertChargenToErfassung", "_FilterErfassungsID=1", "_FilterArtikelnummer=A-100", "_FilterKostenart=FRACHT"));
            using (var man = HostSession.Open(db))
                Assert.Equal(new[] { "FRACHT", "FRACHT" }, man.MainDevice.RealConnection.Query<string>("SELECT Kostenart FROM abaTmpZusatzkostenBelegZrdngChargen WHERE ErfassungsID = 1 ORDER BY Charge").ToArray());
        }

        // ZK-09: the hand-over to the batch costs (050's BasicFunctions, found by name) recalculates the batches of the
        // goods receipt: purchase price plus (24.00 + 6.00) / 48 per unit.
        [Fact]
        public void ChargenKostenFactory_RecalculatesBatchesOfDocument()
        {
            using (var man = HostSession.Open(NewDatabase()))
            {
                var factory = typeof(BasicFunctions).Assembly.GetType("belnetor.Sage100.Wawi.Zusatzkosten.Helper.ChargenKostenFactory");
                var count = factory.GetMethod("ChargenKostenRecalculateBelegChargenpreisEinkauf", BindingFlags.Public | BindingFlags.Static).Invoke(null, new object[] { man, 2 });
                Assert.Equal(2, count);
                Assert.Equal(3.625m, man.MainDevice.RealConnection.QueryFirst<decimal>("SELECT USER_EK FROM ELBELORChargen WHERE Charge = 'CH-1'"));
            }
        }

        // ZK-10: the licences of the additional costs (price calculation app 10, assignment app 45) are refused.
        [Fact]
        public void Licences_AreRefused()
        {
            using (var man = HostSession.Open(NewDatabase()))
            {
                Assert.False(LicenseProvider.HatLizenzZusatzkostenMitPreiskalkulation(man, true));
                Assert.False(LicenseProvider.HatLizenzZusatzkostenMitBelegzuordnung(man, true));
            }
        }

        // ZK-02: the goods receipt taken over into an invoice (type EER takes the costs over): each position loaded for
        // the transform brings the source's costs, after the transform their split lies on the new position.
        [Fact]
        public void Transform_CarriesCostsToFollowUpDocument()
        {
            using (var man = HostSession.Open(NewDatabase()))
            {
                var quelle = GoodsReceipt(man);
                Assert.True(GarritixDefinitionManager.Fire(new GarritixContextBeleg(man, L.BelegLoad, quelle)));
                var ziel = new Beleg(man, Erfassungsart.Einkauf);
                Assert.True(ziel.Transform(2, "EER", quelle.Belegdatum, quelle.Belegjahr, false, true));
                ziel.AddBelegPositionen(2, true);
                foreach (var pos in ziel.Positionen)
                    Assert.True(GarritixDefinitionManager.Fire(new GarritixContextBelegPosition(man, L.BelegPositionLoadForTransform, pos)));
                Assert.True(GarritixDefinitionManager.Fire(new GarritixContextBelegProxyAfterTransform(L.BelegAfterTransform, ziel, 2, quelle)));
                var kosten = BasicFunctions.GetBelegZusatzkosten(man, ziel);
                Assert.Equal(new[] { "FRACHT", "ZOLL" }, kosten.Select(k => k.Kostenart).OrderBy(k => k).ToArray());
                Assert.All(kosten.SelectMany(k => k.ZusatzkostenSplit), x => Assert.Equal(401, x.ParentPosInfo.PosHandleReferenz));
                Assert.Equal(30m, kosten.SelectMany(k => k.ZusatzkostenSplit).Sum(x => x.BetragEW));
            }
        }

        // ZK-04: deleting a transaction from the journal (host runner, TransaktionDelete) is refused while accrual or
        // dissolution bookings of the additional costs carry its number; one without them is deleted. Reversing a
        // transaction that was never saved fails on loading it.
        [Fact]
        public void TransaktionDelete_RefusedWithAccrualBookings()
        {
            var db = NewDatabase();
            using (var man = HostSession.Open(db))
                man.MainDevice.RealConnection.Execute("INSERT INTO abaZusatzkostenRueckstellungsBuchungen (Mandant, Kreditor, FibuTan, IstRueckstellung) VALUES (1, 'K200', 77, -1)");
            Assert.NotEqual(0, Run(db, "garritix", "TransaktionDelete", "Tan=77"));
            Assert.Equal(0, Run(db, "garritix", "TransaktionDelete", "Tan=78"));
            Assert.NotEqual(0, Run(db, "garritix", "TransaktionReverse", "Tan=79", "Tan2=80"));
        }

        // ZK-06: the framework contract 9 is read with its user fields, so its cost slot 1 (freight 0.50) is found; an
        // unknown contract gives none.
        [Fact]
        public void Rahmenvertrag_ReadsCostSlots()
        {
            using (var man = HostSession.Open(NewDatabase()))
            {
                var rav = belnetor.Sage100.Wawi.Zusatzkosten.DataAccess.RahmenvertragData.Get(man, 9);
                var slots = BasicFunctions.GetRahmenvertragZusatzkostenItems(man, rav);
                Assert.Equal(new short[] { 1 }, slots.Keys.ToArray());
                Assert.Equal("FRACHT", slots[1].Kostenart);
                Assert.Equal(0.5m, slots[1].Betrag);
                Assert.Null(belnetor.Sage100.Wawi.Zusatzkosten.DataAccess.RahmenvertragData.Get(man, 99));
            }
        }

        /// <summary>The print handler of the additional costs on a print context of the goods receipt (connection 7).</summary>
        private static bool FirePrint(Mandant man, Beleg beleg, L list)
        {
            GarritixDefinitionManager.Clear();
            GarritixDefinitionManager.Register(new belnetor.Sage100.Wawi.Zusatzkosten.Print.GarritixHandler());
            return GarritixDefinitionManager.Fire(new Renlarex.OfficeLine.Wawi.PrintEngine.GarritixContextBelegdruck(man, list, beleg, null) { ConnectionID = 7, InfodruckDatum = DateTime.Today });
        }

        // ZK-11: printing the order positions writes the document's costs and their split into the print tables; the
        // foot text of a direct invoice clears them again for this connection.
        [Fact]
        public void Print_WritesCostsAndSplitThenClears()
        {
            using (var man = HostSession.Open(NewDatabase()))
            {
                var beleg = GoodsReceipt(man);
                Assert.True(GarritixDefinitionManager.Fire(new GarritixContextBeleg(man, L.BelegLoad, beleg)));
                Assert.True(FirePrint(man, beleg, L.AufArtikelposition));
                var c = man.MainDevice.RealConnection;
                Assert.Equal(new[] { "FRACHT", "ZOLL" }, c.Query<string>("SELECT Kostenart FROM tAbaPrintZusatzkostenEK WHERE BelID = 2 ORDER BY Kostenart").ToArray());
                Assert.Equal(30m, c.QueryFirst<decimal>("SELECT SUM(BetragEW) FROM tAbaPrintZusatzkostenSplitEK WHERE BelPosID = 401"));
                Assert.True(FirePrint(man, beleg, L.DirektrechnungFusstext));
                Assert.Equal(0, c.QueryFirst<int>("SELECT COUNT(*) FROM tAbaPrintZusatzkostenEK"));
            }
        }

        // ZK-12: the legacy print add-in (print mode 3: add-in and report engine) creates its tables in the DAO print
        // database at the document head and writes the costs and their split there at the foot text.
        [Fact]
        public void PrintAddIn_FillsDaoPrintDatabase()
        {
            var printFile = Path.Combine(Path.GetTempPath(), "zk-print-" + Guid.NewGuid().ToString("N") + ".mdb");
            using (var man = HostSession.Open(NewDatabase()))
            using (var printDb = new DAO.DBEngine().OpenDatabase(printFile))
            {
                man.MainDevice.RealConnection.Execute("INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 40029, 0, '*', '3')");
                var beleg = GoodsReceipt(man);
                Assert.True(GarritixDefinitionManager.Fire(new GarritixContextBeleg(man, L.BelegLoad, beleg)));
                GarritixDefinitionManager.Clear();
                GarritixDefinitionManager.Register(new belnetor.Sage100.Wawi.Zusatzkosten.Print.GarritixHandlerPrintAddIn());
                foreach (var list in new[] { "PrintEKBelegKopf", "PrintEKFusstext" })
                {
                    var ctx = new GarritixContextEngine(man, L.BelegLoad);
                    ctx.Bag.ObjectValues["PrintEKDataBase"] = printDb;
                    ctx.Bag.ObjectValues["PrintEKBeleg"] = new Renlarex.OfficeLine.Wawi.BelegEngine.Interop90.AbfBeleg(beleg);
                    ctx.Bag.IntegerValues["PrintEKIndex"] = 2;
                    Assert.True(man.ExecuteGARRITIX(list, ctx));
                }
                var rs = printDb.OpenRecordset("SELECT Kostenart, ID FROM abaTblPrintZusatzkosten ORDER BY Kostenart");
                Assert.Equal(2, rs.RecordCount);
                Assert.Equal("FRACHT", rs.Fields["Kostenart"].Value);
                Assert.Equal(1L, Convert.ToInt64(rs.Fields["ID"].Value));
                Assert.Equal(30m, Convert.ToDecimal(printDb.OpenRecordset("SELECT SUM(BetragEW) AS s FROM abaTblPrintZusatzkostenSplit WHERE BelPosID = 401").Fields["s"].Value));
            }
        }

        // ZK-05: the document's costs travel in the proxy's data container: written from the loaded goods receipt, read
        // back into a second copy of it that has none loaded.
        [Fact]
        public void ProxyContainer_CarriesCostsToOtherDocument()
        {
            using (var man = HostSession.Open(NewDatabase()))
            {
                var beleg = GoodsReceipt(man);
                Assert.True(GarritixDefinitionManager.Fire(new GarritixContextBeleg(man, L.BelegLoad, beleg)));
                var container = new Renlarex.Core.Data.DataContainer();
                Assert.True(GarritixDefinitionManager.Fire(new Renlarex.OfficeLine.Wawi.BelegProxyEngine.GarritixContextBelegProxyBelegToContainer(man, L.BelegToBelegProxyContainer, beleg, container)));
                var copy = new Beleg(man, Erfassungsart.Einkauf);
                Assert.True(copy.Load(2));
                Assert.True(GarritixDefinitionManager.Fire(new Renlarex.OfficeLine.Wawi.BelegProxyEngine.GarritixContextBelegProxyContainerToBeleg(man, L.BelegProxyContainerToBeleg, copy, container)));
                var kosten = BasicFunctions.GetBelegZusatzkosten(man, copy);
                Assert.Equal(new[] { "FRACHT", "ZOLL" }, kosten.Select(k => k.Kostenart).OrderBy(k => k).ToArray());
                Assert.Equal(30m, kosten.SelectMany(k => k.ZusatzkostenSplit).Sum(x => x.BetragEW));
            }
        }

        // ZK-04: forming the accruals of goods receipt EK 2 (type EEW with FiBu accruals, freight owed to carrier K200; seed
        // zk-rueckstellung.sql), as the document save does after its licence check (app 10, refused: the save itself stops
        // there): the freight gets an accrual booking for K200 and a FiBu transaction; customs (no accrual) get none.
        [Fact]
        public void CreateRueckstellungen_BooksFreightAccrual()
        {
            var db = NewDatabase();
            HostSession.Seed(db, new[] { Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "zk-rueckstellung.sql") });
            using (var man = HostSession.Open(db))
            {
                var beleg = GoodsReceipt(man);
                Assert.True(GarritixDefinitionManager.Fire(new GarritixContextBeleg(man, L.BelegLoad, beleg)));
                BelegZusatzkostenHelper.CreateRueckstellungen(man, beleg);
                var c = man.MainDevice.RealConnection;
                var b = c.QuerySingle("SELECT Kreditor, Konto, Gegenkonto, FibuTan, Buchungsbetrag FROM abaZusatzkostenRueckstellungsBuchungen WHERE BelID = 2");
                Assert.Equal("K200", (string)b.Kreditor);
                Assert.Equal("1600", (string)b.Konto);
                Assert.Equal(24m, Convert.ToDecimal(b.Buchungsbetrag));
                Assert.True(Convert.ToInt32(b.FibuTan) > 0);
                Assert.Equal(24m, c.QuerySingle<decimal>("SELECT SRueckstellungsbetrag FROM abaZusatzkostenRueckstellungen WHERE Kreditor = 'K200'"));
                // the FiBu booking stands in the accruals' session, which 108 finds again for the next one of the day
                var sitzung = c.QuerySingle<int>("SELECT SitzungsHandle FROM ELBELORBuchungserfassung WHERE Tan = @t", new { t = (int)b.FibuTan });
                Assert.Equal(sitzung, belnetor.Sage100.Wawi.Zusatzkosten.DataAccess.RueckstellHelperData.GetSitzungsHandle(man, 0, "Zusatzkostenmanager", 2026012, new DateTime(2026, 12, 15)));
            }
        }

        // ZK-04: the accruals' FiBu booking of the goods receipt (dated 2026-12-15) goes into a session of its own date, not
        // into an open session of the same user and name dated later in the period.
        [Fact]
        public void CreateRueckstellungen_BooksIntoSessionOfItsDate()
        {
            var db = NewDatabase();
            HostSession.Seed(db, new[] { Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "zk-rueckstellung.sql") });
            using (var man = HostSession.Open(db))
            {
                var spaeter = new Renlarex.OfficeLine.Pelriro.Buchungsautomat.Sitzung(man).GetNewHandle(2026012, "Zusatzkostenmanager", new DateTime(2026, 12, 28),
                    man.GetStandardJournal(true, false), 0, man.PropertyManager.PropertiesAllUsers.BenutzernameBuchungenWarenwirtschaft, true);
                var beleg = GoodsReceipt(man);
                Assert.True(GarritixDefinitionManager.Fire(new GarritixContextBeleg(man, L.BelegLoad, beleg)));
                BelegZusatzkostenHelper.CreateRueckstellungen(man, beleg);
                var c = man.MainDevice.RealConnection;
                var tan = c.QuerySingle<int>("SELECT FibuTan FROM abaZusatzkostenRueckstellungsBuchungen WHERE BelID = 2");
                Assert.NotEqual(spaeter, c.QuerySingle<int>("SELECT SitzungsHandle FROM ELBELORBuchungserfassung WHERE Tan = @tan", new { tan }));
            }
        }

        /// <summary>The company of zk-rueckstellung.sql with the freight accrual of EK 2 formed, and the carrier K200's invoice
        /// booked against it (3800 to K200, 24.00) with its dissolution entered, as the booking entry does it: a capture
        /// id on the booking, the carrier's open accruals read, the whole 24.00 dissolved (OP written off) into the capture
        /// tables; the booking's Tan.</summary>
        private static int CarrierInvoiceWithDissolution(string db)
        {
            HostSession.Seed(db, new[] { Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "zk-rueckstellung.sql") });
            using (var man = HostSession.Open(db))
            {
                var beleg = GoodsReceipt(man);
                Assert.True(GarritixDefinitionManager.Fire(new GarritixContextBeleg(man, L.BelegLoad, beleg)));
                BelegZusatzkostenHelper.CreateRueckstellungen(man, beleg);
                var ta = new Renlarex.OfficeLine.Pelriro.Buchungsautomat.Transaktion(man);
                ta.AddNew();
                ta.Buchung.KontoSoll.Kontonummer = "3800";
                ta.Buchung.KontoHaben.Kontonummer = "K200";
                ta.Buchung.BuchungsBetrag = 24m;
                ta.Buchung.BelegDatum = ta.Buchung.BuchungsDatum = new DateTime(2026, 12, 20);
                ta.Buchung.Periode = 2026012;
                var mgr = BasicFunctions.GetBuchungsManager(man, ta.Buchung);
                mgr.CreateBuchungsErfassungsId();
                mgr.ReadKreditorRueckstellungen(false);
                mgr.CreateAufloesungsBuchungen(mgr.ZkRueckstellungenOp.Single().Id, 24m, new DateTime(2026, 12, 20), true);
                var tan = ta.Update(true);
                Assert.True(tan > 0);
                mgr.SaveAufloesungsbuchungenToBuchungserfassung(tan);
                return tan;
            }
        }

        // ZK-04: saving the carrier's invoice with its accrual dissolution (host runner, BuchungBeforeSave+BuchungAfterSave on
        // the booking) stops at the licence of the additional costs (app 10, refused): the after-save refuses with it, and
        // the dissolution stays in the booking entry, not among the accrual bookings. Loading, confirming, clearing,
        // posting and updating the booking pass and write nothing.
        [Fact]
        public void BuchungSave_DissolutionStopsAtLicence()
        {
            var db = NewDatabase();
            var tan = CarrierInvoiceWithDissolution(db).ToString();
            Assert.NotEqual(0, Run(db, "garritix", "BuchungBeforeSave+BuchungAfterSave", "Tan=" + tan));
            Assert.Equal(0, Run(db, "garritix", "BuchungLoad+BuchungConfirm+BuchungClear+TransaktionPost+TransaktionUpdate", "Tan=" + tan));
            using (var man = HostSession.Open(db))
            {
                var c = man.MainDevice.RealConnection;
                Assert.Equal(0, c.QueryFirst<int>("SELECT COUNT(*) FROM abaZusatzkostenRueckstellungsBuchungen WHERE IstAufloesung <> 0"));
                Assert.Equal(0, c.QueryFirst<int>("SELECT COUNT(*) FROM abaZusatzkostenRueckstellungen WHERE Kreditor = 'K200' AND (SRueckstellungsbetrag <> 24 OR IstAusgebucht <> 0)"));
                var t = c.QuerySingle("SELECT Buchungsbetrag, IstOpAusbuchung, BuchungserfassungTan FROM tAbaZusatzkostenRueckstellungsBuchungen WHERE IstAufloesung <> 0");
                Assert.Equal(24m, Convert.ToDecimal(t.Buchungsbetrag));
                Assert.Equal(int.Parse(tan), Convert.ToInt32(t.BuchungserfassungTan));
                Assert.True(c.QueryFirst<int>("SELECT USER_ZusatzkostenErfassungID FROM ELBELORBuchungserfassung WHERE Tan = @tan", new { tan }) > 0);
            }
        }

        // ZK-04: reversing the carrier's booking (host runner, TransaktionReverse with the reversal's Tan; the loaded booking
        // brings its entered accrual item) gives the reversal its own capture id and enters the accrual item under it.
        [Fact]
        public void TransaktionReverse_EntersReversalUnderNewCaptureId()
        {
            var db = NewDatabase();
            var tan = CarrierInvoiceWithDissolution(db);
            int tan2;
            using (var man = HostSession.Open(db))
                tan2 = new Renlarex.OfficeLine.Pelriro.Buchungsautomat.Transaktion(man).Reverse(tan, 0, 2026012, 1, new DateTime(2026, 12, 21), new DateTime(2026, 12, 21), "S1");
            Assert.True(tan2 > tan);
            Assert.Equal(0, Run(db, "garritix", "TransaktionReverse", "Tan=" + tan, "Tan2=" + tan2));
            using (var man = HostSession.Open(db))
            {
                var c = man.MainDevice.RealConnection;
                var ids = c.Query<int>("SELECT USER_ZusatzkostenErfassungID FROM ELBELORBuchungserfassung WHERE Tan IN @t ORDER BY Tan", new { t = new[] { tan, tan2 } }).ToArray();
                Assert.NotEqual(ids[0], ids[1]);
                Assert.Equal(1, c.QueryFirst<int>("SELECT COUNT(*) FROM tAbaZusatzkostenRueckstellungen WHERE BuchungserfassungTan = @tan2 AND ZusatzkostenErfassungID = @id", new { tan2, id = ids[1] }));
            }
        }

        // ZK-04: reversing the carrier's booking that dissolved two of its accrual items (EK 2's freight 24.00 and an item
        // WE-99 of 10.00) enters each reversed dissolution under its own item.
        [Fact]
        public void TransaktionReverse_KeepsEachItemsDissolution()
        {
            var db = NewDatabase();
            HostSession.Seed(db, new[] { Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "zk-rueckstellung.sql") });
            int tan, tan2;
            using (var man = HostSession.Open(db))
            {
                var beleg = GoodsReceipt(man);
                Assert.True(GarritixDefinitionManager.Fire(new GarritixContextBeleg(man, L.BelegLoad, beleg)));
                BelegZusatzkostenHelper.CreateRueckstellungen(man, beleg);
                var c = man.MainDevice.RealConnection;
                c.Execute("INSERT INTO abaZusatzkostenRueckstellungen (Mandant, Kreditor, RueckstellungsOP, SRueckstellungsbetrag, SAufloesungsbetrag, IstAusgebucht) VALUES (1, 'K200', 'WE-99', 10, 0, 0)");
                c.Execute("INSERT INTO abaZusatzkostenRueckstellungsBuchungen (Mandant, Kreditor, RueckstellungsOpID, Konto, Gegenkonto, FibuTan, ReferenzID, IstRueckstellung, IstAufloesung, IstStorniert, IstOpAusbuchung, Buchungsbetrag, Buchungsdatum)"
                    + " SELECT Mandant, Kreditor, (SELECT ID FROM abaZusatzkostenRueckstellungen WHERE RueckstellungsOP = 'WE-99'), Konto, Gegenkonto, FibuTan, 0, -1, 0, 0, 0, 10, Buchungsdatum FROM abaZusatzkostenRueckstellungsBuchungen WHERE BelID = 2");
                var ta = new Renlarex.OfficeLine.Pelriro.Buchungsautomat.Transaktion(man);
                ta.AddNew();
                ta.Buchung.KontoSoll.Kontonummer = "3800";
                ta.Buchung.KontoHaben.Kontonummer = "K200";
                ta.Buchung.BuchungsBetrag = 34m;
                ta.Buchung.BelegDatum = ta.Buchung.BuchungsDatum = new DateTime(2026, 12, 20);
                ta.Buchung.Periode = 2026012;
                var mgr = BasicFunctions.GetBuchungsManager(man, ta.Buchung);
                mgr.CreateBuchungsErfassungsId();
                mgr.ReadKreditorRueckstellungen(false);
                Assert.Equal(2, mgr.ZkRueckstellungenOp.Count);
                foreach (var op in mgr.ZkRueckstellungenOp.ToList())
                    mgr.CreateAufloesungsBuchungen(op.Id, op.SRueckstellungsbetrag, new DateTime(2026, 12, 20), true);
                tan = ta.Update(true);
                mgr.SaveAufloesungsbuchungenToBuchungserfassung(tan);
                // the dissolutions carry the booking's Tan as the licensed after-save gives it them
                c.Execute("UPDATE tAbaZusatzkostenRueckstellungsBuchungen SET FibuTan = @tan WHERE BuchungserfassungTan = @tan AND IstAufloesung <> 0", new { tan });
                tan2 = new Renlarex.OfficeLine.Pelriro.Buchungsautomat.Transaktion(man).Reverse(tan, 0, 2026012, 1, new DateTime(2026, 12, 21), new DateTime(2026, 12, 21), "S1");
            }
            Assert.Equal(0, Run(db, "garritix", "TransaktionReverse", "Tan=" + tan, "Tan2=" + tan2));
            using (var man = HostSession.Open(db))
            {
                var c = man.MainDevice.RealConnection;
                Assert.Equal(2, c.QueryFirst<int>("SELECT COUNT(DISTINCT RueckstellungsOpID) FROM tAbaZusatzkostenRueckstellungsBuchungen WHERE BuchungserfassungTan = @tan2 AND IstAufloesung <> 0", new { tan2 }));
            }
        }
    }
}
