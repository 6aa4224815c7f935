/*
 * Saves captured documents and positions through api/MdeData and checks the stored rows with
 * direct SQL. The first test posts a header from DEV1 whose version differs from the server in the
 * minor number. It expects a version warning in MdeWarnungen and then clears it through
 * api/clearerror. The second checks which user-defined fields reach each line. The third adds one
 * position to an existing document and deletes it again, leaving the header.
 */
using System.Net.Http.Json;

namespace MdeNextServer.Tests;

[Collection("server")]
public class MdeDataTests(ServerFixture server)
{
    [Fact]
    public async Task A_captured_document_is_saved_and_a_device_of_another_minor_version_is_warned()
    {
        var beleg = new
        {
            Mandant = 1, MachineID = "DEV1", SessionID = 7, MdeBelID = 5005L, MdeBelegkennzeichen = "WE", MdeBelegart = "Wareneingang",
            Empfaenger = "70001", MdeErfasser = "mde1", Bearbeiter = "mde1", IstSollBeleg = 0, MdeGeraeteVersion = "1.5.0",
            Positionen = new[] { new { Mandant = 1, MdeBelPosID = 1, Artikelnummer = "A-100", AuspraegungID = 0, Menge = 3m, MengeBasis = 3m, LagerPlatzID = 10 } }
        };
        (await server.Client.PostAsJsonAsync($"api/MdeData/savebeleg/{ServerFixture.Conn}?mode=0&sperrMode=0", beleg)).EnsureSuccessStatusCode();

        using var conn = server.Connection.GetDbConnection();
        conn.Open();
        using var cmd = conn.CreateCommand();
        // Documents are identified by MachineID and MdeBelID together.
        cmd.CommandText = "select MdeWarnungen from abaMdeBelege where MachineID = 'DEV1' and MdeBelID = 5005";
        // The server is 1.0.x, the device 1.5.x.
        Assert.Contains("Geräte-Version 1.5", (string)cmd.ExecuteScalar());
        cmd.CommandText = "select Menge from abaMdeBelegePositionen where MachineID = 'DEV1' and MdeBelID = 5005";
        Assert.Equal(3m, Convert.ToDecimal(cmd.ExecuteScalar()));

        // erfasstebelege lists the documents of user mde1, which must now include 5005.
        var erfasst = await server.Client.GetFromJsonAsync<System.Text.Json.JsonElement>($"api/MdeData/erfasstebelege/{ServerFixture.Conn}?user=mde1");
        Assert.Contains(erfasst.EnumerateArray(), b => b.GetProperty("mdeBelID").GetInt64() == 5005);

        // The app clears the error state under "api/clearerror".
        (await server.Client.PostAsync($"api/clearerror/{ServerFixture.Conn}?sessionId=7&machineId=DEV1&mdeBelId=5005", null)).EnsureSuccessStatusCode();
        cmd.CommandText = "select MdeWarnungen from abaMdeBelege where MachineID = 'DEV1' and MdeBelID = 5005";
        // After clearerror the warning column is NULL, which the provider returns as DBNull.Value.
        Assert.Equal(DBNull.Value, cmd.ExecuteScalar());
    }

    [Fact]
    public async Task The_registered_user_fields_of_the_lines_are_saved_and_those_a_line_does_not_hold_are_empty()
    {
        // The program registers USER_ColliAnzahl and USER_KommissionierPrio for class MDE-Belegposition (ErpSchema.sql).
        var colli = new { Type = "LongInteger", Field = "USER_ColliAnzahl", Value = 2 };
        var beleg = new
        {
            Mandant = 1, MachineID = "DEV4", SessionID = 7, MdeBelID = 5006L, MdeBelegkennzeichen = "WE", MdeErfasser = "mde1", IstSollBeleg = 0,
            Positionen = new object[]
            {
                new { Mandant = 1, MdeBelPosID = 1, Artikelnummer = "A-100", AuspraegungID = 0, Menge = 3m, MengeBasis = 3m, UserDefinedFields = new[] { colli } },
                new { Mandant = 1, MdeBelPosID = 2, Artikelnummer = "A-100", AuspraegungID = 0, Menge = 1m, MengeBasis = 1m, UserDefinedFields = Array.Empty<object>() },
            }
        };
        (await server.Client.PostAsJsonAsync($"api/MdeData/savebeleg/{ServerFixture.Conn}?mode=0&sperrMode=0", beleg)).EnsureSuccessStatusCode();

        using var conn = server.Connection.GetDbConnection();
        conn.Open();
        using var cmd = conn.CreateCommand();
        cmd.CommandText = "select group_concat(Menge || ':' || ifnull(USER_ColliAnzahl, '-') || ':' || ifnull(USER_KommissionierPrio, '-'), ' ') from abaMdeBelegePositionen where MachineID = 'DEV4' and MdeBelID = 5006";
        Assert.Equal("3:2:- 1:-:-", (string)cmd.ExecuteScalar());
    }

    [Fact]
    public async Task A_position_is_added_to_a_document_and_deleted_again_without_its_header()
    {
        // The same one-element array is sent first to save position 3 and later to delete it.
        var position = new { Mandant = 1, MachineID = "SERVER", SessionID = 1, MdeBelID = 1001L, MdeBelPosID = 3, Artikelnummer = "A-100", AuspraegungID = 0, Menge = 1m, MengeBasis = 1m };
        (await server.Client.PostAsJsonAsync($"api/MdeData/savebelegposition/{ServerFixture.Conn}", new[] { position })).EnsureSuccessStatusCode();
        using var conn = server.Connection.GetDbConnection();
        conn.Open();
        using var cmd = conn.CreateCommand();
        cmd.CommandText = "select count(*) from abaMdeBelegePositionen where MachineID = 'SERVER' and MdeBelID = 1001 and MdeBelPosID = 3";
        Assert.Equal(1L, Convert.ToInt64(cmd.ExecuteScalar()));

        (await server.Client.PostAsJsonAsync($"api/MdeData/deletebelegposition/{ServerFixture.Conn}", new[] { position })).EnsureSuccessStatusCode();
        // The command still holds the count query, so running it again gives the count after the
        // delete.
        Assert.Equal(0L, Convert.ToInt64(cmd.ExecuteScalar()));
        cmd.CommandText = "select count(*) from abaMdeBelege where MachineID = 'SERVER' and MdeBelID = 1001";
        // The header row of document 1001 must still exist after its position is deleted.
        Assert.Equal(1L, Convert.ToInt64(cmd.ExecuteScalar()));
    }
}
