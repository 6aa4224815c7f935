' Builds an unexecuted, read-uncommitted command that selects every mapping column for the given
' Mandant id, ordered by ImportSpalte; for Mandant 3 the text ends "WHERE (Mandant=3) ORDER BY
' ImportSpalte".
Imports System.Text
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine

Public Class UiBelegeMappingSql

#Region " UiMappingSelectCommand "

	''' <summary>
	''' command which read all defined mapping properties
	''' </summary>
	Friend Shared Function UiMappingSelectCommand(ByVal man As Mandant) As IGenericCommand
		Dim w As New StringBuilder
		w.AppendFormat(" (Mandant={0})", man.Id)
		Dim s As New StringBuilder
		s.Append("SELECT ")
		s.Append("*")
		s.AppendFormat(" FROM {0} WITH (READUNCOMMITTED)", "abaUIBelegeMapping")
		s.AppendFormat(" WHERE {0}", w.ToString)
		s.AppendFormat(" ORDER BY {0}", "ImportSpalte")
		Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(s.ToString)
		Return cmd

	End Function

#End Region

End Class
