/*
 * Reads and writes rows of abaSeriennummernSonderfreigaben for one serial number of an article
 * variant within a Mandant, and lists the Sonderfreigabe numbers defined for a Mandant. Every row
 * query narrows by Mandant, Artikelnummer, AuspraegungID and Seriennummer, and Clause adds
 * Sonderfreigabe to pick a single row. A row counts as active while Aktiv is -1. The reset methods
 * switch rows to 0 and stamp date and user instead of deleting them, so GetList keeps returning
 * them.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Dapper;

using belnetor.Shared.Data;

namespace belnetor.RENROZO.Seriennummern
{
    public static class SeriennummerSonderfreigabeData
    {
        private const string Table = "abaSeriennummernSonderfreigaben";

        /// <summary>
        /// BaseClause covers all rows of one serial, while Clause, which Upsert also matches on,
        /// narrows to one Sonderfreigabe.
        /// </summary>
        private const string BaseClause = " Mandant = @Mandant and Artikelnummer = @Artikelnummer and AuspraegungID = @AuspraegungID and Seriennummer = @Seriennummer";
        private const string Clause = " Mandant = @Mandant and Artikelnummer = @Artikelnummer and AuspraegungID = @AuspraegungID and Seriennummer = @Seriennummer and Sonderfreigabe = @Sonderfreigabe";

        public static SeriennummerSonderfreigabeItem Get(IDbConnection conn, IDbTransaction trans, short mandant, string artikel, int auspraegungId, string seriennummer, int sonderfreigabe)
        {
            // The readuncommitted hint lets this read see rows that other transactions have not
            // committed yet; the result is null when nothing matches.
            return conn.QueryFirstOrDefault<SeriennummerSonderfreigabeItem>($"select * from {Table} with (readuncommitted) where {Clause}", new { Mandant = mandant, Artikelnummer = artikel, AuspraegungID = auspraegungId, Seriennummer = seriennummer, Sonderfreigabe = sonderfreigabe }, trans);
        }

        public static IEnumerable<SeriennummerSonderfreigabeItem> GetList(IDbConnection conn, IDbTransaction trans, short mandant, string artikel, int auspraegungId, string seriennummer)
        {
            return conn.Query<SeriennummerSonderfreigabeItem>($"select * from {Table} with (readuncommitted) where {BaseClause}", new { Mandant = mandant, Artikelnummer = artikel, AuspraegungID = auspraegungId, Seriennummer = seriennummer }, trans);
        }

        public static IEnumerable<SeriennummerSonderfreigabeItem> GetAktiv(IDbConnection conn, IDbTransaction trans, short mandant, string artikel, int auspraegungId, string seriennummer)
        {
            return conn.Query<SeriennummerSonderfreigabeItem>($"select * from {Table} with (readuncommitted) where {BaseClause} and Aktiv = -1", new { Mandant = mandant, Artikelnummer = artikel, AuspraegungID = auspraegungId, Seriennummer = seriennummer }, trans);
        }

        /// <summary>
        /// The statements are built once, on first use of the type, from a blank item. Static
        /// initializers run top to bottom, so _upsertStatement must stay below the two fields it
        /// joins, or it would concatenate empty strings.
        /// </summary>
        private static string _insertStatement = SqlBuilder.GetSqlInsertString(new SeriennummerSonderfreigabeItem(), Table, null, null, false);
        private static string _updateStatement = SqlBuilder.GetSqlUpdateString(new SeriennummerSonderfreigabeItem(), Table, Clause, null, false);
        private static string _upsertStatement = _updateStatement + "; if (@@ROWCOUNT = 0) begin " + _insertStatement + " end";

        /// <summary>
        /// The item's properties supply every @ parameter, so Mandant, Artikelnummer,
        /// AuspraegungID, Seriennummer and Sonderfreigabe must be set to hit an existing row.
        /// </summary>
        public static void Upsert(IDbConnection conn, IDbTransaction trans, SeriennummerSonderfreigabeItem item)
        {
            conn.Execute(_upsertStatement, item, trans);
        }

        public static void ResetSonderfreigaben(IDbConnection conn, IDbTransaction trans, short mandant, string artikel, int auspraegungId, string seriennummer, int[] sonderfreigaben, string benutzer)
        {
            // Dapper expands the int array into one parameter per element; an empty array matches
            // no rows and changes nothing.
            var clause = $" {BaseClause} and Aktiv = -1 and Sonderfreigabe in @Sonderfreigaben";

            var sql = $"update {Table} set Aktiv = 0, StatusDatum = @StatusDatum, StatusBearbeiter = @StatusBearbeiter where {clause}";
            // Only rows that are still active are touched, so a repeated call for the same numbers
            // keeps the first StatusDatum; the stamp comes from the application's local clock.
            conn.Execute(sql, new { Mandant = mandant, Artikelnummer = artikel, AuspraegungID = auspraegungId, Seriennummer = seriennummer, Sonderfreigaben = sonderfreigaben, StatusDatum = DateTime.Now, StatusBearbeiter = benutzer }, trans);
        }

        public static void ResetAllSonderfreigaben(IDbConnection conn, IDbTransaction trans, short mandant, string artikel, int auspraegungId, string seriennummer, string benutzer)
        {
            // Works like ResetSonderfreigaben without the number filter, so every active
            // Sonderfreigabe of the serial is switched off.
            var clause = $" {BaseClause} and Aktiv = -1";

            var sql = $"update {Table} set Aktiv = 0, StatusDatum = @StatusDatum, StatusBearbeiter = @StatusBearbeiter where {clause}";
            conn.Execute(sql, new { Mandant = mandant, Artikelnummer = artikel, AuspraegungID = auspraegungId, Seriennummer = seriennummer, StatusDatum = DateTime.Now, StatusBearbeiter = benutzer }, trans);
        }

        public static IEnumerable<int> GetSonderFreigaben(IDbConnection conn, IDbTransaction trans, short manId)
        {
            // Keeps only Gruppe texts that ISNUMERIC accepts and that hold nothing but digits,
            // spaces, plus and minus, then casts them to int. ORDER BY uses the stored Gruppe
            // column, not the cast value, so text values sort as text, e.g. '12' before '7'.
            var sql = "SELECT CAST(Gruppe AS int) FROM ELBELORGruppen with (readuncommitted) WHERE Mandant = @manId AND Typ = @typ AND ISNUMERIC(Gruppe) = 1 AND Gruppe NOT LIKE '%[^0-9 +-]%' ORDER BY Gruppe";
            // The fixed Typ selects this list within ELBELORGruppen; the Sperrgrund list reads the
            // same table with a different Typ.
            return conn.Query<int>(sql, new { manId = manId, typ = 1250203803 }, trans);
        }

    }

    /// <summary>
    /// One table row, which Dapper fills by matching column names to properties; Upsert passes the
    /// whole item as its parameter object.
    /// </summary>
    public class SeriennummerSonderfreigabeItem
    {
        public short Mandant { get; set; }
        public string Artikelnummer { get; set; }
        public string Seriennummer { get; set; }
        public int Sonderfreigabe { get; set; }
        public string Bezeichnung { get; set; }
        public string FreigabeBearbeiter { get; set; }
        public DateTime? FreigabeDatum { get; set; }
        public bool? Aktiv { get; set; }
        public DateTime? StatusDatum { get; set; }
        public string StatusBearbeiter { get; set; }
        public int AuspraegungID { get; set; }

    }
}
