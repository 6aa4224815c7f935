/*
 * Checks the server's connection registry: adding, listing and deleting a named connection through
 * api/connections. It also reads the global connection and checks that an unknown connection name
 * is rejected.
 */
using System.Net;
using System.Net.Http.Json;
using System.Text.Json;
using belnetor.Data;

namespace MdeNextServer.Tests;

[Collection("server")]
public class ConnectionsTests(ServerFixture server)
{
    [Fact]
    public async Task Connections_are_added_listed_and_deleted_in_the_global_database()
    {
        // Database and ManId are changed on the connection taken from the fixture. The listed name
        // zweite_2 joins the two with an underscore.
        var other = server.Connection;
        other.Database = "zweite";
        other.ManId = 2;
        (await server.Client.PostAsJsonAsync("api/connections/Add", other)).EnsureSuccessStatusCode();

        var names = (await server.Client.GetFromJsonAsync<List<DataConnection>>("api/connections")).Select(c => c.Name).ToList();
        Assert.Contains("zweite_2", names);
        Assert.Contains(ServerFixture.Conn, names);
        // Written encrypted to abaSysConfig, so a fresh read of the global database gives it back.
        Assert.Contains(DataConnectionProvider.Get(server.Connection.GetDbConnection()), c => c.Name == "zweite_2");

        (await server.Client.DeleteAsync("api/connections/zweite_2/Delete")).EnsureSuccessStatusCode();
        names = (await server.Client.GetFromJsonAsync<List<DataConnection>>("api/connections")).Select(c => c.Name).ToList();
        Assert.DoesNotContain("zweite_2", names);
        // A fresh read from the global database confirms that the delete reached storage, not only
        // the server's list.
        Assert.DoesNotContain(DataConnectionProvider.Get(server.Connection.GetDbConnection()), c => c.Name == "zweite_2");
    }

    [Fact]
    public void The_global_connection_is_kept_in_the_file_beside_the_server()
    {
        var global = DataConnectionProvider.GetGlobalConnection();
        // The global connection's server is the fixture's data folder.
        Assert.Equal(server.DataDir, global.Server);
        Assert.Equal("belnetor", global.Database);
    }

    [Fact]
    public async Task An_unknown_connection_name_is_an_error()
    {
        // gibtsnicht_9 is not registered, so the colour endpoint must not answer with success.
        var response = await server.Client.GetAsync("api/mdefarben/get/gibtsnicht_9");
        Assert.False(response.IsSuccessStatusCode);
    }
}
