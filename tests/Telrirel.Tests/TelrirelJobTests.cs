using System;
using System.Linq;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Print;
using belnetor.Shared.Data;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Telrirel.Dispostapel;
using belnetor.Sage100.Integration.Telrirel.Helper;
using belnetor.Sage100.Integration.Telrirel.Print.DMS;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.RealTimeData.Common;
using Xunit;

namespace Telrirel.Tests
{
    public class TelrirelJobTests
    {
        private const string Seed = "telrirel-seed.sql";
        private static string Plugin => typeof(GarritixHandler).Assembly.Location;

        private static Beleg Load(Mandant man, Erfassungsart art, int belId)
        {
            var beleg = new Beleg(man, art);
            Assert.True(beleg.Load(belId));
            return beleg;
        }

        // CORE-20: the order confirmation (BelID 1) is transformed into a delivery note and saved: a new document of the
        // same process with both positions, each referring to its source position.
        [Fact]
        public void TransformAndSaveBeleg()
        {
            var db = TestHost.NewFile(Seed);
            var output = TestHost.Run(db, "--plugin", Plugin, "invoke", "belnetor.Sage100.Integration.Telrirel.Helper.BelegHelper.SaveBeleg",
                "=belnetor.Sage100.Integration.Telrirel.Helper.BelegHelper.TransformBeleg(Verkauf,1,VVL,{})");
            Assert.Contains("SaveBeleg = True", output);
            var belId = TestHost.Scalar<int>(db, "select max(BelID) from KHKVKBelege where Belegkennzeichen = 'VVL'");
            Assert.True(belId > 3);
            Assert.Equal(1, TestHost.Scalar<int>(db, "select ReferenzBelID from KHKVKBelege where BelID = @belId", new { belId }));
            Assert.Equal("101,102", TestHost.Scalar<string>(db, "select group_concat(ReferenzBelPosID) from (select ReferenzBelPosID from KHKVKBelegePositionen where BelID = @belId order by Position)", new { belId }));
        }

        // CORE-21: loading marks the article positions "no VP recalculation", so the following save keeps the quantities;
        // a cloned position takes the flag from company property 250204308 (unset: 0).
        [Fact]
        public void DocumentHooks_LoadSaveClone()
        {
            var db = TestHost.NewFile(Seed);
            var output = TestHost.Run(db, "--plugin", Plugin, "garritix", "VKBelegLoad+VKBelegSave", "BelID=1");
            Assert.Contains("GARRITIX VKBelegSave: true", output);
            Assert.Contains("[belnetorIgnoreRecalcVpMenge=-1]", output);
            Assert.Equal(10m, TestHost.Scalar<decimal>(db, "select Menge from KHKVKBelegePositionen where BelPosID = 102"));
            output = TestHost.Run(db, "--plugin", Plugin, "garritix", "VKBelegPositionClone", "BelID=1", "Position=2");
            Assert.Contains("VorPos 0 [belnetorIgnoreRecalcVpMenge=0]", output);
        }

        // CORE-22: saving recalculates the packaging quantities: 36 pieces are 3 cartons of 12, 10 pieces are rounded up
        // to one full carton (12).
        [Fact]
        public void SaveRecalculatesVpMenge()
        {
            var db = TestHost.NewFile(Seed);
            var output = TestHost.Run(db, "--plugin", Plugin, "garritix", "VKBelegSave", "BelID=1");
            Assert.Contains("GARRITIX VKBelegSave: true", output);
            Assert.Equal(3m, TestHost.Scalar<decimal>(db, "select USER_MengeVP from ELBELORVKBelegePositionen where BelPosID = 101"));
            Assert.Equal(12m, TestHost.Scalar<decimal>(db, "select Menge from KHKVKBelegePositionen where BelPosID = 102"));
            Assert.Equal(1m, TestHost.Scalar<decimal>(db, "select USER_MengeVP from ELBELORVKBelegePositionen where BelPosID = 102"));
        }

        // CORE-23: saving the goods receipt tops the bin up by its 48 pieces in a stock job; deleting it takes them back.
        [Fact]
        public void GoodsReceipt_TopUpAndUndo()
        {
            var db2 = TestHost.NewFile(Seed);
            var o2 = TestHost.Run(db2, "--plugin", Plugin, "garritix", "EKBelegSave+EKBelegDelete", "BelID=2");
            Assert.True(10m == TestHost.Scalar<decimal>(db2, "select Bestand from ELBELORLagerplatzbestaende where PlatzID = 1 and Artikelnummer = 'A-100'"), o2);
            var db = TestHost.NewFile(Seed);
            TestHost.Run(db, "--plugin", Plugin, "garritix", "EKBelegSave", "BelID=2");
            Assert.Equal(58m, TestHost.Scalar<decimal>(db, "select Bestand from ELBELORLagerplatzbestaende where PlatzID = 1 and Artikelnummer = 'A-100'"));
            Assert.Equal(1, TestHost.Scalar<int>(db, "select count(*) from ELBELORLagerplatzbuchungen where Referenz = '7101'"));
            Assert.Equal(0, TestHost.Scalar<int>(db2, "select count(*) from ELBELORLagerplatzbuchungen"));
        }

        // CORE-24: the documents of a process, by type and by delivery effect; closing the process marks it fulfilled.
        [Fact]
        public void Vorgang_QueriesAndClose()
        {
            var db = TestHost.NewFile(Seed);
            using (var man = TestHost.Open(db))
            {
                Assert.Equal(new[] { 1, 2, 3 }, TelrirelVorgangData.GetBelege(man, 1, Erfassungsart.Verkauf).OrderBy(i => i).ToArray());
                Assert.Equal(new[] { 2 }, TelrirelVorgangData.GetBelege(man, 1, Erfassungsart.Verkauf, "VVL").ToArray());
                Assert.Equal(new[] { 2 }, TelrirelVorgangData.GetLieferBelege(man, 1, Erfassungsart.Verkauf, 1).ToArray());
                AbfVorgangHelper.VorgangErledigen(man, 1, Erfassungsart.Verkauf);
                Assert.Equal(-1, man.MainDevice.QueryFirstOrDefault<int>("select GGErfuellt from KHKVKVorgaenge where VorID = 1"));
            }
        }

        // CORE-24: closing a process position removes its reservation in the own company only; company 2's reservation
        // on the same position ids stays.
        [Fact]
        public void Vorgang_CloseKeepsOtherCompanysReservation()
        {
            using (var man = TestHost.Open(TestHost.NewFile(Seed)))
            {
                man.MainDevice.Execute("insert into ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, VorPosID, Position, Positionstyp, Artikelnummer, AuspraegungID, Menge, MengeBasis) values (2, 1, 101, 11, '1', 1, 'A-100', 0, 36, 36)");
                man.MainDevice.Execute("insert into ELBELORDispoArtikel (Mandant, Artikelnummer, AuspraegungID, BelPosID, VorPosID, Type, Menge) values (1, 'A-100', 0, 101, 11, 1, 36), (2, 'A-100', 0, 101, 11, 1, 36)");
                TelrirelVorgangData.VorgangPositionenErledigen(man, new[] { 11 }, Erfassungsart.Verkauf);
                Assert.Equal(0, man.MainDevice.QueryFirstOrDefault<int>("select count(*) from ELBELORDispoArtikel where Mandant = 1"));
                Assert.Equal(1, man.MainDevice.QueryFirstOrDefault<int>("select count(*) from ELBELORDispoArtikel where Mandant = 2"));
            }
        }

        // CORE-25: documents that refer to a document, a document's chain of predecessors, by number, and the document itself.
        [Fact]
        public void BelegLookups()
        {
            using (var man = TestHost.Open(TestHost.NewFile(Seed)))
            {
                Assert.Equal(new[] { 2 }, AbfBelegDataProvider.GetBelege(man, 1, Erfassungsart.Verkauf).ToArray());
                // recursive: the document and its predecessors, newest first
                Assert.Equal(new[] { 3, 2, 1 }, AbfBelegDataProvider.GetBelege(man, 3, Erfassungsart.Verkauf, true).ToArray());
                Assert.Equal(new[] { 2 }, AbfBelegDataProvider.GetBelege(man, (short)2026, 6001, Erfassungsart.Verkauf).ToArray());
                Assert.Equal("VVB", AbfBelegDataProvider.GetBelegVerkauf(man, 1).Belegkennzeichen);
                Assert.Equal("EEB", AbfBelegDataProvider.GetBelegEinkauf(man, 1).Belegkennzeichen);
                Assert.Equal(new DateTime(2026, 12, 20), AbfBelegDataProvider.GetOLLiefertermin(man, 1, Erfassungsart.Verkauf));
            }
        }

        // CORE-26: the document types of a capture type, and the list check that keeps only existing types.
        [Fact]
        public void Belegarten_CacheAndValidate()
        {
            using (var man = TestHost.Open(TestHost.NewFile(Seed)))
            {
                Assert.Equal(new[] { "VVA", "VVB", "VVL", "VVR" }, BelegartenData.GetVk(man).Keys.OrderBy(k => k).ToArray());
                Assert.Equal("Wareneingang", BelegartenData.GetEk(man, "EEW").Bezeichnung);
                Assert.Equal(new[] { "VVB" }, BelegartenData.ValidateBelegart(man, Erfassungsart.Verkauf, new[] { "VVB", "XYZ" }.ToList()).ToArray());
                Assert.Equal(new[] { "EEB" }, BelegartenData.ValidateBelegart(man, Erfassungsart.Einkauf, new[] { "VVB", "EEB" }.ToList()).ToArray());
            }
        }

        // CORE-27: a disposition-stack position takes article, supplier data and the supplier's price; the amount is
        // price times quantity, the internal amount less the discount.
        [Fact]
        public void DispoStapelPosition_ArtikelPreisBetrag()
        {
            using (var man = TestHost.Open(TestHost.NewFile(Seed)))
            {
                var stapel = man.MainDevice.Entities.Dispostapel.Create("DS1", 0, man.Id);
                var pos = man.MainDevice.Entities.DispostapelPositionen.Create(1, man.Id);
                pos.WKz = "EUR";
                pos.SetArtikel(man, stapel, "", "A-100", 0);
                Assert.Equal("K200", pos.Lieferant);
                pos.Menge = 100;
                pos.QueryEinzelpreis(man);
                Assert.Equal(0.25m, pos.Einzelpreis);
                pos.CalculateBetrag(man);
                Assert.Equal(25m, pos.Gesamtpreis);
                Assert.Equal(22.5m, pos.GesamtpreisIntern);
            }
        }

        // CORE-27: with the stack's pack-size flag the quantity is rounded up to whole packs: 10 pieces in packs of 6 are 12.
        [Fact]
        public void DispoStapelPosition_GebindeRundetAuf()
        {
            using (var man = TestHost.Open(TestHost.NewFile(Seed)))
            {
                var stapel = man.MainDevice.Entities.Dispostapel.Create("DS1", 0, man.Id);
                stapel.Gebindefaktor = true;
                var pos = man.MainDevice.Entities.DispostapelPositionen.Create(1, man.Id);
                pos.WKz = "EUR";
                pos.SetArtikel(man, stapel, "", "A-100", 0);
                pos.MengeEKGebinde = 6;
                pos.SetMengeBasis(stapel, 10);
                Assert.Equal(12m, pos.Menge);
            }
        }

        // CORE-28: resetting the accounting link of the invoice removes its open items and its FiBu handle.
        [Fact]
        public void ResetFibu_RemovesOpenItems()
        {
            var db = TestHost.NewFile(Seed);
            using (var man = TestHost.Open(db))
            {
                var beleg = Load(man, Erfassungsart.Verkauf, 3);
                TelrirelBelegPelriroHadler.ResetFibu(man, beleg);
                Assert.Equal(0, man.MainDevice.QueryFirstOrDefault<int>("select count(*) from KHKOPHauptsatz where TAN = 9001"));
                Assert.Equal(0, man.MainDevice.QueryFirstOrDefault<int>("select FibuTan from KHKVKBelege where BelID = 3"));
            }
        }

        // CORE-29: with the DMS login of the company's connection the printed invoice (print process 5, exported as PDF for
        // its DMS type) is registered and added to the archive, and the document is linked to the DMS document.
        [Fact]
        public void DmsArchive_PrintedBelegArchived()
        {
            var db = TestHost.NewFile(Seed, "print-seed.sql", "dms-seed.sql");
            using (var man = TestHost.Open(db))
            {
                GlobalDataConnectionProvider.Save(new DataConnection { Database = db });   // an earlier run's settings file may point elsewhere
                ConnectionsManager.Instance.AttachGlobalConnection(new DataConnection { Database = db });
                ConnectionsManager.Instance.AddConnection(new DataConnection { Database = db, ManId = 1, Name = man.ConnectionName(), DmsUser = "dmsuser", DmsPassword = "geheim" });
                using (var dms = new DmsHelperTelrirelBeleg(man, 4711, Erfassungsart.Verkauf))
                {
                    Assert.True(dms.DmsHelper.Connected);
                    var process = DruckProcessData.GetDruckprozess(man, DruckProcessTyp.Normal, 5);
                    dms.PrepareDruckProcessForPdfExport(process);
                    var prms = new NamedParameters { new NamedParameter("BelegHandle", "4711"), new NamedParameter("Erfassungsart", "4000") };
                    Assert.True(new PrintEngine().PrintProzess(man, process, "sa", prms));
                    dms.BelegToArchiv(process);
                }
                var dmsId = man.MainDevice.QueryFirstOrDefault<string>("select DMSDocumentId from ELBELORDmsDocumentLink where IntKey1 = 4711");
                Assert.False(string.IsNullOrEmpty(dmsId));
                Assert.True(System.IO.File.Exists(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(db), "dms", dmsId + ".pdf")));
            }
        }

        // CORE-29 without a DMS login for the connection: the helper stays unconnected and archives nothing.
        [Fact]
        public void DmsArchive_StopsWithoutLogin()
        {
            using (var man = TestHost.Open(TestHost.NewFile(Seed)))
            using (var dms = new DmsHelperTelrirelBeleg(man, 2, Erfassungsart.Verkauf))
            {
                Assert.False(dms.DmsHelper.Connected);
                dms.BelegToArchiv(null);
            }
        }

        // 030 rules: the FiBu reset refuses when the posting's period is locked; the stock top-up is off without company
        // property 250204306.
        [Fact]
        public void FibuAndTopUp_Rules()
        {
            var db = TestHost.NewFile(Seed);
            using (var man = TestHost.Open(db))
            {
                man.MainDevice.Execute("update ELBELORMandantenPerioden set Gesperrt = -1 where PeriodeGesamt = 2026012");
                var beleg = Load(man, Erfassungsart.Verkauf, 3);
                var ex = Assert.ThrowsAny<Exception>(() => TelrirelBelegPelriroHadler.ResetFibu(man, beleg));
                Assert.Contains("2026012", ex.Message);
                Assert.Equal(9001, man.MainDevice.QueryFirstOrDefault<int>("select FibuTan from KHKVKBelege where BelID = 3"));
                man.MainDevice.Execute("delete from ELBELORMandanten where Eigenschaft = 250204306");
            }
            TestHost.Run(db, "--plugin", Plugin, "garritix", "EKBelegSave", "BelID=2");
            Assert.Equal(0, TestHost.Scalar<int>(db, "select count(*) from ELBELORLagerplatzbuchungen"));
        }
    }
}
