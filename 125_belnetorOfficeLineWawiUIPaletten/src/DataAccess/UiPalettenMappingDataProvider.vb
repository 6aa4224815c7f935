' Reads each abaUIPalettenMapping row of one Mandant, in ImportSpalte order, into a new
' UiPalettenMapping. Each UiPalettenMappingItem fills itself from the reader's current row.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports belnetor.OfficeLine.Integration.Devices

Namespace DataAccess
Public Class UiPalettenMappingDataProvider
    Public Shared Function Load(man As Mandant) As belnetor.OfficeLine.Wawi.UI.Paletten.Entity.UiPalettenMapping
        Dim uiMapping As New belnetor.OfficeLine.Wawi.UI.Paletten.Entity.UiPalettenMapping

        Try
            ' Using disposes the reader even when Read or Add throws, and the exception then
            ' reaches the caller unchanged.
            Using rsReader As IGenericReader = UiPalettenMappingSql.UiMappingSelectCommand(man).ExecuteReader()
                While rsReader.Read()
                    Dim mappingItem As New Entity.UiPalettenMappingItem
                    mappingItem.Read(man, rsReader)
                    uiMapping.Add(mappingItem)
                End While
            End Using
        Catch
            Throw
        End Try

        Return uiMapping
    End Function
End Class
End Namespace
