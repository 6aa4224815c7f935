/*
 * Runs the sync pipeline against a local database. A definition is seeded with one filtered table
 * and one table that does not exist. SyncHandler builds a SQLite client file from it, and GetData
 * is then asked for rows changed since the server bookmark. The assembly attribute turns off
 * parallel test runs for the whole test assembly.
 */
using belnetor.Data;
using belnetor.Data.Sync;
using Dapper;
using Microsoft.Data.Sqlite;
using Microsoft.Extensions.Logging.Abstractions;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace MdeNextData.Tests;

public class SyncTests
{
    [Fact]
    public void ClientDatabase_HoldsFilteredRows_ThenOnlyChangedRowsFollow()
    {
        using var db = new Database();
        using var conn = db.Open();
        // The statements are separated by GO lines. The offline filter keeps only rows with Aktiv
        // = -1, so WA (Aktiv 0) must not reach the client. abaFehlt names a table that is not in
        // the schema.
        Database.Run(conn, @"insert into abaSyncDefinition (AppName, AppVersion, DbOverwriteBookmark) values ('mde', '1.0', 1)
GO
insert into abaSyncDefinitionTables (AppId, TableName, FilterOffline) values (1, 'abaMdeBelegarten', 'where abaMdeBelegarten.Aktiv = -1')
GO
insert into abaSyncDefinitionTables (AppId, TableName) values (1, 'abaFehlt')
GO
insert into abaMdeBelegarten (Kennzeichen, Bezeichnung, Aktiv) values ('UM', 'Umlagerung', -1)
GO
insert into abaMdeBelegarten (Kennzeichen, Bezeichnung, Aktiv) values ('WA', 'Warenausgang', 0)
GO
insert into abaMdeBelegarten (Kennzeichen, Bezeichnung, Aktiv) values ('WE', 'Wareneingang', -1)");
        var handler = new SyncHandler(NullLogger<SyncHandler>.Instance);
        var request = new SyncRequest { AppName = "mde", AppVersion = "1.0", DatabaseEngine = DatabaseEngine.Sqlite };
        // The bookmark is read before the client file is built so it can be compared with the one
        // stored in abaSyncBookmark.
        var bookmark = SyncData.GetServerBookmark(conn, null, "mde", "1.0");
        var file = Path.Combine(db.Folder, "client.db");

        handler.CreateClientDatabase(conn, request, file);

        // Pooling=false lets the SQLite file close when this block ends.
        using (var client = new SqliteConnection($"Data Source={file};Pooling=false"))
        {
            Assert.Equal(new[] { "UM", "WE" }, client.Query<string>("select Kennzeichen from abaMdeBelegarten order by Kennzeichen"));
            Assert.Equal(bookmark.Bookmark, client.ExecuteScalar<long>("select Bookmark from abaSyncBookmark where AppId = 1"));
        }

        conn.Execute("update abaMdeBelegarten set Bezeichnung = 'Eingang' where Kennzeichen = 'WE'");
        // The with expression copies the request and changes only the bookmark. After WE is
        // updated, exactly one table is expected to report changes.
        var changed = Assert.Single(handler.GetData(conn, request with { Bookmark = bookmark.Bookmark }));
        Assert.Equal("abaMdeBelegarten", changed.Table);
        // The changed table's Data holds two entries, and the second carries the new text
        // 'Eingang'.
        Assert.Equal(2, changed.Data.Length);
        Assert.Contains("'Eingang'", changed.Data[1]);
        // a table that cannot be read is left out and its error noted
        Assert.False(string.IsNullOrEmpty(conn.ExecuteScalar<string>("select Error from abaSyncDefinitionTables where TableName = 'abaFehlt'")));
    }
}
