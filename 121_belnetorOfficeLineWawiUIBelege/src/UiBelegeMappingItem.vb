' Mapping item for document imports; Read passes straight to the base item's Read and adds
' nothing.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports belnetor.OfficeLine.Wawi.UI.Basic
Imports Renlarex.OfficeLine.Wawi.Tools

Public Class UiBelegeMappingItem
	Inherits UiMappingItem

	Public Overrides Sub Read(ByVal man As Mandant, ByVal reader As IGenericReader)
		MyBase.Read(man, reader)
	End Sub

End Class
