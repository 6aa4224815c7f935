/*
 * Reads and writes per-user period locks with Dapper. GetBenutzer lists user names and Get lists
 * existing lock rows, both optionally limited to an inclusive from/to user name range. Save writes
 * a list of rows either as upserts or as insert-if-missing statements, inside the caller's
 * transaction or one it opens itself. PeriodeManager uses all three: read both lists, fill the
 * gaps in memory, then save.
 */
using System;
using System.Data;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Wawi.Extension.Entities;
using Dapper;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Extension.Data
{  
    public static class BenutzerPeriodeData
    {
        /// <summary>
        /// In LIKE the underscore matches any single character, so this excludes every name ending
        /// in DEFAULTUSER that has at least one character before it.
        /// </summary>
        public static List<String> GetBenutzer(IDbConnection conn, IDbTransaction tran, String benutzerVon, String benutzerBis, bool alleBenutzer)
        {
            List<String> liste = new List<String>();

            string sql = "SELECT UserName "
                            + " FROM USysSecurityUser WITH(ReadUncommitted) "
                            + " WHERE UserName NOT LIKE '%_DEFAULTUSER'";

            // The bounds are inclusive string comparisons under the database collation. A null
            // bound makes the comparison not true, so no user matches.
            if (alleBenutzer == false)
                sql += " AND (UserName >= @benutzerVon AND UserName <= @benutzerBis) ";

            // Both values are always sent, even when the SQL has no range condition.
            var param = new
            {
                benutzerVon = benutzerVon,
                benutzerBis = benutzerBis
            };

            liste = conn.Query<String>(sql, param, transaction: tran).ToList();

            return liste;
        }

        /// <summary>
        /// Loads existing user locks for one year, filtered by the overall period number in
        /// ELBELORMandantenPerioden rather than the per-year Periode.
        /// </summary>
        public static List<BenutzerPeriodeItem> Get(IDbConnection conn, IDbTransaction tran, Int16 manId, Int16 jahr, Int32 periodeGesamtVon, Int32 periodeGesamtBis, String benutzerVon, String benutzerBis, bool alleBenutzer)
        {
            // Jahr is filtered on the lock table itself, while the overall period range comes
            // through the inner join, so a lock row without a matching period row is never
            // returned.
            List<BenutzerPeriodeItem> liste = new List<BenutzerPeriodeItem>();

            string sql = "SELECT abaMandantenPeriodenBenutzer.Mandant, abaMandantenPeriodenBenutzer.Jahr, abaMandantenPeriodenBenutzer.Periode, " 
                            + "  abaMandantenPeriodenBenutzer.Benutzer, abaMandantenPeriodenBenutzer.GesperrtVerkauf, abaMandantenPeriodenBenutzer.GesperrtEinkauf, "
                            + "  abaMandantenPeriodenBenutzer.GesperrtLager, abaMandantenPeriodenBenutzer.GesperrtProduktion "
                        + "FROM abaMandantenPeriodenBenutzer WITH(ReadUncommitted) "
                        + "  INNER JOIN ELBELORMandantenPerioden WITH(ReadUncommitted) "
                        + "      ON ELBELORMandantenPerioden.Mandant = abaMandantenPeriodenBenutzer.Mandant "
                        + "          AND ELBELORMandantenPerioden.Jahr = abaMandantenPeriodenBenutzer.Jahr "
                        + "          AND ELBELORMandantenPerioden.Periode = abaMandantenPeriodenBenutzer.Periode "
                        + " WHERE (abaMandantenPeriodenBenutzer.Mandant = @Mandant) "
                        + "  AND (abaMandantenPeriodenBenutzer.Jahr = @jahr)" 
                        + " AND (ELBELORMandantenPerioden.PeriodeGesamt >= @periodeGesamtVon "
                        + "  AND ELBELORMandantenPerioden.PeriodeGesamt <= @periodeGesamtBis)";

            // Same inclusive user range as in GetBenutzer, applied only when alleBenutzer is
            // false.
            if (alleBenutzer == false)
                sql += " AND (Benutzer >= @benutzerVon AND Benutzer <= @benutzerBis) ";

            var param = new
            {
                Mandant = manId,
                jahr = jahr,
                periodeGesamtVon = periodeGesamtVon,
                periodeGesamtBis = periodeGesamtBis,
                benutzerVon = benutzerVon,
                benutzerBis = benutzerBis
            };

            liste = conn.Query<BenutzerPeriodeItem>(sql, param, transaction: tran).ToList();

            return liste;
        }

        /// <summary>
        /// Commits only a transaction it opened itself; when the caller supplies one, committing is
        /// left to the caller.
        /// </summary>
        public static void Save(System.Data.IDbConnection conn, System.Data.IDbTransaction tran, Int16 manId, List<BenutzerPeriodeItem> benutzerPerioden, bool overwrite)
        {
            List<CommandDefinition> commandList = new List<CommandDefinition>();
            List<DynamicParameters> parameters = new List<DynamicParameters>();
            bool ownConnection = false;

            try
            {
                // With no transaction supplied, one is opened on conn, and the flag marks it as
                // owned for commit or rollback.
                if (tran == null)
                {
                    tran = conn.BeginTransaction();
                    ownConnection = true;
                }

                foreach (BenutzerPeriodeItem item in benutzerPerioden)
                {
                    // Each item becomes its own parameter set through GetDynamicParameters.
                    parameters.Add(item.GetDynamicParameters(null));
                }

                // These four key columns identify one row, and both statement kinds match on them.
                var clause = "Mandant = @Mandant AND Jahr = @Jahr AND Periode = @Periode AND Benutzer = @Benutzer";

                if (parameters.Count > 0)
                {

                    // For overwrite, one command receives the whole parameter list, and Dapper
                    // runs the upsert once per item. Otherwise one insert-if-not-exists command is
                    // built per item.
                    if (overwrite == true)
                    {
                        commandList.Add(new CommandDefinition(SqlBuilder.GetSqlUpsertString<BenutzerPeriodeItem>(conn, tran, "abaMandantenPeriodenBenutzer", clause)
                            , parameters, tran));
                    }
                    else
                    {
                        parameters.ForEach(p => commandList.Add(new CommandDefinition(SqlBuilder.GetSqlInsertIfNotExistsString(new BenutzerPeriodeItem(), "abaMandantenPeriodenBenutzer", clause), p, tran)));
                    }
                }

                // Commands run in list order on the same transaction. An empty input executes
                // nothing but still commits an owned transaction.
                commandList.ForEach(p => conn.Execute(p));

                if (ownConnection)
                    tran.Commit();

                // Cleared after the commit so the finally block rolls back only when an exception
                // left the owned transaction uncommitted.
                ownConnection = false;
            }
            finally
            {
                if (ownConnection)
                    tran.Rollback();
            }
        }
    }
}
