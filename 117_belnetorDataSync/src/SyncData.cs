/*
 * Server-side sync queries on SQL Server: they load an app's sync definition (tables, columns and
 * stored error text), build SQLite create and index scripts through database functions, read the
 * current database timestamp as a bookmark, fetch per-table row data through a stored procedure
 * and write table errors back. GetDefinition produces the SyncDefinitionTable objects that
 * GetDelta and UpdateErrors consume. GetServerBookmark's result feeds GetBootmarkData, which
 * returns a header string and one values string, the same shape the SQLite bookmark upsert joins
 * into its statement.
 */
using belnetor.Data;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.Data.Sync
{
    public class SyncData
    {
        ///<summary>
        /// Load primary key columns by table name
        ///</summary>
        internal static IEnumerable<(string TableName, string ColumnName)> GetPKColumns(
            IDbConnection conn, IDbTransaction trans, int appId)
        {
            // Only tables registered for the app in abaSyncDefinitionTables are included, and each
            // key column gives its own row, so a composite key yields several tuples for one
            // table.
            var sql = @"select C.TABLE_NAME, C.COLUMN_NAME FROM INFORMATION_SCHEMA.TABLE_CONSTRAINTS T 
 JOIN INFORMATION_SCHEMA.CONSTRAINT_COLUMN_USAGE C
   ON C.CONSTRAINT_NAME=T.CONSTRAINT_NAME
 inner join abaSyncDefinitionTables st on st.TableName = C.TABLE_NAME
 WHERE 
 st.AppId=@appId and T.CONSTRAINT_TYPE='PRIMARY KEY'";
            return conn.Query<(string, string)>(sql, new { appId }, transaction: trans);
        }

        /// <summary>
        /// Returns null when no definition row has the given app name; otherwise it fills Tables,
        /// each table's Columns and its Errors from three queries.
        /// </summary>
        public static SyncDefinition GetDefinition(IDbConnection conn, IDbTransaction? trans,
            string appName, string appVersion)
        {
            var sql = "select * from abaSyncDefinition where AppName = @appName";
            var result = conn.QueryFirstOrDefault<SyncDefinition>(sql, new { appName, appVersion }, transaction: trans);
            if (result == null)
            {
                return null;
            }

            sql = "select * from abaSyncDefinitionTables where AppId = @appId;";
            result.Tables.AddRange(conn.Query<SyncDefinitionTable>(sql, new { appId = result.AppId }, transaction: trans));

            sql = "select * from abaSyncDefinitionColumns where AppId = @AppId";
            // Columns for the whole app are read in one query and then shared out per table;
            // Dapper buffers results by default, so filtering them once per table does not rerun
            // the query.
            var columns = conn.Query<SyncDefinitionColumn>(sql, new { appId = result.AppId }, transaction: trans);
            foreach (var table in result.Tables)
            {
                if (!string.IsNullOrEmpty(table.Error))
                {
                    // The Error column holds messages joined with Environment.NewLine by
                    // UpdateErrors, so splitting on it rebuilds the list, e.g. "a" + NewLine + "b"
                    // becomes ["a", "b"].
                    table.Errors.AddRange(table.Error.Split(new[] { Environment.NewLine }, StringSplitOptions.None));
                }

                table.Columns.AddRange(columns.Where(a => a.TableName == table.TableName));
            }

            return result;
        }

        /// <summary>
        /// Only SQLite is supported and any other engine throws NotSupportedException carrying the
        /// engine name; the list starts with the bookmark table script, followed by one create
        /// statement per registered table.
        /// </summary>
        public static IEnumerable<string> GetCreateDbScript(IDbConnection conn, IDbTransaction trans, int appId, DatabaseEngine dbEngine)
        {
            if (dbEngine == DatabaseEngine.Sqlite)
            {
                var result = new List<string>();
                result.Add(SyncDataClientSqlite.CreateSyncBookmarkTableScriptSqlite());
                var sql = @"select dbo.abafSyncDefinitionCreateTableSqlight(v.AppId, t.TableName) SqlightScript from abaSyncDefinition v 
inner join abaSyncDefinitionTables t on v.AppId = t.AppId 
Where t.AppId = @appId";
                result.AddRange(conn.Query<string>(sql, new { appId }, transaction: trans));
                return result;
            }
            throw new NotSupportedException(dbEngine.ToString());
        }

        public static IEnumerable<string> GetCreateIndexScript(IDbConnection conn, IDbTransaction trans, int appId, DatabaseEngine dbEngine)
        {
            if (dbEngine == DatabaseEngine.Sqlite)
            {
                // The cross apply lets the database function return several index statements per
                // table; ToList materializes them before the transaction moves on.
                var sql = @"select indexText from abaSyncDefinition v 
 inner join abaSyncDefinitionTables t
   on v.AppId = t.AppId
 cross apply dbo.abafSyncDefinitionCreateIndexSqlight(v.AppId, t.TableName)
 Where v.AppId = @appId";
                return conn.Query<string>(sql, new { appId }, transaction: trans).ToList();
            }
            throw new NotSupportedException(dbEngine.ToString());
        }

        public static SyncBookmark? GetServerBookmark(IDbConnection conn, IDbTransaction? trans,
            string appName, string appVersion)
        {
            // @@DBTS is the database's last used rowversion value, converted to bigint, so it is
            // the same for every app; AppId and DbOverwriteBookmark come from the app's definition
            // row, and the result is null when the app name is unknown.
            var sql = "select AppId, DbOverwriteBookmark, convert(bigint, @@DBTS) Bookmark from abaSyncDefinition where AppName = @appName";
            return conn.QueryFirstOrDefault<SyncBookmark>(sql, new { appName, appVersion }, transaction: trans);
        }

        public static string[] GetBootmarkData(int appId, SyncBookmark bookmark)
        {
            // AppId and Bookmark are quoted and DbOverwriteBookmark is not, e.g. appId 3, bookmark
            // 1500 and overwrite 2 give "'3','1500',2".
            return new[] { "[AppId],[Bookmark],[DbOverwriteBookmark]",
                $"'{appId}','{bookmark.Bookmark}',{bookmark.DbOverwriteBookmark}"};
        }

        public static IEnumerable<string> GetDelta(IDbConnection conn, IDbTransaction? trans, SyncRequest request,
            SyncDefinitionTable table, bool online)
        {
            var filter = online ? table.FilterOnline : table.FilterOffline;

            // A bookmark of zero or less means a full load with no timestamp condition; otherwise
            // rows with Timestamp at or above the bookmark are selected, and the condition starts
            // with where when there is no filter and with and after an existing filter.
            if (request.Bookmark > 0)
            {
                var whereOrAnd = string.IsNullOrWhiteSpace(filter) ? " where " : " and ";
                filter += $" {whereOrAnd} {table.TableName}.Timestamp >= CONVERT(timestamp,CONVERT(bigint, {request.Bookmark}))";
            }

            // The stored procedure receives the table, its join and the combined filter and
            // returns the selected rows as strings.
            return conn.Query<string>("abaProcSyncDefinitionGetInsertsValues",
                new { appId = table.AppId, tableName = table.TableName, tableJoin = table.TableJoin, filter },
                transaction: trans, commandType: CommandType.StoredProcedure);
        }

        /// <summary>
        /// Only tables with at least one error are written, so a table whose Errors list is empty
        /// keeps whatever Error text is already stored.
        /// </summary>
        public static void UpdateErrors(IDbConnection conn, IDbTransaction trans, SyncDefinition syncDefinition)
        {

            var sql = @"update abaSyncDefinitionTables set Error = @Error Where AppId = @AppId and TableName = @TableName";
            foreach (var table in syncDefinition.Tables.Where(a => a.Errors.Any()))
            {
                conn.Execute(sql, new { table.AppId, table.TableName, Error = string.Join(Environment.NewLine, table.Errors) }, transaction: trans);
            }
        }
    }
}
