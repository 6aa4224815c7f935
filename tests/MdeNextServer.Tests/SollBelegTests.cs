/*
 * Exercises target documents through the MdeSollBeleg, MdeData and Vorgang endpoints. The tests
 * lock and release a document per user, load it with its positions, ask the procedure for the next
 * position, list open documents, and build new documents from a bill of materials or from a sales
 * order. Most calls address document 1001 of machine SERVER in session 1 through a shared query
 * key. Every test that takes a lock releases it again, because all tests share one database and a
 * leftover lock would hide the document from other users in the listing test.
 */
using System.Net;
using System.Net.Http.Json;
using System.Text.Json;

namespace MdeNextServer.Tests;

[Collection("server")]
public class SollBelegTests(ServerFixture server)
{
    /// <summary>
    /// Session, machine and document id together identify the target document, and every lock,
    /// status and load call appends this key.
    /// </summary>
    private const string Key = "sessionId=1&machineId=SERVER&mdeBelId=1001";

    [Fact]
    public async Task A_target_document_is_locked_for_one_user_and_released_again()
    {
        (await server.Client.PostAsync($"api/MdeSollBeleg/lockBeleg/{ServerFixture.Conn}?{Key}&user=mde1", null)).EnsureSuccessStatusCode();
        (await server.Client.PostAsync($"api/MdeSollBeleg/lockBelegposition/{ServerFixture.Conn}?{Key}&mdeBelPosId=1&user=mde1", null)).EnsureSuccessStatusCode();

        // Locked by mde1: another user is refused (ReadOnlyException), mde1 sees its lock per position.
        Assert.False((await server.Client.PostAsync($"api/MdeSollBeleg/lockBeleg/{ServerFixture.Conn}?{Key}&user=mde2", null)).IsSuccessStatusCode);
        // Status comes back per position, and inBearbeitung names the user holding that position's
        // lock.
        var positions = await server.Client.GetFromJsonAsync<JsonElement>($"api/MdeSollBeleg/getsollbelegpositionsstatus/{ServerFixture.Conn}?{Key}&user=mde1");
        // After mde1 releases, mde2 can take the lock, and mde2 must release it again so later
        // tests find the document free.
        Assert.Equal("mde1", positions.EnumerateArray().First(p => p.GetProperty("mdeBelPosID").GetInt32() == 1).GetProperty("inBearbeitung").GetString());

        (await server.Client.PostAsync($"api/MdeSollBeleg/relieseBeleg/{ServerFixture.Conn}?{Key}&user=mde1", null)).EnsureSuccessStatusCode();
        (await server.Client.PostAsync($"api/MdeSollBeleg/lockBeleg/{ServerFixture.Conn}?{Key}&user=mde2", null)).EnsureSuccessStatusCode();
        (await server.Client.PostAsync($"api/MdeSollBeleg/relieseBeleg/{ServerFixture.Conn}?{Key}&user=mde2", null)).EnsureSuccessStatusCode();
    }

    [Fact]
    public async Task A_target_document_is_loaded_with_its_positions()
    {
        // isSollBelegExist answers a bare JSON boolean for the key.
        Assert.True(await server.Client.GetFromJsonAsync<bool>($"api/MdeSollBeleg/isSollBelegExist/{ServerFixture.Conn}?{Key}"));
        // The document comes back with its positions nested under positionen. The seeded one
        // carries reference B-1001 and two positions.
        var beleg = await server.Client.GetFromJsonAsync<JsonElement>($"api/MdeData/GetSollBeleg/{ServerFixture.Conn}?{Key}");
        Assert.Equal("B-1001", beleg.GetProperty("referenznummer").GetString());
        Assert.Equal(2, beleg.GetProperty("positionen").GetArrayLength());
    }

    [Fact]
    public async Task The_next_position_to_pick_comes_from_the_procedure()
    {
        // The request names the scanning device DEV1 separately from the machine that owns the
        // target document, SERVER, together with the article and variant to pick.
        var request = new { Mandant = 1, MachineID = "DEV1", SollBelegMachineId = "SERVER", SollBelegMdeBelId = 1001L, Artikelnummer = "A-100", AuspraegungID = 0, MdeErfasser = "mde1", MdeKennzeichen = "WE" };
        var response = await server.Client.PostAsJsonAsync($"api/MdeSollBeleg/nextsollposition/{ServerFixture.Conn}", request);
        // The answer is an array of candidate positions. The first one is position 1, with short
        // name HL-01.
        var next = JsonDocument.Parse(await response.Content.ReadAsStringAsync()).RootElement;
        Assert.Equal(1, next[0].GetProperty("mdeBelPosID").GetInt32());
        Assert.Equal("HL-01", next[0].GetProperty("kurzbezeichnung").GetString());
    }

    [Fact]
    public async Task Open_target_documents_are_listed_without_those_locked_by_others()
    {
        // The user parameter is left open at the end so the same address serves both mde3 and
        // mde4.
        var list = $"api/MdeData/SollBelege/{ServerFixture.Conn}?mdeBelegKennzeichen=WE&user=";
        // Before any lock, mde3 sees B-1001 in feld2, and the count endpoint reports one open WE
        // document.
        Assert.Contains((await server.Client.GetFromJsonAsync<JsonElement>(list + "mde3")).EnumerateArray(), b => b.GetProperty("feld2").GetString() == "B-1001");
        var anzahl = await server.Client.GetFromJsonAsync<JsonElement>($"api/MdeData/SollBelegeAnzahl/{ServerFixture.Conn}?mdeBelegarten=WE&user=mde3");
        Assert.Equal(1, anzahl[0].GetProperty("anzahl").GetInt32());

        (await server.Client.PostAsync($"api/MdeSollBeleg/lockBeleg/{ServerFixture.Conn}?{Key}&user=mde3", null)).EnsureSuccessStatusCode();
        // Once mde3 holds the lock, mde4 gets an empty list while mde3 still sees its document.
        // This relies on 1001 being the only open WE document, which the count of 1 above
        // confirms.
        Assert.Empty((await server.Client.GetFromJsonAsync<JsonElement>(list + "mde4")).EnumerateArray());
        Assert.Single((await server.Client.GetFromJsonAsync<JsonElement>(list + "mde3")).EnumerateArray());
        (await server.Client.PostAsync($"api/MdeSollBeleg/relieseBeleg/{ServerFixture.Conn}?{Key}&user=mde3", null)).EnsureSuccessStatusCode();
    }

    [Fact]
    public async Task A_target_document_is_built_from_the_bill_of_materials()
    {
        // The document is built for 3 of B-200 in variant 1. Its single position, A-100, comes
        // back with base quantity 6, which is 3 times a bill quantity of 2.
        var beleg = await server.Client.GetFromJsonAsync<JsonElement>($"api/MdeSollBeleg/GetStuecklistenSollBeleg/{ServerFixture.Conn}?artikel=B-200&auspraegungId=1&belegkennzeichen=WE&menge=3");
        var position = Assert.Single(beleg.GetProperty("positionen").EnumerateArray());
        Assert.Equal("A-100", position.GetProperty("artikelnummer").GetString());
        Assert.Equal(6m, position.GetProperty("mengeBasis").GetDecimal());
    }

    [Fact]
    public async Task A_target_document_is_built_from_the_open_quantities_of_a_sales_order()
    {
        // Vorgang/get reads one sales process by area and id. The search call pages through
        // processes by text and returns its matches under items.
        var vorgang = await server.Client.GetFromJsonAsync<JsonElement>($"api/Vorgang/get/{ServerFixture.Conn}?bereich=VK&vorId=801");
        Assert.Equal("Kunde Nord", vorgang.GetProperty("ktoMatchcode").GetString());
        var gefunden = await server.Client.GetFromJsonAsync<JsonElement>($"api/Vorgang/search/{ServerFixture.Conn}?bereich=VK&Page=1&PageSize=10&Search=Nord");
        Assert.Contains(gefunden.GetProperty("items").EnumerateArray(), v => v.GetProperty("empfaenger").GetString() == "D10001");

        // The path carries the area, the document code, the recipient, process id 801 and a last
        // value of 30.
        var beleg = await server.Client.GetFromJsonAsync<JsonElement>($"api/MdeSollBeleg/GetAbfVorgangSollBeleg/{ServerFixture.Conn}/VK/WE/D10001/801/30");
        // The built document keeps the id of the process it came from.
        Assert.Equal(801, beleg.GetProperty("vorgangID").GetInt32());
        // 5 ordered, 1 delivered.
        Assert.Equal(4m, Assert.Single(beleg.GetProperty("positionen").EnumerateArray()).GetProperty("mengeBasis").GetDecimal());
    }
}
