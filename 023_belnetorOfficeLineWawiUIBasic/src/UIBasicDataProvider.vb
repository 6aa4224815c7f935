' Builds WHERE clauses and readers for import definitions and their column rows, and passes saves
' and deletes on to SqlUIBasic commands. Each query starts from a clause that fixes the Mandant id
' and the program id, optionally narrowed to one definition name, so the clause builders and
' reader methods filter the same rows. Readers are opened on the Mandant's main connection and
' returned open. The caller must close and dispose them, for instance through
' ToolsErrors.DisposeReader.
Imports System.Text
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports belnetor.OfficeLine.Wawi.UI.Basic.BusinessLogic

Public Class UIBasicDataProvider

#Region "ImportDefinition"

    ''' <summary>
    ''' SQL-Klausel zur Initialisierung der Datenbasis.
    ''' </summary>
    Public Shared Function GetImportDefinitionClause(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal programmID As UIEnum.SECURITY_APPS) As String
        Return GetImportDefinitionClause(man, programmID, "")
    End Function

    Public Shared Function GetImportDefinitionClause(ByVal man As Mandant, ByVal programmID As UIEnum.SECURITY_APPS, ByVal definition As String) As String
        Dim clause As New StringBuilder()
        ' Example: Mandant 1 and the document import give "(Mandant = 1) AND (ProgrammID = 52)".
        ' An empty or Nothing definition leaves the clause at that, so every definition of the
        ' program matches.
        clause.AppendFormat("(Mandant = {0}) AND (ProgrammID = {1})", man.Id, CInt(programmID))

        If (Not String.IsNullOrEmpty(definition)) Then
            clause.AppendFormat(" AND (Importdefinition = {0})", SqlStrings.ToSqlString(definition))
        End If

        Return clause.ToString()
    End Function

    Friend Shared Function GetImportDefinitionReader(man As Mandant, programmID As UIEnum.SECURITY_APPS) As IGenericReader
        Return GetImportDefinitionReader(man, programmID, "")
    End Function

    Friend Shared Function GetImportDefinitionReader(man As Mandant, programmID As UIEnum.SECURITY_APPS, definition As String) As IGenericReader
        Dim clauseImportdefinition As String = GetImportDefinitionClause(man, programmID, definition)
        Dim sql As New StringBuilder()
        ' WITH(Readuncommitted) is a SQL Server table hint that reads without waiting for locks,
        ' so rows from transactions not yet committed can show up. Sorting by name gives a stable
        ' list order.
        sql.AppendFormat("SELECT * FROM abaUAIImportDefinition WITH(Readuncommitted) WHERE {0}", clauseImportdefinition)
        sql.Append(" ORDER BY Importdefinition")

        Return CType(man.MainDevice, GenericDevice).GenericConnection.ExecuteReader(sql.ToString())
    End Function

    Friend Shared Sub SaveImportDefinition(man As Mandant, importDef As UiImportDefinition)
        ' These methods only run the command that SqlUIBasic returns; the SQL itself is built
        ' there.
        SqlUIBasic.SaveImportDefinitionCommand(man, importDef).ExecuteNonQuery()
    End Sub

    Friend Shared Sub SaveImportDefinitionSpalte(man As Mandant, importDef As UiImportDefinition, importDefSpalte As UiImportDefinitionSpalte)
        SqlUIBasic.SaveImportDefinitionColumnCommand(man, importDef, importDefSpalte).ExecuteNonQuery()
    End Sub

    Friend Shared Sub DeleteColumns(man As Mandant, importDef As UiImportDefinition)
        SqlUIBasic.DeleteColumns(man, importDef).ExecuteNonQuery()
    End Sub

#End Region

#Region "ImportDefinition-Spalten"

	''' <summary>
	''' SQL-Klausel zur Initialisierung der Datenbasis.
	''' </summary>
	Public Shared Function GetImportDefinitionSpaltenClause(ByVal man As Mandant, ByVal programmID As UIEnum.SECURITY_APPS, ByVal definition As String) As String
		Dim clause As New StringBuilder()

		' Produces the same filter as GetImportDefinitionClause, so definitions and their columns
		' are selected by identical conditions.
		clause.AppendFormat("(Mandant = {0}) AND (ProgrammID = {1})", man.Id, CInt(programmID))

		If (Not String.IsNullOrEmpty(definition)) Then
			clause.AppendFormat(" AND (Importdefinition = {0})", SqlStrings.ToSqlString(definition))
		End If

		Return clause.ToString()
	End Function


    ''' <summary>
    ''' SQL-Klausel zur Initialisierung der Datenbasis für den aktuellsten Datensatz mit best. Spaltenindex.
    ''' </summary>
    Public Shared Function GetImportDefinitionSpaltenClause(ByVal man As Mandant, ByVal programmID As UIEnum.SECURITY_APPS, ByVal definition As String, ByVal spaltenIndex As Short) As String
        Dim clause As New StringBuilder()

        clause.Append(GetImportDefinitionSpaltenClause(man, programmID, definition))

        ' Narrows to one column position; for example, 3 adds " AND (Spalte = 3)".
        clause.AppendFormat(" AND (Spalte = {0})", spaltenIndex)

        Return clause.ToString()
    End Function


	''' <summary>
	''' SQL-Klausel zur Initialisierung der Datenbasis. 
	''' </summary>
	Public Shared Function GetImportDefinitionSpaltenClause(ByVal man As Mandant, ByVal programmID As UIEnum.SECURITY_APPS, ByVal definition As String, ByVal mitPlatzhaltern As Boolean, ByVal fieldname As String) As String
        Dim clause As New StringBuilder()

        clause.Append(GetImportDefinitionSpaltenClause(man, programmID, definition))

		If Not String.IsNullOrEmpty(fieldname) Then

			clause.AppendFormat(" AND (Fieldname = {0})", SqlStrings.ToSqlString(fieldname))

		Else
			' Nichts tun. Mit "...OrEmpty(Fieldname" werden auch null Strings zurückgegeben
		End If

        ' Placeholders are excluded with <>, which in SQL also drops rows whose Fieldname is NULL.
        ' With mitPlatzhaltern True, neither kind of row is filtered out.
        If (mitPlatzhaltern = False) Then clause.AppendFormat(" AND (Fieldname <> {0})", SqlStrings.ToSqlString(UiBasicKonstanten.Platzhalter))

		Return clause.ToString()
	End Function

	''' <summary>
	''' SQL-Klausel zur Initialisierung der Datenbasis. 
	''' </summary>
	Public Shared Function GetImportDefinitionSpaltenReader(ByVal man As Mandant, ByVal programmID As UIEnum.SECURITY_APPS, ByVal definition As String, ByVal mitPlatzhaltern As Boolean, ByVal fieldname As String) As IGenericReader
        Dim clauseImportdefinitionSpalten As String = GetImportDefinitionSpaltenClause(man, programmID, definition, mitPlatzhaltern, fieldname)

        Dim sql As New StringBuilder()
        sql.AppendFormat("SELECT * FROM abaUAIImportDefinitionSpalten WITH(Readuncommitted) WHERE {0}", clauseImportdefinitionSpalten)
        ' Ordered by definition and then column index, so the columns of one definition come out
        ' in position order.
        sql.Append(" ORDER BY Importdefinition, Spalte")

        Return CType(man.MainDevice, GenericDevice).GenericConnection.ExecuteReader(sql.ToString())
    End Function

    Public Shared Function ImportDefinitionSpalteExists(ByVal man As Mandant, ByVal programmID As UIEnum.SECURITY_APPS, ByVal definition As String, ByVal fieldname As String) As Boolean
        ' Placeholders are always excluded here, so a placeholder row never counts as existing.
        ' With an empty fieldname, the check becomes whether the definition has any
        ' non-placeholder column at all.
        Dim clauseImportdefinitionSpalten As String = GetImportDefinitionSpaltenClause(man, programmID, definition, False, fieldname)

        Dim connection = DirectCast(man.MainDevice, GenericDevice).GenericConnection
        Return connection.Lookup.RowExists("Fieldname", "abaUAIImportDefinitionSpalten", clauseImportdefinitionSpalten)
    End Function

#End Region

End Class
