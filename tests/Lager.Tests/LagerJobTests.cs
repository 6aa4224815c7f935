using System;
using System.Linq;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Dms;
using belnetor.Sage100.Integration.Lager;
using belnetor.Shared;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Xunit;
using ArtikelItem = belnetor.Shared.Data.ArtikelItem;

namespace Lager.Tests
{
    public class LagerJobTests
    {
        private const string Seed = "lager-seed.sql";

        private static ArtikelItem Artikel(Renlarex.OfficeLine.Engine.Mandant man, string nr) =>
            ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, nr, false);

        // CORE-30: the company's archive configuration opens for its DMS user; document types map to the DMS types
        // (extended printing first, then type + process); document links are stored once.
        [Fact]
        public void Dms_ArchiveMappingAndLinks()
        {
            using (var man = TestHost.Open(TestHost.NewFile(Seed)))
            {
                Assert.Equal(1, DMSArchivProvider.GetArchiveConfigurationId(man));
                using (var archive = DMSArchivProvider.GetOfficeLineArchive(man, "dmsuser", "geheim"))
                    Assert.True(archive.IsConnected);
                Assert.ThrowsAny<Exception>(() => DMSArchivProvider.GetOfficeLineArchive(man, "dmsuser", "falsch"));
                Assert.Equal("Rechnung (erweitert)", DocumentTypeMappingData.GetTypeMapping(man, 1, "VRE", 3).MappedDocumentType);
                Assert.Equal("Lieferschein", DocumentTypeMappingData.GetTypeMapping(man, 1, "VLI", 5).MappedDocumentType);
                Assert.Null(DocumentTypeMappingData.GetTypeMapping(man, 1, "VRE", 4));
                Assert.False(DocumentLinkData.LinkExists(man, 4000, 4711));
                DocumentLinkData.Insert(man, new DocumentLinkItem { Source = 4000, Mandant = man.Id, IntKey1 = 4711, DMSDocumentId = "D-1", DmsID = "DMS-1" });
                Assert.True(DocumentLinkData.LinkExists(man, 4000, 4711));
            }
        }

        // CORE-31: stock places by short name and back, ranges, blocked store, main goods-receipt store.
        [Fact]
        public void LagerData_Lookups()
        {
            using (var man = TestHost.Open(TestHost.NewFile(Seed)))
            {
                Assert.Equal("HL", LagerData.LagerplatzToLagerkennung(man, 11));
                Assert.Equal("HL;1;1;2", LagerData.LagerplatzToKurzbezeichnung(man, 12));
                Assert.Equal(12, LagerData.KurzbezeichnungToLagerplatz(man, "HL;1;1;2"));
                Assert.Equal("Regal 1 Fach 1", LagerData.LagerplatzToPlatzbezeichnung(man, 11));
                Assert.Equal(new[] { 11, 12 }, LagerData.GetLagerplaetze(man, "HL", "HL", "HL;1;1;1", "HL;1;1;2").OrderBy(i => i).ToArray());
                Assert.True(LagerData.IstSperrlager(man, 20));
                Assert.False(LagerData.IstSperrlager(man, 11));
                Assert.Equal(10, LagerData.GetBasisLagerplatzId(man, "HL"));
            }
        }

        // CORE-32: a receipt of 5 pieces to bin HL;1;1;2 is created and saved in a stock job: the bin has the stock.
        [Fact]
        public void Lagerbuchung_ReceiptSaved()
        {
            var db = TestHost.NewFile(Seed);
            using (var man = TestHost.Open(db))
            {
                var artikel = Artikel(man, "A-100");
                var buchung = LagerbuchungProvider.CreateLagerbuchung(man, "LZ", artikel, artikel.Varianten.First(), new MengePositionItem { Artikelnummer = "A-100", MengeBasis = 5 }, 12);
                var job = LagerbuchungProvider.CreateLagerJob(man, "sa");
                LagerbuchungProvider.SaveLagerbuchungen(man, new[] { buchung }.ToList(), job, true, new ApplicationStateInfo(), out var ok, out var failed);
                Assert.Equal(1, ok);
                Assert.Equal(0, failed);
                Assert.Equal(5m, LagerbestandData.GetLagerBestand(man, "A-100", 0, 12));
            }
        }

        // CORE-33: counting an article on another bin adds a position to count list 1; the manager reads the list's
        // capture method and its positions.
        [Fact]
        public void Inventur_ArtikelHinzufuegen()
        {
            using (var man = TestHost.Open(TestHost.NewFile(Seed)))
            {
                var manager = new InventurManager(man, 1, 2026, new DateTime(2026, 12, 18));
                Assert.Equal(1, (int)manager.InventurTyp);
                var inventur = new Inventur(man, new DateTime(2026, 12, 18), 2026);
                InventurProvider.ArtikelHinzufuegen(man, inventur, 1, 1, 12, "S-300", 0, "", "Nachzählung", false);
                Assert.Equal(2, InventurProvider.GetMaxPosition(man, 1));
                var pos = InventurProvider.GetBelegPosition(man, 1, 2);
                Assert.Equal("S-300", pos.Artikelnummer);
                Assert.Equal(12, pos.PlatzID);
                // an unposted count of the same article and bin on another list is found; the list itself does not count
                Assert.True(InventurProvider.InventurPosInOtherInventurExists(man, 2, "A-100", 0, 11));
                Assert.False(InventurProvider.InventurPosInOtherInventurExists(man, 1, "A-100", 0, 11));
            }
        }

        // CORE-34: stock per bin, per batch and per serial number.
        [Fact]
        public void Lagerbestand_PerBinBatchSerial()
        {
            using (var man = TestHost.Open(TestHost.NewFile(Seed)))
            {
                Assert.Equal(20m, LagerbestandData.GetLagerBestand(man, "A-100", 0, 11));
                var chargen = LagerbestandData.GetChargeBestand(man, Artikel(man, "B-200"), 0, null, new[] { 11 }, null, false);
                Assert.Equal(new[] { "CH-1:10", "CH-2:5" }, chargen.SelectMany(m => m.Chargen).Select(c => c.Charge + ":" + c.Menge.ToString("0")).OrderBy(s => s).ToArray());
                var serien = LagerbestandData.GetSeriennummerBestand(man, Artikel(man, "S-300"), 0, null, new[] { 12 });
                Assert.Equal(new[] { "SN-1", "SN-2" }, serien.SelectMany(m => m.Seriennummern).Select(s => s.Seriennummer).OrderBy(s => s).ToArray());
            }
        }

        // CORE-35: a quantity with batches becomes a host stock position and back.
        [Fact]
        public void MengePosition_ToLagerPositionAndBack()
        {
            var menge = new MengePositionItem { Artikelnummer = "B-200", LagerPlatzId = 11, MengeBasis = 7 };
            menge.Chargen.Add(new ChargePositionItem { Charge = "CH-1", Menge = 4 });
            menge.Chargen.Add(new ChargePositionItem { Charge = "CH-2", Menge = 3 });
            var lagerPos = menge.ToLagerPosition();
            Assert.Equal(11, lagerPos.PlatzHandle);
            Assert.Equal(2, lagerPos.ChargenCollection.Count);
            var back = lagerPos.ToMengePositionItem();
            Assert.Equal(7m, back.MengeBasis);
            Assert.Equal(new[] { "CH-1", "CH-2" }, back.Chargen.Select(c => c.Charge).ToArray());
            Assert.Empty(lagerPos.ToMengePositionItem(true, true).Chargen);
        }

        // CORE-35: the intersection of a batch stock with a smaller request gives the smaller quantity and leaves the stock as it is.
        [Fact]
        public void ChargenIntersection_LaesstBestandUnveraendert()
        {
            var bestand = new ChargenEintragCollection { new ChargenEintrag { Charge = "CH-1", Menge = 10 }, new ChargenEintrag { Charge = "CH-2", Menge = 5 } };
            var schnitt = bestand.GetIntersection(new ChargenEintragCollection { new ChargenEintrag { Charge = "CH-1", Menge = 4 } });
            Assert.Equal(new[] { "CH-1:4" }, schnitt.Select(c => c.Charge + ":" + c.Menge.ToString("0")).ToArray());
            Assert.Equal(new[] { "CH-1:10", "CH-2:5" }, bestand.Select(c => c.Charge + ":" + c.Menge.ToString("0")).ToArray());
        }

        // 032 rules: no booking for a zero quantity or a transfer to the same bin; a reference longer than 31 characters
        // stops the whole job and nothing is booked.
        [Fact]
        public void Lagerbuchung_Rules()
        {
            using (var man = TestHost.Open(TestHost.NewFile(Seed)))
            {
                var artikel = Artikel(man, "A-100");
                var variante = artikel.Varianten.First();
                Assert.Null(LagerbuchungProvider.CreateLagerbuchung(man, "LZ", artikel, variante, new MengePositionItem { MengeBasis = 0 }, 12));
                Assert.Null(LagerbuchungProvider.CreateLagerbuchung(man, "LU", artikel, variante, new MengePositionItem { LagerPlatzId = 11, MengeBasis = 3 }, 11));
                var buchung = LagerbuchungProvider.CreateLagerbuchung(man, "LU", artikel, variante, new MengePositionItem { LagerPlatzId = 11, MengeBasis = 3 }, 12);
                Assert.NotNull(buchung);
                buchung.Referenz = new string('R', 32);
                var errors = new ApplicationStateInfo();
                Assert.ThrowsAny<Exception>(() => LagerbuchungProvider.SaveLagerbuchungen(man, new[] { buchung }.ToList(), LagerbuchungProvider.CreateLagerJob(man, "sa"), true, errors, out _, out _));
                Assert.Contains("zu lang", errors.GetDescriptionSummary());
                Assert.Equal(20m, LagerbestandData.GetLagerBestand(man, "A-100", 0, 11));
                Assert.Null(LagerbestandData.GetLagerBestand(man, "A-100", 0, 12));
            }
        }
    }
}
