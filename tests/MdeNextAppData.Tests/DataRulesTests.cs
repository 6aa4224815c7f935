/*
 * Tests for the device-side data rules: barcode parsing into a scan position, name:=value
 * parameter text, numeric date stamps, document-type settings, cloning and the dwell-time delivery
 * date. Further tests cover storage-place and workstation lookups and unit conversion. Most cases
 * build their input inline. The database cases each open a private in-memory SQLite connection,
 * create the tables that case needs with Dapper, and dispose the connection when the test ends.
 */
using System;
using System.Globalization;
using System.Linq;
using belnetor.Extensions.Data;
using belnetor.Mde.Next.Data;
using Xunit;

namespace MdeNextAppData.Tests
{
    public class DataRulesTests
    {
        [Fact]
        public void Gs1_scan_gives_article_batch_with_expiry_and_quantity()
        {
            // Runs the parse under a culture whose decimal separator is a comma, so the date and
            // the quantity 12 are checked under that culture.
            CultureInfo.CurrentCulture = new CultureInfo("de-DE");
            var result = BarCodeParser.Parse("0104012345678901" + "17251231" + "10ABC123\u001d" + "3712", null);

            var pos = result.GetBarcodeScannPosition();

            Assert.Equal("04012345678901", pos.Artikelnummer);
            Assert.Equal("ABC123", pos.Charge.Charge);
            Assert.Equal(new DateTime(2025, 12, 31), pos.Charge.MHD);
            Assert.Equal(12m, pos.Menge);
        }

        [Fact]
        public void Bare_18_digit_number_is_an_sscc_and_a_lone_batch_is_no_result()
        {
            // An 18-digit number with no application identifier is expected back unchanged under
            // the SSCC key. A string holding only a batch (AI 10) must give an empty result
            // instead of a partial one.
            Assert.Equal("340123450000000017", BarCodeParser.Parse("340123450000000017", null)[BarCodeParser.SSCC]);
            Assert.Empty(BarCodeParser.Parse("10ABC", null));
        }

        [Fact]
        public void Parameter_text_finds_whole_names_only()
        {
            // "Lager L1" has no ":=", so it is not a pair and is passed over; the later "Lager:=P"
            // yields P.
            Assert.Equal("P", belnetor.Extensions.Data.FromSage.StringExpression.GetParameter("Lager L1;Lager:=P", "Lager", "-"));
            // A bare "Lager" with no ":=" counts as absent, so the supplied default "-" comes
            // back.
            Assert.Equal("-", belnetor.Extensions.Data.FromSage.StringExpression.GetParameter("A:=1;Lager", "Lager", "-"));
            // "MaxLager" contains the name but is a different key, so setting Lager appends
            // ";Lager:=5" and leaves MaxLager:=9 as it is.
            Assert.Equal("MaxLager:=9;Lager:=5", belnetor.Extensions.Data.FromSage.StringExpression.SetParameter("MaxLager:=9", "Lager", "5"));
        }

        /// <summary>
        /// The stamp is read as yymmddhhmmssfff with the leading zero of year 05 lost in the long:
        /// 5|03|04|05|06|07|008 gives year 2005, month 3, day 4, 05:06:07 and 8 ms.
        /// </summary>
        [Fact]
        public void Stamp_of_the_years_2000_to_2009_gives_its_date() =>
            Assert.Equal(new DateTime(2005, 3, 4, 5, 6, 7, 8), 50304050607008L.ToDateTime());

        [Fact]
        public void Best_before_day_00_is_the_last_day_of_the_month()
        {
            // Day digits 00 after AI 17 stand for the end of the month, so 251100 must give the
            // 30th of month 11.
            var pos = BarCodeParser.Parse("0104012345678901" + "17251100" + "10ABC123", null).GetBarcodeScannPosition();

            Assert.Equal(("ABC123", (DateTime?)new DateTime(2025, 11, 30)), (pos.Charge.Charge, pos.Charge.MHD));
            // The same value set directly on a BarCodeResult through its indexer must resolve the
            // same way through ChargeMHD.
            Assert.Equal(new DateTime(2025, 11, 30), new BarCodeResult { ["Mindesthaltbarkeitdatum"] = "251100" }.ChargeMHD);
        }

        [Fact]
        public void Batch_variant_setting_is_read_apart_from_the_material_feedback_check()
        {
            // The two settings are stored under different keys with different values ("0" and
            // "-1"). The two assertions only pass if each property reads its own entry.
            var art = new MdeBelegartenItem { Eigenschaften = { [61] = "0", [63] = "-1" } };

            Assert.False(art.GetProperty<bool>(Eigenschaften.MaterialrueckmeldungPruefen));
            Assert.True(art.GetProperty<bool>(Eigenschaften.MitELBELORChargenAuspraegungID));
        }

        [Fact]
        public void Failed_capture_is_an_error_and_a_batch_row_shows_its_batch_and_a_clone_owns_its_references()
        {
            var pos = new MdeBelegPosition { Artikelnummer = "A-1" };
            pos.Referenzen.Add(new MdeBelegPositionReferenz { Parent = pos, Chargen = { new MdeBelegPositionReferenzCh { Charge = "C-7" } } });
            var clone = pos.Clone();

            // A captured document with Status 1 that is not processed (IstVerarbeitet 0) must map
            // to BelegStatus.Error.
            Assert.Equal(BelegStatus.Error, new MdeBelegInfoItem { Status = 1, IstVerarbeitet = 0 }.BelegStatus);
            // The position has one reference holding one batch, so the single info row must show
            // that batch as its description.
            Assert.Equal("C-7", MdeBelegPositionInfoItem.FromMdeBelegPosition(pos).Single().ChargeSerienBezeichnung);
            // The clone must re-point each reference's Parent to the copy itself, not to the
            // original position.
            Assert.Same(clone, clone.Referenzen[0].Parent);
        }

        [Fact]
        public void Open_orders_for_time_booking_load_from_the_device_database()
        {
            using var conn = new Microsoft.Data.Sqlite.SqliteConnection("Data Source=:memory:");
            conn.Open();
            // abaMdeRueckmeldungen is created empty, so the order has to be found with no feedback
            // rows for the employee.
            Dapper.SqlMapper.Execute(conn, "create table ELBELORPpsFaBelege(Mandant int, BelID int, Projekt text, Artikelnummer text, AuspraegungID int, Matchcode text, PlatzID int, Fertigungmenge real, Istmenge real, IstBeendet int, IstEingelastet int);" +
                "create table abaMdeRueckmeldungen(Mandant int, ReferenzBelID int, Mitarbeiternummer text);" +
                "insert into ELBELORPpsFaBelege values (1, 7, 'P-1', 'A-1', 0, 'Order', 0, 10, 0, 0, -1);");

            // For employee 4711 and search text "Ord", the one released (IstEingelastet -1),
            // unfinished (IstBeendet 0) order of client 1 with Matchcode "Order" must be returned
            // as BelId 7.
            Assert.Equal(7, Assert.Single(FaBelegData.GetFaBelegeZeits(conn, null, 1, "4711", "Ord")).BelId);
        }

        [Fact]
        public void Storage_place_cache_of_a_second_client_holds_that_clients_places()
        {
            using var conn = new Microsoft.Data.Sqlite.SqliteConnection("Data Source=:memory:");
            conn.Open();
            Dapper.SqlMapper.Execute(conn, "create table ELBELORLagerorte(Mandant int, Lagerkennung text, Aktiv int);" +
                "create table ELBELORLagerplaetze(Mandant int, PlatzID int, Lagerkennung text, Kurzbezeichnung text);" +
                "insert into ELBELORLagerorte values (1, 'L1', -1), (2, 'L2', -1);" +
                "insert into ELBELORLagerplaetze values (1, 1, 'L1', 'M1'), (2, 2, 'L2', 'M2');");

            // Fills the cache for client 1 first. The second call for client 2 must then yield
            // that client's own single place, M2, not the cached places of client 1.
            LagerplatzDataCache.Instance(conn, null, 1);

            Assert.Equal("M2", Assert.Single(LagerplatzDataCache.Instance(conn, null, 2).Lagerplaetze).Kurzbezeichnung);
        }

        [Fact]
        public void Workstation_saved_through_the_table_mapping_is_read_back()
        {
            using var conn = new Microsoft.Data.Sqlite.SqliteConnection("Data Source=:memory:");
            conn.Open();
            Dapper.SqlMapper.Execute(conn, "create table abaMdeArbeitsplaetze(Mandant int, Arbeitsplatz text, Matchcode text, Aktiv int);");

            // Writes through the entity's table mapping; AktivBool true is expected to land in the
            // Aktiv column.
            conn.Insert(new MdeArbeitsplatzItem { Mandant = 1, Arbeitsplatz = "AP9", Matchcode = "Tor 9", AktivBool = true });

            // The lookup with lower-case "ap9" must still find the row stored as "AP9".
            Assert.Equal("Tor 9", MdeArbeitsplaetzeData.Get(conn, null, 1, "ap9").Matchcode);
        }

        /// <summary>
        /// Builds an article whose user-defined fields hold the dwell mode and the day counts of
        /// the four stages: 10, 5, 3 and 2.
        /// </summary>
        static ArtikelItem Artikel(short modus)
        {
            var art = new ArtikelItem { UserDefinedFields = new UserDefinedFieldsCollection("Artikel") };
            void Add(string f, object v) => art.UserDefinedFields.Add(new UserDefinedField { Field = f, Value = v });
            Add("USER_VerweildauerModus", modus);
            Add("USER_VerweildauerHersteller", 10);
            Add("USER_VerweildauerZentrallager", 5);
            Add("USER_VerweildauerVerkaufsstelle", 3);
            Add("USER_VerweildauerEndverbraucher", 2);
            return art;
        }

        [Fact]
        public void Last_delivery_date_adds_dwell_days_to_production_or_subtracts_them_from_expiry()
        {
            var made = new DateTime(2025, 1, 1); var expires = new DateTime(2025, 6, 30);

            // In Verweildauer mode the days up to the central-store stage are added to the
            // production date: 10 + 5 = 15.
            Assert.Equal(made.AddDays(15), RestlaufzeitCalculator.GetLastLieferdate(RestlaufzeitMode.VerweildauerZentrallager, Artikel((short)VerweildauerModus.Verweildauer), made, expires));
            // In Restlaufzeit mode the days up to the end-consumer stage are subtracted from
            // expiry: 10 + 5 + 3 + 2 = 20.
            Assert.Equal(expires.AddDays(-20), RestlaufzeitCalculator.GetLastLieferdate(RestlaufzeitMode.VerweildauerEndverbraucher, Artikel((short)VerweildauerModus.Restlaufzeit), made, expires));
            // The expiry mode needs no article (null here) and returns the expiry date unchanged.
            Assert.Equal(expires, RestlaufzeitCalculator.GetLastLieferdate(RestlaufzeitMode.Verfallsdatum, null, made, expires));
        }

        [Fact]
        public void Clone_keeps_the_storage_place_and_counts_the_serials()
        {
            // Each added serial number counts as one base unit, so two serials must give
            // MengeBasis 2 in the copy, next to the kept place 7.
            var copy = new MengePosition { LagerPlatzId = 7 }.AddSerienNr("S1").AddSerienNr("S2").Clone();

            Assert.Equal(7, copy.LagerPlatzId);
            Assert.Equal(2m, copy.MengeBasis);
        }

        [Fact]
        public void Packaging_unit_counts_in_sales_units_and_missing_units_fall_back_to_base()
        {
            // Base unit Stk with a sales unit Krt (factor 6) and a packaging unit Pal (factor 4).
            // The storage unit is left null.
            var calc = new MengenCalculator("Stk", 0, null, null, null, "Krt", 6, 0, "Pal", 4, 0);

            // Two pallets count as 2 × 4 cartons × 6 = 48 base units, so the packaging factor
            // multiplies the sales factor rather than the base unit.
            Assert.Equal(48m, calc.GetMengeBasis(2, belnetor.Extensions.Data.FromSage.ArtikelMengenart.VerkaufsVerpackung));
            // With no storage unit given, the storage quantity item falls back to the base unit
            // Stk.
            Assert.Equal("Stk", calc.GetMengenItem(belnetor.Extensions.Data.FromSage.ArtikelMengenart.Lager).Me);
        }
    }
}
