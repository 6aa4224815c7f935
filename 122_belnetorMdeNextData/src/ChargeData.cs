/*
 * Loads one batch record with its user fields, keyed by Mandant, article and batch, and also by
 * variant only when DatabaseState.HasRvb is set.
 */
using System.Linq;
using System.Data;
using Dapper;
using System;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    public static class ChargeData
    {
        public static ChargenItem Get(IDbConnection conn, IDbTransaction trans, Int16 manId, string artikelnummer, int auspraegungId, string charge)
        {
            var tsql = "select * from ELBELORChargen with (readuncommitted) where Mandant = @manId and Artikel = @artikelnummer and Charge = @charge";
            if (DatabaseState.HasRvb)
                tsql += " and AuspraegungID = @auspraegungId";
            // The read-uncommitted hint is SQL Server syntax, so it is removed for SQLite.
            if (conn.DBEngine() == DatabaseEngine.SQLite)
                tsql = tsql.Replace("with (readuncommitted)", "");
            return  conn.QueryWithUserFieldsFirstOrDefault<ChargenItem>(tsql, new { manId = manId, artikelnummer = artikelnummer, auspraegungId = auspraegungId, charge = charge }, trans);
        }
    }
}
