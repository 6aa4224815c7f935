/*
 * Reads MDE workplaces whose Aktiv flag is -1: all of a Mandant's workplaces ordered by name, or a
 * single one found by name.
 */
using System.Data;
using belnetor.Extensions.Data;
using Dapper;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Mde.Next.Data
{
    public static class MdeArbeitsplaetzeData
    {
        public static IEnumerable<MdeArbeitsplatzItem> Get(IDbConnection conn, IDbTransaction trans, short manId)
        {
            var sql = "select * from abaMdeArbeitsplaetze where Mandant = @Mandant and Aktiv = -1 ";
            sql += " order by Arbeitsplatz";
            return conn.Query<MdeArbeitsplatzItem>(sql, new { Mandant = manId }, trans);
        }
        public static MdeArbeitsplatzItem Get(IDbConnection conn, IDbTransaction trans, short manId, string arbeitsplatz)
        {
            // Name matching lower-cases both sides, so it ignores case. The result is null when
            // the workplace is missing or inactive.
            var sql = "select * from abaMdeArbeitsplaetze where Mandant = @Mandant and Aktiv = -1 and lower(Arbeitsplatz) = lower(@arbeitsplatz)";

            return conn.QueryFirstOrDefault<MdeArbeitsplatzItem>(sql, new { Mandant = manId, arbeitsplatz = arbeitsplatz }, trans);
        }
    }
}
