' Picks the export definition for a Beleg. It looks up 'Abf' trigger rows for the Mandant whose
' A0Konto equals the Beleg's or is the wildcard '*'.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports System.Text
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Wawi.BelegEngine

Public Class ExportTrigger

	''' <summary>
	''' get the Exporter for a Beleg
	''' </summary>
	Public Shared Function GetExporter(ByVal man As Mandant, ByVal beleg As Beleg) As AbfBelegExporter

		Dim sSql As New StringBuilder
		sSql.Append("SELECT ExportDefinitionId FROM abaExportDefinitionTrigger")
		sSql.Append(" WHERE TriggerType = 'Abf'")
		sSql.AppendFormat(" AND Mandant = {0} AND (A0Konto = {1} OR A0Konto = '*')", man.Id, SqlStrings.ToSqlString(beleg.A0Konto))
		' Descending order puts account values that sort above '*' ahead of the wildcard row.
		sSql.Append(" ORDER BY A0Konto DESC")

		Using rs As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sSql.ToString)
			' Only the first row is used, and Nothing is returned when no trigger matches.
			If rs.Read() Then
				Return New AbfBelegExporter(man, ConversionHelper.ToInt32(rs("ExportDefinitionId")))
			End If
		End Using

		Return Nothing
	End Function

 End Class
