using System.Collections.Generic;
using System.Data;
using Dapper;

namespace belnetor.MdeNext.Server.Items
{
    /// <summary>
    /// Reads the rows of the release board from the configured view or table.
    /// </summary>
    public static class MdeBelegViewData
    {
        public static IEnumerable<MdeBelegViewItem> Get(IDbConnection conn, string datasource, string orderParams)
        {
            var sql = $"select * from {datasource} with (readuncommitted)";

            if (!string.IsNullOrWhiteSpace(orderParams))
            {
                sql += $" order by {orderParams}";
            }

            return conn.Query<MdeBelegViewItem>(sql);
        }
    }
}
