/*
 * Reads the primary key column names of one SQL Server table from the INFORMATION_SCHEMA views,
 * joining each constraint to its column usage and keeping only primary key constraints. The query
 * runs inside the caller's transaction.
 */
using Dapper;
using System.Collections.Generic;
using System.Data;

namespace belnetor.Data.Sync
{
    public static class MsSqlDdl
    {
        public static IEnumerable<string> GetPKColumns(IDbConnection conn, IDbTransaction trans, string tableName)
        {
            var sql = @"select C.COLUMN_NAME FROM INFORMATION_SCHEMA.TABLE_CONSTRAINTS T 
 JOIN INFORMATION_SCHEMA.CONSTRAINT_COLUMN_USAGE C
   ON C.CONSTRAINT_NAME=T.CONSTRAINT_NAME
 WHERE 
 C.TABLE_NAME=@tableName and T.CONSTRAINT_TYPE='PRIMARY KEY'";
            
            return conn.Query<string>(sql, new { tableName }, transaction: trans);
        }
    }
}
