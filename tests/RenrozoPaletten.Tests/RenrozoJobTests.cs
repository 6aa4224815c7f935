using System;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.Jobs;
using Renlarex.OfficeLine.Engine;
using Xunit;

namespace RenrozoPaletten.Tests
{
    /// <summary>The RENROZO jobs of 094 (and 090's table import and PPS processing they run) on the seeded company.</summary>
    public class RenrozoJobTests
    {
        private static void ApplikatorPalette(Mandant man, string artikel)
        {
            man.MainDevice.Execute("INSERT INTO abaPalEtiApplikatorPaletten (Versandeinheit, Belegjahr, MaschinenNr, Artikelnummer, AuspraegungID, PlatzID, "
                + "Herstellungsdatum, ProdAuftragNr, MengeHandelseinheiten, IgnoreDruck) VALUES (0, 2026, '7', @artikel, 0, 1, '2026-12-17 15:00:00', 5001, 24, -1)", new { artikel });
            if (artikel == "K-100")
                man.MainDevice.Execute("INSERT INTO abaPalEtiApplikatorPalChargen (Versandeinheit, Charge, Verfallsdatum) VALUES (0, 'C9', '2027-01-10')", null);
        }

        // RNZ-32: the automatic shift change at 22:05 starts the night shift of the plan (22:00) with the next shift number
        // and notes the change on the rhythm; run again, or at 21:00 within the running late shift, it starts nothing.
        [Fact]
        public void AutoSchichtwechsel_StartetNachtschichtEinmal()
        {
            var man = PalDatabase.Open();
            new AutoSchichtwechselJob(man, new DateTime(2026, 12, 17, 21, 0, 0)).Execute();
            Assert.Equal(2, man.MainDevice.ExecuteScalar<int>("select count(*) from abaProduktionSchichten", null));

            new AutoSchichtwechselJob(man, new DateTime(2026, 12, 17, 22, 5, 0)).Execute();
            new AutoSchichtwechselJob(man, new DateTime(2026, 12, 17, 22, 6, 0)).Execute();
            Assert.Equal(3, man.MainDevice.ExecuteScalar<int>("select count(*) from abaProduktionSchichten", null));
            Assert.Equal(3, man.MainDevice.ExecuteScalar<int>("select Schichtnummer from abaProduktionSchichten where SchichtID = 3", null));
            Assert.Equal(new DateTime(2026, 12, 17, 22, 0, 0), man.MainDevice.ExecuteScalar<DateTime>("select Beginn from abaProduktionSchichten where SchichtID = 3", null));
            Assert.Equal(new DateTime(2026, 12, 17, 22, 5, 0), man.MainDevice.ExecuteScalar<DateTime>("select LetzterWechsel from abaSchichtwechselRhythmus where Schichtnummer = 3", null));
        }

        // RNZ-31: a pallet reported by the applicator for order 5001 becomes a new shipping unit of 24 K-100 with batch C9
        // (created for the order), not yet in stock; the row is marked imported. An unknown article marks its row failed.
        [Fact]
        public void Applikator_ImportiertPaletteUndMarkiertFehler()
        {
            var man = PalDatabase.Open();
            ApplikatorPalette(man, "K-100");
            new ApplicatorJob(man).Execute();

            var dev = man.MainDevice;
            long ve = dev.ExecuteScalar<long>("select Versandeinheit from abaPaletten where ProdAuftragNr = 5001 and MaschinenNr = '7'", null);
            Assert.Equal(24m, dev.ExecuteScalar<decimal>("select Menge from abaPalettenPosChargen where Versandeinheit = @ve and Charge = 'C9'", new { ve }));
            Assert.Equal(0, dev.ExecuteScalar<int>("select IstInBestand from abaPaletten where Versandeinheit = @ve", new { ve }));
            Assert.Equal(5001, dev.ExecuteScalar<int>("select USER_FaBelID from ELBELORChargen where Artikel = 'K-100' and Charge = 'C9'", null));
            Assert.Equal(-1, dev.ExecuteScalar<int>("select IstImportiert from abaPalEtiApplikatorPaletten where ID = 1", null));

            ApplikatorPalette(man, "X-999");
            Assert.ThrowsAny<Exception>(() => new ApplicatorJob(man).Execute());
            Assert.Equal(-1, dev.ExecuteScalar<int>("select IstFehler from abaPalEtiApplikatorPaletten where ID = 2", null));
        }

        // RNZ-31: a row that names the variant's EAN instead of the article number becomes a pallet of that article.
        [Fact]
        public void Applikator_EanStattArtikelnummer()
        {
            var man = PalDatabase.Open();
            man.MainDevice.Execute("UPDATE ELBELORArtikelVarianten SET EANNummer = '4012345001007' WHERE Mandant = 1 AND Artikelnummer = 'K-100'", null);
            ApplikatorPalette(man, "4012345001007");
            man.MainDevice.Execute("INSERT INTO abaPalEtiApplikatorPalChargen (Versandeinheit, Charge, Verfallsdatum) VALUES (0, 'C9', '2027-01-10')", null);
            new ApplicatorJob(man).Execute();

            Assert.Equal(24m, man.MainDevice.ExecuteScalar<decimal>("select pp.MengeBasis from abaPalettenPos pp join abaPaletten p on p.Versandeinheit = pp.Versandeinheit "
                + "where p.ProdAuftragNr = 5001 and p.MaschinenNr = '7' and pp.Artikelnummer = 'K-100'", null));
        }

        // RNZ-35: the PPS processing ("FM") books the applicator's pallet as completion of order 5001: a feedback of type 6
        // for 24 K-100 with batch C9, the pallet in stock, scanned and counted as completed.
        [Fact]
        public void VerarbeitenPps_BuchtPaletteAlsFertigmeldung()
        {
            var man = PalDatabase.Open();
            ApplikatorPalette(man, "K-100");
            new ApplicatorJob(man).Execute();
            new VerarbeitenPpsJob(man) { ModeVerarbeitungPps = "FM" }.Execute();

            var dev = man.MainDevice;
            int rm = dev.ExecuteScalar<int>("select RueckmeldungID from ELBELORPpsRueckmeldungen where BelID = 5001 and Typ = 6 and Menge = 24", null);
            Assert.Equal(24m, dev.ExecuteScalar<decimal>("select Menge from ELBELORPpsRueckmeldungenChargen where RueckmeldungID = @rm and Charge = 'C9'", new { rm }));
            Assert.True(dev.ExecuteScalar<bool>("select IstInBestand from abaPaletten where MaschinenNr = '7' and ProdAuftragNr = 5001", null));
            Assert.True(dev.ExecuteScalar<bool>("select IstVerarbeitet2Fertigmeldung from abaPaletten where MaschinenNr = '7' and ProdAuftragNr = 5001", null));
        }

        // RNZ-29: the table import makes and books a unit of 24 K-100 batch C8 for order 5001 (completion feedback, row
        // imported with the unit), prints the label of a unit in stock (print-only row, marked imported) and stores the
        // error of a row that asks for a unit of an unknown production order (status 2).
        [Fact]
        public void TableImport_VersandeinheitDruckzeileFehlerzeile()
        {
            var man = PalDatabase.Open();
            var dev = man.MainDevice;
            dev.Execute("INSERT INTO abaPalettenEtiketten (Mandant, Versandeinheit, VerarbeitungModus) VALUES (1, 340123450000001014, 4)", null);
            dev.Execute("INSERT INTO abaPalettenEtiketten (Mandant, ProdAuftragNr, Menge, VerarbeitungModus) VALUES (1, 9999, 24, 1)", null);
            dev.Execute("INSERT INTO abaPalettenEtiketten (Mandant, ProdAuftragNr, MaschinenNr, Menge, Charge, VerarbeitungModus) VALUES (1, 5001, '7', 24, 'C8', 3)", null);
            new TableImportJob(man, "FM").Execute();

            long ve = dev.ExecuteScalar<long>("select Versandeinheit from abaPalettenEtiketten where ID = 3", null);
            Assert.Equal(24m, dev.ExecuteScalar<decimal>("select Menge from abaPalettenPosChargen where Versandeinheit = @ve and Charge = 'C8'", new { ve }));
            Assert.Equal(24m, dev.ExecuteScalar<decimal>("select Menge from ELBELORPpsRueckmeldungen where BelID = 5001 and Typ = 6 and RueckmeldungID > 4", null));
            Assert.Equal(1, dev.ExecuteScalar<int>("select Status from abaPalettenEtiketten where ID = 3", null));

            Assert.Equal(1, dev.ExecuteScalar<int>("select Status from abaPalettenEtiketten where ID = 1", null));
            Assert.Equal(-1, dev.ExecuteScalar<int>("select IstImportiert from abaPalettenEtiketten where ID = 1", null));
            Assert.Equal(2, dev.ExecuteScalar<int>("select Status from abaPalettenEtiketten where ID = 2", null));
            Assert.Equal("Fertigungsauftrag 9999 konnte nicht geladen werden.", dev.ExecuteScalar<string>("select Fehler from abaPalettenEtiketten where ID = 2", null));
        }

        // RNZ-33: the batch label job prints the pending batch labels (kind C) with their print job id and marks them printed;
        // serial labels stay.
        [Fact]
        public void ChargenEtikettDruck_NurChargenetiketten()
        {
            var man = PalDatabase.Open();
            man.MainDevice.Execute("INSERT INTO abaDruckChargenSerienNr (Mandant, Artikelnummer, AuspraegungID, ChargeSerienNr, Kennzeichen, Drucker, Bericht, AnzahlEtiketten, DruckMitVorschau, IstGedruckt) "
                + "VALUES (1, 'S-400', 0, 'SN100002', 'S', 'Etikett-01', 'Seriennummernetikett', 1, 0, 0)", null);
            var id = man.MainDevice.ExecuteScalar<int>("select ID from abaDruckChargenSerienNr where Kennzeichen = 'C' and IstGedruckt = 0", null);
            var dir = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "rnz33-" + Guid.NewGuid().ToString("N"));
            Environment.SetEnvironmentVariable("BELNETOR_PRINT_DIR", dir);
            try { new ChargenEtikettPrintJob(man).Execute(); }
            finally { Environment.SetEnvironmentVariable("BELNETOR_PRINT_DIR", null); }
            var print = System.IO.File.ReadAllText(Assert.Single(System.IO.Directory.GetFiles(dir)));
            Assert.Contains("rpDruckJobIDVon = " + id, print);
            Assert.Contains("rpDruckJobIDBis = " + id, print);
            Assert.Equal(0, man.MainDevice.ExecuteScalar<int>("select count(*) from abaDruckChargenSerienNr where Kennzeichen = 'C' and IstGedruckt = 0", null));
            Assert.NotEqual(0, man.MainDevice.ExecuteScalar<int>("select count(*) from abaDruckChargenSerienNr where Kennzeichen <> 'C' and IstGedruckt = 0", null));
        }

        // RNZ-33: while another run holds the job's lock, the batch label job prints nothing and leaves the labels pending.
        [Fact]
        public void ChargenEtikettDruck_NichtWaehrendAndererLauf()
        {
            var file = PalDatabase.NewFile();
            var other = PalDatabase.Open(file);
            var man = PalDatabase.Open(file);
            var dir = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "rnz33-" + Guid.NewGuid().ToString("N"));
            Environment.SetEnvironmentVariable("BELNETOR_PRINT_DIR", dir);
            using (var sem = other.MultiUserServiceMain.AquireSemaphore(ChargenEtikettPrintJob.SemphoreAutoverarbeiten, Renlarex.Core.MultiUser.SemaphoreLockMode.Exclusive))
            {
                Assert.False(sem.Failed);
                try { new ChargenEtikettPrintJob(man).Execute(); }
                finally { Environment.SetEnvironmentVariable("BELNETOR_PRINT_DIR", null); }
            }
            Assert.False(System.IO.Directory.Exists(dir) && System.IO.Directory.GetFiles(dir).Length > 0);
            Assert.NotEqual(0, man.MainDevice.ExecuteScalar<int>("select count(*) from abaDruckChargenSerienNr where Kennzeichen = 'C' and IstGedruckt = 0", null));
        }
    }
}
