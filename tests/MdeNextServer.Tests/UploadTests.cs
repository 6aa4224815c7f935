/*
 * Posts offline-captured data and reads it back. One test sends a single combined upload of
 * documents, their positions and scanned positions. The other inserts and deletes scanned
 * positions of one Versandeinheit. Each test uses its own machine id and Versandeinheit, which
 * keeps the rows of the two tests apart in the shared database.
 */
using System.Net.Http.Json;

namespace MdeNextServer.Tests;

[Collection("server")]
public class UploadTests(ServerFixture server)
{
    [Fact]
    public async Task Offline_documents_and_scanned_positions_are_stored_in_one_upload()
    {
        var upload = new
        {
            MdeBelege = new[] { new { Mandant = 1, MachineID = "DEV2", SessionID = 3, MdeBelID = 7001L, MdeBelegkennzeichen = "WE", MdeErfasser = "mde1", IstSollBeleg = 0 } },
            MdePositionen = new[] { new { Mandant = 1, MachineID = "DEV2", SessionID = 3, MdeBelID = 7001L, MdeBelPosID = 1, Artikelnummer = "A-100", AuspraegungID = 0, Menge = 4m, MengeBasis = 4m } },
            GescanntePositionen = new[] { new { Mandant = 1, MachineID = "DEV2", Versandeinheit = 3001L, Belegjahr = 2026, Artikelnummer = "A-100", AuspraegungID = 0, MengeBasis = 2m } }
        };
        (await server.Client.PostAsJsonAsync($"api/upload/{ServerFixture.Conn}", upload)).EnsureSuccessStatusCode();

        // The stored document position is checked directly in the database, through a fresh
        // connection from the fixture.
        using var conn = server.Connection.GetDbConnection();
        conn.Open();
        using var cmd = conn.CreateCommand();
        cmd.CommandText = "select Menge from abaMdeBelegePositionen where MachineID = 'DEV2' and MdeBelID = 7001";
        Assert.Equal(4m, Convert.ToDecimal(cmd.ExecuteScalar()));
        // The scanned position is read back through the API by Versandeinheit 3001 and year 2026,
        // and it arrives as loosely typed rows.
        var scanned = await server.Client.GetFromJsonAsync<List<Dictionary<string, object>>>($"api/GescanntePositionen/getForVersandeinheit/{ServerFixture.Conn}?versandeinheit=3001&belegjahr=2026");
        Assert.Single(scanned);
    }

    [Fact]
    public async Task Scanned_positions_of_a_document_are_inserted_and_deleted()
    {
        var position = new { Mandant = 1, MachineID = "DEV3", MdeBelID = 42L, MdeBelPosID = 1, Versandeinheit = 3002L, Belegjahr = 2026, Artikelnummer = "A-100", AuspraegungID = 0, MengeBasis = 1m };
        (await server.Client.PostAsJsonAsync($"api/GescanntePositionen/insert/{ServerFixture.Conn}", new[] { position })).EnsureSuccessStatusCode();
        var url = $"api/GescanntePositionen/getForVersandeinheit/{ServerFixture.Conn}?versandeinheit=3002&belegjahr=2026";
        Assert.Single(await server.Client.GetFromJsonAsync<List<Dictionary<string, object>>>(url));

        (await server.Client.PostAsJsonAsync($"api/GescanntePositionen/deletebeleg/{ServerFixture.Conn}", position)).EnsureSuccessStatusCode();
        // deletebeleg takes the same position object as the insert. After it runs, the list for
        // Versandeinheit 3002 in 2026 is empty.
        Assert.Empty(await server.Client.GetFromJsonAsync<List<Dictionary<string, object>>>(url));
    }
}
