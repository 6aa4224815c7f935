/*
 * Queries count list 77. It checks which bins belong to it, which positions were counted on bin
 * 10, and what the bin search returns when limited to that list. Bin 10 belongs to it and bin 11
 * does not, so the empty search returns bin 10 alone.
 */
using System.Net.Http.Json;
using System.Text.Json;

namespace MdeNextServer.Tests;

[Collection("server")]
public class InventurTests(ServerFixture server)
{
    [Fact]
    public async Task The_bins_of_a_count_list_and_their_counted_positions_are_known()
    {
        Assert.True(await server.Client.GetFromJsonAsync<bool>($"api/IVBelege/LagerplatzDefined/{ServerFixture.Conn}/77/10"));
        Assert.False(await server.Client.GetFromJsonAsync<bool>($"api/IVBelege/LagerplatzDefined/{ServerFixture.Conn}/77/11"));

        var positionen = await server.Client.GetFromJsonAsync<JsonElement>($"api/IVBelege/PlatzPositionen/{ServerFixture.Conn}/77/10");
        Assert.Contains(positionen.EnumerateArray(), p => p.GetProperty("artikelnummer").GetString() == "A-100");

        var plaetze = await server.Client.GetFromJsonAsync<JsonElement>($"api/Lagerplatz/search/inventur/{ServerFixture.Conn}/77?Page=1&PageSize=10&Search=");
        Assert.Equal(10, Assert.Single(plaetze.GetProperty("items").EnumerateArray()).GetProperty("platzID").GetInt32());
    }
}
