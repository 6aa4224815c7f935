/*
 * Tests the condition engine on the seeded invoice. Each test opens its own database copy and
 * loads invoice 4801. Most tests call the manager and data classes directly: they reinitialise the
 * document's conditions, calculate them for the first line, and then store, post or list them. The
 * print tests run the host program in-process on a database file with the two plugins and a
 * command line, then reopen the file to read the print table.
 */
using System;
using System.IO;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Konditionen;
using belnetor.Sage100.Wawi.Konditionen.Data;
using belnetor.Sage100.Wawi.Konditionen.Extensions;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Xunit;

namespace Konditionen.Tests
{
    /// <summary>The condition jobs on the seeded invoice 4801 (12 x A-100 at 20.00 for D100, condition list KL1: 2 % invoice-effective,
    /// 3 % bonus not invoice-effective, posted 4400 against 3070).</summary>
    public class KonditionenJobTests
    {
        private static Beleg Invoice(Mandant man)
        {
            var beleg = new Beleg(man, Erfassungsart.Verkauf);
            // Asserting Load makes a seed without document 4801 fail here rather than in later
            // asserts.
            Assert.True(beleg.Load(4801));
            return beleg;
        }

        // KOND-01
        [Fact]
        public void CalculatePositionKonditionen_AppliesTheConditionsOfTheLine()
        {
            var man = KonditionenDatabase.Open();
            var beleg = Invoice(man);
            // Each direct test calls ReinitKonditionen on the document before it calculates a
            // line's conditions.
            KonditionenManager.ReinitKonditionen(man, beleg);
            var pos = beleg.Positionen[0];
            KonditionenManager.CalculatePositionKonditionen(man, pos);

            // Ordered by ID: 1 is the invoice-effective 2 % and 2 is the 3 % bonus. The line is
            // worth 12 × 20.00 = 240.00.
            var konds = pos.GetKonditionen().OrderBy(k => k.KonditionID).ToList();
            Assert.Equal(new[] { 1, 2 }, konds.Select(k => k.KonditionID));
            Assert.Equal(4.80m, konds[0].Betrag);             // 2 % of 240.00
            Assert.Equal(235.20m, konds[1].Basis);            // the bonus is taken after the invoice-effective 2 %
        }

        // KOND-02
        [Fact]
        public void Insert_StoresTheConditionsPerLine()
        {
            var man = KonditionenDatabase.Open();
            var beleg = Invoice(man);
            KonditionenManager.ReinitKonditionen(man, beleg);
            KonditionenManager.CalculatePositionKonditionen(man, beleg.Positionen[0]);
            // Insert stores the rows of the first line. 48011 is that line's ID, and each row also
            // carries the invoice's BelId 4801.
            KonditionenVKData.Insert(man, beleg);

            var rows = man.MainDevice.Query<dynamic>("SELECT * FROM abaKondVKBelPos WHERE Mandant = 1 AND BelPosID = 48011 ORDER BY KonditionID").ToList();
            Assert.Equal(2, rows.Count);
            Assert.Equal("Sofortrabatt", (string)rows[0].BezeichnungGruppe);
            // Converted to double so the check holds whatever numeric type the column comes back
            // as.
            Assert.Equal(4.8, Convert.ToDouble(rows[0].Betrag), 6);
            Assert.Equal(4801L, (long)rows[1].BelId);
        }

        // KOND-02: saving the document twice keeps its document-level conditions (BelPosID 0) once
        [Fact]
        public void Insert_Twice_KeepsTheDocumentConditionsOnce()
        {
            var man = KonditionenDatabase.Open();
            var beleg = Invoice(man);
            var list = new KonditionList();
            list.AddRange(KonditionenVKData.GetReferenz(man, 48011).Take(1));
            beleg.SetKonditionen(list);
            KonditionenVKData.Insert(man, beleg);
            KonditionenVKData.Insert(man, beleg);

            Assert.Equal(1, man.MainDevice.ExecuteScalar<int>("SELECT COUNT(*) FROM abaKondVKBelPos WHERE Mandant = 1 AND BelId = 4801 AND BelPosID = 0"));
        }

        // saving a condition's article row whose article number and variant are empty updates the stored row
        [Fact]
        public void SaveArtikel_WithEmptyKeyColumns_KeepsOneRow()
        {
            var man = KonditionenDatabase.Open();
            // Only the group and the scale discount are filled. The article number and the variant
            // stay empty.
            KonditionenArtikelData.Save(man, new belnetor.Sage100.Wawi.Konditionen.Entities.KonditionArtikelItem { Mandant = 1, KonditionID = 1, Artikelgruppe = "G1", StaffelRabatt = 5 });

            Assert.Equal(1, man.MainDevice.ExecuteScalar<int>("SELECT COUNT(*) FROM abaKonditionArtikel WHERE Mandant = 1 AND KonditionID = 1"));
        }

        // KOND-03
        [Fact]
        public void UebergabePelriroKonditionen_PostsTheBonusToAccounting()
        {
            var man = KonditionenDatabase.Open();
            var beleg = Invoice(man);
            KonditionenManager.ReinitKonditionen(man, beleg);
            KonditionenManager.CalculatePositionKonditionen(man, beleg.Positionen[0]);
            KondPelriroHandler.UebergabePelriroKonditionen(man, beleg);

            // Single requires exactly one journal row, and its text names the bonus.
            var journal = man.MainDevice.Query<dynamic>("SELECT * FROM ELBELORBuchungsjournal WHERE Mandant = 1").Single();
            Assert.Equal("4400", (string)journal.KontoSoll);
            Assert.Equal("3070", (string)journal.KontoHaben);
            Assert.Equal("300123", Convert.ToString(journal.BelegNummer));
            Assert.Contains("Jahresbonus", (string)journal.BuchungsText);
        }

        // KOND-04
        [Fact]
        public void CreatePreisherkunftList_ShowsThePriceOriginOfEachLine()
        {
            var man = KonditionenDatabase.Open();
            var list = belnetor.Sage100.Wawi.Konditionen.Helper.PreisherkunftHelper.CreatePreisherkunftList(man, Invoice(man));
            Assert.Equal("Pos. 1: A-100 - Schraube M8", list.First().Bezeichnung);
            var price = list.Single(i => i.Preisherkunft == belnetor.Sage100.Wawi.Konditionen.Preisherkunft.PreisherkunftTyp.PosPreis);
            Assert.Equal(20m, price.Betrag);
            // The total is 12 × 20.00 = 240.
            Assert.Equal(240m, price.Gesamt);
        }

        // KOND-07
        [Fact]
        public void PrintVKArtikelpos_WritesTheInvoiceEffectiveConditionsForThePrint()
        {
            var file = KonditionenDatabase.NewFile();
            // The print steps are joined by + and then run on the file. The document ID and a
            // connection ID are passed along, and ConnID 7 read back ties the print row to that
            // connection ID.
            Run(file, "garritix", "PrintVKInitTables+PrintVKBelegKopf+PrintVKArtikelpos", "BelID=4801", "ConnectionID=7");

            var man = KonditionenDatabase.Open(file);
            var row = man.MainDevice.Query<dynamic>("SELECT * FROM tAbaPrintKonditionenVK").Single();   // the bonus is not printed
            Assert.Equal(7L, (long)row.ConnID);
            Assert.Equal("Sofortrabatt", (string)row.BezeichnungGruppe);
            // This is the 2 % of 240.00, written as a negative print amount.
            Assert.Equal(-4.8, Convert.ToDouble(row.KonditionenBetrag), 6);
        }

        // Rules the condition lookup and the print rest on: a condition is valid from GueltigVon to GueltigBis inclusive of the
        // delivery date (an open end counts as valid), and a document type without USER_IstKonditionenDrucken prints none.
        [Fact]
        public void ValidityDatesAndPrintFlag()
        {
            var man = KonditionenDatabase.Open();
            // The first update makes condition 1 end the day before the delivery date and
            // condition 2 start on it, so only 2 remains. The second update moves 2's start one
            // day later with an open end, so it drops out too.
            man.MainDevice.Execute("UPDATE abaKonditionen SET GueltigBis = '2026-12-17' WHERE Mandant = 1 AND KonditionID = 1");
            man.MainDevice.Execute("UPDATE abaKonditionen SET GueltigVon = '2026-12-18' WHERE Mandant = 1 AND KonditionID = 2");
            Assert.Equal(new[] { 2 }, KonditionenVKData.GetStammForPos(man, Invoice(man).Positionen[0]).Select(k => k.KonditionID));

            man.MainDevice.Execute("UPDATE abaKonditionen SET GueltigVon = '2026-12-19', GueltigBis = NULL WHERE Mandant = 1 AND KonditionID = 2");
            Assert.Empty(KonditionenVKData.GetStammForPos(man, Invoice(man).Positionen[0]));

            var file = KonditionenDatabase.NewFile();
            // Each Open returns a new Mandant on the same file, so this change is stored in the
            // file that Run uses next.
            KonditionenDatabase.Open(file).MainDevice.Execute("UPDATE ELBELORVKBelegarten SET USER_IstKonditionenDrucken = 0 WHERE Kennzeichen = 'VRE'");
            Run(file, "garritix", "PrintVKInitTables+PrintVKBelegKopf+PrintVKArtikelpos", "BelID=4801", "ConnectionID=7");
            Assert.Equal(0L, KonditionenDatabase.Open(file).MainDevice.ExecuteScalar<long>("SELECT COUNT(*) FROM tAbaPrintKonditionenVK"));
        }

        /// <summary>
        /// Runs the host's Main in-process with both plugin DLLs from the test output folder.
        /// Console output is discarded, and the previous writer is restored even when Main throws.
        /// </summary>
        private static void Run(string file, params string[] command)
        {
            var dir = AppDomain.CurrentDomain.BaseDirectory;
            var args = new[] { "--db", file, "--plugin", Path.Combine(dir, "belnetor.Sage100.Wawi.Konditionen.dll"),
                               "--plugin", Path.Combine(dir, "belnetor.Sage100.Wawi.Konditionen.Print.dll") }.Concat(command).ToArray();
            var previous = Console.Out;
            Console.SetOut(new StringWriter());
            try { RenlarexHost.Program.Main(args); }
            finally { Console.SetOut(previous); }
        }
    }
}
