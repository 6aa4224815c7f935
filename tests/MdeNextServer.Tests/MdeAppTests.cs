using System.Net;
using System.Net.Http.Json;
using System.Text.Json;

namespace MdeNextServer.Tests;

[Collection("server")]
public class MdeAppTests(ServerFixture server)
{
    [Fact]
    public async Task Typed_query_picks_the_table_by_type_identifier_and_refuses_an_unknown_type()
    {
        // As BaseData.Get sends it: "assembly name, full type name" and the Mandant of AddMandant.
        var request = new { AppName = "MdeNext", TypeIdentifier = "belnetor.Mde.Next.Data, belnetor.Mde.Next.Data.LadungstraegerItem", RequestParameters = new { Mandant = 1 } };
        var response = await server.Client.PostAsJsonAsync($"api/mdeapp/Get/{ServerFixture.Conn}", request);
        var rows = await response.EnsureSuccessStatusCode().Content.ReadFromJsonAsync<JsonElement>();
        Assert.Equal("EUR", rows[0].GetProperty("ladungstraeger").GetString());
        var unknown = await server.Client.PostAsJsonAsync($"api/mdeapp/Get/{ServerFixture.Conn}", request with { TypeIdentifier = "x, y" });
        Assert.Equal(HttpStatusCode.BadRequest, unknown.StatusCode);
    }
}
