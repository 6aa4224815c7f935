' Builds the SQL text and commands used by the import. This covers the select over an import
' table, the filter tying plan positions to their header row, lookups in
' abaUIAbsatzplanungMapping, the plan-id lookup by plan number and the import-date update. Most
' methods assemble clauses of the form " (Mandant=n) AND (...)" with StringBuilder and return
' plain strings, which UIAbsatzDataProvider executes or passes to Lookup. Values are embedded as
' literals via SqlStrings.ToSqlString or numeric formatting; only
' SelectAbsatzplanIdByPlannummerCommand uses parameters.
Imports belnetor.OfficeLine.Wawi.UI.Basic.Helper
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data.Entities
Imports Renlarex.Core.Tools
Imports System.Text
Namespace DataAccess
Public Class SqlUiAbsatz

#Region "Absatzplanung"

    ''' <summary>
    ''' Generiert einen sql-string für den select auf die Absatzplanung.
    ''' </summary>
    ''' <param name="man">Der Mandant, in dem die Abfrage ausgeführt wird.</param>
    ''' <param name="uiTableName">Der Name der Importtabelle der User Interfaces.</param>
    ''' <param name="importId">Die ID des Imports, der selektiert werden soll.</param>
    ''' <returns>Ein Sql-String, der die anzuwendende Query enthält.</returns>
    Friend Shared Function UiRecordSelect(ByVal man As Mandant, _
                                          ByVal uiTableName As String, _
                                          ByVal importId As Integer) As String
        'Klausel zusammenstellen
        Dim clause As StringBuilder = GetClause(man, importId)
        'Query zusammenstellen
        Dim query As StringBuilder = New StringBuilder()
        ' The table name is inserted as given, so callers must pass a valid table name; with
        ' Mandant 1 and import 42, the text ends "WHERE  (Mandant=1) AND (ImportID=42) ORDER BY
        ' ID".
        query.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", uiTableName)
        query.AppendFormat(" WHERE {0}", clause.ToString())
        query.Append(" ORDER BY ID")
        'Funktion beenden
        Return query.ToString()
    End Function

    ''' <summary>
    ''' Shared by UiRecordSelect and UpdateImportDatum, so both address the same rows of one import
    ''' for one mandant.
    ''' </summary>
    Private Shared Function GetClause(ByVal man As Mandant, ByVal importId As Integer) As StringBuilder
        Dim clause As StringBuilder = New StringBuilder()
        clause.AppendFormat(" (Mandant={0})", man.Id)
        clause.AppendFormat(" AND (ImportID={0})", importId)
        Return clause
    End Function


    ''' <summary>
    ''' Returns a filter that selects the position rows of an import belonging to the header row
    ''' rsUiKopf. For every mapped plan import column that the header row contains, the position's
    ''' column must equal the header's value, e.g. a mapped column X adds " AND ([X] = ...)".
    ''' </summary>
    Friend Shared Function GetUiPlanPositionenClause(ByVal man As Mandant, ByVal importId As Integer, ByVal rsUiKopf As IGenericRecordset) As StringBuilder
        'Klausel zusammenstellen
        Dim clause As StringBuilder = New StringBuilder()
        clause.AppendFormat(" (Mandant={0})", man.Id)
        clause.AppendFormat(" AND (ImportID={0})", importId)

        'Hinzufügen der Planpositionen Where Klausel Bedingung aus den Plankopfdaten
        Dim felder As String = DataAccess.UIAbsatzDataProvider.UiAbsatzMappingGetPlanImportSpalten(man, "")
        Dim anzFelder As Short = CShort(Expression.Count(felder, ","))
        For i As Short = 1 To anzFelder
            Dim fld As String = Expression.Parse(felder, i, ",")
            fld = Trim(fld)
            If Not Info.IsNullOrEmpty(fld) AndAlso rsUiKopf.Contains(fld) Then
                Try
                    Dim colName As String = QuoteColumnName(fld)
                    ' A null header value becomes IS NULL, because an equality with NULL never
                    ' matches in SQL.
                    If rsUiKopf.IsDBNull(fld) Then
                        clause.AppendFormat(" AND ({0} IS NULL)", colName)
                    Else
                        ' The branch is chosen by the simple type name of the value, so unlisted
                        ' types such as Int64 or Double fall to Case Else and are compared as
                        ' quoted strings.
                        Select Case rsUiKopf.GetValue(fld).GetType().Name

                            Case GetType(String).Name
                                clause.AppendFormat(" AND ({0} = {1})", colName, SqlStrings.ToSqlString(rsUiKopf.GetString(fld)))
                            Case GetType(DateTime).Name
                                clause.AppendFormat(" AND ({0} = {1})", colName, DateTimeHelper.DateToAdo(rsUiKopf.GetDateTime(fld), True))
                            Case GetType(Int16).Name, GetType(Int32).Name
                                clause.AppendFormat(" AND ({0} = {1})", colName, ConversionHelper.ToInt32(rsUiKopf.GetValue(fld)))
                            Case GetType(Decimal).Name
                                ' Invariant culture keeps a dot as decimal separator, so 12.5 is
                                ' written as "12.5" rather than a culture-specific "12,5" that SQL
                                ' would not read as one number.
                                clause.AppendFormat(" AND ({0} = {1})", colName, ConversionHelper.ToDecimal(rsUiKopf.GetValue(fld)).ToString(System.Globalization.CultureInfo.InvariantCulture))
                            Case Else
                                clause.AppendFormat(" AND ({0} = {1})", colName, SqlStrings.ToSqlString(rsUiKopf.GetString(fld)))
                        End Select


                    End If
                Catch ex As Exception
                    ' Any failure while building a condition is rethrown as OfficeLineException
                    ' naming the column and its value, which ends the whole clause build.
                    Dim strValue As String = ConversionHelper.ToString(rsUiKopf.GetValue(fld))
                    Throw New OfficeLineException(String.Format(My.Resources.errCreateFilterFailed, fld, strValue, ex.Message))
                End Try
            End If
        Next i

        Return clause
    End Function

    ''' <summary>
    ''' Brackets the name and doubles any closing bracket, e.g. "a]b" becomes "[a]]b]", so a mapped
    ''' column name cannot end the identifier early.
    ''' </summary>
    Private Shared Function QuoteColumnName(ByVal name As String) As String
        Return "[" & name.Replace("]", "]]") & "]"
    End Function
#End Region

    ''' <summary>
    ''' Mandant and plan number are passed as parameters. The ORDER BY makes the smallest PlanID the
    ''' first row, which is the one GetAbsatzplanIdByPlannummer returns when a number occurs more
    ''' than once.
    ''' </summary>
    Friend Shared Function SelectAbsatzplanIdByPlannummerCommand(ByVal man As Mandant, ByVal plannummer As String) As IGenericCommand

        Dim myQuery As StringBuilder = New StringBuilder()
        myQuery.Append("SELECT PlanID")
        myQuery.Append(" FROM ELBELORArtikelPlanung WITH (ReadUncommitted)")
        myQuery.Append(" WHERE (Mandant = @Mandant)")
        myQuery.Append(" AND (Plannummer = @Plannummer)")
        myQuery.Append(" ORDER BY PlanID")

        Dim myCmd As IGenericCommand = man.MainDevice.GenericConnection.CreateCommand(GenericCommandType.Text, myQuery.ToString, False)
        myCmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
        myCmd.AppendInParameter("Plannummer", GetType(String), plannummer)

        Return myCmd

    End Function

    ''' <summary>
    ''' Lists the import columns mapped to the target class Plan; the overload below takes the
    ''' caller's own comma list of target classes instead.
    ''' </summary>
    Friend Shared Function UiAbsatzMappingPlanImportSpaltenSelect(ByVal man As Mandant) As String

        'Klausel zusammenstellen
        Dim clause As StringBuilder = New StringBuilder()
        clause.AppendFormat(" (Mandant={0})", man.Id)
        clause.AppendFormat(" AND (ZielKlasse IN ( {0} ))", GetPlanFieldValues(True))

        'Query zusammenstellen
        Dim query As StringBuilder = New StringBuilder()
        query.Append("SELECT ImportSpalte")
        query.AppendFormat(" FROM {0} WITH (READUNCOMMITTED)", "abaUIAbsatzplanungMapping")
        query.AppendFormat(" WHERE {0}", clause.ToString())
        ' Rows are ordered only by target class, so columns of the same class come back in
        ' whatever order the server returns them.
        query.AppendFormat(" ORDER BY {0}", "ZielKlasse")

        'Funktion beenden
        Return query.ToString()

    End Function

    Friend Shared Function UiAbsatzMappingPlanImportSpaltenSelect(ByVal man As Mandant, ByVal uiEntityNames As String) As String

        'Klausel zusammenstellen
        Dim clause As StringBuilder = New StringBuilder()
        clause.AppendFormat(" (Mandant={0})", man.Id)
        Dim strUiEntityNames As String = UiBasicFunctions.PrepareSqlStringValues(uiEntityNames)
        clause.AppendFormat(" AND (ZielKlasse IN ( {0} ))", strUiEntityNames)

        'Query zusammenstellen
        Dim query As StringBuilder = New StringBuilder()
        query.Append("SELECT ImportSpalte")
        query.AppendFormat(" FROM {0} WITH (READUNCOMMITTED)", "abaUIAbsatzplanungMapping")
        query.AppendFormat(" WHERE {0}", clause.ToString())
        query.AppendFormat(" ORDER BY {0}", "ZielKlasse")

        'Funktion beenden
        Return query.ToString()

    End Function

    ''' <summary>
    ''' Same query as for Plan, restricted to the target class PlanPosition.
    ''' </summary>
    Friend Shared Function UiAbsatzMappingPlanpositionenImportSpaltenSelect(ByVal man As Mandant) As String

        'Klausel zusammenstellen
        Dim clause As StringBuilder = New StringBuilder()
        clause.AppendFormat(" (Mandant={0})", man.Id)
        clause.AppendFormat(" AND (ZielKlasse IN ( {0} ))", GetPlanpositionFieldValues(True))

        'Query zusammenstellen
        Dim query As StringBuilder = New StringBuilder()
        query.Append("SELECT ImportSpalte")
        query.AppendFormat(" FROM {0} WITH (READUNCOMMITTED)", "abaUIAbsatzplanungMapping")
        query.AppendFormat(" WHERE {0}", clause.ToString())
        query.AppendFormat(" ORDER BY {0}", "ZielKlasse")

        'Funktion beenden
        Return query.ToString()
    End Function

    Friend Shared Function UiAbsatzMappingPlanpositionenImportSpaltenSelect(ByVal man As Mandant, ByVal uiEntityNames As String) As String

        'Klausel zusammenstellen
        Dim clause As StringBuilder = New StringBuilder()
        clause.AppendFormat(" (Mandant={0})", man.Id)
        Dim strUiEntityNames As String = UiBasicFunctions.PrepareSqlStringValues(uiEntityNames)
        clause.AppendFormat(" AND (ZielKlasse IN ( {0} ))", strUiEntityNames)

        'Query zusammenstellen
        Dim query As StringBuilder = New StringBuilder()
        query.Append("SELECT ImportSpalte")
        query.AppendFormat(" FROM {0} WITH (READUNCOMMITTED)", "abaUIAbsatzplanungMapping")
        query.AppendFormat(" WHERE {0}", clause.ToString())
        query.AppendFormat(" ORDER BY {0}", "ZielKlasse")

        'Funktion beenden
        Return query.ToString()

    End Function

    ''' <summary>
    ''' Returns the class name either as raw text or prepared by PrepareSqlStringValues for an IN
    ''' list; in this class it is only called with True.
    ''' </summary>
    Private Shared Function GetPlanFieldValues(ByVal forSqlQuery As Boolean) As String
        Dim retVal As String = "Plan"
        If forSqlQuery Then
            Return UiBasicFunctions.PrepareSqlStringValues(retVal)
        Else
            Return retVal
        End If
    End Function

    Private Shared Function GetPlanpositionFieldValues(ByVal forSqlQuery As Boolean) As String

        Dim retVal As String = "PlanPosition"
        If forSqlQuery Then
            Return UiBasicFunctions.PrepareSqlStringValues(retVal)
        Else
            Return retVal
        End If
    End Function

    ''' <summary>
    ''' Clause for the reverse lookup from target property to import column; when uiOption is given,
    ''' the Optionen column must also contain that option, as tested by
    ''' GetClauseForValueInValuelist.
    ''' </summary>
    Friend Shared Function UiAbsatzMappingFieldClause(ByVal man As Mandant, ByVal zielKlasse As String, ByVal zielFeld As String, ByVal uiOption As String) As String
        'Klausel zusammenstellen
        Dim clause As StringBuilder = New StringBuilder()
        clause.AppendFormat(" (Mandant={0})", man.Id)
        clause.AppendFormat(" AND (ZielKlasse = {0} )", SqlStrings.ToSqlString(zielKlasse))
        clause.AppendFormat(" AND (ZielFeld = {0} )", SqlStrings.ToSqlString(zielFeld))
        If Not String.IsNullOrEmpty(uiOption) Then
            Dim optionsClause As String = UiBasicFunctions.GetClauseForValueInValuelist(uiOption, "Optionen")
            clause.Append(" AND ")
            clause.Append(optionsClause)
        End If

        Return clause.ToString()

    End Function

    ''' <summary>
    ''' Clause for the forward lookup used by UiAbsatzMappingGetPropertyName: one mandant, one
    ''' target class, one import column.
    ''' </summary>
    Friend Shared Function UiAbsatzMappingPropertyClause(ByVal man As Mandant, ByVal zielKlasse As String, ByVal importSpalte As String) As String
        'Klausel zusammenstellen
        Dim clause As StringBuilder = New StringBuilder()
        clause.AppendFormat(" (Mandant={0})", man.Id)
        clause.AppendFormat(" AND (ZielKlasse = {0} )", SqlStrings.ToSqlString(zielKlasse))
        clause.AppendFormat(" AND (ImportSpalte = {0} )", SqlStrings.ToSqlString(importSpalte))
        Return clause.ToString()

    End Function


    ''' <summary>
    ''' Stamps PlanImportDatum with the current local time on every row of abaUIAbsatzplanung that
    ''' belongs to this import and mandant.
    ''' </summary>
    Friend Shared Function UpdateImportDatum(ByVal man As Mandant, ByVal importId As Integer) As String
        'Klausel zusammenstellen
        Dim clause As StringBuilder = GetClause(man, importId)

        'Query zusammenstellen
        Dim query As StringBuilder = New StringBuilder()
        query.AppendFormat("UPDATE {0}", "abaUIAbsatzplanung")
        query.AppendFormat(" SET PlanImportDatum = {0} ", DateTimeHelper.DateToAdo(Now, True))
        query.AppendFormat(" WHERE {0}", clause.ToString())

        'Funktion beenden
        Return query.ToString()
    End Function

    ''' <summary>
    ''' Liefert die Artikelgruppe zu einer Artikelnummer.
    ''' </summary>
    ''' <param name="man">Der Bezugsmandant.</param>
    ''' <param name="artikelnummer">Die Artikelnummer.</param>
    ''' <returns>Die Artikelgruppe.</returns>
    Friend Shared Function LookupArtikegruppe(ByVal man As Mandant, ByVal artikelnummer As String) As String
        'Klausel zusammenstellen
        Dim clause As StringBuilder = New StringBuilder()
        clause.AppendFormat(" (Mandant={0})", man.Id)
        clause.AppendFormat(" AND (Artikelnummer = {0})", SqlStrings.ToSqlString(artikelnummer))

        'Ergebnis liefern
        Return man.MainDevice.GenericConnection.Lookup.GetString("Artikelgruppe", "ELBELORArtikel", clause.ToString())
    End Function
End Class
End Namespace
