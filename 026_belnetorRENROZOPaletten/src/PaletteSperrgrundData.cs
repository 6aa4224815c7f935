/*
 * Stores the lock reasons (Sperrgruende) recorded for a pallet, one row per reason code.
 * IstGesperrt = -1 marks a lock as active and 0 marks it as released. Get reads one reason,
 * GetAktiv lists the active ones, and the reset methods release locks by setting IstGesperrt to 0
 * with the release time and user. Upsert writes a full row from generated update and insert SQL.
 * Every call uses the caller's connection and transaction.
 */
using Dapper;
using System.Collections.Generic;
using System;
using System.Data;
using System.Linq;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Paletten
{
    public static class PaletteSperrgrundData
    {
        private const string Table          = "abaPalettenSperrgruende";
        private const string BaseClause     = "Mandant = @Mandant and Versandeinheit = @Versandeinheit and BelegJahr = @BelegJahr";
        private const string Clause         = "Mandant = @Mandant and Versandeinheit = @Versandeinheit and BelegJahr = @BelegJahr and Sperrgrund = @Sperrgrund";

        /// <summary>
        /// This returns the row whether the lock is active or released, or null when the pallet has
        /// no row for that reason.
        /// </summary>
        public static PaletteSperrgrundItem Get(IDbConnection conn, IDbTransaction trans, short mandant, long versandeinheit, short belegjahr, int sperrgrund)
        {
            var clause = $@"select * from {Table} with (readuncommitted) where Mandant = @Mandant and Versandeinheit = @Versandeinheit and BelegJahr = @BelegJahr and Sperrgrund = @Sperrgrund";
            return conn.QueryFirstOrDefault<PaletteSperrgrundItem>(clause, new { Mandant = mandant, Versandeinheit = versandeinheit, BelegJahr = belegjahr, Sperrgrund = sperrgrund }, trans, null, null);
        }

        public static IEnumerable<PaletteSperrgrundItem> GetAktiv(IDbConnection conn, IDbTransaction trans, short mandant, long versandeinheit, short belegjahr)
        {
            // Only rows holding exactly -1 count as locked, which is the value
            // FreigabeStatusData.SetSperrgrund writes.
            var clause = $@"select * from {Table} with (readuncommitted) where Mandant = @Mandant and Versandeinheit = @Versandeinheit and BelegJahr = @BelegJahr and IstGesperrt = -1";
            return conn.Query<PaletteSperrgrundItem>(clause, new { Mandant = mandant, Versandeinheit = versandeinheit, BelegJahr = belegjahr }, trans, true, null, null);
        }

        [Obsolete("Please use overlaod with benutzer parameter.")]
        public static void ResetSperrgruende(IDbConnection conn, IDbTransaction trans, short mandant, long versandeinheit, short belegjahr, int[] sperrgruende)
        {
            // The old overload passes null, so FreigabeBearbeiter is written as NULL.
            ResetSperrgruende(conn, trans, mandant, versandeinheit, belegjahr, sperrgruende, null);
        }

        /// <summary>
        /// Only active locks in the array are released, so reasons already released keep their
        /// FreigabeDatum and FreigabeBearbeiter.
        /// An empty array matches no rows.
        /// </summary>
        public static void ResetSperrgruende(IDbConnection conn, IDbTransaction trans, short mandant, long versandeinheit, short belegjahr, int[] sperrgruende, string benutzer)
        {
            var clause = $@"Mandant = @Mandant and Versandeinheit = @Versandeinheit and BelegJahr = @BelegJahr and Sperrgrund in @Sperrgruende and IstGesperrt = -1";
            // FreigabeDatum is the application's local current time, not a database-side
            // timestamp.
            conn.Execute(
                $"update {Table} set IstGesperrt = 0, FreigabeDatum = @FreigabeDatum, FreigabeBearbeiter = @FreigabeBearbeiter  where {clause}",
                new { Mandant = mandant, Versandeinheit = versandeinheit, BelegJahr = belegjahr, Sperrgruende = sperrgruende, FreigabeDatum = DateTime.Now, FreigabeBearbeiter = benutzer }, trans, null, null);
        }

        [Obsolete("Please use overlaod with benutzer parameter.")]
        public static void ResetAllSperrgruende(IDbConnection conn, IDbTransaction trans, short mandant, long versandeinheit, short belegjahr)
        {
            ResetAllSperrgruende(conn, trans, mandant, versandeinheit, belegjahr, null);
        }

        public static void ResetAllSperrgruende(IDbConnection conn, IDbTransaction trans, short mandant, long versandeinheit, short belegjahr, string benutzer)
        {
            // This releases every active lock of the pallet, whatever its reason code.
            var clause = $@"Mandant = @Mandant and Versandeinheit = @Versandeinheit and BelegJahr = @BelegJahr and IstGesperrt = -1";
            conn.Execute(
                $"update {Table} set IstGesperrt = 0, FreigabeDatum = @FreigabeDatum, FreigabeBearbeiter = @FreigabeBearbeiter  where {clause}",
                new { Mandant = mandant, Versandeinheit = versandeinheit, BelegJahr = belegjahr, FreigabeDatum = DateTime.Now, FreigabeBearbeiter = benutzer }, trans, null, null);
        }

        private static readonly string SqlReadOnlyProperties = "Timestamp";

        /// <summary>
        /// The SQL is built once, when the type is first used, from a blank item. Timestamp is
        /// excluded from the written columns.
        /// </summary>
        private static string _insertStatement = SqlBuilder.GetSqlInsertString(
            new PaletteSperrgrundItem(), Table, readOnlyProperties: SqlReadOnlyProperties);


        private static string _updateStatement = SqlBuilder.GetSqlUpdateString(
            new PaletteSperrgrundItem(), Table, clause: Clause, readOnlyProperties: SqlReadOnlyProperties);

        private static string _upsertStatement = $"{_updateStatement}; if (@@ROWCOUNT = 0) begin {_insertStatement} end";
        private static string _deleteStatement = $@"delete from {Table} where Mandant = @Mandant and Versandeinheit = @Versandeinheit and BelegJahr = @BelegJahr and Sperrgrund = @Sperrgrund";

        /// <summary>
        /// Writing an existing reason updates its row, and a new reason adds one. All of it happens
        /// inside trans.
        /// </summary>
        public static void Upsert(IDbConnection conn, IDbTransaction trans, PaletteSperrgrundItem item)
        {
            conn.Execute(_upsertStatement, item, trans, null, null);
        }
    }

    /// <summary>
    /// Maps one row of the lock-reason table. IstGesperrt is -1 while locked and 0 once released.
    /// </summary>
    public class PaletteSperrgrundItem
    {
        public short Mandant { get; set; }
        public long Versandeinheit { get; set; }
        public short Belegjahr { get; set; }
        public int Sperrgrund { get; set; }
        public string Bezeichnung { get; set; }
        public short IstGesperrt { get; set; }
        public string GesperrtBearbeiter { get; set; }
        public DateTime? GesperrtDatum { get; set; }
        public string FreigabeBearbeiter { get; set; }
        public DateTime? FreigabeDatum { get; set; }
        public string Massnahme { get; set; }
        public string Kommentar { get; set; }
        public byte[] Timestamp { get; set; }
    }
}
