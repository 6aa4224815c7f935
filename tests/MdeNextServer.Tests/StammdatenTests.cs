using System.Net.Http.Json;
using System.Text.Json;

namespace MdeNextServer.Tests;

[Collection("server")]
public class StammdatenTests(ServerFixture server)
{
    [Fact]
    public async Task Employees_colours_workstations_and_load_carriers_are_listed()
    {
        var mitarbeiter = await server.Client.GetFromJsonAsync<JsonElement>($"api/Mitarbeiter/{ServerFixture.Conn}?userName=mde1");
        Assert.Equal("4711", mitarbeiter[0].GetProperty("nummer").GetString());
        var farben = await server.Client.GetFromJsonAsync<JsonElement>($"api/MdeFarben/get/{ServerFixture.Conn}");
        Assert.Equal("#FF0000", farben[0].GetProperty("farbeIdHex").GetString());
        var plaetze = await server.Client.GetFromJsonAsync<JsonElement>($"api/MdeArbeitsplaetze/{ServerFixture.Conn}");
        Assert.Equal("AP1", plaetze[0].GetProperty("arbeitsplatz").GetString());
        var ladungstraeger = await server.Client.GetFromJsonAsync<JsonElement>($"api/Ladungstraeger/{ServerFixture.Conn}");
        Assert.Equal("EUR", ladungstraeger[0].GetProperty("ladungstraeger").GetString());
    }
}
