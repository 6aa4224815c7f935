/*
 * Reads and writes special-release rows for one lot inside the caller's connection and
 * transaction. The SQL for insert, update and upsert is built once from ChargeSonderfreigabeItem
 * when the type is first used. Get returns one reason, GetList returns all reasons of a lot, and
 * GetAktiv returns only the active ones. The reset overloads deactivate either a chosen set of
 * reasons or all of them. GetSonderFreigaben lists the reason numbers defined for a mandant in
 * ELBELORGruppen.
 */
using System.Collections.Generic;
using System.Data;
using Dapper;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Chargen
{
    /// <summary>
    /// Rows of dalnoViaSonderfreigaben, keyed by mandant, article, variant, lot and reason
    /// number. Resets set Aktiv to 0 and stamp the change; they do not delete rows.
    /// </summary>
    public static class ChargeSonderfreigabeData
    {
        /// <summary>
        /// Table and Clause are constants, so these static initializers can use them even though
        /// they are declared further down.
        /// </summary>
        static string _insertStatement = SqlBuilder.GetSqlInsertString(new ChargeSonderfreigabeItem(), Table);
        static string _updateStatement = SqlBuilder.GetSqlUpdateString(new ChargeSonderfreigabeItem(), Table, Clause);
        /// <summary>
        /// The update matches the full key including the reason number. Only when it touches no row
        /// does the insert run, so each lot and reason keeps a single row.
        /// </summary>
        static string _upsertStatement = _updateStatement + "; if (@@ROWCOUNT = 0) begin " + _insertStatement + " end";
        static string _deleteStatement = $"delete from {Table} where {Clause}";
        /// <summary>
        /// Without the reason number, this clause matches every reason of one lot.
        /// </summary>
        private const string BaseClause = " Mandant = @Mandant and Artikelnummer = @Artikelnummer and AuspraegungID = @AuspraegungID and Charge = @Charge";
        private const string Clause = " Mandant = @Mandant and Artikelnummer = @Artikelnummer and AuspraegungID = @AuspraegungID and Charge = @Charge and Sonderfreigabe = @Sonderfreigabe";
        private const string Table = "dalnoViaSonderfreigaben";

        public static ChargeSonderfreigabeItem Get(IDbConnection conn, IDbTransaction trans,
            short mandant, string artikel, int auspraegungId, string charge, int sonderfreigabe)
        {
            // The readuncommitted hint lets the read see rows that other transactions have not yet
            // committed.
            string sqlStatement = "select * from " + Table + " with (readuncommitted) where " + Clause;
            var parameter = new
            {
                Mandant = mandant,
                Artikelnummer = artikel,
                AuspraegungId = auspraegungId,
                Charge = charge,
                sonderfreigabe = sonderfreigabe
            };
            // Returns null when no row matches the key.
            return conn.QueryFirstOrDefault<ChargeSonderfreigabeItem>(sqlStatement, parameter, trans);
        }
        public static IEnumerable<ChargeSonderfreigabeItem> GetList(IDbConnection conn, IDbTransaction trans,
            short mandant, string artikel, int auspraegungId, string charge)
        {
            string sqlStatement = "select * from " + Table + " with (readuncommitted) where " + BaseClause;
            var parameter = new
            {
                Mandant = mandant,
                Artikelnummer = artikel,
                AuspraegungId = auspraegungId,
                Charge = charge
            };
            // Buffered reading loads every row before returning, so the reader is closed when the
            // caller gets the list.
            return conn.Query<ChargeSonderfreigabeItem>(sqlStatement, parameter, trans, buffered: true);
        }
        public static IEnumerable<ChargeSonderfreigabeItem> GetAktiv(IDbConnection conn, IDbTransaction trans,
            short mandant, string artikel, int auspraegungId, string charge)
        {
            // Only rows with Aktiv <> 0 count as active, the same test the reset methods use.
            string sqlStatement = "select * from " + Table + " with (readuncommitted) where " + BaseClause + " and Aktiv <> 0";
            var parameter = new
            {
                Mandant = mandant,
                Artikelnummer = artikel,
                AuspraegungId = auspraegungId,
                Charge = charge
            };
            return conn.Query<ChargeSonderfreigabeItem>(sqlStatement, parameter, trans, buffered: true);
        }
        public static void Upsert(IDbConnection conn, IDbTransaction trans, ChargeSonderfreigabeItem item)
        {
            conn.Execute(_upsertStatement, item, trans);
        }
        [System.Obsolete("Please use overlaod with benutzer parameter.")]
        public static void ResetSonderfreigaben(IDbConnection conn, IDbTransaction trans, short mandant, string artikel, int auspraegungId, string charge, int[] sonderfreigaben)
        {
            // The older overload passes no user; the target overload stores that as an empty
            // string.
            ResetSonderfreigaben(conn, trans, mandant, artikel, auspraegungId, charge, sonderfreigaben, null);
        }
        public static void ResetSonderfreigaben(IDbConnection conn, IDbTransaction trans, short mandant, string artikel, int auspraegungId, string charge, int[] sonderfreigaben, string benutzer)
        {
            // Dapper expands the int array into a parameter list for the IN test. Rows that are
            // already inactive are left alone, so their status stamp is not overwritten.
            string sqlClause = " Mandant = @Mandant and Artikelnummer = @Artikelnummer and AuspraegungID = @AuspraegungID and Charge = @Charge and Aktiv <> 0 and Sonderfreigabe in @Sonderfreigaben";
            string sqlCmd = "update dalnoViaSonderfreigaben set Aktiv = 0, StatusDatum = @StatusDatum, StatusBearbeiter = @StatusBearbeiter where " + sqlClause;
            // A null user becomes an empty string here, while ResetAllSonderfreigaben passes a
            // null user through to StatusBearbeiter unchanged.
            var param = new { Mandant = mandant, Artikelnummer = artikel, AuspraegungId = auspraegungId, Charge = charge, sonderfreigaben = sonderfreigaben, StatusDatum = System.DateTime.Now, StatusBearbeiter = benutzer ?? string.Empty };

            conn.Execute(sqlCmd, param, trans);
        }
        [System.Obsolete("Please use overlaod with benutzer parameter.")]
        public static void ResetAllSonderfreigaben(IDbConnection conn, IDbTransaction trans, short mandant, string artikel, int auspraegungId, string charge)
        {
            ResetAllSonderfreigaben(conn, trans, mandant, artikel, auspraegungId, charge, null);
        }
        public static void ResetAllSonderfreigaben(IDbConnection conn, IDbTransaction trans, short mandant, string artikel, int auspraegungId, string charge, string benutzer)
        {
            string sqlClause = " Mandant = @Mandant and Artikelnummer = @Artikelnummer and AuspraegungID = @AuspraegungID and Charge = @Charge and Aktiv <> 0";
            string sqlCmd = "update dalnoViaSonderfreigaben set Aktiv = 0, StatusDatum = @StatusDatum, StatusBearbeiter = @StatusBearbeiter where " + sqlClause;
            var param = new { Mandant = mandant, Artikelnummer = artikel, AuspraegungId = auspraegungId, Charge = charge, StatusDatum = System.DateTime.Now, StatusBearbeiter = benutzer };

            conn.Execute(sqlCmd, param, trans);
        }
        public static IEnumerable<int> GetSonderFreigaben(IDbConnection conn, IDbTransaction trans, short manId)
        {
            // ISNUMERIC alone would also accept entries such as "1.5" or "1e5", which CAST to int
            // cannot convert. The NOT LIKE pattern lets through only digits, spaces and signs.
            // Sorting is by the text, so "10" comes before "9".
            string cs = "SELECT CAST(Gruppe AS int) FROM ELBELORGruppen with (readuncommitted) WHERE Mandant = @manId AND Typ = @typ AND ISNUMERIC(Gruppe) = 1 AND Gruppe NOT LIKE '%[^0-9 +-]%' ORDER BY Gruppe";
            // This is the same group type that FreigabeBezeichnung uses for special-release
            // labels.
            return conn.Query<int>(cs, new { manId = manId, typ = 1250203803 }, trans, buffered: true);
        }
    }
}
