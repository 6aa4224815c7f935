/*
 * Calls the running test server over HTTP and reads the JSON answers as JsonElement. The areas
 * covered are article lookup, search and memo, stock per bin, pallets, analysis characteristics,
 * batches, serial numbers, pictures and input parsing. All tests in the server collection share
 * one ServerFixture and use its Client, Conn name, Connection and DataDir. They rely on rows the
 * fixture has seeded, such as article A-100 and bins 10 and 11. Writes are checked by opening a
 * separate connection to the same database.
 */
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

        // The search text SCHRAUBE is in upper case while the description is Schraube M6, so the
        // match must not depend on case.
        var found = await server.Client.GetFromJsonAsync<JsonElement>($"api/Artikel/search/{ServerFixture.Conn}?Page=1&PageSize=10&Search=SCHRAUBE");
        Assert.Contains(found.GetProperty("items").EnumerateArray(), a => a.GetProperty("artikelnummer").GetString() == "A-100");

        (await server.Client.PostAsJsonAsync($"api/Artikel/updateMemo/{ServerFixture.Conn}?artikel=A-100", "geprüft")).EnsureSuccessStatusCode();
        // The memo was posted as a bare JSON string body. USER_MdeMemo is read directly to show it
        // was stored.
        using var conn = server.Connection.GetDbConnection();
        conn.Open();
        using var cmd = conn.CreateCommand();
        cmd.CommandText = "select USER_MdeMemo from ELBELORArtikel where Mandant = 1 and Artikelnummer = 'A-100'";
        Assert.Equal("geprüft", cmd.ExecuteScalar());
    }

    [Fact]
    public async Task Stock_is_read_per_article_and_bin()
    {
        // With platzId=10 only bin 10 is asked for. The answer is an object keyed by bin short
        // name, here HL-01.
        var bestand = await server.Client.GetFromJsonAsync<JsonElement>($"api/Lagerbestand/get/{ServerFixture.Conn}?artikel=A-100&auspraegungId=0&platzId=10");
        // One entry per bin, keyed by its short name.
        Assert.Equal(40m, bestand.GetProperty("HL-01").GetProperty("bestand").GetDecimal());
        var alle = await server.Client.GetFromJsonAsync<JsonElement>($"api/Lagerbestand/get/{ServerFixture.Conn}?artikel=A-100&auspraegungId=0");
        // Bin 11: 7 plain, 8 of batch C-1, serial numbers SN-1 and SN-2.
        Assert.Equal(17m, alle.GetProperty("HL-02").GetProperty("bestand").GetDecimal());
        // seriennummern on HL-02 lists the two serial numbers SN-1 and SN-2.
        Assert.Equal(2, alle.GetProperty("HL-02").GetProperty("seriennummern").GetArrayLength());

        // A pallet (NVE) with its positions, read through the procedure abaProcMdeGetPalette.
        var palette = await server.Client.GetFromJsonAsync<JsonElement>($"api/Paletten/Get/{ServerFixture.Conn}?versandeinheit=3400001&belegjahr=2026");
        // The first position of the first pallet holds 12 in the base unit.
        Assert.Equal(12m, palette[0].GetProperty("positionen")[0].GetProperty("mengeBasis").GetDecimal());
        // Pallet stock for the same article on bin 10 returns pallet 3400001 with 12, the same
        // quantity as its position above.
        var palettenBestand = await server.Client.GetFromJsonAsync<JsonElement>($"api/Paletten/GetBestand/{ServerFixture.Conn}?artikelnummer=A-100&auspraegungId=0&platzId=10&mengeart=0");
        Assert.Equal(3400001, palettenBestand[0].GetProperty("versandeinheit").GetInt64());
        Assert.Equal(12m, palettenBestand[0].GetProperty("bestand").GetDecimal());

        var platz = await server.Client.GetFromJsonAsync<JsonElement>($"api/Lagerplatz/{ServerFixture.Conn}?platzId=10");
        Assert.Equal("HL-01", platz.GetProperty("kurzbezeichnung").GetString());
    }

    [Fact]
    public async Task The_analysis_characteristics_of_an_article_come_with_their_master_record()
    {
        // Exactly one characteristic is expected. It has target value 30, and its nested master
        // record carries the description.
        var merkmale = await server.Client.GetFromJsonAsync<JsonElement>($"api/artikelanalysen/{ServerFixture.Conn}?artikelnummer=A-100&auspraegungId=0");
        var merkmal = Assert.Single(merkmale.EnumerateArray());
        Assert.Equal(30m, merkmal.GetProperty("sollwertNum").GetDecimal());
        Assert.Equal("Länge mm", merkmal.GetProperty("analysenMerkmaleItem").GetProperty("bezeichnung").GetString());
    }

    [Fact]
    public async Task Batches_and_serial_numbers_are_found_in_stock()
    {
        // Batch C-1 on bin 11 holds 8, the same 8 counted in the HL-02 total of 17.
        var charge = await server.Client.GetFromJsonAsync<JsonElement>($"api/Chargen/chargenbestand/{ServerFixture.Conn}?platzId=11&artikelnummer=A-100&auspraegungId=0&chargenummer=C-1");
        Assert.Equal(8m, charge.GetProperty("bestand").GetDecimal());
        Assert.Equal(new DateTime(2027, 6, 30), charge.GetProperty("verfallsdatum").GetDateTime());

        // SN-2 is in stock and SN-9 is not. The endpoint answers with a bare boolean.
        Assert.True(await server.Client.GetFromJsonAsync<bool>($"api/Seriennummer/inbestand/{ServerFixture.Conn}?artikel=A-100&auspraegungId=0&serienNummer=SN-2"));
        Assert.False(await server.Client.GetFromJsonAsync<bool>($"api/Seriennummer/inbestand/{ServerFixture.Conn}?artikel=A-100&auspraegungId=0&serienNummer=SN-9"));
        // The paged serial-number stock for bin 11 returns both numbers on the first page of ten.
        var serien = await server.Client.GetFromJsonAsync<JsonElement>($"api/Seriennummer/getbestand/{ServerFixture.Conn}?platzId=11&artikel=A-100&auspraegungId=0&page=1&pagesize=10");
        Assert.Equal(2, serien.GetArrayLength());
    }

    [Fact]
    public async Task The_pictures_of_an_article_are_read_from_the_files_its_collection_names()
    {
        // The file goes into the fixture's data folder. Its path is then stored as Quelle of a
        // collection row with Typ 2, key A-100 and second key 0.
        var file = Path.Combine(server.DataDir, "a100.png");
        File.WriteAllBytes(file, new byte[] { 0x89, 0x50, 0x4E, 0x47 });
        using (var conn = server.Connection.GetDbConnection())
        {
            conn.Open();
            using var cmd = conn.CreateCommand();
            cmd.CommandText = $"insert into ELBELORSammelmappen (Mandant, Typ, Schluessel, Schluessel2, Titel, Quelle) values (1, 2, 'A-100', '0', 'Foto', '{file}')";
            cmd.ExecuteNonQuery();
        }

        var bilder = await server.Client.GetFromJsonAsync<JsonElement>($"api/Artikel/pictures/{ServerFixture.Conn}?artikel=A-100&auspraegungId=0");
        var bild = Assert.Single(bilder.EnumerateArray());
        Assert.Equal("Foto", bild.GetProperty("titel").GetString());
        // The picture comes back base64-encoded in bild and must equal the four bytes written to
        // the file.
        Assert.Equal(new byte[] { 0x89, 0x50, 0x4E, 0x47 }, bild.GetProperty("bild").GetBytesFromBase64());
    }

    [Fact]
    public async Task An_input_is_resolved_by_the_procedure_of_its_field_and_field_names_stay_identifiers()
    {
        // The field Artikel selects the resolving procedure. The scanned input must resolve to
        // article A-100 in the returned dictionary.
        var result = await server.Client.GetFromJsonAsync<Dictionary<string, string>>($"api/Input/ParseInput/{ServerFixture.Conn}?field=Artikel&input=4000000000017");
        Assert.Equal("A-100", result["Artikelnummer"]);

        // The field becomes part of the procedure name; anything but letters, digits and '_' is refused.
        await Assert.ThrowsAnyAsync<Exception>(() => server.Client.GetStringAsync($"api/Input/ParseInput/{ServerFixture.Conn}?field=Artikel;drop&input=x"));
    }
}
