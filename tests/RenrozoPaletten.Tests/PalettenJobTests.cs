using System.Collections.Generic;
using System.Linq;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using belnetor.Shared;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using RenlarexHost;
using Xunit;

namespace RenrozoPaletten.Tests
{
    public class PalettenJobTests
    {
        private static PaletteItem NeuePalette(Mandant man, PalettenManager pm, decimal menge)
        {
            var artikel = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, "K-100");
            return pm.CreatePalette(artikel, 0, new MengePositionItem { MengeBasis = menge, LagerPlatzId = 1 });
        }

        // RNZ-07, RNZ-09, RNZ-10: a new pallet of 24 pieces K-100 (12 per layer) gets an SSCC, one position, the article's
        // load carriers (1 EURO per pallet, 1 ZW per layer), its weights, and Execute writes it with a tracking event.
        [Fact]
        public void PaletteAnlegen_SchreibtPositionLadungstraegerGewichteUndTracking()
        {
            var man = PalDatabase.Open();
            var pm = new PalettenManager(man, new BehaviorConfig());
            var pal = NeuePalette(man, pm, 24);
            pm.Execute();

            var dev = man.MainDevice;
            var p = new { ve = pal.Versandeinheit, bj = pal.Belegjahr };
            Assert.Equal(18, pal.Versandeinheit.ToString().Length);
            Assert.Equal(24m, dev.ExecuteScalar<decimal>("select MengeBasis from abaPalettenPos where Versandeinheit = @ve and Belegjahr = @bj", p));
            Assert.Equal(1, dev.ExecuteScalar<int>("select Anzahl from abaPalettenLadungstraeger where Versandeinheit = @ve and Belegjahr = @bj and Ladungstraeger = 'EURO'", p));
            Assert.Equal(2, dev.ExecuteScalar<int>("select Anzahl from abaPalettenLadungstraeger where Versandeinheit = @ve and Belegjahr = @bj and Ladungstraeger = 'ZW'", p));
            // net 24 x 0.5, gross 24 x 0.55 + 25 (EURO) + 2 x 0.5 (ZW)
            Assert.Equal(12m, dev.ExecuteScalar<decimal>("select Nettogewicht from abaPaletten where Versandeinheit = @ve and Belegjahr = @bj", p));
            Assert.Equal(39.2m, dev.ExecuteScalar<decimal>("select Bruttogewicht from abaPaletten where Versandeinheit = @ve and Belegjahr = @bj", p));
            Assert.Equal((int)TrackingEventType.Create, dev.ExecuteScalar<int>(
                "select e.EventTyp from abaTrackingEvent e join abaTrackingPaletten t on t.TrackingID = e.TrackingID where t.Versandeinheit = @ve and t.Belegjahr = @bj", p));
        }

        // RNZ-07: with SSCC reserve digit 0 the new pallet's code is 0 4012345 000000001 6; as a number it keeps 17 digits,
        // and the pallet is made and written with pallet id 1 all the same.
        [Fact]
        public void PaletteAnlegen_Reserveziffer0()
        {
            var man = PalDatabase.Open();
            man.MainDevice.Execute("update ELBELORMandanten set Wert = '0' where Mandant = 1 and Eigenschaft = 250203938");
            var pm = new PalettenManager(man, new BehaviorConfig());
            var pal = NeuePalette(man, pm, 24);
            pm.Execute();

            Assert.Equal(40123450000000016, pal.Versandeinheit);
            Assert.Equal(1, pal.PalID);
            Assert.Equal(1, man.MainDevice.ExecuteScalar<int>("select PalID from abaPaletten where Versandeinheit = 40123450000000016", null));
        }

        // RNZ-07, RNZ-08: 10 of the 40 pieces of batch C1 are split off the pallet in stock onto a new pallet (picking
        // into a pallet); Execute writes both pallets with their batch quantities.
        [Fact]
        public void PaletteSplitten_NeuePaletteMitChargeUndRestAufQuelle()
        {
            var man = PalDatabase.Open();
            var pm = new PalettenManager(man, new BehaviorConfig());
            var quelle = pm.GetPalettePosStamm(340123450000001014, 2026, 1);
            var menge = new MengePositionItem { MengeBasis = 10, LagerPlatzId = 1 };
            menge.Chargen.Add(new ChargePositionItem { Charge = "C1", Menge = 10 });
            var ziel = pm.SplitPalette(quelle, menge);
            pm.Execute();

            var dev = man.MainDevice;
            Assert.NotEqual(340123450000001014, ziel.Versandeinheit);
            Assert.Equal(10m, dev.ExecuteScalar<decimal>("select Menge from abaPalettenPosChargen where Versandeinheit = @ve and Charge = 'C1'", new { ve = ziel.Versandeinheit }));
            Assert.Equal(30m, dev.ExecuteScalar<decimal>("select MengeBasis from abaPalettenPos where Versandeinheit = 340123450000001014 and StID = 1", null));
        }

        // RNZ-39: the SSCC-96 RFID code of a pallet id from the company prefix (4012345: partition 5), decoded again;
        // a code of the wrong length is refused with error 4 naming it.
        [Fact]
        public void Rfid_Sscc96_ErzeugenUndLesen()
        {
            var man = PalDatabase.Open();
            man.MainDevice.Execute("INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Bezeichnung, Wert, PartnerId) VALUES (250203946, 0, 1, 'RFID Präfix', '4012345', '*')", null);
            var rfid = new RFID();
            var code = rfid.GetRFID_SSCC96(man, 101);
            Assert.Equal(28, code.Length);
            Assert.StartsWith("4925" + "4012345", code);

            string header = null, filter = null, partition = null, prefix = null, serial = null, rest = null;
            rfid.ParseRFID_SSCC96(code, ref header, ref filter, ref partition, ref prefix, ref serial, ref rest);
            Assert.Equal("4012345", prefix);
            Assert.Equal("5", partition);

            var errors = new ApplicationStateInfo();
            rfid.ParseRFID_SSCC96("4925401", ref header, ref filter, ref partition, ref prefix, ref serial, ref rest, errors);
            Assert.Contains(errors, e => e.Number == 4 && e.Description.Contains("4925401"));
        }

        // RNZ-39: the pallet data's own SSCC-96 code (026, used by the applicator import) for a 7-digit prefix is the
        // same 28-digit code, serial right-aligned in its 10 digits.
        [Fact]
        public void Rfid_Sscc96_PalettenDaten()
        {
            var man = PalDatabase.Open();
            man.MainDevice.Execute("INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Bezeichnung, Wert, PartnerId) VALUES (250203946, 0, 1, 'RFID Präfix', '4012345', '*')", null);
            var code = belnetor.RENROZO.Paletten.Data.RFID.GenerateSSCC96(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), 1, 101);
            Assert.Equal("4925" + "4012345" + "0000000101" + "0000000", code);
            Assert.Equal(new RFID().GetRFID_SSCC96(man, 101), code);
        }

        // RNZ-36: the pallets of a stock posting are kept beside it (BuchungsID) and read back whole; a count list's pallets
        // move to the history tables when the count is taken over.
        [Fact]
        public void PalettenKopien_LagerbuchungUndInventur()
        {
            var man = PalDatabase.Open();
            var conn = man.MainDevice.RealConnection();
            var trans = man.MainDevice.RealTransaction();
            var pal = new PaletteData().Get(conn, trans, 1, 340123450000001014, 2026);

            PaletteDataLager.Insert(conn, trans, 1, 77, new[] { pal });
            var kopie = PaletteDataLager.Get(conn, trans, 1, 77).Single();
            Assert.Equal(pal.CollectionKey, kopie.CollectionKey);
            Assert.Equal("C1", kopie.Positionen.Single().Chargen.Single().Charge);
            Assert.Equal("EURO", kopie.LadungstraegerCol.Single().Ladungstraeger);
            Assert.True(kopie.IsIdentical(pal));
            PaletteDataLager.Delete(conn, trans, 1, 77);
            Assert.Empty(PaletteDataLager.Get(conn, trans, 1, 77));

            PaletteDataInventur.Insert(conn, trans, 1, 5, 1, new[] { pal });
            PaletteDataInventur.ArchiveIVPaletten(conn, trans, 1, 5);
            Assert.Empty(PaletteDataInventur.Get(conn, trans, 1, 5, 1));
            Assert.Equal(40m, man.MainDevice.ExecuteScalar<decimal>("select Menge from abaIVPalettenPosChargenHistorie where ZaehllisteID = 5 and Position = 1 and Charge = 'C1'", null));
        }

        // RNZ-36: the count list 5 (method 1, pallets synchronised) takes pallet 340123450000001014; saved, and on take-over
        // its pallets move to the history tables. A count list that does not exist is refused with the resource text.
        [Fact]
        public void PalettenManagerInventur_PaletteZaehlenUndUebernehmen()
        {
            var file = PalDatabase.NewFile();
            HostSession.Seed(file, new[] { System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "data", "pal-inventur-seed.sql") });
            var man = PalDatabase.Open(file);
            var ex = Assert.Throws<OfficeLineException>(() => new PalettenManagerInventur(man, "sa", new System.DateTime(2026, 12, 18), 2026, 9, null, null, null, null));
            Assert.Equal("Inventur der Zählliste 9 im Jahr 2026 ist nicht initialisiert.", ex.Message);

            var inventur = new PalettenManagerInventur(man, "sa", new System.DateTime(2026, 12, 18), 2026, 5, null, null, null, null);
            var pal = new PaletteData().Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), 1, 340123450000001014, 2026);
            inventur.GetPaletten(inventur.GetIVBeleg(5)).Add(pal);
            inventur.SaveState();
            Assert.Equal(40m, man.MainDevice.ExecuteScalar<decimal>("select Menge from abaIVPalettenPosChargen where ZaehllisteID = 5 and Charge = 'C1'", null));
            inventur.InventurUebernahme();
            Assert.Equal(0, man.MainDevice.ExecuteScalar<int>("select count(*) from abaIVPaletten where ZaehllisteID = 5", null));
            Assert.Equal(40m, man.MainDevice.ExecuteScalar<decimal>("select Menge from abaIVPalettenPosChargenHistorie where ZaehllisteID = 5 and Charge = 'C1'", null));
        }

        // RNZ-36: pallet 340123450000001014 moved from bin 1 to bin 2 books a correction transfer (IU) of its 40 K-100 in a
        // stock job with the pallet texts of the resources, keeps the pallet beside the posting and stands it on bin 2.
        [Fact]
        public void PalettenManager_UmbuchungPalette()
        {
            var file = PalDatabase.NewFile();
            HostSession.Seed(file, new[] { System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "data", "pal-lager-seed.sql") });
            var man = PalDatabase.Open(file);
            var pm = new PalettenManager(man, new BehaviorConfig());
            pm.PrepareUmbuchungPalette(pm.GetPaletteStamm(340123450000001014, 2026), 2);
            pm.ExecuteKorrekturLagerbuchungen();
            pm.Execute();

            var dev = man.MainDevice;
            Assert.Equal("Korrekturumbuchung Palette", dev.ExecuteScalar<string>("select Referenz from ELBELORLagerplatzbuchungen where Bewegungsart = 'IU' and HerkunftsLPKennung = 1 and ZielLPKennung = 2 and MengeBasis = 40", null));
            Assert.Equal("Palettenbuchung", dev.ExecuteScalar<string>("select Standardtext from ELBELORLagerplatzbuchungenJobs", null));
            Assert.Equal(40m, dev.ExecuteScalar<decimal>("select Bestand from ELBELORLagerplatzbestaende where PlatzID = 2 and Artikelnummer = 'K-100'", null));
            Assert.Equal(2, dev.ExecuteScalar<int>("select LagerplatzID from abaPaletten where Versandeinheit = 340123450000001014", null));
            Assert.Equal(40m, dev.ExecuteScalar<decimal>("select Menge from abaLagerPalettenPosChargen where Versandeinheit = 340123450000001014 and Charge = 'C1'", null));
        }

        // RNZ-37: delivery note 7001 carries pallet 340123450000001014 (one EURO, automatic) and 2 EURO returned: both are
        // saved with the document and booked as rental movements of LT-EURO for D10000 (+1, -2); the lending job itself
        // is not made (licence of load carriers, app 66, refused), so the document keeps job 0.
        [Fact]
        public void LadungstraegerManager_AutomatischUndRueckgabeGebucht()
        {
            var file = PalDatabase.NewFile();
            HostSession.Seed(file, new[] { System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "data", "pal-ladungstraeger-seed.sql") });
            Assert.Equal(0, PalDatabase.Run(file, new[] { "belnetor.Sage100.Integration.dll", "belnetor.Sage100.Wawi.RENROZO.Paletten.dll" }, "invoke",
                "belnetor.Sage100.Wawi.RENROZO.Paletten.LadungstraegerManager.GetFromBeleg", "VK:7001", "--then", "$1.AddLadungstraeger", "EURO", "Ladungstraeger", "Ruecklieferung", "2", "--then", "$1.Execute"));

            var dev = PalDatabase.Open(file).MainDevice;
            Assert.Equal(1, dev.ExecuteScalar<int>("select Anzahl from abaVKLadungstraeger where BelId = 7001 and Verursacher = 0", null));
            Assert.Equal(2, dev.ExecuteScalar<int>("select Anzahl from abaVKLadungstraeger where BelId = 7001 and Verursacher = 2", null));
            Assert.Equal(-1m, dev.ExecuteScalar<decimal>("select Bestand from abaVerleihbestaende where Empfaenger = 'D10000' and Artikelnummer = 'LT-EURO'", null));
            Assert.Equal(0, dev.ExecuteScalar<int>("select count(*) from abaVerleihbuchungenJobs", null));
            Assert.Equal(0, dev.ExecuteScalar<int>("select USER_LadungstraegerJobID from ELBELORVKBelege where BelID = 7001", null));
        }

        // RNZ-37: the automatic load carriers of a document add up over its pallets; a delivered carrier entered again
        // replaces the earlier entry.
        [Fact]
        public void Ladungstraeger_AutomatischSummiertUndLieferungErsetzt()
        {
            var man = PalDatabase.Open();
            var pal = new PaletteData().Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), 1, 340123450000001014, 2026);
            var container = new LadungstraegerContainer();
            container.RefreshLadungstraegerAuto(new[] { pal, pal.Clone(true) });
            Assert.Equal(2, container.LtAuto.Single().Anzahl);
            Assert.Equal(LadungstraegerVerursacher.Automatisch, container.LtAuto.Single().Verursacher);

            var lt = pal.LadungstraegerCol.Single().Clone();
            lt.Anzahl = 3;
            container.LtLief.Merge(lt);
            var lt2 = lt.Clone();
            lt2.Anzahl = 5;
            container.LtLief.Merge(lt2);
            Assert.Equal(5, container.LtLief.Single().Anzahl);
            Assert.Equal(2, container.GetAll().Count());
        }

        // RNZ-38: a withdrawal feedback (type 2) of 10 K-100 for order 5001 is served from the order's reservation on pallet
        // 340123450000001014 (batch C1, bin 1, FIFO): the feedback's bin line carries the batch, and Execute takes the 10
        // off the pallet (40 -> 30) with a tracking event of the order.
        [Fact]
        public void PalReservierung_RueckmeldungAusReservierterPalette()
        {
            var file = PalDatabase.NewFile();
            HostSession.Seed(file, new[] { System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "data", "pal-reservierung-seed.sql") });
            const string P = "belnetor.Sage100.Wawi.RENROZO.Paletten";
            Assert.Equal(0, PalDatabase.Run(file, new[] { "belnetor.Sage100.Integration.dll", "belnetor.Sage100.Integration.Pps.dll", P + ".dll" }, "invoke",
                "belnetor.Sage100.Integration.Pps.RueckmeldungProvider.CreateRueckmeldung", "5001", "2", "=belnetor.Shared.Data.ArtikelData.Get(1,K-100)", "{AuspraegungID=0}", "{MengeBasis=10;LagerPlatzId=1}",
                "--then", P + ".PalettenManager.new", "{}", "--then", P + ".Pps.PpsRmData.GetConfig", "--then", P + ".Pps.PpsRmManager.new", "$3", "$2",
                "--then", "$4.Prepare", "$1", "--then", "$4.Execute"));

            var dev = PalDatabase.Open(file).MainDevice;
            Assert.Equal(30m, dev.ExecuteScalar<decimal>("select Menge from abaPalettenPosChargen where Versandeinheit = 340123450000001014 and Charge = 'C1'", null));
            Assert.Equal(10m, dev.ExecuteScalar<decimal>("select c.Menge from abaTrackingPalettenPosChargen c join abaTrackingEvent e on e.TrackingID = c.TrackingID where e.EventHauptId = 5001 and e.LagerWirkung = -1", null));
        }

        // RNZ-38: the release states a withdrawal may take come from property 250203975 (2: released and special release).
        [Fact]
        public void PpsRmConfig_FreigabeStatusAusEigenschaft()
        {
            var man = PalDatabase.Open();
            man.MainDevice.Execute("INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Bezeichnung, Wert, PartnerId) VALUES (250203975, 0, 1, 'Freigabestatus Entnahme', '2', '*')", null);
            Assert.Equal(new[] { FreigabeStatus.Freigegeben, FreigabeStatus.Sonderfreigabe }, belnetor.Sage100.Wawi.RENROZO.Paletten.Pps.PpsRmData.GetConfig(man).FreigabeStatus.ToArray());
        }

        // RNZ-31: with label scans booked per workstation (250203929 = 4) the workstation's own row decides: 07 books at once,
        // 08 does not.
        [Fact]
        public void ArbeitsplatzFertigscannen_JeArbeitsplatz()
        {
            var file = PalDatabase.NewFile();
            HostSession.Seed(file, new[] { System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "data", "pal-arbeitsplatz-seed.sql") });
            var man = PalDatabase.Open(file);
            Assert.True(ArbeitsplatzData.ArbeitsplatzFertigscannen(man, "07"));
            Assert.False(ArbeitsplatzData.ArbeitsplatzFertigscannen(man, "08"));
        }

        // Rules the bookings rest on: merging copies of a pallet adds up quantities by position; collections merge or
        // replace by key and extract; a pallet taken into a father is his child until removed.
        [Fact]
        public void PalettenSammlung_MergeExtractUndVaterPalette()
        {
            var man = PalDatabase.Open();
            var data = new PaletteData();
            var a = data.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), 1, 340123450000001014, 2026);
            var b = data.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), 1, 340123450000001021, 2026);

            var col = new PaletteItemCollection { a.Clone(true) };
            col.Merge(a.Clone(true), true);
            Assert.Equal(80m, col.Single().Positionen.Single().MengeBasis);
            col.Merge(a.Clone(true), false);
            Assert.Equal(40m, col.Single().Positionen.Single().MengeBasis);
            Assert.False(col.IsIdentical(new PaletteItemCollection { b }));
            Assert.Same(col.Single(), col.Extract(a));
            Assert.Empty(col);

            b.SetVaterPalette(a);
            Assert.Equal(a.Versandeinheit, b.VaterVersandeinheit);
            Assert.True(a.ChildPaletten.Contains(b.CollectionKey));
            b.RemoveFromVater();
            Assert.Null(b.VaterVersandeinheit);
        }
    }
}
