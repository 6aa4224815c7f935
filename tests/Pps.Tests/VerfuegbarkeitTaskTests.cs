using System;
using System.Linq;
using System.Threading;
using belnetor.GeplanteAufgaben.Extensibility;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Verfuegbarkeit;
using Xunit;

namespace Pps.Tests
{
    /// <summary>The scheduled availability tasks of 007 as the task runner starts them (catalog of 007, Run on the Mandant).
    /// Seed (dates from today, D(n) = today + n days): 40 pieces of A-100 on stock; open orders take 10 on D(3) (5001) and
    /// 36 on D(4) (5002), a purchase order brings 20 on D(10); pre-order 7001 waits to become an order.</summary>
    public class VerfuegbarkeitTaskTests
    {
        private static readonly string[] Seeds = { "verf-seed.sql", "verf-task-seed.sql" };

        private static DateTime D(int days) => DateTime.Today.AddDays(days);

        private static void RunTask(string db, string key)
        {
            var catalog = new TaskHandlerCatalog();
            catalog.Add(typeof(belnetor.GeplanteAufgaben.Verfuegbarkeit.Jobs.VerarbeitungVerfuegbarkeitMengeHeute).Assembly);
            using (var man = TestHost.Open(db))
                catalog.Run(key, "", man, man.Id, man.MainDevice.ConnectionAdoNet.RealConnection, CancellationToken.None, null);
        }

        private static string[] Verlauf(string db)
        {
            using (var man = TestHost.Open(db))
                return man.MainDevice.Query<VerfuegbarkeitBestandItem>("select Lieferdatum, Bestand from tAbaVerfuegbarkeitBestand order by Lieferdatum")
                    .Select(t => $"{t.Lieferdatum:MM-dd}={t.Bestand:0}").ToArray();
        }

        // TASK-14: stock 40 less the open pre-order's 5 today (counted before the later dates), then -10, -36, +20 by date;
        // today's available quantity is the lowest point of the curve.
        [Fact]
        public void MengeHeute_StoresLowestPointOfCurve()
        {
            var db = TestHost.NewFile(Seeds);
            RunTask(db, "VerarbeitungVerfuegbarkeitMengeHeute");
            Assert.Equal(new[] { $"{D(0):MM-dd}=35", $"{D(3):MM-dd}=25", $"{D(4):MM-dd}=-11", $"{D(10):MM-dd}=9" }, Verlauf(db));
            Assert.Equal(-11m, TestHost.Scalar<decimal>(db, "select USER_MengeVerfuegbarHeute from ELBELORArtikelVarianten where Artikelnummer = 'A-100'"));
        }

        // TASK-13: A-100 falls short on D(4); order 5002's 36 pieces move to the receipt on D(10) (protocol
        // row, document saved), 5001's 10 pieces stay, the variant is marked as done.
        [Fact]
        public void LieferterminVerschiebung_MovesShortPositionToReceipt()
        {
            var db = TestHost.NewFile(Seeds);
            RunTask(db, "VerarbeitungVerfuegbarkeitLieferterminVerschiebung");
            Assert.Equal(D(10), TestHost.Scalar<DateTime>(db, "select Liefertermin from ELBELORVKBelegePositionen where BelPosID = 301"));
            Assert.Equal(D(3), TestHost.Scalar<DateTime>(db, "select Liefertermin from ELBELORVKBelegePositionen where BelPosID = 102"));
            using (var man = TestHost.Open(db))
                Assert.Equal($"3/301: 36 {D(4):MM-dd} -> {D(10):MM-dd}", man.MainDevice.Query<VerfuegbarkeitProtokollItem>("select * from tAbaVerfuegbarkeitLieferterminProtokoll")
                    .Select(p => $"{p.BelId}/{p.BelPosId}: {p.MengeBasis:0} {p.LieferterminUrsprung:MM-dd} -> {p.Liefertermin:MM-dd}").Single());
            Assert.NotNull(TestHost.Scalar<DateTime?>(db, "select USER_VerschiebungLieferterminDone from ELBELORArtikelVarianten where Artikelnummer = 'A-100'"));
        }

        // TASK-15: pre-order 7001 becomes an order (VVB) that references it; its past delivery date becomes today and the
        // pre-order leaves the list of documents to convert.
        [Fact]
        public void Vorbestellbelege_ConvertsPreOrderIntoOrder()
        {
            var db = TestHost.NewFile(Seeds);
            RunTask(db, "VerarbeitungVorbestellbelege");
            Assert.Equal("VVB", TestHost.Scalar<string>(db, "select Belegkennzeichen from ELBELORVKBelege where ReferenzBelID = 4"));
            Assert.Equal(5m, TestHost.Scalar<decimal>(db, "select p.MengeBasis from ELBELORVKBelegePositionen p inner join ELBELORVKBelege b on b.Mandant = p.Mandant and b.BelID = p.BelID where b.ReferenzBelID = 4"));
            Assert.Equal(DateTime.Today, TestHost.Scalar<DateTime>(db, "select p.Liefertermin from ELBELORVKBelegePositionen p inner join ELBELORVKBelege b on b.Mandant = p.Mandant and b.BelID = p.BelID where b.ReferenzBelID = 4"));
            Assert.Equal(0, TestHost.Scalar<int>(db, "select count(*) from abaVwVorbestellbelegeOhneBestellbelege"));
        }

        // Another run holds the batch lock of the pre-order processing: this run leaves pre-order 7001 alone.
        [Fact]
        public void Vorbestellbelege_StopsWhileAnotherRunHoldsTheLock()
        {
            var db = TestHost.NewFile(Seeds);
            using (var other = TestHost.Open(db))
            using (other.MultiUserServiceMain.AquireSemaphore(belnetor.Sage100.Wawi.Verfuegbarkeit.Jobs.VerarbeitungVorbestellbelegeJob.SemphoreAutoverarbeiten,
                       Renlarex.Core.MultiUser.SemaphoreLockMode.Write))
                RunTask(db, "VerarbeitungVorbestellbelege");
            Assert.Equal(0, TestHost.Scalar<int>(db, "select count(*) from ELBELORVKBelege where ReferenzBelID = 4"));
        }

        // Status 0 (Vorbereitet, property 250204132): the shift is only written to the protocol, the documents stay.
        [Fact]
        public void LieferterminVerschiebung_Vorbereitet_OnlyProtocol()
        {
            var db = TestHost.NewFile(Seeds);
            using (var man = TestHost.Open(db))
                man.MainDevice.Execute("update ELBELORMandanten set Wert = '0' where Eigenschaft = 250204132");
            RunTask(db, "VerarbeitungVerfuegbarkeitLieferterminVerschiebung");
            Assert.Equal(D(4), TestHost.Scalar<DateTime>(db, "select Liefertermin from ELBELORVKBelegePositionen where BelPosID = 301"));
            Assert.Equal(1, TestHost.Scalar<int>(db, "select count(*) from tAbaVerfuegbarkeitLieferterminProtokoll where BelPosID = 301"));
        }

        // Stock of three warehouses with transport times 0, 1 and 2 working days (40, 5, 3 pieces) is one running
        // total 40, 45, 48: from D(4) on 48 - 51 = -3 is the lowest point, D(10) ends at 17 (summing the totals again gave 88).
        [Fact]
        public void MengeHeute_StockOfThreeTransportTimes()
        {
            var db = TestHost.NewFile(Seeds);
            using (var man = TestHost.Open(db))
                man.MainDevice.Execute("insert into ELBELORLagerorte (Lagerkennung, Mandant, Bezeichnung, IstSperrlager, USER_VerfuegbarkeitTransportzeit, USER_BeruecksichtigungInVerfuegbarkeit) values ('L2', 1, 'Aussenlager', 0, 1, -1), ('L3', 1, 'Fernlager', 0, 2, -1);"
                    + " insert into ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Kurzbezeichnung, IstGesperrt) values (2, 1, 'L2', 'L2-01', 0), (3, 1, 'L3', 'L3-01', 0);"
                    + " insert into ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Bestand) values (1, 2, 2, 'A-100', 0, 5), (1, 3, 3, 'A-100', 0, 3)");
            RunTask(db, "VerarbeitungVerfuegbarkeitMengeHeute");
            Assert.Equal($"{D(10):MM-dd}=17", Verlauf(db).Last());
            Assert.Equal(-3m, TestHost.Scalar<decimal>(db, "select USER_MengeVerfuegbarHeute from ELBELORArtikelVarianten where Artikelnummer = 'A-100'"));
        }

        // Order 5002 holds two short lines of A-100 on D(4) (36 and 30 pieces, 25 available); with 50 pieces coming on D(10)
        // both lines move there, not only the first line of the order.
        [Fact]
        public void LieferterminVerschiebung_MovesEveryShortLineOfAnOrder()
        {
            var db = TestHost.NewFile(Seeds);
            using (var man = TestHost.Open(db))
                man.MainDevice.Execute("insert into ELBELORVKVorgaengePositionen (Mandant, VorID, VorPosID, GGErfuellt, PosType, Artikelnummer, AuspraegungID, GGBestellt, GGGeliefert, GGRetour, GGBerechnet) values (1, 2, 32, 0, 1, 'A-100', 0, 30, 0, 0, 0);"
                    + " insert into ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, VorPosID, Position, Positionstyp, Artikelnummer, AuspraegungID, Bezeichnung1, Mengeneinheit, Menge, MengeBasis, Einzelpreis, Gesamtpreis, Liefertermin)"
                    + " values (1, 3, 302, 32, '2', 1, 'A-100', 0, 'Schraube M8', 'Stk', 30, 30, 0.5, 15, DATEADD(day, 4, CAST(GETDATE() AS date)));"
                    + " insert into ELBELORDispoArtikel (Mandant, Artikelnummer, AuspraegungID, BelPosID, VorPosID, Type, Liefertermin, Menge) values (1, 'A-100', 0, 302, 32, 0, DATEADD(day, 4, CAST(GETDATE() AS date)), -30);"
                    + " update ELBELORDispoArtikel set Menge = 50 where BelPosID = 901");
            RunTask(db, "VerarbeitungVerfuegbarkeitLieferterminVerschiebung");
            Assert.Equal(D(10), TestHost.Scalar<DateTime>(db, "select Liefertermin from ELBELORVKBelegePositionen where BelPosID = 301"));
            Assert.Equal(D(10), TestHost.Scalar<DateTime>(db, "select Liefertermin from ELBELORVKBelegePositionen where BelPosID = 302"));
        }

        // Grace days (property 250204102, working days) delay receipts only: 2 days move the purchase order from D(10)
        // to 2 working days (Monday to Friday) later; a warehouse not flagged for availability adds no stock.
        [Fact]
        public void MengeHeute_GraceDaysAndWarehouseFlag()
        {
            var db = TestHost.NewFile(Seeds);
            using (var man = TestHost.Open(db))
                man.MainDevice.Execute("insert into ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) values (1, 250204102, 0, '*', '2');"
                    + " update ELBELORLagerorte set USER_BeruecksichtigungInVerfuegbarkeit = 0 where Lagerkennung = 'L1'");
            RunTask(db, "VerarbeitungVerfuegbarkeitMengeHeute");
            var receipt = D(10);
            for (int i = 0; i < 2; ) if ((receipt = receipt.AddDays(1)).DayOfWeek != DayOfWeek.Saturday && receipt.DayOfWeek != DayOfWeek.Sunday) i++;
            Assert.Equal(new[] { $"{D(0):MM-dd}=-5", $"{D(3):MM-dd}=-15", $"{D(4):MM-dd}=-51", $"{receipt:MM-dd}=-31" }, Verlauf(db));
        }
    }
}
