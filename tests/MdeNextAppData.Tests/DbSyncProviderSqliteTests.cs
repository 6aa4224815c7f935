/*
 * Tests the SQLite sync provider against canned server replies. Each test prepares the local
 * database file in its own temporary folder, wires the provider to a FakeServer function, and runs
 * SyncAsync. The server function tells the bookmark request apart from the data or download
 * request by its path. Afterwards the test checks the rows, the stored bookmark or the file bytes.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;
using belnetor.Extensions.Data;
using belnetor.Extensions.DataSync;
using belnetor.Extensions.Http;
using Dapper;
using Microsoft.Data.Sqlite;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;

namespace MdeNextAppData.Tests
{
    public class DbSyncProviderSqliteTests
    {
        /// <summary>
        /// xUnit builds a new class instance for each test, so every test gets a fresh temporary
        /// folder and database file.
        /// </summary>
        readonly DataConnection _conn = new DataConnection { Name = "belnetor_1", Path = Directory.CreateTempSubdirectory("mdeapp").FullName };

        /// <summary>
        /// Wires a provider to the given reply function through a real HttpRequestProvider, so
        /// request building and reply parsing run unchanged.
        /// </summary>
        DbSyncProviderSqlite Provider(Func<HttpRequestMessage, HttpResponseMessage> server)
        {
            var sync = new DbSyncProviderSqlite();
            sync.Initialize(_conn.Path, _conn, "http://host", "MdeNext", "1.0",
                new HttpRequestProvider(NullLogger.Instance, new FakeServer(server)), null, NullLogger<IDbSyncProvider>.Instance);
            return sync;
        }

        static HttpResponseMessage Json(string json) => new HttpResponseMessage(HttpStatusCode.OK) { Content = new StringContent(json) };

        [Fact]
        public async Task Sync_applies_changed_rows_and_deletes_and_stores_the_server_bookmark()
        {
            // The connection is never opened here; Dapper opens and closes a closed connection
            // around the Execute call.
            using (var db = new SqliteConnection("Data Source=" + _conn.GetDatabaseFullFilePath()))
            {
                db.Execute("create table abaSyncBookmark(AppId int not null, Bookmark text null, DbOverwriteBookmark int null, LastSync int null, primary key(AppId));" +
                           "insert into abaSyncBookmark values (1, '5', 1, 0);" +
                           "create table abaMdeUser(UserName text primary key, Aktiv int);" +
                           "insert into abaMdeUser values ('old', -1), ('gone', -1);");
            }
            // Captures the body of the data request, so the test can check which bookmark the
            // client sent.
            string dataRequest = null;
            var sync = Provider(r =>
            {
                if (r.RequestUri.AbsolutePath.EndsWith("/Bookmark"))
                    return Json("{\"appId\":1,\"bookmark\":9,\"dbOverwriteBookmark\":1,\"lastSync\":0}");
                dataRequest = r.Content.ReadAsStringAsync().Result;
                // Each streamed item names a table. In Data, the first string lists the columns
                // and each further string is a row of SQL literals. The DeleteProtocol item
                // carries a table and where-clause for each row to delete.
                return Json("{\"Table\":\"abaMdeUser\",\"Data\":[\"UserName,Aktiv\",\"'anna',-1\",\"'old',0\"]}" +
                            "{\"Table\":\"DeleteProtocol\",\"Data\":[\"abaMdeUser where UserName = 'gone'\"]}");
            });

            await sync.SyncAsync(true);

            // The client must send its local bookmark (5), not the server's new one (9).
            Assert.Contains("\"Bookmark\":5", dataRequest);
            using var check = new SqliteConnection("Data Source=" + _conn.GetDatabaseFullFilePath());
            // "anna" is inserted, "old" is updated to 0, and "gone" is removed by the delete
            // entry.
            Assert.Equal(new[] { "anna:-1", "old:0" }, check.Query<string>("select UserName || ':' || Aktiv from abaMdeUser order by UserName"));
            // Only after a successful apply is the server's bookmark 9 stored locally.
            Assert.Equal(9, sync.GetLocalBookmark().Bookmark);
        }

        [Fact]
        public async Task Sync_with_a_failing_insert_fails_and_keeps_the_local_bookmark()
        {
            using (var db = new SqliteConnection("Data Source=" + _conn.GetDatabaseFullFilePath()))
                db.Execute("create table abaSyncBookmark(AppId int not null, Bookmark text null, DbOverwriteBookmark int null, LastSync int null, primary key(AppId));" +
                           "insert into abaSyncBookmark values (1, '5', 1, 0);");
            // The local file has no abaMdeUser table, so applying the streamed rows fails.
            var sync = Provider(r => r.RequestUri.AbsolutePath.EndsWith("/Bookmark")
                ? Json("{\"appId\":1,\"bookmark\":9,\"dbOverwriteBookmark\":1,\"lastSync\":0}")
                : Json("{\"Table\":\"abaMdeUser\",\"Data\":[\"UserName,Aktiv\",\"'anna',-1\"]}"));

            // The SQLite error must surface to the caller, not be swallowed.
            await Assert.ThrowsAsync<SqliteException>(() => sync.SyncAsync(true));

            // The bookmark must stay at 5, so the failed changes are asked for again on the next
            // sync.
            Assert.Equal(5, sync.GetLocalBookmark().Bookmark);
        }

        [Fact]
        public async Task Sync_without_a_local_file_downloads_the_database()
        {
            // No local database exists, so the provider is expected to fetch the whole file
            // instead of streamed rows.
            var sync = Provider(r => r.RequestUri.AbsolutePath.EndsWith("/Bookmark")
                ? Json("{\"bookmark\":9,\"dbOverwriteBookmark\":1}")
                : new HttpResponseMessage(HttpStatusCode.OK) { Content = new ByteArrayContent(new byte[] { 1, 2, 3 }) });

            await sync.SyncAsync(false);

            // The downloaded bytes must be written to the database path exactly as received.
            Assert.Equal(new byte[] { 1, 2, 3 }, File.ReadAllBytes(_conn.GetDatabaseFullFilePath()));
        }
    }
}
