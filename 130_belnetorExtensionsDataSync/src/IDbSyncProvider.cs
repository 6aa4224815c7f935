/*
 * Declares the contract for a sync provider that is configured through Initialize with a base
 * path, a DataConnection, host, app name and version, an HTTP request provider, sync item
 * definitions and a logger. Its other members download a database, run a sync and list
 * connections.
 */
using belnetor.Extensions.Data;
using belnetor.Extensions.Http;
using Dapper;
using Microsoft.Data.Sqlite;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace belnetor.Extensions.DataSync
{
  public interface IDbSyncProvider
  {
    void Initialize(string basePath, DataConnection connection, string host, string appName, string appVersion, IHttpRequestProvider requestProvider, List<SyncItemDefinition> syncDefnitions, ILogger<IDbSyncProvider> logger);
    /// <summary>
    /// Both download and sync take an online flag and report progress as a float.
    /// </summary>
    Task DownloadDatabase(bool online, IProgress<float> progress, CancellationToken cancellationToken = default(CancellationToken));
    Task SyncAsync(bool online, IProgress<float> progress = null, CancellationToken cancellationToken = default);
    Task<IEnumerable<DataConnection>> GetConnections();
  }
}
