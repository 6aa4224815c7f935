/*
 * Reads the load carrier rows of one company by type, either a single carrier by its name or all
 * carriers of that type, each with its user fields.
 */
using System.Collections.Generic;
using System.Data;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// Load carriers and layer separators (abaLadungstraeger).
    /// </summary>
    public static class LadungstraegerData
    {
        public static LadungstraegerItem Get(IDbConnection conn, IDbTransaction trans, short manId, string ladungstraeger, Ladungstraegertyp typ)
        {
            // The readuncommitted hint lets the read see rows that other transactions have not
            // committed yet, and the read does not wait on their locks.
            const string sql = "select * from abaLadungstraeger with (readuncommitted) where Mandant = @Mandant and Ladungstraeger = @Ladungstraeger and Typ = @Typ";
            return DapperIntegration.QueryWithUserFieldsFirstOrDefault<LadungstraegerItem>(conn, sql, new { Mandant = manId, Ladungstraeger = ladungstraeger, Typ = typ }, trans);
        }

        /// <summary>
        /// Only company and type filter here, so the result can hold any number of carriers,
        /// including none.
        /// </summary>
        public static IEnumerable<LadungstraegerItem> Get(IDbConnection conn, IDbTransaction trans, short manId, Ladungstraegertyp typ)
        {
            const string sql = "select * from abaLadungstraeger with (readuncommitted) where Mandant = @Mandant and Typ = @Typ";
            return DapperIntegration.QueryWithUserFields<LadungstraegerItem>(conn, sql, new { Mandant = manId, Typ = typ }, trans);
        }
    }
}
