/*
 * Sends typed queries to api/mdeapp/Get. The type identifier chooses the table and
 * RequestParameters carry the filter values. One test reads pallet-carrier rows and checks that an
 * unknown type gives 400 Bad Request. The other asks for batch stock with two different release
 * statuses.
 */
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
        // The with expression on the anonymous object changes only TypeIdentifier. The value x, y
        // matches no known type.
        var unknown = await server.Client.PostAsJsonAsync($"api/mdeapp/Get/{ServerFixture.Conn}", request with { TypeIdentifier = "x, y" });
        Assert.Equal(HttpStatusCode.BadRequest, unknown.StatusCode);
    }

    [Fact]
    public async Task Batch_stock_asked_with_a_release_status_holds_only_batches_of_that_status()
    {
        // Batch C-1 of A-100 (8 on bin 11) is released (status 3).
        async Task<string[]> Chargen(int status)
        {
            var request = new { AppName = "MdeNext", TypeIdentifier = "belnetor.Mde.Next.Data, belnetor.Mde.Next.Data.ChargeBestandItem",
                RequestParameters = new Dictionary<string, object> { ["Mandant"] = 1, ["Artikel"] = "A-100", ["AuspraegungId"] = 0, ["PlatzId"] = 11, ["FreigabeStatus"] = status } };
            var response = await server.Client.PostAsJsonAsync($"api/mdeapp/Get/{ServerFixture.Conn}", request);
            var rows = await response.EnsureSuccessStatusCode().Content.ReadFromJsonAsync<JsonElement>();
            return rows.EnumerateArray().Select(r => r.GetProperty("charge").GetString()!).ToArray();
        }

        // Status 1 matches no batch on bin 11, while status 3 gives C-1 alone.
        Assert.Empty(await Chargen(1));
        Assert.Equal(new[] { "C-1" }, await Chargen(3));
    }
}
