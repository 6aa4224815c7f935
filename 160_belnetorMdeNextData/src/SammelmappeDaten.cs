/*
 * Reads the collection-folder rows of type 2 that belong to one article and one variant of a
 * tenant, as a Dapper query on the caller's connection and transaction. Null keys are read as '0',
 * and the SQL is adjusted when the connection reports MySQL.
 */
using belnetor.Data;
using belnetor.Mde.Next.Data;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.MdeNext.Data
{
    public class SammelmappeDaten
    {
        public static IEnumerable<SammelmappeItem> GetForArtikel(IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, int auspraegungId)
        {
            // A null Schluessel2 counts as '0', so variant 0 also matches rows with no second key.
            // The variant id is cast to varchar(5) to compare as text, so 17 matches '17'.
            string query = "select * from ELBELORSammelmappen " +
                "where Mandant = @manId " +
                "and typ = 2 " +
                "and Schluessel = @artikelnummer " +
                "and isnull(Schluessel2, '0') = cast(@auspraegungId as varchar(5))";

            // MySQL has no isnull(), so the call is renamed to its equivalent ifnull().
            if (conn.DBEngine() == DatabaseEngine.MySql)
                query = query.Replace("isnull(", "ifnull(");

            var query_params = new
            {
                manId,
                artikelnummer,
                auspraegungId
            };

            return conn.Query<SammelmappeItem>(query, query_params, transaction: trans);
        }
    }
}
