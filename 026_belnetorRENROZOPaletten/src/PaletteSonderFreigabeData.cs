/*
 * Stores the special releases (Sonderfreigaben) granted to a pallet, one row per release code.
 * Insert and update SQL is generated once from PaletteSonderFreigabeItem. Upsert combines them
 * into a single batch. Releases are never deleted here: the reset methods set Aktiv to 0 and
 * record the time and user. GetAktiv returns only the rows still active. Every method runs on the
 * caller's connection and transaction.
 */
using Dapper;
using System.Collections.Generic;
using System;
using System.Data;
using System.Linq;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Paletten
{
    public static class PaletteSonderFreigabeData
    {
        private const string Table          = "abaPalettenSonderfreigaben";
        private const string BaseClause     = "Mandant = @Mandant and Versandeinheit = @Versandeinheit and BelegJahr = @BelegJahr";
        private const string Clause         = "Mandant = @Mandant and Versandeinheit = @Versandeinheit and BelegJahr = @BelegJahr and Sonderfreigabe = @Sonderfreigabe";

        public static IEnumerable<PaletteSonderFreigabeItem> GetAktiv(IDbConnection conn, IDbTransaction trans, short mandant, long versandeinheit, short belegjahr)
        {
            // readuncommitted lets the query see rows that other transactions have not yet
            // committed. A NULL Aktiv fails the <> 0 test, so such rows are left out too. With
            // buffered set to true, Dapper loads all rows before returning.
            var clause = $@"select * from {Table} with (readuncommitted) where Mandant = @Mandant and Versandeinheit = @Versandeinheit and BelegJahr = @BelegJahr and Aktiv <> 0";
            return conn.Query<PaletteSonderFreigabeItem>(clause, new { Mandant = mandant, Versandeinheit = versandeinheit, BelegJahr = belegjahr }, trans, true, null, null);
        }

        private static readonly string SqlReadOnlyProperties = "Timestamp";

        /// <summary>
        /// The SQL is generated once, when the type is first used, from a blank item. Timestamp is
        /// treated as read-only, so it is never written.
        /// </summary>
        private static string _insertStatement = SqlBuilder.GetSqlInsertString(
            new PaletteSonderFreigabeItem(), Table, readOnlyProperties: SqlReadOnlyProperties);

        private static string _updateStatement = SqlBuilder.GetSqlUpdateString(
            new PaletteSonderFreigabeItem(), Table, clause: Clause, readOnlyProperties: SqlReadOnlyProperties);

        /// <summary>
        /// The update runs first, and the insert runs only if it changed no row. Both run in one
        /// batch under trans, and the update matches on the full key including Sonderfreigabe.
        /// </summary>
        private static string _upsertStatement = $"{_updateStatement}; if (@@ROWCOUNT = 0) begin {_insertStatement} end";

        public static void Upsert(IDbConnection conn, IDbTransaction trans, PaletteSonderFreigabeItem item)
        {
            conn.Execute(_upsertStatement, item, trans, null, null);
        }

        [Obsolete("Please use overlaod with benutzer parameter.")]
        public static void ResetSonderfreigaben(IDbConnection conn, IDbTransaction trans, short mandant, long versandeinheit, short belegjahr, int[] sonderfreigaben)
        {
            // The old overload passes null, so StatusBearbeiter is written as NULL.
            ResetSonderfreigaben(conn, trans, mandant, versandeinheit, belegjahr, sonderfreigaben, null);
        }

        public static void ResetSonderfreigaben(IDbConnection conn, IDbTransaction trans, short mandant, long versandeinheit, short belegjahr, int[] sonderfreigaben, string benutzer)
        {
            // Dapper expands @Sonderfreigaben into one parameter per array element, and an empty
            // array matches no rows. Rows that are already inactive keep their earlier StatusDatum
            // and StatusBearbeiter.
            var clause = $@"Mandant = @Mandant and Versandeinheit = @Versandeinheit and BelegJahr = @BelegJahr and Aktiv <> 0 and Sonderfreigabe in @Sonderfreigaben";
            conn.Execute(
                $"update {Table} set Aktiv = 0, StatusDatum = @StatusDatum, StatusBearbeiter = @StatusBearbeiter where {clause}",
                new { Mandant = mandant, Versandeinheit = versandeinheit, BelegJahr = belegjahr, Sonderfreigaben = sonderfreigaben, StatusDatum = DateTime.Now, StatusBearbeiter = benutzer }, trans, null, null);
        }

        [Obsolete("Please use overlaod with benutzer parameter.")]
        public static void ResetAllSonderfreigaben(IDbConnection conn, IDbTransaction trans, short mandant, long versandeinheit, short belegjahr)
        {
            ResetAllSonderfreigaben(conn, trans, mandant, versandeinheit, belegjahr, null);
        }

        public static void ResetAllSonderfreigaben(IDbConnection conn, IDbTransaction trans, short mandant, long versandeinheit, short belegjahr, string benutzer)
        {
            // This deactivates every active release of the pallet, whatever its code, stamped with
            // the current local time and benutzer.
            var clause = $@" Mandant = @Mandant and Versandeinheit = @Versandeinheit and BelegJahr = @BelegJahr and Aktiv <> 0";
            conn.Execute(
                $"update {Table} set Aktiv = 0, StatusDatum = @StatusDatum, StatusBearbeiter = @StatusBearbeiter where {clause}",
                new { Mandant = mandant, Versandeinheit = versandeinheit, BelegJahr = belegjahr, StatusDatum = DateTime.Now, StatusBearbeiter = benutzer }, trans, null, null);
        }
    }

    /// <summary>
    /// Maps one row of the release table. Timestamp is read back from the database but is left out
    /// of the generated insert and update.
    /// </summary>
    public class PaletteSonderFreigabeItem
    {
        public short Mandant { get; set; }
        public long Versandeinheit { get; set; }
        public short Belegjahr { get; set; }
        public int Sonderfreigabe { get; set; }
        public string Bezeichnung { get; set; }
        public string FreigabeBearbeiter { get; set; }
        public DateTime? FreigabeDatum { get; set; }
        public bool? Aktiv { get; set; }
        public DateTime? StatusDatum { get; set; }
        public string StatusBearbeiter { get; set; }
        public byte[] Timestamp { get; set; }
    }
}
