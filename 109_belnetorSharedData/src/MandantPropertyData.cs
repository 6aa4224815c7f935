/*
 * Reads one client setting row through Dapper, matched by client, property id, year and partner
 * id. It returns null when no row matches; MandantPropertyManager calls it only on a cache miss.
 */
using System.Data;
using System.Linq;
using System.Collections.Concurrent;
using Dapper;

namespace belnetor.Shared.Data
{
    static class MandantPropertyData
    {
        internal static MandantPropertyItem Get(IDbConnection conn, short manId, int propertyId, short jahr, string partnerId, IDbTransaction transaction)
        {
            // The readuncommitted table hint lets this read see rows that other transactions have
            // not yet committed.
            string query = "select * from khkmandanten with (readuncommitted) "
                            + "where Mandant = @Mandant and Eigenschaft = @Eigenschaft and Jahr = @Jahr and PartnerId = @PartnerId";
            var parameters = new { Mandant = manId, Eigenschaft = propertyId, Jahr = jahr, PartnerId = partnerId };
            return conn.QueryFirstOrDefault<MandantPropertyItem>(query, parameters, transaction);
        }
    }
}
