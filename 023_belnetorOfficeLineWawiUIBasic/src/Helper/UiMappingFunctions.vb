' Answers questions about one import column's entry in a per-program mapping table by building SQL
' WHERE clauses and running them on the Mandant's main connection. Each single-column lookup
' starts from a clause that fixes the Mandant id and the column name. The table is picked from the
' program id, and unsupported programs throw before any query runs. A reverse lookup finds which
' other columns list a given column among their comma-separated alternatives.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Shared
Imports System.Text

Namespace Helper
Public Class UiMappingFunctions

    Public Shared Function IstImportSpalteSichtbar(ByVal man As Mandant, ByVal importSpalte As String, ByVal programmId As UIEnum.SECURITY_APPS) As Boolean
        Dim clause As New StringBuilder()
        clause.Append(GetUiMappingBaseClause(man, importSpalte))
        clause.Append(" AND (Sichtbar <> 0)")
        ' True only if a row for this Mandant and column exists with Sichtbar non-zero; a missing
        ' mapping row gives False, not an error.
        Return CType(man.MainDevice, GenericDevice).GenericConnection.Lookup.RowExists("ImportSpalte", GetUiMappingTableName(programmId), clause.ToString())
    End Function

    Public Shared Function IstImportSpaltePflichtfeld(ByVal man As Mandant, ByVal importSpalte As String, ByVal programmId As UIEnum.SECURITY_APPS) As Boolean
        Dim clause As New StringBuilder()
        clause.Append(GetUiMappingBaseClause(man, importSpalte))
        clause.Append(" AND (Pflichtfeld <> 0)")
        Return CType(man.MainDevice, GenericDevice).GenericConnection.Lookup.RowExists("ImportSpalte", GetUiMappingTableName(programmId), clause.ToString())
    End Function

    Public Shared Function GetAlternativFelder(ByVal man As Mandant, ByVal importSpalte As String, ByVal programmId As UIEnum.SECURITY_APPS) As String
        Dim clause As New StringBuilder()
        clause.Append(GetUiMappingBaseClause(man, importSpalte))
        ' Returns the AlternativFelder text as stored, spaces included, for example "Ort, PLZ".
        Return CType(man.MainDevice, GenericDevice).GenericConnection.Lookup.GetString("AlternativFelder", GetUiMappingTableName(programmId), clause.ToString())
    End Function

    Public Shared Function GetAlternativFeldVerweise(ByVal man As Mandant, ByVal importSpalte As String, ByVal programmId As UIEnum.SECURITY_APPS) As String
        Dim SQL As String
        Dim sResult As String = ""
        Dim sClause As New StringBuilder()

        sClause.AppendFormat(" Mandant={0}", man.Id)
        sClause.AppendFormat(" AND ImportSpalte <> {0} ", SqlStrings.ToSqlString(importSpalte))
        sClause.AppendFormat(" AND  {0}", GetClauseForAlternativFeldVerweis(importSpalte))

        ' DISTINCT returns each referring column once. The names are joined with commas in reader
        ' order, for example "Ort,Strasse"; with no match the result stays the empty string.
        SQL = String.Format("SELECT DISTINCT ImportSpalte FROM {0} WHERE {1}", GetUiMappingTableName(programmId), sClause.ToString())

        Using reader As IGenericReader = CType(man.MainDevice, GenericDevice).GenericConnection.ExecuteReader(SQL)
            While reader.Read()
                If Len(sResult) > 0 Then
                    sResult &= ","
                End If
                sResult &= reader.GetString("ImportSpalte")
            End While
        End Using

        Return sResult
    End Function

    ''' <summary>
    ''' Matches a name inside the comma list AlternativFelder in four ways: the whole field is equal
    ''' to it, or, after spaces are removed, it is the last, first or a middle entry. For "PLZ", the
    ''' field "Ort, PLZ" becomes "Ort,PLZ" and matches '%,PLZ'. "PLZ2,Ort" matches none, because
    ''' each pattern needs a comma or a field boundary next to the name. Quotes are doubled by hand
    ''' because the value is spliced inside a literal.
    ''' </summary>
    Private Shared Function GetClauseForAlternativFeldVerweis(ByVal importSpalte As String) As String
        Const FIELD_NAME As String = "AlternativFelder"
        Dim likeValue As String = If(importSpalte, "").Replace("'", "''")
        Dim clause As New StringBuilder()
        clause.Append("(")
        clause.AppendFormat(" ({0} = {1})", FIELD_NAME, SqlStrings.ToSqlString(importSpalte))
        clause.AppendFormat(" OR (REPLACE({0}, ' ', '') LIKE '%,{1}')", FIELD_NAME, likeValue)
        clause.AppendFormat(" OR (REPLACE({0}, ' ', '') LIKE '{1},%')", FIELD_NAME, likeValue)
        clause.AppendFormat(" OR (REPLACE({0}, ' ', '') LIKE '%,{1},%')", FIELD_NAME, likeValue)
        clause.Append(")")
        Return clause.ToString()
    End Function

    Public Shared Function GetUiMappingTableName(ByVal programmId As UIEnum.SECURITY_APPS) As String
        Select Case programmId
            Case UIEnum.SECURITY_APPS.SECURITY_APP_UI_ABSATZ
                Return UiBasicKonstanten.Tabellen.TableUiAbsatzPlanungMapping
            Case UIEnum.SECURITY_APPS.SECURITY_APP_UI_BELEGE
                Return UiBasicKonstanten.Tabellen.TableUiBelegeMapping
			Case UIEnum.SECURITY_APPS.SECURITY_APP_UI_PALETTEN
				Return UiBasicKonstanten.Tabellen.TableUiPalettenMapping
			Case Else
                Throw New OfficeLineException(UIEnum.UI_ERROR_CODES.Err_Default, String.Format("Für Universalimport '{0}' wird kein Mapping unterstützt", Security.GetSecurityAppName(programmId)))
        End Select
    End Function

    Private Shared Function GetUiMappingBaseClause(ByVal man As Mandant, ByVal importSpalte As String) As String
        Dim clause As New StringBuilder()
        clause.AppendFormat(" Mandant={0}", man.Id)
        clause.AppendFormat(" AND ImportSpalte = {0} ", SqlStrings.ToSqlString(importSpalte))
        Return clause.ToString()
    End Function
End Class
End Namespace
