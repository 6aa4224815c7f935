' The exporter of a document (Abf) that ExportTrigger.GetExporter hands out: the company and the export definition
' its trigger row names, loaded through ExportDefinitionData.
Imports Renlarex.OfficeLine.Engine

Public Class AbfBelegExporter
    Public Sub New(ByVal man As Mandant, ByVal exportDefinitionId As Integer)
        Mandant = man
        Me.ExportDefinitionId = exportDefinitionId
        Definition = ExportDefinitionData.GetDefinition(man, exportDefinitionId)
    End Sub

    Public ReadOnly Property Mandant As Mandant
    Public ReadOnly Property ExportDefinitionId As Integer
    Public ReadOnly Property Definition As ExportDefinition
End Class
