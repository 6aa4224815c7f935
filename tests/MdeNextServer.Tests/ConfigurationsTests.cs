/*
 * Saves a setting through api/configurations, saves it again with a new value, and reads it back
 * twice: alone by tree, token and property, and within the full list. The single hit in the list
 * shows that the second post overwrote the first instead of adding a row.
 */
using System.Net.Http.Json;
using belnetor.Data.Configuration;

namespace MdeNextServer.Tests;

[Collection("server")]
public class ConfigurationsTests(ServerFixture server)
{
    [Fact]
    public async Task A_setting_is_saved_read_back_and_overwritten()
    {
        var item = new ConfigItem { Tree = "mdenext", Token = "config", Property = "settings", Value = "v1" };
        (await server.Client.PostAsJsonAsync("api/configurations", item)).EnsureSuccessStatusCode();
        item.Value = "v2";
        (await server.Client.PostAsJsonAsync("api/configurations", item)).EnsureSuccessStatusCode();

        var read = await server.Client.GetFromJsonAsync<ConfigItem>("api/configurations/mdenext/config/settings");
        Assert.Equal("v2", read.Value);
        var all = await server.Client.GetFromJsonAsync<List<ConfigItem>>("api/configurations");
        Assert.Single(all, c => c.Tree == "mdenext" && c.Property == "settings");
    }
}
