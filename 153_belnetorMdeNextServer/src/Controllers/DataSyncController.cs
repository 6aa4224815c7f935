/*
 * Serves synchronization per named connection. One action builds a complete client database file
 * and sends it gzip-compressed, another streams table data as JSON, and two small actions return a
 * server bookmark and a numeric timestamp. SyncHandler does the data work, while the controller
 * resolves the connection, picks the encoding and writes the response. Database files are built in
 * a SyncTransfer folder under the application base directory and named after the connection.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using System.Text.Json;
using System.Threading.Tasks;
using belnetor.Data;
using belnetor.Data.Sync;
using Microsoft.AspNetCore.Mvc;

namespace belnetor.MdeNext.Server.Controllers;

[ApiController]
[Route("api/[controller]")]
public class DataSyncController : ControllerBase
{
    private readonly ILogger<DataSyncController> _logger;
    private readonly ConnectionsManager _connectionsManager;
    private readonly SyncHandler _syncHandler;
    public DataSyncController(ILogger<DataSyncController> logger, ConnectionsManager connectionManager, SyncHandler syncHandler)
    {
        _logger = logger;
        _connectionsManager = connectionManager;
        _syncHandler = syncHandler;
    }

    [HttpPost]
    [Route("{connectionName}/Database")]
    public async Task<IActionResult> GetDatabase(string connectionName, [FromBody] SyncRequest request)
    {
        _logger.LogInformation("DataSyncController: 'GetDatabase' Verbindung: {connName}", connectionName);
        var directory = Path.GetDirectoryName(AppContext.BaseDirectory);
        var syncTransferPath = Path.Combine(Path.Combine(directory, "SyncTransfer"));
        if (!Directory.Exists(syncTransferPath))
        {
            Directory.CreateDirectory(syncTransferPath);
        }
        var baseFullPath = Path.GetFullPath(syncTransferPath);
        // The name is checked before any file is built: the resolved file must sit directly in
        // SyncTransfer. A name such as ../x resolves into the parent folder, and so does one with
        // a separator, so both get a 400.
        var filePath = Path.GetFullPath(Path.Combine(baseFullPath, connectionName + ".db"));
        if (!string.Equals(Path.GetDirectoryName(filePath), baseFullPath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar), StringComparison.Ordinal))
        {
            _logger.LogError("DataSyncController: 'GetDatabase' ungültiger Verbindungsname: {connName}", connectionName);
            return BadRequest("Ungültiger Verbindungsname.");
        }
        // CreateClientDatabase runs synchronously on the thread pool and is awaited, so the file
        // is complete before it is opened below.
        var task = Task.Run(() =>
        {
            var conn = _connectionsManager.GetDbConnection(connectionName);
            _syncHandler.CreateClientDatabase(conn, new()
            {
                AppName = request.AppName,
                AppVersion = request.AppVersion,
                Mandant = request.Mandant,
                OnlineMode = request.OnlineMode
            }, filePath);
        });
        await task;

        // Compression is fixed on here, so the Content-Encoding header is always sent for the
        // database download whatever the request accepts.
        var useGzipCompression = true;

        if (useGzipCompression)
        {
            Response.Headers.Add("Content-Encoding", "gzip");
        }
        var fs = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read);
        var length = fs.Length;
        if (useGzipCompression)
        {
            using var compressedStream = new MemoryStream();
            // Disposing the gzip stream at the end of this block writes its final bytes into
            // compressedStream, and ToArray runs only afterwards; reading earlier would yield
            // incomplete data. The file stream is closed here too.
            using (fs)
            using (var gzipStream = new GZipStream(compressedStream, CompressionMode.Compress))
            {
                await fs.CopyToAsync(gzipStream);
            }
            var dataBytes = compressedStream.ToArray();
            length = dataBytes.Length;
            // The compressed file is buffered entirely in memory and served from a fresh
            // MemoryStream, so range requests apply to the compressed bytes.
            return new FileStreamResult(new MemoryStream(dataBytes), new Microsoft.Net.Http.Headers.MediaTypeHeaderValue("application/octet-stream"))
            {
                FileDownloadName = connectionName + ".zip",
                EnableRangeProcessing = true,
                LastModified = DateTimeOffset.UtcNow,
            };
        }
        else
        {
            Response.Headers.Add("Content-Length", length.ToString());
            return new FileStreamResult(fs, new Microsoft.Net.Http.Headers.MediaTypeHeaderValue("application/octet-stream"))
            {
                FileDownloadName = connectionName + ".db",
                EnableRangeProcessing = true,
                LastModified = DateTimeOffset.UtcNow,
            };
        }

    }

    [HttpPost]
    [Route("{connectionName}/Data")]
    public async Task GetData(string connectionName, [FromBody] SyncRequest request)
    {
        var conn = _connectionsManager.GetDbConnection(connectionName);
        Response.ContentType = "application/octet-stream";
        var useGzipCompression = Request.SupportsGZip();

        if (useGzipCompression)
        {
            Response.Headers.Add("Content-Encoding", "gzip");
        }
        // Each item from GetData is serialized and written as soon as it is produced, so the
        // client receives results incrementally.
        foreach (var data in _syncHandler.GetData(conn, request))
        {
            var dataBytes = Encoding.UTF8.GetBytes(JsonSerializer.Serialize(data));
            _logger.LogInformation("DataSyncController: 'GetData' Tabelle {table}, länge {length}", data.Table, dataBytes.Length);
            const int chunkSize = 8192;

            if (useGzipCompression)
            {
                // A new GZipStream is created per item, with leaveOpen so the response body
                // survives its disposal; the body becomes a sequence of separate gzip members, one
                // per item.
                using var gzipStream = new GZipStream(Response.Body, CompressionLevel.Optimal, leaveOpen: true);
                // Writes in 8192-byte slices with a flush after each, so a 20000-byte item goes
                // out as 8192, 8192 and 3616 bytes.
                for (var i = 0; i < dataBytes.Length; i += chunkSize)
                {
                    var bytesToWrite = Math.Min(chunkSize, dataBytes.Length - i);
                    await gzipStream.WriteAsync(dataBytes.AsMemory(i, bytesToWrite));
                    await gzipStream.FlushAsync();
                }
            }
            else
            {
                for (var i = 0; i < dataBytes.Length; i += chunkSize)
                {
                    var bytesToWrite = Math.Min(chunkSize, dataBytes.Length - i);
                    await Response.Body.WriteAsync(dataBytes.AsMemory(i, bytesToWrite));
                    await Response.Body.FlushAsync();
                }
            }
        }
    }

    [HttpPost]
    [Route("{connectionName}/Bookmark")]
    public IActionResult GetBookmark(string connectionName, [FromBody] SyncRequest request)
    {
        var conn = _connectionsManager.GetDbConnection(connectionName);
        var bookmark = SyncData.GetServerBookmark(conn, null, request.AppName, request.AppVersion);
        _logger.LogInformation("DataSyncController: 'GetBookmark' Verbidung: {connectionName}:{request}", connectionName, request);
        return Ok(bookmark);
    }

    [HttpGet]
    [Route("timestamp")]
    public IActionResult GetTimestamp()
    {
        _logger.LogInformation("DataSyncController: 'GetTimestamp': Timestamp request");
        // Local time is formatted as two-digit year, month, day, hour, minute, second and
        // milliseconds. The result is a 15-digit number that fits in Int64.
        return Ok(Int64.Parse(DateTime.Now.ToString("yyMMddHHmmssfff")));
    }
}
