/*
 * Tests header and stock queries of the device data layer. The header case uses an in-memory
 * SQLite database with just the columns the query reads. The stock cases share StockDatabase,
 * which creates the article, bin, storage-location and stock tables on a fresh file and seeds
 * article K-12 on bin 12 (short name P-12). Each stock test only adds its own stock rows.
 */
using belnetor.Mde.Next.Data;
using Dapper;
using Microsoft.Data.Sqlite;
using Xunit;

namespace MdeNextAppData.Tests
{
    public class MdeBelegeDataTests
    {
        [Fact]
        public void Planned_documents_locked_by_the_user_stay_in_the_list()
        {
            using var conn = new SqliteConnection("Data Source=:memory:");
            conn.Open();
            // SollbelegView is left null for document type WE, and the position still has 5 of 5
            // open (MengeVerarbeitet 0).
            conn.Execute(@"create table abaMdeBelegarten (Kennzeichen text, SollbelegView text);
                create table abaEigenschaften (Mandant int, Eigenschaft int, Bereich text, Wert text);
                create table abaMdeBelege (Mandant int, MachineID text, SessionID int, MdeBelID int, MdeBelegkennzeichen text, MdeBelegart text, Standort text,
                    InBearbeitung text, SperrStatus int, FarbeIdHex text, Matchcode text, Liefertermin text, Referenznummer text, ReferenzBelID int,
                    IstSollBeleg int, IstVerarbeitet int, IstBearbeitet int);
                create table abaMdeBelegePositionen (Mandant int, MachineID text, SessionID int, MdeBelID int, MengeBasis int, MengeVerarbeitet int, InBearbeitung text);
                insert into abaMdeBelegarten values ('WE', null);
                insert into abaMdeBelege (Mandant, MachineID, SessionID, MdeBelID, MdeBelegkennzeichen, InBearbeitung, ReferenzBelID, IstSollBeleg, IstVerarbeitet, IstBearbeitet)
                    values (1, 'S', 0, 7, 'WE', 'anna', 7, -1, 0, 0);
                insert into abaMdeBelegePositionen values (1, 'S', 0, 7, 5, 0, null);");

            // The document is locked by the same user the list is asked for, so it must not be
            // filtered out.
            var list = MdeBelegeData.GetSollBelegeHeaders(conn, null, 1, "WE", "anna", null);

            Assert.Equal(7, Assert.Single(list).ReferenzBelID);
        }

        [Fact]
        public void Bin_stock_asked_in_the_sales_unit_keeps_base_quantities()
        {
            using var conn = StockDatabase();
            // Two rows on bin 12: 24 without a batch and 12 in batch C1.
            conn.Execute("insert into abavwMdeArtikelBestand (Mandant, LagerPlatzId, Artikelnummer, AuspraegungID, Charge, MengeBasis) values (1, 12, 'K-12', 0, null, 24), (1, 12, 'K-12', 0, 'C1', 12)");

            // The last argument asks for the sales unit (factor 12).
            var stock = ArtikelBestandData.GetArtikelLagerplatzBestand(conn, null, 1, 12, "K-12", 0, 1);

            // The totals must stay in base units: 24 + 12 = 36, not 3. The batch lookup with
            // lower-case "c1" must still find C1.
            Assert.Equal((36m, 12m), (stock.MengeBasis, stock.Chargen["c1"].Menge));
        }

        [Fact]
        public void Stock_by_bin_lists_the_serial_numbers_of_a_bin()
        {
            using var conn = StockDatabase();
            conn.Execute("insert into abavwMdeArtikelBestand (Mandant, LagerPlatzId, Artikelnummer, AuspraegungID, Seriennummer, MengeBasis) values (1, 12, 'K-12', 0, 'S1', 1)");

            // The result is keyed by the bin's short name, here P-12.
            var stock = ArtikelBestandData.GetBestand(conn, null, 1, "K-12", 0);

            // The single serial row must appear under its bin with its number.
            Assert.Equal("S1", Assert.Single(stock["P-12"].Seriennummern).Seriennummer);
        }

        // SQL Server stand-in on a fresh file: article K-12 (sold in dozens), bin P-12 and the stock view as a table
        private static System.Data.SqlClient.SqlConnection StockDatabase()
        {
            // The connection is returned unopened; Dapper opens it for each Execute call.
            var conn = new System.Data.SqlClient.SqlConnection($"Server={System.IO.Directory.CreateTempSubdirectory("mdeapp").FullName};Database=t");
            conn.Execute(@"create table ELBELORArtikel (Mandant smallint, Artikelnummer varchar(255), UmrechnungsfaktorVK decimal(19,6), UmrechnungsfaktorVPVK decimal(19,6),
                UmrechnungsFaktorLME decimal(19,6), Basismengeneinheit varchar(255), Verkaufsmengeneinheit varchar(255), VerpackungseinheitVK varchar(255),
                Lagermengeneinheit varchar(255), DezimalstellenBasis smallint, DezimalstellenVK smallint, DezimalstellenLager smallint)");
            conn.Execute(@"create table abavwMdeArtikelBestand (Mandant smallint, LagerPlatzId int, Artikelnummer varchar(255), AuspraegungID int, Charge varchar(255),
                Seriennummer varchar(255), MengeBasis decimal(21,8), Verfallsdatum datetime, FreigabeStatus smallint)");
            conn.Execute(@"create table ELBELORLagerplaetze (Mandant smallint, PlatzID int, Lagerkennung varchar(255), Kurzbezeichnung varchar(255),
                Dimension1 varchar(255), Dimension2 varchar(255), Dimension3 varchar(255))");
            conn.Execute("create table ELBELORLagerorte (Mandant smallint, Lagerkennung varchar(255), IstSperrlager smallint)");
            // Only the sales conversion factor 12 is set; the other unit columns stay null.
            conn.Execute("insert into ELBELORArtikel (Mandant, Artikelnummer, UmrechnungsfaktorVK) values (1, 'K-12', 12)");
            conn.Execute("insert into ELBELORLagerplaetze (Mandant, PlatzID, Lagerkennung, Kurzbezeichnung) values (1, 12, 'L1', 'P-12')");
            conn.Execute("insert into ELBELORLagerorte (Mandant, Lagerkennung, IstSperrlager) values (1, 'L1', 0)");
            return conn;
        }
    }
}
