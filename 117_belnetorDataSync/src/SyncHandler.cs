using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using Microsoft.Data.Sqlite;
using Microsoft.Extensions.Logging;

namespace belnetor.Data.Sync
{
    /// <summary>
    /// Server side of the offline sync: builds the client's SQLite database and hands out the rows
    /// changed since a bookmark, table by table, as defined in abaSyncDefinition*.
    /// </summary>
    public class SyncHandler
    {
        private readonly ILogger<SyncHandler> _logger;

        public SyncHandler(ILogger<SyncHandler> logger)
        {
            _logger = logger;
        }

        private static SyncDefinition GetDefinition(IDbConnection conn, SyncRequest request)
        {
            var definition = SyncData.GetDefinition(conn, null, request.AppName, request.AppVersion);
            if (definition == null)
            {
                throw new KeyNotFoundException($"No sync definition for app '{request.AppName}'");
            }
            return definition;
        }

        /// <summary>
        /// Writes a new SQLite file with every table of the app's definition and all their rows, and
        /// the server bookmark taken before the rows were read.
        /// </summary>
        public void CreateClientDatabase(IDbConnection conn, SyncRequest request, string filePath)
        {
            var definition = GetDefinition(conn, request);
            var bookmark = SyncData.GetServerBookmark(conn, null, request.AppName, request.AppVersion);

            if (File.Exists(filePath))
            {
                File.Delete(filePath);
            }
            using (var client = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = filePath, Pooling = false }.ToString()))
            {
                client.Open();
                using var trans = client.BeginTransaction();
                foreach (var script in SyncData.GetCreateDbScript(conn, null, definition.AppId, DatabaseEngine.Sqlite))
                {
                    Execute(client, trans, script);
                }
                var fullRequest = request with { Bookmark = 0 };
                foreach (var table in definition.Tables)
                {
                    try
                    {
                        var data = SyncData.GetDelta(conn, null, fullRequest, table, request.OnlineMode).ToList();
                        SyncDataClientSqlite.Insert(client, trans, table.TableName, data);
                        _logger.LogInformation("SyncHandler: table {table}, {count} rows", table.TableName, Math.Max(0, data.Count - 1));
                    }
                    catch (Exception e)
                    {
                        _logger.LogError(e, "SyncHandler: table {table}", table.TableName);
                        table.Errors.Add(e.Message);
                    }
                }
                foreach (var script in SyncData.GetCreateIndexScript(conn, null, definition.AppId, DatabaseEngine.Sqlite))
                {
                    Execute(client, trans, script);
                }
                SyncDataClientSqlite.SyncBookmark(client, trans, definition.AppId, bookmark);
                trans.Commit();
            }
            SyncData.UpdateErrors(conn, null, definition);
        }

        /// <summary>
        /// The rows of each table changed since request.Bookmark: Data[0] is the column list, each
        /// further line one value tuple. Tables without changes are left out; a table that fails is left out and
        /// its error noted in the definition.
        /// </summary>
        public IEnumerable<SyncDefinitionData> GetData(IDbConnection conn, SyncRequest request)
        {
            var definition = GetDefinition(conn, request);
            foreach (var table in definition.Tables)
            {
                string[] data;
                try
                {
                    data = SyncData.GetDelta(conn, null, request, table, request.OnlineMode).ToArray();
                }
                catch (Exception e)
                {
                    _logger.LogError(e, "SyncHandler: table {table}", table.TableName);
                    table.Errors.Add(e.Message);
                    continue;
                }
                if (data.Length > 1)
                {
                    yield return new SyncDefinitionData { Table = table.TableName, Data = data };
                }
            }
            SyncData.UpdateErrors(conn, null, definition);
        }

        private static void Execute(IDbConnection conn, IDbTransaction trans, string script)
        {
            if (string.IsNullOrWhiteSpace(script))
            {
                return;
            }
            using var cmd = conn.CreateCommand();
            cmd.Transaction = trans;
            cmd.CommandText = script;
            cmd.ExecuteNonQuery();
        }
    }

    /// <summary>
    /// Rows of one table for the client: Data[0] = column list, then one SQL value tuple per row.
    /// </summary>
    public class SyncDefinitionData
    {
        public string Table { get; set; } = "";
        public string[] Data { get; set; } = Array.Empty<string>();
    }
}
