/*
 * Registers device DEV1, records a use of it by user mde1 for document type WE, and checks the
 * list of used devices. A second test updates an MDE user and reads the stored Standort directly
 * from abaMdeUser.
 */
using System.Net.Http.Json;
using System.Text.Json;

namespace MdeNextServer.Tests;

[Collection("server")]
public class GeraeteTests(ServerFixture server)
{
    [Fact]
    public async Task A_device_registers_and_its_last_use_is_listed()
    {
        (await server.Client.PostAsJsonAsync($"api/MdeGeraete/save/{ServerFixture.Conn}", new { MachineID = "DEV1", AppName = "belnetor.mde.next", AppVersion = "1.0.0" })).EnsureSuccessStatusCode();
        (await server.Client.PostAsync($"api/MdeGeraete/refreshusagedetails/{ServerFixture.Conn}?machineId=DEV1&appName=belnetor.mde.next&mdeUser=mde1&mdeBelegart=WE", null)).EnsureSuccessStatusCode();

        // Filtering by user and document type returns DEV1 with bearbeiter mde1, the values passed
        // to refreshusagedetails.
        var used = await server.Client.GetFromJsonAsync<JsonElement>($"api/MdeGeraete/GetUsedMdeDevices/{ServerFixture.Conn}?mdeUser=mde1&mdeBelegart=WE");
        Assert.Equal("DEV1", used[0].GetProperty("machineID").GetString());
        Assert.Equal("mde1", used[0].GetProperty("bearbeiter").GetString());
    }

    [Fact]
    public async Task An_mde_user_is_updated()
    {
        var user = new { UserName = "mde1", Description = "Lager 1", Mitarbeiternummer = "4711", Aktiv = -1, Standort = "Halle 2" };
        (await server.Client.PostAsJsonAsync($"api/MdeUser/update/{ServerFixture.Conn}", user)).EnsureSuccessStatusCode();

        using var conn = server.Connection.GetDbConnection();
        conn.Open();
        using var cmd = conn.CreateCommand();
        // Standort is read back from the table to show that the update reached the database.
        cmd.CommandText = "select Standort from abaMdeUser where UserName = 'mde1'";
        Assert.Equal("Halle 2", cmd.ExecuteScalar());
    }
}
