' Builds SQL text and commands for reading and stamping import rows in abaUIBelege, reading column
' mappings from abaUIBelegeMapping, and finding an account for an address by external recipient or
' ILN. Most members return plain SQL strings that callers run themselves. Two members return
' commands created on man.MainDevice.GenericConnection, and the account lookups bind their values
' as parameters. GetClause supplies the shared Mandant/ImportID filter. GetUIBelegPositionenClause
' combines that filter with equality tests built from a header recordset and the mapped import
' columns fetched through UIBelegDataProvider.
Imports System.Globalization
Imports System.Text
Imports belnetor.OfficeLine.Wawi.UI.Basic.Helper
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.Core.Tools

Namespace DataAccess
  Public Class SqlUIBelege

#Region "Select"
    ''' <summary>
    ''' Selects a single row of the import by its ID. It uses the three-argument GetClause, so the
    ''' row must also match the client and the ImportID.
    ''' </summary>
    Friend Shared Function UIRecordSelect(ByVal man As Mandant, ByVal importID As Int32, ByVal id As Int32) As String
      Dim whereClause As StringBuilder = GetClause(man, importID, id)

      Dim sqlSelect As New StringBuilder
      sqlSelect.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", "abaUIBelege")
      sqlSelect.AppendFormat(" WHERE {0}", whereClause.ToString)
      sqlSelect.Append(" ORDER BY ID")

      Return (sqlSelect.ToString)
    End Function

    ''' <summary>
    ''' Selects every row of the import for the client, sorted by ascending ID.
    ''' </summary>
    Friend Shared Function UIRecordSelect(ByVal man As Mandant, ByVal importID As Int32) As String
      Dim whereClause As StringBuilder = GetClause(man, importID)

      Dim sqlSelect As New StringBuilder
      sqlSelect.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", "abaUIBelege")
      sqlSelect.AppendFormat(" WHERE {0}", whereClause.ToString)
      sqlSelect.Append(" ORDER BY ID")

      Return (sqlSelect.ToString)
    End Function

    ''' <summary>
    ''' SQL-Statement ermitteln, um die H-MDE-Spalten für die Übernahmedefinition zu ermitteln
    ''' </summary>
    ''' <returns>SQL-Statement</returns>
    Friend Shared Function UIBelegMappingBelegImportSpaltenSelect(ByVal man As Mandant) As String
      ' Alle Belegköpfe
      Dim whereClause As New StringBuilder
      whereClause.AppendFormat(" (Mandant={0})", man.Id)
      ' GetBelegkopfFieldValues(True) supplies the fixed header target classes "MdeBeleg" and
      ' "Beleg", already formatted for the IN list.
      whereClause.AppendFormat(" AND (ZielKlasse IN ( {0} ))", GetBelegkopfFieldValues(True))
      Dim sqlSelect As New StringBuilder
      sqlSelect.Append("SELECT ImportSpalte")
      sqlSelect.AppendFormat(" FROM {0} WITH (READUNCOMMITTED)", "abaUIBelegeMapping")
      sqlSelect.AppendFormat(" WHERE {0}", whereClause.ToString)
      sqlSelect.AppendFormat(" ORDER BY {0}", "ZielKlasse")
      Return (sqlSelect.ToString)
    End Function

    ''' <summary>
    ''' SQL-Statement ermitteln, um die H-MDE-Spalten für die Übernahmedefinition zu ermitteln
    ''' </summary>
    ''' <returns>SQL-Statement</returns>
    Friend Shared Function UIBelegMappingBelegImportSpaltenSelect(ByVal man As Mandant, ByVal uiEntityNames As String) As String

      Dim whereClause As New StringBuilder
      whereClause.AppendFormat(" (Mandant={0})", man.Id)
      ' The caller's target class names are turned into IN-list values by PrepareSqlStringValues,
      ' the same helper used for the fixed header list.
      Dim importspalte As String = UiBasicFunctions.PrepareSqlStringValues(uiEntityNames)
      whereClause.AppendFormat(" AND (ZielKlasse IN ( {0} ))", importspalte)
      Dim sqlSelect As New StringBuilder
      sqlSelect.Append("SELECT ImportSpalte")
      sqlSelect.AppendFormat(" FROM {0} WITH (READUNCOMMITTED)", "abaUIBelegeMapping")
      sqlSelect.AppendFormat(" WHERE {0}", whereClause.ToString)
      sqlSelect.AppendFormat(" ORDER BY {0}", "ZielKlasse")

      Return (sqlSelect.ToString)
    End Function

    ''' <summary>
    ''' SQL-Statement, ermitteln um die Übernahmedefinition zu laden
    ''' </summary>
    Friend Shared Function UIBelegImportImportDefinitionSelectCommand(ByVal man As Mandant,
                                                                      ByVal importID As System.Int32) As IGenericCommand
      ' Ermitteln der Importdefinition
      Dim whereClause As StringBuilder = GetClause(man, importID)

      Dim sqlImportdefinitionSelect As New StringBuilder
      ' MAX reduces all rows of the import to one value, so the command yields a single row even
      ' if rows differ. SQL returns NULL when the import has no rows.
      sqlImportdefinitionSelect.Append("SELECT MAX(Importdefinition) AS Importdefinition")
      sqlImportdefinitionSelect.AppendFormat(" FROM {0} WITH (READUNCOMMITTED)", "abaUIBelege")
      sqlImportdefinitionSelect.AppendFormat(" WHERE {0}", whereClause.ToString)

      Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlImportdefinitionSelect.ToString)

      Return cmd
    End Function

#End Region

    ''' <summary>
    ''' Returns only a filter fragment with a leading space and no WHERE keyword. Both text values
    ''' pass through SqlStrings.ToSqlString before they are embedded.
    ''' </summary>
    Friend Shared Function UIBelegMappingPropertyClause(ByVal man As Mandant,
                                                        ByVal zielKlasse As String,
                                                        ByVal importSpalte As String) As String

      Dim strClause As New StringBuilder

      strClause.AppendFormat(" (Mandant={0})", man.Id)
      strClause.AppendFormat(" AND (ZielKlasse = {0} )", SqlStrings.ToSqlString(zielKlasse))
      strClause.AppendFormat(" AND (ImportSpalte = {0} )", SqlStrings.ToSqlString(importSpalte))

      Return strClause.ToString
    End Function

    ''' <summary>
    ''' Returns the builder rather than a string, with a leading space and no WHERE keyword. Callers
    ''' add " WHERE " themselves.
    ''' </summary>
    Private Shared Function GetClause(ByVal man As Mandant, ByVal importID As Int32) As StringBuilder
      Dim strClause As New StringBuilder

      strClause.AppendFormat(" (Mandant={0})", man.Id)
      strClause.AppendFormat(" AND (ImportID={0})", importID)

      Return strClause
    End Function

    ''' <summary>
    ''' Same filter as the two-argument overload, narrowed further to one row ID.
    ''' </summary>
    Private Shared Function GetClause(ByVal man As Mandant, ByVal importID As Int32, ByVal id As Int32) As StringBuilder
      Dim strClause As New StringBuilder

      strClause.AppendFormat(" (Mandant={0})", man.Id)
      strClause.AppendFormat(" AND (ImportID={0})", importID)
      strClause.AppendFormat(" AND (ID={0})", id)

      Return strClause
    End Function

    ''' <summary>
    ''' Die Filter-Clause für die Selektion der Belegpositionen anhand des Belegkopfs vornehmen
    ''' </summary>
    Friend Shared Function GetUIBelegPositionenClause(ByVal man As Mandant,
                                                      ByVal importID As Int32,
                                                      ByVal rsUIKopf As IGenericRecordset) As StringBuilder

      ' Basic-Clause
      Dim strClause As New StringBuilder
      strClause.AppendFormat(" (Mandant={0})", man.Id)
      strClause.AppendFormat(" AND (ImportID={0})", importID)

      ' Felder aus den Importspalten
      Dim fieldValues As String = UIBelegDataProvider.UiBelegMappingGetBelegImportSpalten(man, "")
      Dim maxColumn As Int16 = Expression.Count(fieldValues, ",")
      ' Each index i takes the i-th comma-separated entry through Expression.Parse. The upper
      ' bound is whatever Expression.Count reports for the list.
      For i As Int16 = 1 To maxColumn
        Dim fieldName As String = Expression.Parse(fieldValues, i, ",")
        fieldName = Trim(fieldName)
        ' Blank entries are skipped, and so are mapped columns the header recordset lacks. Such
        ' columns add no condition, which widens the filter.
        If (Not Info.IsNullOrEmpty(fieldName)) Then
          If (rsUIKopf.Contains(fieldName)) Then
            Try
              ' A NULL header value needs IS NULL, because "= NULL" never matches in SQL.
              If (rsUIKopf.IsDBNull(fieldName)) Then
                strClause.AppendFormat(" AND ({0} IS NULL)", fieldName)
              Else
                ' The literal's format is chosen by the runtime type name of the header value. For
                ' example, Int32 42 gives "(Menge = 42)" unquoted, while Decimal 12.5 gives "12.5"
                ' through the invariant culture, so a German comma separator cannot end up in the
                ' SQL.
                Select Case rsUIKopf.GetValue(fieldName).GetType.Name
                  Case GetType(String).Name
                    strClause.AppendFormat(" AND ({0} = {1})", fieldName, SqlStrings.ToSqlString(rsUIKopf.GetString(fieldName)))

                  Case GetType(Date).Name
                    strClause.AppendFormat(" AND ({0} = {1})", fieldName, DateTimeHelper.DateToAdo(rsUIKopf.GetDateTime(fieldName), True))

                  Case GetType(Int16).Name, GetType(Int32).Name
                    strClause.AppendFormat(" AND ({0} = {1})", fieldName, ConversionHelper.ToInt32(rsUIKopf.GetValue(fieldName)))

                  Case GetType(Decimal).Name
                    strClause.AppendFormat(" AND ({0} = {1})", fieldName, ConversionHelper.ToDecimal(rsUIKopf.GetValue(fieldName)).ToString(CultureInfo.InvariantCulture))

                  Case Else
                    ' Types not listed above are converted to text with the invariant culture and
                    ' quoted like strings.
                    strClause.AppendFormat(" AND ({0} = {1})", fieldName, SqlStrings.ToSqlString(Convert.ToString(rsUIKopf.GetValue(fieldName), CultureInfo.InvariantCulture)))
                End Select
              End If
            Catch ex As Exception
              Dim kpfValue As String = ConversionHelper.ToString(rsUIKopf.GetValue(fieldName))
              Throw New OfficeLineException(
                String.Format(My.Resources.errCreateFilterFailed, fieldName, kpfValue, ex.Message))
            End Try
          End If
        End If
      Next

      ' Returned as a builder so callers can append further conditions before using it.
      Return strClause
    End Function

#Region "Update"
    ''' <summary>
    ''' Export-Datum aktualisieren, wenn Import nach extern erfolgt ist
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="importID">ImportID</param>
    Friend Shared Function UpdateImportDatum(ByVal man As Mandant,
                                             ByVal importID As Int32) As String
      ' Update mit Filter
      Dim strUpdate As String = ""
      Dim whereClause As StringBuilder = GetClause(man, importID)

      Dim sqlUpdate As New StringBuilder
      sqlUpdate.AppendFormat("UPDATE {0}", "abaUIBelege")
      ' Every row of the import gets the same timestamp, taken from the local clock when the
      ' statement is built rather than when it runs.
      sqlUpdate.AppendFormat(" SET MDEExportDatum = {0} ", Renlarex.Core.Tools.DateTimeHelper.DateToAdo(Now, True))
      sqlUpdate.AppendFormat(" WHERE {0}", whereClause.ToString)

      Return sqlUpdate.ToString
    End Function
#End Region

    ''' <summary>
    ''' The fixed header class list is returned raw, or formatted for an SQL IN list when
    ''' forSqlQuery is True.
    ''' </summary>
    Private Shared Function GetBelegkopfFieldValues(ByVal forSqlQuery As Boolean) As String
      Dim headValues As String = "MdeBeleg,Beleg"

      If (forSqlQuery) Then
        Return (UiBasicFunctions.PrepareSqlStringValues(headValues))
      Else
        Return (headValues)
      End If
    End Function

    ''' <summary>
    ''' Same pattern as GetBelegkopfFieldValues, but for the position target classes.
    ''' </summary>
    Private Shared Function GetBelegpositionFieldValues(ByVal forSqlQuery As Boolean) As String
      Dim posValues As String = "MdeBelegPosition,BelegPosition"

      If (forSqlQuery) Then
        Return (UiBasicFunctions.PrepareSqlStringValues(posValues))
      Else
        Return (posValues)
      End If
    End Function

    ''' <summary>
    ''' SQL-Statement ermitteln, um mit Hilfe des externen Empfängers
    ''' das Konto herauszufinden
    ''' </summary>
    Friend Shared Function GetEmpfaengerExternSelectCommand(ByVal man As Mandant,
                                                            ByVal empfaengerExtern As String,
                                                            ByVal ktoArt As String) As IGenericCommand
      Dim whereClause As New StringBuilder
      ' The values go in as @-parameters bound after the command is created, so they are not
      ' concatenated into the text.
      whereClause.Append(" (ELBELORAdressen.Mandant = @Mandant)")
      whereClause.Append(" AND (ELBELORKontokorrent.KtoArt = @KtoArt)")
      whereClause.Append(" AND (ELBELORAdressen.USER_EmpfaengerExtern = @USER_EmpfaengerExtern)")

      Dim sqlSelect As New StringBuilder
      sqlSelect.Append("SELECT ELBELORKontokorrent.Kto")
      sqlSelect.Append(", ELBELORAdressen.Adresse, ELBELORAdressen.Matchcode")
      sqlSelect.Append(" FROM ELBELORAdressen WITH (ReadUncommitted)")
      ' INNER JOIN drops addresses that have no Kontokorrent row, so only addresses with an
      ' account of the requested KtoArt are returned.
      sqlSelect.Append(" INNER JOIN ELBELORKontokorrent WITH (ReadUncommitted)")
      sqlSelect.Append("  ON ELBELORAdressen.Mandant = ELBELORKontokorrent.Mandant")
      sqlSelect.Append("  AND ELBELORAdressen.Adresse = ELBELORKontokorrent.Adresse")

      sqlSelect.AppendFormat(" WHERE {0}", whereClause.ToString)
      sqlSelect.AppendFormat(" ORDER BY ELBELORKontokorrent.Kto")

      Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlSelect.ToString, True)
      ' Mandant is bound as Int16, the type man.Id is passed with here.
      cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
      cmd.AppendInParameter("KtoArt", GetType(String), ktoArt)
      cmd.AppendInParameter("USER_EmpfaengerExtern", GetType(String), empfaengerExtern)

      Return (cmd)
    End Function

    ''' <summary>
    ''' SQL-Statement ermitteln, um mit Hilfe der ILN-Nummer
    ''' das Konto herauszufinden
    ''' </summary>
    ''' <param name="iln">ILN-Nummer</param>
    Friend Shared Function GetEmpfaengerIlnSelectCommand(ByVal man As Mandant,
                                                         ByVal iln As String, ByVal ktoArt As String) As IGenericCommand
      Dim whereClause As New StringBuilder
      whereClause.Append(" (ELBELORAdressen.Mandant = @Mandant)")
      ' The KtoArt condition is added only when ktoArt is non-empty. Otherwise accounts of every
      ' type are returned.
      If (Not Renlarex.Core.Tools.Info.IsNullOrEmpty(ktoArt)) Then
        whereClause.Append(" AND (ELBELORKontokorrent.KtoArt = @KtoArt)")
      End If

      whereClause.Append(" AND (ELBELORAdressen.USER_ILN = @USER_ILN)")

      Dim sqlSelect As New StringBuilder
      sqlSelect.Append("SELECT ELBELORKontokorrent.Kto")
      sqlSelect.Append(", ELBELORAdressen.Adresse, ELBELORAdressen.Matchcode")
      sqlSelect.Append(" FROM ELBELORAdressen WITH (ReadUncommitted)")
      ' LEFT JOIN keeps addresses without a Kontokorrent row when no KtoArt is given, and their
      ' Kto comes back NULL. SQL Server sorts NULL first under ORDER BY Kto. When KtoArt is
      ' filtered, those rows fail the condition and drop out.
      sqlSelect.Append(" LEFT JOIN ELBELORKontokorrent WITH (ReadUncommitted)")
      sqlSelect.Append("  ON ELBELORAdressen.Mandant = ELBELORKontokorrent.Mandant")
      sqlSelect.Append("  AND ELBELORAdressen.Adresse = ELBELORKontokorrent.Adresse")
      sqlSelect.AppendFormat(" WHERE {0}", whereClause.ToString)
      sqlSelect.AppendFormat(" ORDER BY ELBELORKontokorrent.Kto")

      Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlSelect.ToString, True)
      cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
      ' The KtoArt parameter is bound even when the text contains no @KtoArt placeholder.
      cmd.AppendInParameter("KtoArt", GetType(String), ktoArt)
      cmd.AppendInParameter("USER_ILN", GetType(String), iln)

      Return (cmd)
    End Function
  End Class
End Namespace
