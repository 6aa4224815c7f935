' Builds a UiBelegeMapping from the Mandant's mapping query, adding one item per row that the
' item's own Read fills; Using closes the reader, and errors pass to the caller.
Imports Renlarex.OfficeLine.Engine

Public Class UiBelegeMappingDataProvider

#Region " Load "

	Public Shared Function Load(ByVal man As Mandant) As UiBelegeMapping
		Dim mapping As New UiBelegeMapping
		Try
			Using reader = UiBelegeMappingSql.UiMappingSelectCommand(man).ExecuteReader
				Dim mappingItem As UiBelegeMappingItem
				While reader.Read
					mappingItem = New UiBelegeMappingItem
					mappingItem.Read(man, reader)
					mapping.Add(mappingItem)
				End While
			End Using
			Return mapping
		Catch
			Throw
		End Try
	End Function

#End Region

End Class
