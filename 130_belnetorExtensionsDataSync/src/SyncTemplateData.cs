/*
 * Reads sync templates from the SQL Server tables abaSyncVersionTemplate, abaSyncTablesTemplate
 * and abaSyncTablesColumnsTemplate, and turns them into scripts and queries for building and
 * feeding SQLite copies. Templates are cached per connection string, app and version in a
 * process-wide dictionary. Server queries use T-SQL such as @@DBTS and cross apply, while the
 * local bookmark helpers use SQLite syntax against the abaSyncBookmark table created here.
 */
using belnetor.Extensions.Data;
using Dapper;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.Extensions.DataSync
{
    public static class SyncTemplateData
    {
        /// <summary>
        /// Entries never expire and are replaced only through refreshCache; callers receive the
        /// cached instance itself, so any change to it is seen by later callers.
        /// </summary>
        static readonly ConcurrentDictionary<string, SyncVersionTemplate> _cache = new ConcurrentDictionary<string, SyncVersionTemplate>();

        /// <summary>
        /// Both listed engines map to "db"; any other value yields an empty string.
        /// </summary>
        public static string GetFileExtension(DatabaseEngine engine)
        {
            switch (engine)
            {
                case DatabaseEngine.SqlServer:
                    return "db";
                case DatabaseEngine.Sqlite:
                    return "db";                
                default:
                    break;
            }
            return "";
        }
        static string GetKey(string key, string app, string version)
        {
            // Example: connection string cs, app A and version 1 give "cs_A_1".
            return $"{key}_{app}_{version}";
        }
        public static IEnumerable<SyncVersionTemplate> GetSyncTemplateVersions(IDbConnection conn, IDbTransaction trans)
        {
            var sql = "select * from abaSyncVersionTemplate";
            return conn.Query<SyncVersionTemplate>(sql, null, trans);
        }
        public static SyncBookmark GetServerBookmark(IDbConnection conn, IDbTransaction trans, string appName, string appVersion)
        {
            // @@DBTS is the database's last used rowversion value, so Bookmark marks how far the
            // server's changes go; returns null when no template row matches.
            var sql = "select DbOverwriteBookmark, convert(bigint, @@DBTS) Bookmark from abaSyncVersionTemplate where AppName = @appName and AppVersion = @appVersion";
            return conn.QueryFirstOrDefault<SyncBookmark>(sql, new { appName = appName, appVersion = appVersion }, trans);
        }

        public static SyncVersionTemplate GetSyncTemplate(IDbConnection conn, IDbTransaction trans, string appName, string appVersion, bool refreshCache = false, bool throwExceptionIfNotFound = true)
        {
            var key = GetKey(conn.ConnectionString, appName, appVersion);
            if (!refreshCache && _cache.TryGetValue(key, out SyncVersionTemplate template))
                return template;

            // The Bookmark read here is kept in the cache, so a cached template keeps the value
            // from the time it was loaded.
            var sql = "select *, convert(bigint, @@DBTS) Bookmark from abaSyncVersionTemplate where AppName = @appName and AppVersion = @appVersion";
            var result = conn.QueryFirstOrDefault<SyncVersionTemplate>(sql, new { appName = appName, appVersion = appVersion }, trans);
            if (result == null)
            {
                if (throwExceptionIfNotFound)
                    throw new ArgumentOutOfRangeException("No template defined for App: " + appName + " Version: " + appVersion);
                return null;
            }

            sql = "select * from abaSyncTablesTemplate where AppId = @appId";
            // Tables and columns come from two queries for the whole AppId and are matched by
            // TableName in memory; a table without column rows gets an empty list.
            result.Tables = conn.Query<SyncTableTemplateItem>(sql, new { appId = result.AppId }, trans).ToList();
            sql = "select * from abaSyncTablesColumnsTemplate where AppId = @appId";
            var columns = conn.Query<SyncTableColumnTemplateItem>(sql, new { appId = result.AppId }, trans).ToList();
            foreach (var table in result.Tables)
            {
                table.Columns = columns.Where(c => c.TableName == table.TableName).ToList();
            }
            // Stores the fresh result even when refreshCache forced the read.
            _cache.AddOrUpdate(key, result, (k, oldValue) => result);
            return result;
        }
        public static IEnumerable<T> Get<T>(IDbConnection conn, IDbTransaction trans, SyncRequest request) where T : new()
        {
            try
            {
                var template = GetSyncTemplate(conn, trans, request.AppName, request.AppVersion);
                if (template == null)
                    throw new KeyNotFoundException($"{request.AppName}_{request.AppVersion}_{request.TableName}");

                var table = template.Tables.FirstOrDefault(t => t.TableName == request.TableName);
                if (table == null)
                    throw new KeyNotFoundException($"{request.AppName}_{request.AppVersion}_{request.TableName}");

                var sql = table.SelectStatement;
                // A Bookmark above 0 keeps only rows with Timestamp at or above it, and 0 returns
                // the full select. A non-empty Filter means the select already has its where
                // clause, so the condition is joined with and. Example: bookmark 5000 appends
                // where T.Timestamp >= CONVERT(timestamp,CONVERT(bigint, @bookmark)).
                if (request.Bookmark > 0)
                {
                    string filterStart = " where ";
                    if (!string.IsNullOrWhiteSpace(table.Filter))
                        filterStart = " and ";
                    sql = sql + " " + filterStart + " " + table.TableName + ".Timestamp >= CONVERT(timestamp,CONVERT(bigint, @bookmark))";
                }

                var parameters = new DynamicParameters();
                // @bookmark is always added; request parameters follow under their own names.
                parameters.Add("bookmark", request.Bookmark);
                if (request.RequestParameters != null)
                {
                    foreach (var param in request.RequestParameters.Keys)
                        parameters.Add(param, request.RequestParameters[param]);
                }


                // For user-defined-field entities, a new instance supplies the class name used to
                // load that class's user fields.
                if (typeof(UserDefinedFieldEntityBase).IsAssignableFrom(typeof(T)))
                {
                    var item = new T();
                    var entity = (item as UserDefinedFieldEntityBase);
                    var userFields = UserDefinedFieldsProvider.GetUserDefinedFields(conn, null, entity.UserDefinedFieldsClassName);
                    // When the template lists columns, user fields without a matching USER_ column
                    // are removed; with no template columns, every user field is kept.
                    if (table.Columns.Any())
                    {
                        foreach (var field in userFields.Where(f => !table.Columns.Where(c => c.ColumnName.StartsWith("USER_")).Any(c => c.ColumnName == f.Field)).ToList())
                            userFields.Remove(field);
                    }

                    var result = conn.QueryWithUserFields<T>(sql, userFields, parameters, trans).ToList();
                    return result;
                }

                return conn.Query<T>(sql, parameters, trans);
            }
            catch 
            {
                throw;
            }

        }
        /// <summary>
        /// Reads the first row of abaSyncBookmark with its values cast to integer. A missing row or
        /// any failure, such as a missing table, gives a zeroed SyncBookmark, whose Bookmark of 0
        /// makes Sync download the whole database.
        /// </summary>
        public static SyncBookmark GetLocalBookmark(IDbConnection cnn, IDbTransaction trans, string version)
        {
            try
            {
                var bookmark = cnn.QueryFirstOrDefault<SyncBookmark>("select CAST(Bookmark as integer) as Bookmark, CAST(DbOverwriteBookmark as integer) as DbOverwriteBookmark, CAST(LastSync as integer) as LastSync from abaSyncBookmark", new { @version = version }, trans);
                if (bookmark == null)
                    return new SyncBookmark();
                return bookmark;
            }
            catch (Exception)
            {
                return new SyncBookmark();
            }

        }
        /// <summary>
        /// Deletes every row before inserting, so the table holds exactly one bookmark; LastSync is
        /// set to the current time on the caller's object.
        /// </summary>
        public static void UpdateLocalBookmark(IDbConnection cnn, IDbTransaction trans, string version, SyncBookmark bookmark)
        {
            var script = "delete from abaSyncBookmark";
            cnn.Execute(script, null, trans);

            bookmark.LastSync = DateTime.Now.ToLongStamp();
            script = "insert into abaSyncBookmark (AppId, Bookmark, DbOverwriteBookmark, LastSync) Values (@AppId, @Bookmark, @DbOverwriteBookmark, @LastSync)ON CONFLICT(AppId) DO UPDATE SET Bookmark = @Bookmark, DbOverwriteBookmark = @DbOverwriteBookmark, LastSync = @LastSync;";
            cnn.Execute(script, new { bookmark.AppId, bookmark.Bookmark, bookmark.DbOverwriteBookmark, bookmark.LastSync }, trans);
        }
        static string CreateSyncBookmarkTableScriptSqlite()
        {
            // One row per AppId; Bookmark is stored as text.
            return "create table abaSyncBookmark(AppId int not null, Bookmark text null, DbOverwriteBookmark int null, LastSync int null, primary key(AppId))";
        }
        /// <summary>
        /// SQLite only: the bookmark table script comes first, then one create script per template
        /// table from abafSyncCreateTableSqlight; other engines throw NotSupportedException.
        /// </summary>
        public static IEnumerable<string> GetCreateDbScript(IDbConnection conn, IDbTransaction trans, string appName, string appVersion, DatabaseEngine dbEngine)
        {
            if (dbEngine == DatabaseEngine.Sqlite)
            {
                var list = new List<string>();
                list.Add(CreateSyncBookmarkTableScriptSqlite());
                var sql = @"select dbo.abafSyncCreateTableSqlight(v.AppId, t.TableName) SqlightScript 
                            from abaSyncVersionTemplate v 
                            inner join abaSyncTablesTemplate t on v.AppId = t.AppId 
                            Where v.AppName = @appName and v.AppVersion = @appVersion";
                list.AddRange(conn.Query<string>(sql, new { appName = appName, appVersion = appVersion }, trans));
                return list;
            }
            else
                throw new NotSupportedException(dbEngine.ToString());
        }
        public static IEnumerable<string> GetCreateIndex(IDbConnection conn, IDbTransaction trans, string appName, string appVersion, DatabaseEngine dbEngine)
        {
            if (dbEngine == DatabaseEngine.Sqlite)
            {
                // Yields one row per index text produced by abafSyncCreateIndexSqlight for each
                // template table.
                var sql = @"select indexText 
                            from abaSyncVersionTemplate v 
                            inner join abaSyncTablesTemplate t 
                            on v.AppId = t.AppId 
                            cross apply dbo.abafSyncCreateIndexSqlight(v.AppId, t.TableName) 
                            Where v.AppName = @appName and v.AppVersion = @appVersion";
                return conn.Query<string>(sql, new { appName = appName, appVersion = appVersion }, trans).ToList();
            }
            else
                throw new NotSupportedException(dbEngine.ToString());
        }
        public static IEnumerable<string> GetInsertsValues(IDbConnection conn, IDbTransaction trans, SyncVersionTemplate template, SyncTableTemplateItem table, bool online)
        {
            // Runs the stored procedure abaProcSyncGetInsertsValues with the table's join and the
            // online or offline filter; SyncLocalDbValues reads the result as a column header
            // followed by value tuples.
            return conn.Query<string>("abaProcSyncGetInsertsValues", new { appId = table.AppId, tableName = table.TableName, tableJoin = table.TableJoin, filter = online ? table.FilterOnline : table.FilterOffline }, trans, true, null, CommandType.StoredProcedure);
        }
    }

}
