/*
 * Reads the abaEigenschaften rows of one Bereich for the given tenant, plus the rows stored under
 * Mandant 0, which every tenant's query also returns.
 */
using System.Data;
using Dapper;

namespace belnetor.MdeNext.Data;

public static class EigenschaftenData
{
    public static IEnumerable<EigenschaftenItem> GetBereich(IDbConnection conn, IDbTransaction trans, short manId, string bereich)
    {
        var sql = "select * from abaEigenschaften with (readuncommitted) where (Mandant = @manId or Mandant = 0) and Bereich = @bereich";
        return conn.Query<EigenschaftenItem>(sql, new
        {
            manId,
            bereich
        }, trans);
    }
}
