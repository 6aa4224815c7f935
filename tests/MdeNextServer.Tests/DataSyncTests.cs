using System.IO.Compression;
using System.Net.Http.Json;
using System.Text.Json;
using Microsoft.Data.Sqlite;

namespace MdeNextServer.Tests;

[Collection("server")]
public class DataSyncTests(ServerFixture server)
{
    private static readonly object Request = new { AppName = "belnetor.mde.next", AppVersion = "1.0", Bookmark = 0 };

    [Fact]
    public async Task The_full_database_is_a_gzipped_sqlite_file_with_the_synced_tables()
    {
        var response = await server.Client.PostAsJsonAsync($"api/datasync/{ServerFixture.Conn}/Database", Request);
        response.EnsureSuccessStatusCode();
        var file = Path.Combine(server.DataDir, "client.db");
        using (var gzip = new GZipStream(await response.Content.ReadAsStreamAsync(), CompressionMode.Decompress))
        using (var output = File.Create(file))
            await gzip.CopyToAsync(output);

        using var conn = new SqliteConnection($"Data Source={file};Pooling=False");
        conn.Open();
        using var cmd = conn.CreateCommand();
        cmd.CommandText = "select FarbeIdHex from abaMdeFarben where ID = 1";
        Assert.Equal("#FF0000", cmd.ExecuteScalar());
    }

    [Fact]
    public async Task Changed_rows_and_the_bookmark_are_handed_out()
    {
        var bookmark = await server.Client.PostAsJsonAsync($"api/datasync/{ServerFixture.Conn}/Bookmark", Request);
        bookmark.EnsureSuccessStatusCode();
        Assert.Equal(1, JsonDocument.Parse(await bookmark.Content.ReadAsStringAsync()).RootElement.GetProperty("appId").GetInt32());

        var data = await server.Client.PostAsJsonAsync($"api/datasync/{ServerFixture.Conn}/Data", Request);
        data.EnsureSuccessStatusCode();
        var text = await data.Content.ReadAsStringAsync();
        Assert.Contains("\"Table\":\"abaMdeFarben\"", text);
        Assert.Contains("#FF0000", text);
    }

    [Fact]
    public async Task Only_rows_changed_after_the_bookmark_are_handed_out()
    {
        var bookmark = await server.Client.PostAsJsonAsync($"api/datasync/{ServerFixture.Conn}/Bookmark", Request);
        var since = JsonDocument.Parse(await bookmark.Content.ReadAsStringAsync()).RootElement.GetProperty("bookmark").GetInt64();
        using (var conn = server.Connection.GetDbConnection())
        {
            conn.Open();
            using var cmd = conn.CreateCommand();
            cmd.CommandText = "insert into abaMdeFarben (ID, FarbeId, Bezeichnung, FarbeIdHex) values (2, 65280, 'Gruen', '#00FF00')";
            cmd.ExecuteNonQuery();
        }

        var data = await server.Client.PostAsJsonAsync($"api/datasync/{ServerFixture.Conn}/Data", new { AppName = "belnetor.mde.next", AppVersion = "1.0", Bookmark = since });
        var text = await data.Content.ReadAsStringAsync();
        Assert.Contains("#00FF00", text);
        Assert.DoesNotContain("#FF0000", text);
    }
}
