/*
 * Lists the articles of document type WE and then exercises the user-favourite endpoints. The same
 * favourite is posted twice and the first returned ID is deleted. A direct read of
 * abaMdeBelegartenUserFavoriten then checks what is left.
 */
using System.Net.Http.Json;
using System.Text.Json;

namespace MdeNextServer.Tests;

[Collection("server")]
public class BelegartenTests(ServerFixture server)
{
    [Fact]
    public async Task Document_type_articles_are_listed_and_user_favourites_appended_and_deleted()
    {
        var artikel = await server.Client.GetFromJsonAsync<JsonElement>($"api/BelegartenArtikel/{ServerFixture.Conn}?kennzeichen=WE");
        // WE is expected to have exactly one article, with quantity proposal 10.
        Assert.Equal(10m, Assert.Single(artikel.EnumerateArray()).GetProperty("mengenvorschlag").GetDecimal());

        var favorit = new { Mandant = 1, Kennzeichen = "WE", UserName = "mde9", Typ = 0 };
        // Each post returns the new row's ID as an int, so posting the identical favourite twice
        // must create two rows.
        var first = await (await server.Client.PostAsJsonAsync($"api/BelegartenUserFavoriten/{ServerFixture.Conn}", favorit)).Content.ReadFromJsonAsync<int>();
        var second = await (await server.Client.PostAsJsonAsync($"api/BelegartenUserFavoriten/{ServerFixture.Conn}", favorit)).Content.ReadFromJsonAsync<int>();
        (await server.Client.PostAsJsonAsync($"api/BelegartenUserFavoriten/delete/{ServerFixture.Conn}", new { ID = first })).EnsureSuccessStatusCode();

        using var conn = server.Connection.GetDbConnection();
        conn.Open();
        using var cmd = conn.CreateCommand();
        cmd.CommandText = "select ID, SortierIndex from abaMdeBelegartenUserFavoriten where UserName = 'mde9'";
        using var reader = cmd.ExecuteReader();
        Assert.True(reader.Read());
        // Appended behind the first one, which is deleted again.
        Assert.Equal(second, Convert.ToInt32(reader[0]));
        // The remaining row keeps SortierIndex 2, so deleting the first favourite does not
        // renumber it.
        Assert.Equal(2, Convert.ToInt32(reader[1]));
        // No further row may remain for user mde9.
        Assert.False(reader.Read());
    }
}
