Imports belnetor.OfficeLine.ExportEngine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Xunit

''' <summary>The export engine (149) on edi-seed.sql + export-seed.sql: definition 7 for account D10000, 8 for all ('*').</summary>
Public Class ExportJobTests

    ' VPRT-03: the host runner's job: invoice 4711 of D10000 gets the account's own definition 7.
    <Fact>
    Public Sub GetExporter_Runner_ChoosesAccountDefinition()
        Dim plugin = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "belnetor.OfficeLine.ExportEngine.dll")
        Dim output = Runner(NewFile(), "--plugin", plugin, "invoke", "belnetor.OfficeLine.ExportEngine.ExportTrigger.GetExporter", "VK:4711")
        Assert.Contains("AbfBelegExporter {ExportDefinitionId=7}", output)
        Assert.EndsWith("exit=0", output)
    End Sub

    ' VPRT-03 (rule): without a definition of its own the account falls back to the '*' definition 8.
    <Fact>
    Public Sub GetExporter_FallsBackToAllAccounts()
        Using man = Open()
            Using cmd = man.MainDevice.RealConnection.CreateCommand()
                cmd.CommandText = "DELETE FROM abaExportDefinitionTrigger WHERE A0Konto = 'D10000'"
                cmd.ExecuteNonQuery()
            End Using
            Dim beleg As New Beleg(man, Erfassungsart.Verkauf)
            Assert.True(beleg.Load(4711))
            Assert.Equal(8, ExportTrigger.GetExporter(man, beleg).ExportDefinitionId)
        End Using
    End Sub

End Class
