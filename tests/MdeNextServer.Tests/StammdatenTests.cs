/*
 * Reads master data in one test: employees, a scanned badge, colours, workstations, load carriers,
 * a company property and reservations. Each result is checked against seeded values.
 */
using System.Net.Http.Json;
using System.Text.Json;

namespace MdeNextServer.Tests;

[Collection("server")]
public class StammdatenTests(ServerFixture server)
{
    [Fact]
    public async Task Employees_colours_workstations_load_carriers_company_data_and_reservations_are_listed()
    {
        var mitarbeiter = await server.Client.GetFromJsonAsync<JsonElement>($"api/Mitarbeiter/{ServerFixture.Conn}?userName=mde1");
        Assert.Equal("4711", mitarbeiter[0].GetProperty("nummer").GetString());
        // SRV-22: the badge as scanned (stored as K-4711) finds the employee
        var karte = await server.Client.PostAsJsonAsync($"api/mitarbeiter/getmitarbeiter/{ServerFixture.Conn}?nummer=", new[] { "K-4711" });
        // The badge lookup is a POST whose body is an array of scanned codes, with the nummer
        // query left empty. It answers a single object, not a list.
        Assert.Equal("4711", (await karte.Content.ReadFromJsonAsync<JsonElement>()).GetProperty("nummer").GetString());
        var farben = await server.Client.GetFromJsonAsync<JsonElement>($"api/MdeFarben/get/{ServerFixture.Conn}");
        Assert.Equal("#FF0000", farben[0].GetProperty("farbeIdHex").GetString());
        var plaetze = await server.Client.GetFromJsonAsync<JsonElement>($"api/MdeArbeitsplaetze/{ServerFixture.Conn}");
        Assert.Equal("AP1", plaetze[0].GetProperty("arbeitsplatz").GetString());
        var ladungstraeger = await server.Client.GetFromJsonAsync<JsonElement>($"api/Ladungstraeger/{ServerFixture.Conn}");
        Assert.Equal("EUR", ladungstraeger[0].GetProperty("ladungstraeger").GetString());
        // A company property is read by its numeric key and comes back as a single object with the
        // value under wert.
        var mandant = await server.Client.GetFromJsonAsync<JsonElement>($"api/Mandanten/{ServerFixture.Conn}?eigenschaft=1001");
        Assert.Equal("Muster GmbH", mandant.GetProperty("wert").GetString());
        var reservierungen = await server.Client.GetFromJsonAsync<JsonElement>($"api/Reservierungen/{ServerFixture.Conn}?artikel=A-100&auspraegungId=0&platzId=10");
        // Reservations are filtered by article, variant and place id 10, and the seeded
        // reservation holds base quantity 6.
        Assert.Equal(6m, reservierungen[0].GetProperty("mengeBasis").GetDecimal());
    }
}
