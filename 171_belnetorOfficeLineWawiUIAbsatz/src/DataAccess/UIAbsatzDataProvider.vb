' Runs the queries built by SqlUiAbsatz against the mandant's main connection and turns the
' results into simple values. These are a plan id, comma lists of mapped import columns, single
' mapping lookups in either direction, and the import-date update. The four column-list functions
' differ only in which select they run: Plan or PlanPosition, with or without a caller-given list
' of target classes.
Imports log4net
Imports belnetor.OfficeLine.Wawi.UI.Basic.Helper

Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Data.Entities
Imports Renlarex.Core.Tools
Imports System.Text

Namespace DataAccess
Public Class UIAbsatzDataProvider

    ''' <summary>
    ''' Returns the PlanID of the first row, which is the smallest because of the command's ORDER
    ''' BY, or 0 when no plan has that number; Using disposes the reader on both returns.
    ''' </summary>
    Public Shared Function GetAbsatzplanIdByPlannummer(ByVal man As Mandant, ByVal plannummer As String) As Integer

        Dim cmdSelect As IGenericCommand = DataAccess.SqlUiAbsatz.SelectAbsatzplanIdByPlannummerCommand(man, plannummer)

        Using drAbsatzPlan As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(cmdSelect.DynamicSql)

            If drAbsatzPlan.Read Then
                Return drAbsatzPlan.GetInt32("PlanID")
            End If

            Return 0
        End Using
    End Function

    ''' <summary>
    ''' Liefert einen durch Kommata getrennte Liste der Importspaltennamen
    ''' wenn Tabellen-Name angegeben wird diese als Prefix für die Importspalten-Namen
    ''' z.B. bei UIBestelldaten als Prefix ABAEAX für die EAx-Importspalten
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="tabellenName"></param>
    ''' <returns></returns>
    ''' <remarks>Nur für Importspalten Plan.</remarks>
    Friend Shared Function UiAbsatzMappingGetPlanImportSpalten(ByVal man As Mandant, ByVal tabellenName As String) As String
        ' Joins the ImportSpalte values in query order with ", ", each optionally prefixed by
        ' "table."; e.g. rows A and B with tabellenName "U" give "U.A, U.B", and no rows give an
        ' empty string.
        Dim retVal As New StringBuilder

        Dim dr As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(SqlUiAbsatz.UiAbsatzMappingPlanImportSpaltenSelect(man))
        Do While dr.Read
            If retVal.Length > 0 Then retVal.Append(", ")
            If Not String.IsNullOrEmpty(tabellenName) Then
                retVal.Append(tabellenName)
                retVal.Append(".")
            End If
            retVal.Append(dr.GetString("ImportSpalte"))
        Loop
        Basic.ToolsErrors.DisposeReader(dr)
        Return retVal.ToString
    End Function

    ''' <summary>
    ''' Same joining and prefix rules as above, but the target classes come from uiEntityNames
    ''' instead of being fixed to Plan.
    ''' </summary>
    Friend Shared Function UiAbsatzMappingGetPlanImportSpalten(ByVal man As Mandant, ByVal tabellenName As String, ByVal uiEntityNames As String) As String
        Dim retVal As New StringBuilder

        Dim dr As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(SqlUiAbsatz.UiAbsatzMappingPlanImportSpaltenSelect(man, uiEntityNames))

        Do While dr.Read
            If retVal.Length > 0 Then retVal.Append(", ")
            If Not String.IsNullOrEmpty(tabellenName) Then
                retVal.Append(tabellenName)
                retVal.Append(".")
            End If
            retVal.Append(dr.GetString("ImportSpalte"))
        Loop
        Basic.ToolsErrors.DisposeReader(dr)
        Return retVal.ToString
    End Function

    ''' <summary>
    ''' PlanPosition counterpart of UiAbsatzMappingGetPlanImportSpalten, with the same joining and
    ''' prefix rules.
    ''' </summary>
    Friend Shared Function UiAbsatzMappingGetPlanpositionImportSpalten(ByVal man As Mandant, ByVal tabellenName As String) As String
        Dim retVal As New StringBuilder

        Dim dr As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(SqlUiAbsatz.UiAbsatzMappingPlanpositionenImportSpaltenSelect(man))
        Do While dr.Read
            If retVal.Length > 0 Then retVal.Append(", ")
            If Not String.IsNullOrEmpty(tabellenName) Then
                retVal.Append(tabellenName)
                retVal.Append(".")
            End If
            retVal.Append(dr.GetString("ImportSpalte"))
        Loop
        Basic.ToolsErrors.DisposeReader(dr)
        Return retVal.ToString
    End Function

    Friend Shared Function UiAbsatzMappingGetPlanpositionImportSpalten(ByVal man As Mandant, ByVal tabellenName As String, ByVal uiEntityNames As String) As String
        Dim retVal As New StringBuilder

        Dim dr As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(SqlUiAbsatz.UiAbsatzMappingPlanpositionenImportSpaltenSelect(man, uiEntityNames))
        Do While dr.Read
            If retVal.Length > 0 Then retVal.Append(", ")
            If Not String.IsNullOrEmpty(tabellenName) Then
                retVal.Append(tabellenName)
                retVal.Append(".")
            End If
            retVal.Append(dr.GetString("ImportSpalte"))
        Loop
        Basic.ToolsErrors.DisposeReader(dr)
        Return retVal.ToString
    End Function

    ''' <summary>
    ''' Returns the ZielFeld mapped to one import column of a target class; SetObjectProperties
    ''' treats an empty result as a missing mapping and handles the markers "&lt;Ignore&gt;",
    ''' "&lt;Code&gt;" and the USER_ prefix.
    ''' </summary>
    Friend Shared Function UiAbsatzMappingGetPropertyName(ByVal man As Mandant, ByVal zielKlasse As String, ByVal importSpalte As String) As String
        Return man.MainDevice.GenericConnection.Lookup.GetString("ZielFeld", "abaUIAbsatzplanungMapping", SqlUiAbsatz.UiAbsatzMappingPropertyClause(man, zielKlasse, importSpalte))
    End Function

    ''' <summary>
    ''' Passes an empty option, so the lookup is not narrowed by the Optionen column.
    ''' </summary>
    Friend Shared Function UiAbsatzMappingGetImportSpalte(ByVal man As Mandant, ByVal zielKlasse As String, ByVal zielFeld As String) As String
        Return UiAbsatzMappingGetImportSpalte(man, zielKlasse, zielFeld, "")
    End Function

    Friend Shared Function UiAbsatzMappingGetImportSpalte(ByVal man As Mandant, ByVal zielKlasse As String, ByVal zielFeld As String, ByVal uiOption As String) As String
        Return man.MainDevice.GenericConnection.Lookup.GetString("ImportSpalte", "abaUIAbsatzplanungMapping", SqlUiAbsatz.UiAbsatzMappingFieldClause(man, zielKlasse, zielFeld, uiOption))
    End Function

    ''' <summary>
    ''' Executes the update built by SqlUiAbsatz.UpdateImportDatum, which touches all rows of the
    ''' import rather than a single record.
    ''' </summary>
    Friend Shared Sub UpdateImportDatum(ByVal man As Mandant, ByVal importId As Integer)
        Dim query As String = SqlUiAbsatz.UpdateImportDatum(man, importId)
        man.MainDevice.GenericConnection.ExecuteNonQuery(query)

    End Sub


End Class

End Namespace
