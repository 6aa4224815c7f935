/*
 * Looks up active employees (Aktiv = -1) of a client. One overload lists them by Matchcode,
 * optionally filtered by user name without regard to case. The other returns one employee whose
 * number or any given card number matches, or null if none does.
 */
using Dapper;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.Mde.Next.Data
{
    public static class MitarbeiterData
    {

        public static IEnumerable<MitarbeiterItem> Get(IDbConnection conn, IDbTransaction trans, short manId, string userName)
        {

            string sql = $"select * from ELBELORMitarbeiter where Mandant = @Mandant and Aktiv = -1 ";
            // A blank user name leaves the filter off, so every active employee of the client is
            // returned.
            if(!string.IsNullOrWhiteSpace(userName)) sql += $" and lower(UserName) = lower(@userName)";
            sql += $" order by Matchcode";

            return conn.Query<MitarbeiterItem>(sql, new { Mandant = manId, userName }, transaction: trans);

        }

        public static MitarbeiterItem Get(IDbConnection conn, IDbTransaction trans, short manId, string nummer, List<string> kartennummern)
        {

            string sql = $"select * from ELBELORMitarbeiter where Mandant = @Mandant and Aktiv = -1 and (lower(Nummer) = lower(@nummer)";
            // Dapper expands the list into an IN clause; the card numbers are lower-cased like the
            // column they are compared with.
            if(kartennummern != null && kartennummern.Any()) sql += "or lower(Kartennummer) in @kartennummern";
            sql += ") ";

            // Returns null when nothing matches. With several matches, which row comes first
            // depends on the database, since the query has no order by.
            return conn.QueryFirstOrDefault<MitarbeiterItem>(sql, new { Mandant = manId, nummer, kartennummern = kartennummern?.Select(k => k?.ToLowerInvariant()).ToList() }, transaction: trans);

        }


    }
}
