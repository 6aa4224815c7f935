/*
 * Exercises the batch release manager and the analysis-characteristic data classes directly
 * against a RENROZO company, checking results with SQL on its tables. The release tests lock and
 * unlock a batch and grant and withdraw a special release. They also check that an unknown batch
 * or an empty article is refused without leaving tracking rows behind. The characteristic tests
 * read, copy and save rows, and compare two reads of the same row for equality.
 */
using System;
using System.Linq;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Data;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities;
using belnetor.Sage100.Wawi.RENROZO.Freigaben;
using Renlarex.OfficeLine.Shared;
using Xunit;

namespace RenrozoChargen.Tests
{
    /// <summary>The jobs of the batch quality release (093) and the analysis characteristics (088).</summary>
    public class AnalysenFreigabeJobTests
    {
        /// <summary>
        /// The batch is the only parameter; the company (1) and the article (K-100) are fixed in
        /// the statement.
        /// </summary>
        private const string Status = "SELECT abaFreigabeStatus FROM ELBELORChargen WHERE Mandant = 1 AND Artikel = 'K-100' AND Charge = @c";

        // RNZ-20: lock batch C1 for reason 3 (its name looked up), lift that reason; special release of C2, withdrawn.
        [Fact]
        public void ChargenFreigabeManager_LockAndSpecialRelease()
        {
            using (var man = RenrozoDatabase.Open())
            {
                // One collector is shared by every call in the test, so the closing assertion
                // covers the whole sequence.
                var errors = new ApplicationStateInfo();
                ChargenFreigabeManager.ChargeSperren(man, "K-100", 0, "C1", 3, null, "Nachprobe", "Keime", false, false, false, true, "sa", errors);
                Assert.Equal(1, man.Scalar<int>(Status, new { c = "C1" }));
                // The reason row stores the looked-up name, not the free text passed in; -1 marks
                // an active lock.
                Assert.Equal("Keimbelastung", man.Scalar<string>("SELECT Bezeichnung FROM dalnoViaSperrgruende WHERE Charge = 'C1' AND Sperrgrund = 3 AND IstGesperrt = -1"));
                // Passing the same reason number again clears that reason, which sets IstGesperrt
                // to 0 rather than deleting the row.
                ChargenFreigabeManager.ChargeSperrgrundAktivieren(man, "K-100", 0, "C1", 3, false, false, false, false, true, "sa", errors);
                Assert.Equal(0, man.Scalar<int>("SELECT IstGesperrt FROM dalnoViaSperrgruende WHERE Charge = 'C1' AND Sperrgrund = 3"));

                // the special release is booked as one (status 4, a special-release row), not as an unknown command
                ChargenFreigabeManager.ChargeSonderfreigabe(man, "K-100", 0, "C2", 1, null, false, false, false, true, "sa", errors);
                Assert.Equal(4, man.Scalar<int>(Status, new { c = "C2" }));
                // The special release does not write a lock reason onto the batch.
                Assert.Null(man.Scalar<int?>("SELECT USER_Sperrgrund FROM ELBELORChargen WHERE Artikel = 'K-100' AND Charge = 'C2'"));
                Assert.Equal(-1, man.Scalar<int>("SELECT Aktiv FROM dalnoViaSonderfreigaben WHERE Charge = 'C2' AND Sonderfreigabe = 1"));
                ChargenFreigabeManager.ChargeSonderfreigabeAktivieren(man, "K-100", 0, "C2", 1, false, false, false, false, true, "sa", errors);
                Assert.Equal(0, man.Scalar<int>("SELECT Aktiv FROM dalnoViaSonderfreigaben WHERE Charge = 'C2' AND Sonderfreigabe = 1"));
                Assert.Equal(0, errors.NumberOfErrors);
            }
        }

        // RNZ-20 error paths: an unknown batch aborts and the own transaction leaves nothing behind; no article is refused.
        [Fact]
        public void ChargenFreigabeManager_UnknownBatchRolledBack()
        {
            using (var man = RenrozoDatabase.Open())
            {
                // The error collector is null here, so the failure can only surface as the thrown
                // exception.
                var ex = Assert.Throws<Exception>(() => ChargenFreigabeManager.ChargeFreigeben(man, "K-100", 0, "C9", false, false, false, true, "sa", null));
                Assert.Contains("nicht gefunden", ex.Message);
                // An empty tracking table shows that the aborted release wrote nothing.
                Assert.Equal(0, man.Scalar<int>("SELECT COUNT(*) FROM dalnoViaFreigabeStatusTracking"));
                // The empty article number is rejected before any lookup happens.
                Assert.Throws<ArgumentNullException>(() => ChargenFreigabeManager.ChargeSperren(man, "", 0, "C1", 3, null, null, null, false, false, false, true, "sa", null));
            }
        }

        // RNZ-24: an article's characteristics with ratings and repetitions; copied to M-10 (existing ones kept unless
        // overwritten); an FA-position characteristic inserted, then updated under its identity.
        [Fact]
        public void AnalysenMerkmale_ReadCopySave()
        {
            using (var man = RenrozoDatabase.Open())
            {
                var items = ArtikelAnalysenMerkmaleData.Get(man, "K-100", 0, true);
                Assert.Equal(2, items.Count);
                var ph = items.Single(i => i.MerkmalID == 1);
                Assert.Equal("pH-Wert", ph.AnalysenMerkmal.Bezeichnung);
                Assert.Equal(1m, ph.Bewertungen.Single().Bewertung);
                Assert.Equal("NACH", ph.Wiederholungen.Single().WiederholungsTyp);

                // The first copy creates both rows (2). The second returns 0 because existing
                // targets are kept. The third passes true as the last flag and rewrites both,
                // returning 2 again.
                Assert.Equal(2, ArtikelAnalysenMerkmaleData.CopyAnalysenMerkmaleArtikel(man, "K-100", 0, null, null, "M-10", "M-10", null, false, false));
                Assert.Equal(0, ArtikelAnalysenMerkmaleData.CopyAnalysenMerkmaleArtikel(man, "K-100", 0, null, null, "M-10", "M-10", null, false, false));
                Assert.Equal(2, ArtikelAnalysenMerkmaleData.CopyAnalysenMerkmaleArtikel(man, "K-100", 0, null, null, "M-10", "M-10", null, false, true));
                // 5.4 is the source tolerance, which shows that the overwrite carried the values
                // across.
                Assert.Equal(5.4m, man.Scalar<decimal>("SELECT ToleranzAbsolutMaxNum FROM abaArtikelAnalysenMerkmale WHERE Artikelnummer = 'M-10' AND MerkmalID = 1"));

                var fa = new PpsFaBelegePositionenAnalysenMerkmaleItem { Mandant = 1, BelID = 5001, BelPosID = 1, MerkmalID = 1, SollwertNum = 5.2m };
                PpsFaBelegePositionenAnalysenMerkmaleData.Save(man, fa);
                // The first save inserts the row and writes the new identity back into the item.
                Assert.True(fa.ID > 0);
                fa.SollwertNum = 5.3m;
                // With an ID already set, the second save updates that row, so the count stays at
                // 1.
                PpsFaBelegePositionenAnalysenMerkmaleData.Save(man, fa);
                Assert.Equal(1, man.Scalar<int>("SELECT COUNT(*) FROM abaPpsFaBelegePositionenAnalysenMerkmale"));
                Assert.Equal(5.3m, man.Scalar<decimal>("SELECT SollwertNum FROM abaPpsFaBelegePositionenAnalysenMerkmale WHERE ID = @id", new { id = fa.ID }));
                Assert.True(PpsFaBelegePositionenAnalysenMerkmaleData.FaBelegePositionMitAnalysenMerkmalen(man, 5001, 1));
            }
        }

        // RNZ-24: a characteristic read twice, with its ratings and repetitions, is equal, row versions included.
        [Fact]
        public void AnalysenMerkmale_ReadTwiceEqual()
        {
            using (var man = RenrozoDatabase.Open())
            {
                var first = ArtikelAnalysenMerkmaleData.Get(man, "K-100", 0, true).Single(i => i.MerkmalID == 1);
                var second = ArtikelAnalysenMerkmaleData.Get(man, "K-100", 0, true).Single(i => i.MerkmalID == 1);
                // A non-null row version makes the equality check below include it, so two reads
                // must return the same version.
                Assert.NotNull(first.Timestamp);
                Assert.True(first.Equals(second));
                Assert.True(first.AnalysenMerkmal.Equals(second.AnalysenMerkmal));
            }
        }
    }
}
