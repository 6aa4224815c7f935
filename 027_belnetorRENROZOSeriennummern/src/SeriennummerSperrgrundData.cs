/*
 * Reads and writes rows of abaSeriennummernSperrgruende, the Sperrgrund entries for one serial
 * number of an article variant within a Mandant, and lists the Sperrgrund numbers defined for a
 * Mandant. Queries narrow by Mandant, Artikelnummer, AuspraegungID and Seriennummer, and Clause
 * adds Sperrgrund to pick one row. An entry blocks while IstGesperrt is -1. The reset methods set
 * it to 0 and record FreigabeDatum and FreigabeBearbeiter, leaving the row in place. Writes use
 * statements built once through SqlBuilder: a plain insert, a plain update, or an update followed
 * by an insert.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Dapper;

using belnetor.Shared.Data;

namespace belnetor.RENROZO.Seriennummern
{
    public static class SeriennummerSperrgrundData
    {
        private const string Table = "abaSeriennummernSperrgruende";

        private const string BaseClause = " Mandant = @Mandant and Artikelnummer = @Artikelnummer and AuspraegungID = @AuspraegungID and Seriennummer = @Seriennummer";
        private const string Clause = " Mandant = @Mandant and Artikelnummer = @Artikelnummer and AuspraegungID = @AuspraegungID and Seriennummer = @Seriennummer and Sperrgrund = @Sperrgrund";
        private const string AktivClause = " Mandant = @Mandant and Artikelnummer = @Artikelnummer and AuspraegungID = @AuspraegungID and Seriennummer = @Seriennummer and IstGesperrt = -1";

        public static SeriennummerSperrgrundItem Get(IDbConnection conn, IDbTransaction trans, short mandant, string artikel, int auspraegungId, string seriennummer, int sperrgrund)
        {
            // Returns null when the serial has no row for this Sperrgrund; the readuncommitted
            // hint can also return rows that are not yet committed.
            return conn.QueryFirstOrDefault<SeriennummerSperrgrundItem>($"select * from {Table} with (readuncommitted) where {Clause}", new { Mandant = mandant, Artikelnummer = artikel, AuspraegungID = auspraegungId, Seriennummer = seriennummer, Sperrgrund = sperrgrund }, trans);
        }

        public static IEnumerable<SeriennummerSperrgrundItem> GetList(IDbConnection conn, IDbTransaction trans, short mandant, string artikel, int auspraegungId, string seriennummer)
        {
            return conn.Query<SeriennummerSperrgrundItem>($"select * from {Table} with (readuncommitted) where {BaseClause}", new { Mandant = mandant, Artikelnummer = artikel, AuspraegungID = auspraegungId, Seriennummer = seriennummer }, trans);
        }

        public static IEnumerable<SeriennummerSperrgrundItem> GetAktiv(IDbConnection conn, IDbTransaction trans, short mandant, string artikel, int auspraegungId, string seriennummer)
        {
            // Only entries that still block are returned; released ones stay visible through
            // GetList.
            return conn.Query<SeriennummerSperrgrundItem>($"select * from {Table} with (readuncommitted) where {BaseClause} and IstGesperrt = -1", new { Mandant = mandant, Artikelnummer = artikel, AuspraegungID = auspraegungId, Seriennummer = seriennummer }, trans);
        }

        public static void ResetSperrgrunde(IDbConnection conn, IDbTransaction trans, short mandant, string artikel, int auspraegungId, string seriennummer, int[] sperrgrunde, string benutzer)
        {
            // Dapper expands the array into one parameter per element; an empty array matches no
            // rows.
            var clause = $" {BaseClause} and IstGesperrt = -1 and Sperrgrund in @Sperrgrunde";

            // Only blocking rows change, so calling again for the same numbers keeps the first
            // FreigabeDatum and FreigabeBearbeiter.
            var sql = $"update {Table} set IstGesperrt = 0, FreigabeDatum = @FreigabeDatum, FreigabeBearbeiter = @FreigabeBearbeiter where {clause}";
            conn.Execute(sql, new { Mandant = mandant, Artikelnummer = artikel, AuspraegungID = auspraegungId, Seriennummer = seriennummer, Sperrgrunde = sperrgrunde, FreigabeDatum = DateTime.Now, FreigabeBearbeiter = benutzer }, trans);
        }

        public static void ResetAllSperrgrunde(IDbConnection conn, IDbTransaction trans, short mandant, string artikel, int auspraegungId, string seriennummer, string benutzer)
        {
            // Releases every blocking Sperrgrund of the serial at once, whatever its number.
            var clause = $" {BaseClause} and IstGesperrt = -1";

            var sql = $"update {Table} set IstGesperrt = 0, FreigabeDatum = @FreigabeDatum, FreigabeBearbeiter = @FreigabeBearbeiter where {clause}";
            conn.Execute(sql, new { Mandant = mandant, Artikelnummer = artikel, AuspraegungID = auspraegungId, Seriennummer = seriennummer, FreigabeDatum = DateTime.Now, FreigabeBearbeiter = benutzer }, trans);
        }


        /// <summary>
        /// Built once on first use of the type. The field order matters, because _upsertStatement
        /// reads the two fields above it and would otherwise join empty strings.
        /// </summary>
        private static string _insertStatement = SqlBuilder.GetSqlInsertString(new SeriennummerSperrgrundItem(), Table, null, null, false);
        private static string _updateStatement = SqlBuilder.GetSqlUpdateString(new SeriennummerSperrgrundItem(), Table, Clause, null, false);
        private static string _upsertStatement = _updateStatement + "; if (@@ROWCOUNT = 0) begin " + _insertStatement + " end";

        /// <summary>
        /// Adds a row without checking for an existing one with the same key; Upsert covers the
        /// case where such a row may already exist.
        /// </summary>
        public static void Insert(IDbConnection conn, IDbTransaction trans, SeriennummerSperrgrundItem item)
        {
            conn.Execute(_insertStatement, item, trans);
        }

        /// <summary>
        /// Changes only the row that matches the item's Mandant, Artikelnummer, AuspraegungID,
        /// Seriennummer and Sperrgrund; nothing happens if no row matches.
        /// </summary>
        public static void Update(IDbConnection conn, IDbTransaction trans, SeriennummerSperrgrundItem item)
        {
            conn.Execute(_updateStatement, item, trans);
        }

        public static void Upsert(IDbConnection conn, IDbTransaction trans, SeriennummerSperrgrundItem item)
        {
            conn.Execute(_upsertStatement, item, trans);
        }

        public static IEnumerable<int> GetSperrgrunde(IDbConnection conn, IDbTransaction trans, short manId)
        {
            // Uses the same filter as the Sonderfreigabe list. Only Gruppe texts that ISNUMERIC
            // accepts and that hold just digits, spaces, plus and minus are cast to int, ordered
            // by the stored column.
            var sql = "SELECT CAST(Gruppe AS int) FROM ELBELORGruppen with (readuncommitted) WHERE Mandant = @manId AND Typ = @typ AND ISNUMERIC(Gruppe) = 1 AND Gruppe NOT LIKE '%[^0-9 +-]%' ORDER BY Gruppe";
            // A Typ value different from the Sonderfreigabe list selects the Sperrgrund groups.
            return conn.Query<int>(sql, new { manId = manId, typ = 1250203802 }, trans);
        }
    }

    /// <summary>
    /// One table row. IstGesperrt is -1 while the entry blocks and 0 once the reset methods release
    /// it.
    /// </summary>
    public class SeriennummerSperrgrundItem
    {
        public short Mandant { get; set; }
        public string Artikelnummer { get; set; }
        public string Seriennummer { get; set; }
        public int Sperrgrund { get; set; }
        public string Bezeichnung { get; set; }
        public short IstGesperrt { get; set; }
        public string GesperrtBearbeiter { get; set; }
        public DateTime? GesperrtDatum { get; set; }
        public string FreigabeBearbeiter { get; set; }
        public DateTime? FreigabeDatum { get; set; }
        public string Massnahme { get; set; }
        public string Kommentar { get; set; }
        public int AuspraegungID { get; set; }

    }
}
