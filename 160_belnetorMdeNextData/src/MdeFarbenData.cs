/*
 * Returns the colour rows that have a hex colour ID. isnull maps a null FarbeIdHex to '', so both
 * null and empty values are left out.
 */
using System.Collections.Generic;
using System.Data;
using belnetor.Data;
using Dapper;

namespace belnetor.MdeNext.Data
{
    public class MdeFarbenData
    {
        public static IEnumerable<MdeFarbenItemGen> Get(IDbConnection conn, IDbTransaction trans)
        {
            var sql = "select * from abaMdeFarben where isnull(FarbeIdHex, '') != ''";
            if (conn.DBEngine() == DatabaseEngine.VSql)
            {
                sql = sql.Replace("isnull(", "ifnull(");
            }
            return conn.Query<MdeFarbenItemGen>(sql, transaction: trans, buffered: true);
        }
    }
}
