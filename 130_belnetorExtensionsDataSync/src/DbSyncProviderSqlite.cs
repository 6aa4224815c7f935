/*
 * Keeps a local SQLite copy of a server database current over HTTP. Sync fetches the server
 * bookmark first. It then either pulls the rows changed since the local bookmark and applies them
 * in one transaction, or deletes the file and downloads a whole new one. Initialize must run
 * before any other member, since every method reads the fields it sets.
 */
using belnetor.Extensions.Data;
using belnetor.Extensions.Http;
using Dapper;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace belnetor.Extensions.DataSync
{
    public class DbSyncProviderSqlite : IDbSyncProvider
    {        
        private ILogger<IDbSyncProvider> _logger;
        private string _basePath;
        private DataConnection _connection;
        private string _host;
        private string _appName;
        private string _appVersion;
        private IHttpRequestProvider _requestProvider;
        private List<SyncItemDefinition> _syncDefinitions;        

        public void Initialize(string basePath, DataConnection connection, string host, string appName, string appVersion, IHttpRequestProvider requestProvider, List<SyncItemDefinition> syncDefnitions,  ILogger<IDbSyncProvider> logger)
        {
            _basePath = basePath;
            _connection = connection;
            _host = host;
            _appName = appName;
            _appVersion = appVersion;
            _requestProvider = requestProvider;
            _syncDefinitions = syncDefnitions;            
            _logger = logger;
        }
        public IDbConnection GetLocalConnection()
        {
            return _connection.GetDbConnection(DatabaseEngine.Sqlite);
        }
        /// <summary>
        /// Posts app name, version and engine to {host}/api/datasync/{connName}/Bookmark; Sync
        /// compares the returned DbOverwriteBookmark with the local one to choose between
        /// incremental sync and full download.
        /// </summary>
        private async Task<SyncBookmark> GetServerBookmark(string connName)
        {
            var request = new SyncRequest() { AppName = _appName, AppVersion = _appVersion, DatabaseEngine = DatabaseEngine.Sqlite };
            var endPoint = $"{_host}/api/datasync/{connName}/Bookmark";
            var bookmark = await _requestProvider.PostAsync<SyncBookmark>(endPoint, request);
            return bookmark;
        }
        /// <summary>
        /// The old file is deleted before the download starts, so a failed download leaves no
        /// complete database behind.
        /// </summary>
        public async Task DownloadDatabase(bool online, IProgress<float> progress, CancellationToken cancellationToken = default)
        {
            try
            {
                // The end callback runs in finally, so each start is paired with an end even when
                // the download throws.
                _requestProvider.ApiCallStared?.Invoke();                
                var request = new SyncRequest() { AppName = _appName, AppVersion = _appVersion, DatabaseEngine = DatabaseEngine.Sqlite, OnlineMode = online };
                var endPoint = $"{_host}/api/datasync/{_connection.Name}/Database";
                var path = _connection.GetDatabaseFullFilePath(DatabaseEngine.Sqlite);
                if (File.Exists(path))
                    File.Delete(path);

                using (var client = new HttpClient())
                {
                    client.Timeout = TimeSpan.FromMinutes(5);
                    using (var file = new FileStream(path, FileMode.Create, FileAccess.Write, FileShare.None))
                    {
                        await _requestProvider.DownloadAsync(endPoint, request, file, progress, cancellationToken);
                    }
                }
                UserDefinedFieldsProvider.ResetCache();
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                _requestProvider.ApiCallEnded?.Invoke();
            }
        }
        /// <summary>
        /// Runs Sync and then clears the user-defined-fields cache, so the cache is also reset
        /// after an incremental sync, which Sync itself does not do.
        /// </summary>
        public async Task SyncAsync(bool online, IProgress<float> progress = null, CancellationToken cancellationToken = default)
        {
            await Sync(online, progress, cancellationToken);
            UserDefinedFieldsProvider.ResetCache();
        }
        public bool DatabaseExists()
        {
            if (_connection == null)
                return false;

            return File.Exists(_connection.GetDatabaseFullFilePath(DatabaseEngine.Sqlite));
        }
        public SyncBookmark GetLocalBookmark()
        {
            if (!DatabaseExists())
                return null;

            using (var cnn = _connection.GetDbConnection(DatabaseEngine.Sqlite))
            {
                return SyncTemplateData.GetLocalBookmark(cnn, null, _appVersion);
            }
        }
        /// <summary>
        /// Example: local Bookmark 5000 with DbOverwriteBookmark 3 against a server
        /// DbOverwriteBookmark of 3 syncs incrementally from 5000. A server value of 4, a missing
        /// file or a local Bookmark of 0 leads to a full download instead.
        /// </summary>
        public async Task Sync(bool online, IProgress<float> progress, CancellationToken cancellationToken = default)
        {
            var serverBookmark = await GetServerBookmark(_connection.Name);
            var download = true;
            if (DatabaseExists())
            {
                using (var cnn = _connection.GetDbConnection(DatabaseEngine.Sqlite))
                {
                    var localBookmark = SyncTemplateData.GetLocalBookmark(cnn, null, _appVersion);
                    if (localBookmark.Bookmark > 0 && localBookmark.DbOverwriteBookmark >= serverBookmark.DbOverwriteBookmark)
                    {
                        await Task.Run(() => SyncInternal(online, serverBookmark, localBookmark, progress, cancellationToken));
                        download = false;
                    }
                    // Closing and clearing all SQLite pools releases pooled handles on the file
                    // before DownloadDatabase may delete it.
                    cnn.Close();
                    Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools();
                }
            }
            if (download)
            {
                await DownloadDatabase(online, progress, cancellationToken);
            }
        }
        
        /// <summary>
        /// Applies server changes since localBookmark.Bookmark and stores serverBookmark in the
        /// same transaction, so the rows and the bookmark commit together or not at all.
        /// </summary>
        private async Task SyncInternal(bool online, SyncBookmark serverBookmark, SyncBookmark localBookmark, IProgress<float> progress, CancellationToken cancellationToken = default)
        {
            var cnn = _connection.GetDbConnection(DatabaseEngine.Sqlite);
            cnn.Open();
            if (localBookmark == serverBookmark)
            {
                return;
            }

            var trans = cnn.BeginTransaction();
            var inTrans = true;
            // Turns off the on-disk journal and fsync waits for this connection to speed up the
            // bulk writes.
            await cnn.ExecuteAsync("PRAGMA journal_mode = MEMORY; PRAGMA synchronous = OFF;");

            try
            {
                _requestProvider.ApiCallStared?.Invoke();
                var request = new SyncRequest() { AppName = _appName, AppVersion = _appVersion, DatabaseEngine = DatabaseEngine.Sqlite, OnlineMode = online, Bookmark = localBookmark.Bookmark };
                var endPoint = $"{_host}/api/datasync/{_connection.Name}/Data";

                var data = _requestProvider.GetStreamedItems<SyncDefinitionData>(endPoint, request);
                foreach (var item in data)
                {
                    ProcessItem(cnn, trans, item);
                }
                // Written last, so the stored bookmark only advances when every item has been
                // applied.
                SyncTemplateData.UpdateLocalBookmark(cnn, trans, _appVersion, serverBookmark);
                trans.Commit();
                inTrans = false;
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                // inTrans is still true when anything above threw, so the transaction is rolled
                // back before the connection closes.
                if (inTrans)
                    trans.Rollback();
                cnn.Close();
                _requestProvider.ApiCallEnded?.Invoke();
            }
        }
        public async Task<IEnumerable<DataConnection>> GetConnections()
        {
            return await _requestProvider.GetAsync<IEnumerable<DataConnection>>($"{_host}/api/connections");
        }
        /// <summary>
        /// Each defData becomes one statement. For the table "DeleteProtocol", every Data entry is
        /// appended to "delete from ". Otherwise Data[0] is the column list and each later entry is
        /// one row's values: table T with ["Id,Name", "1,'A'", "2,'B'"] gives insert or replace
        /// into T (Id,Name) values (1,'A'),(2,'B'). Fewer than two entries means there are no rows,
        /// so nothing runs.
        /// </summary>
        private void ProcessItem(IDbConnection conn, IDbTransaction trans, SyncDefinitionData defData)
        {
            try
            {
                if (defData.Table == "DeleteProtocol")
                {
                    foreach (var item in defData.Data)
                        conn.Execute($"delete from {item}", null, trans);
                    return;
                }
                if (defData.Data.Length <= 1)
                    return;

                // add insert header
                var script = $"insert or replace into {defData.Table} ({defData.Data[0]}) values ({string.Join("),(", defData.Data.Skip(1))})";
                conn.Execute(script, null, trans);
            }
            catch (Exception ex)
            {
                // Writes the failing table and the message to debug output, then rethrows so
                // SyncInternal rolls back.
                Debug.WriteLine(defData.Table);
                Debug.WriteLine(ex.Message);
                throw;
            }
        }
    }
}
