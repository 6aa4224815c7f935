/*
 * Reads and writes rows of dalnoViaSperrgruende. Each row holds one Sperrgrund of a charge, and a
 * charge is identified by Mandant, Artikelnummer, AuspraegungID and Charge. Every method runs a
 * single Dapper command on the connection and transaction the caller passes, so commit and
 * rollback stay with the caller. The insert, update and upsert SQL is built once from
 * ChargeSperrgrundItem when the class is first used. The reset methods release active reasons by
 * setting IstGesperrt from -1 to 0 and stamping the release time and user. GetSperrgrunde lists
 * the numeric group codes stored in ELBELORGruppen.
 */
using System.Collections.Generic;
using System.Data;
using System;
using System.Diagnostics.CodeAnalysis;
using Dapper;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Chargen
{
    [SuppressMessage("StyleCopPlus.StyleCopPlusRules", "SP0026:Remove unnecessary documentation header", Justification = "Generated")]
    [SuppressMessage("StyleCopPlus.StyleCopPlusRules", "SP1129:Previously StyleCop0020 DO use object or collection initializers when possible.", Justification = "Generated")]
    [SuppressMessage("StyleCopPlus.StyleCopPlusRules", "SP1210:The using directives should be ordered alphabetically by the namespaces.", Justification = "Generated")]
    [SuppressMessage("StyleCopPlus.StyleCopPlusRules", "SP1637:File header copyright text should not be blank. Generics are fine", Justification = "Generated")]
    public static class ChargeSperrgrundData
    {
        /// <summary>
        /// Static initializers run in textual order, so _upsertStatement must stay below the insert
        /// and update strings it concatenates. Table and Clause are constants, so they can be used
        /// here even though they are declared further down.
        /// </summary>
        private static string _insertStatement = SqlBuilder.GetSqlInsertString(new ChargeSperrgrundItem(), Table);
        private static string _updateStatement = SqlBuilder.GetSqlUpdateString(new ChargeSperrgrundItem(), Table, Clause);
        private static string _upsertStatement = _updateStatement + "; if (@@ROWCOUNT = 0) begin " + _insertStatement + " end";
        private static string _deleteStatement = "delete from dalnoViaSperrgruende where " + Clause;

        private const string Table = "dalnoViaSperrgruende";
        /// <summary>
        /// BaseClause selects all reasons of one charge. Clause narrows that to a single reason,
        /// and AktivClause to the reasons still blocked (IstGesperrt = -1).
        /// </summary>
        private const string BaseClause = " Mandant = @Mandant and Artikelnummer = @Artikelnummer and AuspraegungID = @AuspraegungID and Charge = @Charge";
        private const string Clause = BaseClause + " and Sperrgrund = @Sperrgrund";
        private const string AktivClause = BaseClause + " and IstGesperrt = -1";

        public static ChargeSperrgrundItem Get(IDbConnection conn, IDbTransaction trans, short mandant, string artikel, int auspraegungId, string charge, int sperrgrund)
        {
            // The readuncommitted hint lets the read see rows from uncommitted transactions.
            // QueryFirstOrDefault yields null when no row matches.
            var sql = $"select * from dalnoViaSperrgruende with (readuncommitted) where {Clause}";

            // The anonymous property names feed the @ placeholders of Clause, which is why artikel
            // is passed under the name artikelnummer.
            var query = conn.QueryFirstOrDefault<ChargeSperrgrundItem>(sql, new { mandant, artikelnummer = artikel, auspraegungId, charge, sperrgrund }, trans);

            return query;
        }

        public static IEnumerable<ChargeSperrgrundItem> GetList(IDbConnection conn, IDbTransaction trans, short mandant, string artikel, int auspraegungId, string charge)
        {
            var sql = $"select * from dalnoViaSperrgruende with (readuncommitted) where {BaseClause}";

            var query = conn.Query<ChargeSperrgrundItem>(sql, new { mandant, artikelnummer = artikel, auspraegungId, charge }, trans);

            return query;
        }

        public static IEnumerable<ChargeSperrgrundItem> GetAktiv(IDbConnection conn, IDbTransaction trans, short mandant, string artikel, int auspraegungId, string charge)
        {
            var sql = $"select * from dalnoViaSperrgruende with (readuncommitted) where {AktivClause}";

            var query = conn.Query<ChargeSperrgrundItem>(sql, new { mandant, artikelnummer = artikel, auspraegungId, charge }, trans);

            return query;
        }

        [Obsolete("Please use overlaod with benutzer parameter.")]
        public static void ResetSperrgrunde(IDbConnection conn, IDbTransaction trans, short mandant, string artikel, int auspraegungId, string charge, int[] sperrgrunde)
        {
            // Passing null for benutzer ends up as an empty FreigabeBearbeiter in the overload
            // below.
            ResetSperrgrunde(conn, trans, mandant, artikel, auspraegungId, charge, sperrgrunde, null);
        }

        public static void ResetSperrgrunde(IDbConnection conn, IDbTransaction trans, short mandant, string artikel, int auspraegungId, string charge, int[] sperrgrunde, string benutzer)
        {
            // Only rows that are still blocked and whose Sperrgrund is in the given array are
            // released. Dapper expands @Sperrgrunde into one parameter per array element.
            var c = " Mandant = @Mandant and Artikelnummer = @Artikelnummer and AuspraegungID = @AuspraegungID and Charge = @Charge and IstGesperrt = -1 and Sperrgrund in @Sperrgrunde";
            var q = "update dalnoViaSperrgruende set IstGesperrt = 0, FreigabeDatum = @FreigabeDatum, FreigabeBearbeiter = @FreigabeBearbeiter where " + c;

            // A null artikel or charge becomes an empty string, so it matches rows with empty keys
            // rather than being sent as null. FreigabeDatum is the application's local time.
            var p = new { mandant, artikelnummer = artikel ?? string.Empty, auspraegungId, charge = charge ?? string.Empty, sperrgrunde, freigabeDatum = DateTime.Now, freigabeBearbeiter = benutzer ?? string.Empty };

            conn.Execute(q, p, trans);
        }

        [Obsolete("Please use overlaod with benutzer parameter.")]
        public static void ResetAllSperrgrunde(IDbConnection conn, IDbTransaction trans, short mandant, string artikel, int auspraegungId, string charge)
        {
            ResetAllSperrgrunde(conn, trans, mandant, artikel, auspraegungId, charge, null);
        }

        public static void ResetAllSperrgrunde(IDbConnection conn, IDbTransaction trans, short mandant, string artikel, int auspraegungId, string charge, string benutzer)
        {
            // Same as the selective reset but without the Sperrgrund filter, so every active
            // reason of the charge is released.
            var c = " Mandant = @Mandant and Artikelnummer = @Artikelnummer and AuspraegungID = @AuspraegungID and Charge = @Charge and IstGesperrt = -1";
            var q = "update dalnoViaSperrgruende set IstGesperrt = 0, FreigabeDatum = @FreigabeDatum, FreigabeBearbeiter = @FreigabeBearbeiter where " + c;

            var p = new { mandant, artikelnummer = artikel ?? string.Empty, auspraegungId, charge = charge ?? string.Empty, freigabeDatum = DateTime.Now, freigabeBearbeiter = benutzer ?? string.Empty };

            conn.Execute(q, p, trans);
        }

        public static void Insert(IDbConnection conn, IDbTransaction trans, ChargeSperrgrundItem item)
        {
            // The item's properties supply the parameters of the prebuilt statement.
            conn.Execute(_insertStatement, item, trans);
        }

        public static void Update(IDbConnection conn, IDbTransaction trans, ChargeSperrgrundItem item)
        {
            conn.Execute(_updateStatement, item, trans);
        }

        public static void Upsert(IDbConnection conn, IDbTransaction trans, ChargeSperrgrundItem item)
        {
            conn.Execute(_upsertStatement, item, trans);
        }

        public static IEnumerable<int> GetSperrgrunde(IDbConnection conn, IDbTransaction trans, short manId)
        {
            const int elbelorGruppenTypSperrgrund = 1250203802;
            // ISNUMERIC alone accepts values such as currency signs or exponents. The NOT LIKE
            // pattern additionally rejects any character other than digits, spaces, plus and minus
            // before the CAST to int. ORDER BY sorts the text, so '10' comes before '9'.
            var query = "SELECT CAST(Gruppe AS int) FROM ELBELORGruppen with (readuncommitted) WHERE Mandant = @manId AND Typ = @typ AND ISNUMERIC(Gruppe) = 1 AND Gruppe NOT LIKE '%[^0-9 +-]%' ORDER BY Gruppe";

            return conn.Query<int>(query, new { manId, typ = elbelorGruppenTypSperrgrund }, trans);
        }
    }
}
