/*
 * Builds a new SQLite database file from templates stored in a SQL Server source database.
 * CreateLocalDbFile deletes any existing file and loads the app template. Then, in one SQLite
 * transaction, it creates tables, creates indexes, copies each table's rows and writes the sync
 * bookmark; nothing is committed if any step throws.
 */
using belnetor.Extensions.Data;
using Dapper;
using Microsoft.Extensions.Logging;
using System;
using System.Linq;

namespace belnetor.Extensions.DataSync
{
    public class LocalDbInitializerSqlite: IAppLocalDbInitializer
    {
        readonly Microsoft.Extensions.Logging.ILogger _logger;
        public LocalDbInitializerSqlite(Microsoft.Extensions.Logging.ILogger<LocalDbInitializerSqlite> logger)
        {
            _logger = logger;
            // Registers the native sqlite3 provider with SQLitePCL, giving Microsoft.Data.Sqlite a
            // native library to call.
            SQLitePCL.raw.SetProvider(new SQLitePCL.SQLite3Provider_sqlite3());
        }
        public void CreateLocalDbFile(string path, System.Data.IDbConnection sourceConn, SyncRequest request)
        {
            try
            {
                var stopWatch = System.Diagnostics.Stopwatch.StartNew();
                if (System.IO.File.Exists(path))
                    System.IO.File.Delete(path);

                using (var destConn = new Microsoft.Data.Sqlite.SqliteConnection($"Data Source={path}"))
                {
                    // Served from SyncTemplateData's cache when present; throws if the app and
                    // version have no template.
                    var appTemplate = SyncTemplateData.GetSyncTemplate(sourceConn, null, request.AppName, request.AppVersion, false, true);
                    destConn.Open();
                    using (var destTrans = destConn.BeginTransaction())
                    {
                        var script = SyncTemplateData.GetCreateDbScript(sourceConn, null, request.AppName, appTemplate.AppVersion, belnetor.Extensions.Data.DatabaseEngine.Sqlite);
                        foreach (var table in script)
                        {
                            // Empty scripts are skipped; every statement receives
                            // request.RequestParameters through Dapper.
                            if (!string.IsNullOrEmpty(table))
                                destConn.Execute(table, request.RequestParameters, destTrans);
                        }
                        script = SyncTemplateData.GetCreateIndex(sourceConn, null, request.AppName, appTemplate.AppVersion, belnetor.Extensions.Data.DatabaseEngine.Sqlite).ToList();
                        foreach (var item in script)
                            destConn.Execute(item, request.RequestParameters, destTrans);

                        // The source is read with a null transaction, outside any transaction on
                        // sourceConn.
                        SyncLocalDbValues(sourceConn, null, destConn, destTrans, appTemplate, request.OnlineMode, request.RequestParameters);

                        destTrans.Commit();
                    }
                    destConn.Close();
                    // Clearing the pools releases pooled handles so the finished file is not held
                    // open; the finally block repeats this for a failed build.
                    Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools();
                }
                stopWatch.Stop();
                _logger?.LogInformation($"CreateLocalDbFile '{System.IO.Path.GetFileName(path)}' Duration: {stopWatch.ElapsedMilliseconds} ms.");
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools();
            }
        }
        private void SyncLocalDbValues(System.Data.IDbConnection sourceConn, System.Data.IDbTransaction sourceTrans, System.Data.IDbConnection destConn, System.Data.IDbTransaction destTrans, SyncVersionTemplate template, bool online, System.Collections.Generic.Dictionary<string, object> parameters)
        {
            // Read before any table is copied, so rows changed during the copy carry a later
            // timestamp and match the next incremental sync's Timestamp >= bookmark filter.
            var bookmark = SyncTemplateData.GetServerBookmark(sourceConn, sourceTrans, template.AppName, template.AppVersion);
            foreach (var table in template.Tables)
            {
                var stopWatch = System.Diagnostics.Stopwatch.StartNew();
                // The first string is the column list and the rest are value tuples; a count of 0
                // or 1 means there are no rows, so the table is skipped.
                var data = SyncTemplateData.GetInsertsValues(sourceConn, sourceTrans, template, table, online).ToList();
                if (data.Count <= 1)
                    continue;

                // Example: ["Id,Name", "1,'A'"] builds insert into T (Id,Name) values (1,'A');.
                var script = new System.Text.StringBuilder($"insert into {table.TableName} ({data[0]}) values (");
                script.Append(string.Join("),(", data.Skip(1)));
                script.Append(");");

                destConn.Execute(script.ToString(), parameters, destTrans);
                stopWatch.Stop();
                _logger?.LogInformation($"Table: '{table.TableName}' Records: {data.Count()} Duration: {stopWatch.ElapsedMilliseconds} ms.");
            }
            SyncBookmark(destConn, destTrans, template.AppVersion, bookmark);
        }
        private void SyncBookmark(System.Data.IDbConnection destConn, System.Data.IDbTransaction destTrans, string version, SyncBookmark bookmark)
        {
            // Stamps the current time on the passed bookmark object, then upserts it inside the
            // destination transaction, sending Bookmark as text.
            bookmark.LastSync = DateTime.Now.ToLongStamp();
            var script = "insert into abaSyncBookmark (Property, Bookmark, DbOverwriteBookmark, LastSync) Values (@version, @Bookmark, @DbOverwriteBookmark, @LastSync)ON CONFLICT(Property) DO UPDATE SET [Bookmark] = @Bookmark, DbOverwriteBookmark = @DbOverwriteBookmark, LastSync = @LastSync;";
            destConn.Execute(script, new { version = version, Bookmark = bookmark.Bookmark.ToString(), bookmark.DbOverwriteBookmark, bookmark.LastSync }, destTrans);
        }
    }
}
