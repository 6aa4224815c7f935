/*
 * Posts the PositionSpeichern event for document type WE to processevent and reads back the list
 * of messages from the event procedure. Input 8 yields an error message that starts with the
 * quantity. Input 2 yields a list whose first entry is JSON null.
 */
using System.Net.Http.Json;
using System.Text.Json;

namespace MdeNextServer.Tests;

[Collection("server")]
public class BelegartEventsTests(ServerFixture server)
{
    [Fact]
    public async Task The_event_procedure_of_the_document_type_gets_the_request_values_by_parameter_name()
    {
        var request = new { EventName = "PositionSpeichern", Mandant = 1, Kennzeichen = "WE", Artikelnummer = "A-100", Input = "8" };
        var response = await server.Client.PostAsJsonAsync($"api/BelegartEvents/processevent/{ServerFixture.Conn}", request);
        var messages = JsonDocument.Parse(await response.Content.ReadAsStringAsync()).RootElement;
        Assert.Equal("Error", messages[0].GetProperty("type").GetString());
        // The quantity from Input appears at the start of the message text, which shows the
        // procedure received the request value.
        Assert.StartsWith("Menge 8", messages[0].GetProperty("message").GetString());

        response = await server.Client.PostAsJsonAsync($"api/BelegartEvents/processevent/{ServerFixture.Conn}", new { EventName = "PositionSpeichern", Mandant = 1, Kennzeichen = "WE", Artikelnummer = "A-100", Input = "2" });
        Assert.Equal(JsonValueKind.Null, JsonDocument.Parse(await response.Content.ReadAsStringAsync()).RootElement[0].ValueKind);
    }
}
