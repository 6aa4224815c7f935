/*
 * Lists the scales and asks for the weighing config of scale 1 for device DEV1, checking the
 * values seeded for that scale.
 */
using System.Net.Http.Json;
using System.Text.Json;

namespace MdeNextServer.Tests;

[Collection("server")]
public class WaageTests(ServerFixture server)
{
    [Fact]
    public async Task Scales_are_listed_and_a_device_gets_the_config_of_its_scale()
    {
        var waagen = await server.Client.GetFromJsonAsync<JsonElement>($"api/Waage/{ServerFixture.Conn}");
        Assert.Equal("Waage WE", waagen[0].GetProperty("Waage").GetString());

        // The request and the answer carry public fields, which the server's JSON options include.
        var response = await server.Client.PostAsJsonAsync("api/Waage/config",
            new { connectionName = ServerFixture.Conn, machineId = "DEV1", waageId = 1, weightRequired = 2.5m });
        // The answer is read as raw JSON and checked under the camel-case names maxWeight,
        // massUnit and waageId.
        var config = JsonDocument.Parse(await response.Content.ReadAsStringAsync()).RootElement;
        Assert.Equal(60m, config.GetProperty("maxWeight").GetDecimal());
        Assert.Equal("kg", config.GetProperty("massUnit").GetString());
        Assert.Equal(1, config.GetProperty("waageId").GetInt32());
    }
}
