/*
 * Drives the datasync endpoints over HTTP. Database returns a gzip-compressed SQLite file with the
 * synced tables. Bookmark returns the app id and current bookmark. Data returns changed rows as
 * JSON text. One test adds tables to the sync definition and seeds rows before fetching the file.
 * Another takes a bookmark, then inserts rows, and checks that only the newer rows come back.
 */
using System.IO.Compression;
using System.Net.Http.Json;
using System.Text.Json;
using Microsoft.Data.Sqlite;

namespace MdeNextServer.Tests;

[Collection("server")]
public class DataSyncTests(ServerFixture server)
{
    /// <summary>
    /// Bookmark 0 asks for everything. The last test sends the bookmark it read instead.
    /// </summary>
    private static readonly object Request = new { AppName = "belnetor.mde.next", AppVersion = "1.0", Bookmark = 0 };

    [Fact]
    public async Task The_full_database_is_a_gzipped_sqlite_file_with_the_synced_tables()
    {
        // an article exchange, a message, a string and a variant (122 SyncItemsDefinition) join the app's tables
        using (var db = server.Connection.GetDbConnection())
        {
            db.Open();
            // Each definition row names a table to copy, and the insert that follows gives that
            // table one row to look for in the client file. The statements are separated by GO
            // lines.
            ServerFixture.RunScript(db, """
                insert into abaSyncDefinitionTables (AppId, TableName) values (1, 'abaAustauschArtikel')
                GO
                insert into abaSyncDefinitionTables (AppId, TableName) values (1, 'abaSysMessages')
                GO
                insert into abaSyncDefinitionTables (AppId, TableName) values (1, 'abaSysStrings')
                GO
                insert into abaSyncDefinitionTables (AppId, TableName) values (1, 'ELBELORVarianten')
                GO
                insert into abaAustauschArtikel (Mandant, Artikelnummer, AuspraegungID, AustauschArtikelnummer, AustauschAuspraegungID) values (1, 'A-100', 0, 'B-200', 1)
                GO
                insert into abaSysMessages (app, ID, Language, Message, Type, Icon, [Default]) values ('belnetor.mde.next', 7, 'de', 'Beleg gesperrt', 2, 1, 0)
                GO
                insert into abaSysStrings (app, id, Language, resource, String) values ('belnetor.mde.next', 3, 'de', 'Login', 'Anmelden')
                GO
                insert into ELBELORVarianten (Variante, Mandant, Bezeichnung, Auspraegungen, BezAuspraegung1, BezAuspraegung2) values ('FG', 1, 'Farbe/Größe', 2, 'Farbe', 'Größe')
                """);
        }
        // The response body is decompressed with GZipStream and written to client.db in the data
        // folder before SQLite opens it.
        var response = await server.Client.PostAsJsonAsync($"api/datasync/{ServerFixture.Conn}/Database", Request);
        response.EnsureSuccessStatusCode();
        var file = Path.Combine(server.DataDir, "client.db");
        using (var gzip = new GZipStream(await response.Content.ReadAsStreamAsync(), CompressionMode.Decompress))
        using (var output = File.Create(file))
            await gzip.CopyToAsync(output);

        // Pooling=False lets the file close when the connection is disposed.
        using var conn = new SqliteConnection($"Data Source={file};Pooling=False");
        conn.Open();
        using var cmd = conn.CreateCommand();
        // The colour row with ID 1 is not inserted by the script above, so it comes from the
        // fixture's seed.
        cmd.CommandText = "select FarbeIdHex from abaMdeFarben where ID = 1";
        Assert.Equal("#FF0000", cmd.ExecuteScalar());
        cmd.CommandText = "select AustauschArtikelnummer || '/' || AustauschAuspraegungID from abaAustauschArtikel where Artikelnummer = 'A-100'";
        Assert.Equal("B-200/1", cmd.ExecuteScalar());
        cmd.CommandText = "select Message from abaSysMessages where ID = 7 and Language = 'de'";
        Assert.Equal("Beleg gesperrt", cmd.ExecuteScalar());
        cmd.CommandText = "select String from abaSysStrings where id = 3 and resource = 'Login'";
        Assert.Equal("Anmelden", cmd.ExecuteScalar());
        // Checks that non-ASCII text such as Größe survives the copy into SQLite.
        cmd.CommandText = "select BezAuspraegung2 from ELBELORVarianten where Variante = 'FG'";
        Assert.Equal("Größe", cmd.ExecuteScalar());
    }

    [Fact]
    public async Task Changed_rows_and_the_bookmark_are_handed_out()
    {
        var bookmark = await server.Client.PostAsJsonAsync($"api/datasync/{ServerFixture.Conn}/Bookmark", Request);
        bookmark.EnsureSuccessStatusCode();
        // App id 1 is the id the definition rows in these tests use.
        Assert.Equal(1, JsonDocument.Parse(await bookmark.Content.ReadAsStringAsync()).RootElement.GetProperty("appId").GetInt32());

        var data = await server.Client.PostAsJsonAsync($"api/datasync/{ServerFixture.Conn}/Data", Request);
        data.EnsureSuccessStatusCode();
        var text = await data.Content.ReadAsStringAsync();
        // The answer is checked as raw text for the property Table. With bookmark 0, the seeded
        // colour #FF0000 must be included.
        Assert.Contains("\"Table\":\"abaMdeFarben\"", text);
        Assert.Contains("#FF0000", text);
    }

    [Fact]
    public async Task Only_rows_changed_after_the_bookmark_are_handed_out()
    {
        var bookmark = await server.Client.PostAsJsonAsync($"api/datasync/{ServerFixture.Conn}/Bookmark", Request);
        // The current bookmark is read first, so everything inserted afterwards must count as
        // changed.
        var since = JsonDocument.Parse(await bookmark.Content.ReadAsStringAsync()).RootElement.GetProperty("bookmark").GetInt64();
        using (var conn = server.Connection.GetDbConnection())
        {
            conn.Open();
            using var cmd = conn.CreateCommand();
            cmd.CommandText = "insert into abaMdeFarben (ID, FarbeId, Bezeichnung, FarbeIdHex) values (2, 65280, 'Gruen', '#00FF00')";
            cmd.ExecuteNonQuery();
            // a transport unit (122 SyncItemsDefinition) opened after the bookmark
            cmd.CommandText = "insert into abaSyncDefinitionTables (AppId, TableName) values (1, 'abaTransporteinheiten')";
            cmd.ExecuteNonQuery();
            cmd.CommandText = "insert into abaTransporteinheiten (Mandant, Transporteinheit, Kennzeichen, Fahrer) values (1, 'TE-77', 'HH-TE-77', 'Petersen')";
            cmd.ExecuteNonQuery();
        }

        var data = await server.Client.PostAsJsonAsync($"api/datasync/{ServerFixture.Conn}/Data", new { AppName = "belnetor.mde.next", AppVersion = "1.0", Bookmark = since });
        var text = await data.Content.ReadAsStringAsync();
        Assert.Contains("#00FF00", text);
        Assert.Contains("Petersen", text);
        // The seeded red colour predates the bookmark, so it must be absent.
        Assert.DoesNotContain("#FF0000", text);
    }
}
