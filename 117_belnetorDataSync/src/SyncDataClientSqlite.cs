/*
 * Builds and runs SQL on the client SQLite database: the bookmark table's DDL, a bookmark upsert
 * stamped with the current time, and multi-row insert or replace statements. The data lists hold
 * the column list as their first element and one row's already formatted values in each later
 * element, and those strings are placed into the SQL as they are.
 */
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using System.Threading.Tasks;

namespace belnetor.Data.Sync
{
    internal static class SyncDataClientSqlite
    {
        public static string CreateSyncBookmarkTableScriptSqlite()
        {
            return @"create table abaSyncBookmark(AppId int not null, Bookmark text null, DbOverwriteBookmark int null, LastSync int null, primary key(AppId))";
        }

        public static void SyncBookmark(IDbConnection conn, IDbTransaction? trans, int appId, SyncBookmark bookmark)
        {
            // The stamp is set on the caller's object, so the caller sees the same LastSync that
            // is stored.
            bookmark.LastSync = DateTime.Now.ToLongStamp();

            string sql = @"insert into abaSyncBookmark (AppId, Bookmark, DbOverwriteBookmark, LastSync) 
Values (@appId, @Bookmark, @DbOverwriteBookmark, @LastSync)
ON CONFLICT(AppId) DO UPDATE SET [Bookmark] = @Bookmark, DbOverwriteBookmark = @DbOverwriteBookmark, LastSync = @LastSync;";
            conn.Execute(sql, new { appId, Bookmark = bookmark.Bookmark.ToString(), bookmark.DbOverwriteBookmark, bookmark.LastSync }, transaction: trans);
        }

        private static StringBuilder GetInsertStatement(string table, List<string> data)
        {
            // For example, table T with data ["[A],[B]", "1,2", "3,4"] gives "insert into T
            // ([A],[B]) values (1,2),(3,4);".
            var sb = new StringBuilder($"insert into {table} ({data[0]}) values (");
            sb.Append(string.Join("),(", data.Skip(1)));
            sb.Append(");");
            return sb;
        }

        public static void Insert(IDbConnection conn, IDbTransaction? trans, string table, List<string> data)
        {
            // A list holding only the header, or nothing, runs no statement and so never reads
            // data[0] of an empty list.
            if (data.Count <= 1) return;

            using var cmd = conn.CreateCommand();
            cmd.CommandText = GetInsertStatement(table, data).ToString();
            cmd.Transaction = trans;
            cmd.ExecuteScalar();
        }

        public static async Task InsertAsync(IDbConnection conn, IDbTransaction? trans, string table, List<string> data)
        {
            if (data.Count <= 1) return;

            await conn.ExecuteAsync(GetInsertStatement(table, data).ToString(), transaction: trans);
        }

        private static StringBuilder GetUpsertStatement(string table, string[] data) {
            // The table name "bookmark" writes a single row into abaSyncBookmark, adding the
            // LastSync column and the current stamp. With GetBootmarkData output this gives
            // "replace into abaSyncBookmark ([AppId],[Bookmark],[DbOverwriteBookmark],[LastSync])
            // values ('3','1500',2,stamp)".
            if (table == "bookmark")
            {
                var sb = new StringBuilder("replace into abaSyncBookmark (" + data[0] + ",[LastSync]) values (");
                sb.Append($"{string.Join(",", data.Skip(1))},{DateTime.Now.ToLongStamp()})");
                return sb;
            }
            else
            {
                // SQLite's replace deletes any row that conflicts on a unique key and inserts the
                // new one, so rows sent again overwrite the client's copies.
                var sb = new StringBuilder($"replace into {table} ({data[0]}) values (");
                sb.Append(string.Join("),(", data.Skip(1)));
                sb.Append(");");
                return sb;
            }
        }

        public static async Task UpsertAsync(IDbConnection conn, IDbTransaction? trans, string table, string[] data)
        {
            await conn.ExecuteAsync(GetUpsertStatement(table,data).ToString(), transaction: trans);
        }
        public static void Upsert(IDbConnection conn, IDbTransaction? trans, string table, string[] data)
        {
            conn.Execute(GetUpsertStatement(table, data).ToString(), transaction: trans);
        }
    }
}
