/*
 * Drives the production endpoints over HTTP against the seeded database: it starts time feedback
 * on order 9001, saves a feedback batch, asks whether a work step and a workstation are both
 * active, and sums a reported quantity. All tests share one database. The two feedback tests use
 * different employee numbers, 4711 and 4712, so neither test's Single assertion also sees the
 * other's row.
 */
using System.Net.Http.Json;
using System.Text.Json;

namespace MdeNextServer.Tests;

[Collection("server")]
public class ProduktionTests(ServerFixture server)
{
    [Fact]
    public async Task A_started_time_feedback_shows_as_running_on_its_production_order()
    {
        // The start sends no end time, and the order list is expected to report the feedback as
        // running.
        var start = new { Mandant = 1, ReferenzBelID = 9001, ReferenzBelPosID = 0, Typ = 0, Mitarbeiternummer = "4711", MachineID = "DEV1", MdeErfasserStart = "mde1", DatumZeitStart = DateTime.Now };
        (await server.Client.PostAsJsonAsync($"api/FaBelege/mdeRueckmeldungen/{ServerFixture.Conn}", start)).EnsureSuccessStatusCode();

        var fa = await server.Client.GetFromJsonAsync<JsonElement>($"api/FaBelege/GetFaBelegeZeits/{ServerFixture.Conn}?mitarbeiterNummer=4711");
        // The list holds orders. Order 9001 is picked by belId, and it must carry exactly one
        // feedback, so a second start for employee 4711 would fail here.
        var rm = Assert.Single(fa.EnumerateArray().Single(f => f.GetProperty("belId").GetInt32() == 9001).GetProperty("mdeRueckmeldungen").EnumerateArray());
        Assert.True(rm.GetProperty("isRunning").GetBoolean());
    }

    [Fact]
    public async Task A_batch_of_time_feedback_is_saved_and_listed_as_started()
    {
        var batch = new { Rueckmeldungen = new[] { new { Mandant = 1, ReferenzBelID = 9001, ReferenzBelPosID = 0, Typ = 0, Mitarbeiternummer = "4712", MachineID = "DEV1", DatumZeitStart = DateTime.Now } } };
        (await server.Client.PostAsJsonAsync($"api/zeitrueckmeldungen/savebatch/{ServerFixture.Conn}", batch)).EnsureSuccessStatusCode();

        var started = await server.Client.GetFromJsonAsync<JsonElement>($"api/zeitrueckmeldungen/getstartedbatches/{ServerFixture.Conn}?mitarbeiterNummer=4712");
        var saved = Assert.Single(started.EnumerateArray());
        // The request sends no batch id, so the id checked here is one the server assigned.
        Assert.False(string.IsNullOrEmpty(saved.GetProperty("batchId").GetString()));
        Assert.Equal(9001, saved.GetProperty("rueckmeldungen")[0].GetProperty("referenzBelID").GetInt32());
    }

    [Fact]
    public async Task A_production_step_and_workstation_must_both_be_active()
    {
        // The first listed step is 10, which is the step the validator calls below use.
        Assert.Equal("10", (await server.Client.GetFromJsonAsync<JsonElement>($"api/PpsArbeitsgaenge/get/{ServerFixture.Conn}"))[0].GetProperty("arbeitsgangnummer").GetString());
        var ok = await server.Client.GetFromJsonAsync<JsonElement>($"api/MdeAppValidators/agapactive/{ServerFixture.Conn}/10/M1");
        Assert.Equal("Ok", ok.GetProperty("type").GetString());
        // For workstation M2 the same step gives an Error, and its message begins with the
        // workstation.
        var inactive = await server.Client.GetFromJsonAsync<JsonElement>($"api/MdeAppValidators/agapactive/{ServerFixture.Conn}/10/M2");
        Assert.Equal("Error", inactive.GetProperty("type").GetString());
        Assert.StartsWith("Arbeitsplatz", inactive.GetProperty("message").GetString());
    }

    [Fact]
    public async Task The_reported_quantity_of_an_order_is_summed()
    {
        // The endpoint answers a bare JSON number, which is read straight into a decimal. The
        // seeded reports for this order, position, article and variant add up to 5.
        var menge = await server.Client.GetFromJsonAsync<decimal>($"api/PpsRueckmeldungen/gemeldetemenge/{ServerFixture.Conn}?faBelId=9001&faBelPosId=0&artikelnummer=B-200&auspraegungId=1&typ=1");
        Assert.Equal(5m, menge);
    }
}
