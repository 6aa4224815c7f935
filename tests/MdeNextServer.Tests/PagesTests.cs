/*
 * Fetches the admin pages through the shared fixture client and checks their HTML for seeded
 * values: the global connection form, the connection list, the release board, and the fallback
 * page for an unknown address.
 */
namespace MdeNextServer.Tests;

[Collection("server")]
public class PagesTests(ServerFixture server)
{
    [Fact]
    public async Task The_admin_pages_render_the_global_connection_the_connections_and_the_release_board()
    {
        var root = await server.Client.GetStringAsync("/");
        Assert.Contains("Globale Verbindung", root);
        // The global connection form shows the database name the fixture attached as an input
        // value.
        Assert.Contains("value=\"belnetor\"", root);

        Assert.Contains(ServerFixture.Conn, await server.Client.GetStringAsync("/connections"));

        // Grid template: the open target document of the view abavwMdeBelegfreigabe, grouped by document type.
        var board = await server.Client.GetStringAsync("/mde_freigabe");
        Assert.Contains("Lieferant A", board);
        Assert.Contains("B-1001", board);
        Assert.Contains("background-color:#FF0000", board);
    }

    [Fact]
    public async Task An_unknown_address_shows_the_not_found_message()
    {
        var response = await server.Client.GetAsync("/no_such_page");
        // An unknown address still answers with a success status, so only the body shows that
        // nothing was found.
        response.EnsureSuccessStatusCode();
        Assert.Contains("Sorry, there's nothing at this address.", await response.Content.ReadAsStringAsync());
    }
}
