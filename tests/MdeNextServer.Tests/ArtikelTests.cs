using System.Net.Http.Json;
using System.Text.Json;

namespace MdeNextServer.Tests;

[Collection("server")]
public class ArtikelTests(ServerFixture server)
{
    [Fact]
    public async Task An_article_is_looked_up_searched_and_its_memo_updated()
    {
        var artikel = await server.Client.GetFromJsonAsync<JsonElement>($"api/Artikel/{ServerFixture.Conn}?artikel=A-100");
        Assert.Equal("Schraube M6", artikel.GetProperty("bezeichnung1").GetString());

        var found = await server.Client.GetFromJsonAsync<JsonElement>($"api/Artikel/search/{ServerFixture.Conn}?Page=1&PageSize=10&Search=SCHRAUBE");
        Assert.Contains(found.GetProperty("items").EnumerateArray(), a => a.GetProperty("artikelnummer").GetString() == "A-100");

        (await server.Client.PostAsJsonAsync($"api/Artikel/updateMemo/{ServerFixture.Conn}?artikel=A-100", "geprüft")).EnsureSuccessStatusCode();
        artikel = await server.Client.GetFromJsonAsync<JsonElement>($"api/Artikel/{ServerFixture.Conn}?artikel=A-100");
        Assert.Equal("geprüft", artikel.GetProperty("memo").GetString());
    }

    [Fact]
    public async Task Stock_is_read_per_article_and_bin()
    {
        var bestand = await server.Client.GetFromJsonAsync<JsonElement>($"api/Lagerbestand/get/{ServerFixture.Conn}?artikel=A-100&auspraegungId=0&platzId=10");
        Assert.Equal(40m, bestand.EnumerateArray().Sum(b => b.GetProperty("mengeBasis").GetDecimal()));

        var platz = await server.Client.GetFromJsonAsync<JsonElement>($"api/Lagerplatz/{ServerFixture.Conn}?platzId=10");
        Assert.Equal("HL-01", platz.GetProperty("kurzbezeichnung").GetString());
    }
}
