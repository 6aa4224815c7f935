' Builds the SQL Server statements that read, delete and insert-or-update one batch row in
' ELBELORChargen for a Mandant. ChargenItemClause turns the match condition into text through a
' parameterised command, and the select, delete and save builders paste that text into their own
' statements. Whether AuspraegungID is part of the match comes from a schema check cached in the
' Mandant's ParameterBag, the item's ChargeMitArtikelVarianten flag, or an explicit argument. For
' saving, the column template, the update text and ChargenItemFillCommand each walk the fixed
' fields plus chargenItem.UserProperties with the same skip rules, so the SQL text and the bound
' parameters stay in step.
Imports System.Text
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.Core.Tools

''' <summary>
''' Builds the SQL commands that read, save and delete ELBELORChargen rows. All WHERE clauses come
''' from ChargenItemClause, so select, delete and save match the same row.
''' </summary>
Public Class ChargenItemSql
  ''' <summary>
  ''' Prüfft ob Chargen Bewegungen mit Artikel-Varianten verwalten werden 
  ''' Seit Dotnet 800.1608.1.18
  ''' </summary>
  Friend Shared Function ChargeMitArtikelVarianten(ByVal man As Mandant) As Boolean

    ' The INFORMATION_SCHEMA lookup runs only on the first call per Mandant; every later call
    ' reads the cached short, so a column added afterwards is not seen through this cached value.
    If man.ParameterBag.ExistParameter("ChargeMitArtikelVarianten") Then
      'bereits geladenes Schema
      Return man.ParameterBag.ShortValues("ChargeMitArtikelVarianten") <> 0
    Else
      Dim bResult As Boolean = False
      Dim sb As New StringBuilder
      'File muss im Schema vorhanden sein
      sb.AppendFormat("SELECT c.COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS AS c")
      ' Table and column names are passed as parameters, and only the names are matched, so a
      ' same-named table in any schema of the current database also counts.
      sb.AppendFormat(" WHERE c.TABLE_NAME = @TABLE_NAME AND c.COLUMN_NAME = @COLUMN_NAME")
      'Command erzeugen
      Dim command As IGenericCommand = DirectCast(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sb.ToString())
      'Parameter
      command.AppendInParameter("TABLE_NAME", GetType(String), "ELBELORChargen")
      command.AppendInParameter("COLUMN_NAME", GetType(String), "AuspraegungID")

      'Schema abfragen
      Using reader As IGenericReader = command.ExecuteReader()
        ' Any returned row means ELBELORChargen has an AuspraegungID column, so batches are kept per
        ' article variant.
        If reader.HasRows Then
          'Artikelverwaltung aktiviert
          bResult = True
        End If
      End Using

      'Ergebnis in Paramenter-Bag speichern ( bereits geladenes Schema )
      man.ParameterBag.ShortValues("ChargeMitArtikelVarianten") = CType(bResult, Int16)

      ' The cache stores CType(True, Int16), which is -1 in VB, so the cached read tests against
      ' zero rather than one.
      Return bResult
    End If
  End Function

  ''' <summary>
  ''' Takes the variant flag from the item itself instead of querying the schema again.
  ''' </summary>
  Friend Shared Function ChargenItemClause(ByVal man As Mandant, ByVal chargenItem As ChargenItem) As String
    Return ChargenItemClause(man, chargenItem.Artikelnummer, chargenItem.AuspraegungID, chargenItem.Charge, chargenItem.ChargeMitArtikelVarianten)
  End Function

  ''' <summary>
  ''' Always matches on AuspraegungID; for a table without that column use the overload with
  ''' mitArtikelVarianten = False.
  ''' </summary>
  Public Shared Function ChargenItemClause(ByVal man As Mandant, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal charge As String) As String
    Return ChargenItemClause(man, artikelnummer, auspraegungId, charge, True)
  End Function

  ''' <summary>
  ''' Only the DynamicSql text of this throwaway command is returned; the select and delete commands
  ''' built from it append no parameters of their own.
  ''' </summary>
  Public Shared Function ChargenItemClause(ByVal man As Mandant, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal charge As String, ByVal mitArtikelVarianten As Boolean) As String
    Dim clause As New StringBuilder
    If mitArtikelVarianten = True Then
      clause.Append("Mandant = @Mandant AND Artikel = @Artikel AND AuspraegungID = @AuspraegungID AND Charge = @Charge")
    Else
      clause.Append("Mandant = @Mandant AND Artikel = @Artikel AND Charge = @Charge")
    End If

    ' AuspraegungID is bound only in the variant branch, so the parameter list always mirrors the
    ' placeholders in the clause text.
    Dim clauseCommand As IGenericCommand = DirectCast(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(clause.ToString())
    clauseCommand.AppendInParameter("Mandant", GetType(Short), man.Id)
    clauseCommand.AppendInParameter("Artikel", GetType(String), artikelnummer)
    If mitArtikelVarianten = True Then
      clauseCommand.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
    End If
    clauseCommand.AppendInParameter("Charge", GetType(String), charge)

    Return clauseCommand.DynamicSql
  End Function

  Friend Shared Function ChargenItemDeleteCommand(ByVal man As Mandant, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal charge As String, ByVal mitArtikelVarianten As Boolean) As IGenericCommand
    Dim clause As String = ChargenItemClause(man, artikelnummer, auspraegungId, charge, mitArtikelVarianten)
    Dim sb As New StringBuilder
    sb.AppendFormat("DELETE FROM ELBELORChargen WHERE {0}", clause.ToString)
    Dim deleteCommand As IGenericCommand = DirectCast(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sb.ToString(), True)
    Return deleteCommand
  End Function

  ''' <summary>
  ''' One batch does insert-or-update: IF NOT EXISTS on the shared clause chooses INSERT, otherwise
  ''' UPDATE with the same clause.
  ''' </summary>
  Friend Shared Function ChargenItemSaveCommand(ByVal man As Mandant, ByVal chargenItem As ChargenItem) As IGenericCommand

    Dim sb As New StringBuilder
    Dim clause As String = ChargenItemClause(man, chargenItem)

    sb.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", "ELBELORChargen", clause)
    sb.Append(" BEGIN ")
    sb.AppendFormat(" INSERT INTO {0} ( ", "ELBELORChargen")
    ' The template is formatted twice, e.g. "{0}Mandant , {0}Artikel, {0}Charge" gives "Mandant ,
    ' Artikel, Charge" as the column list here and "@Mandant , @Artikel, @Charge" as the value
    ' list below, so columns and values share one order.
    sb.Append(String.Format(ChargenItemSqlInsertCommandTemplate(man, chargenItem), ""))
    sb.Append(", abaFreigabeStatus")
    sb.Append(") VALUES (")
    sb.Append(String.Format(ChargenItemSqlInsertCommandTemplate(man, chargenItem), "@"))
    ' The status function reads @USER_IstFreigegeben, which ChargenItemFillCommand binds after all
    ' user fields; @AuspraegungID is passed to it even when the table has no such column.
    sb.Append(", dbo.abaGetFreigabeStatusCharge(@Mandant,@Artikel,@AuspraegungID,@Charge,@USER_IstFreigegeben)")
    sb.Append(")")
    sb.Append(" END ")

    sb.Append(" ELSE ")

    sb.Append(" BEGIN ")
    sb.AppendFormat(" UPDATE {0} SET  ", "ELBELORChargen")
    sb.Append(ChargenItemSqlUpdateCommandText(man, chargenItem))
    ' The status is recomputed on every update as well, and DbFieldIsCalculated keeps
    ' abaFreigabeStatus out of the user-field lists, so the column is never written from the
    ' item's properties.
    sb.Append(", abaFreigabeStatus = dbo.abaGetFreigabeStatusCharge(@Mandant,@Artikel,@AuspraegungID,@Charge,@USER_IstFreigegeben)")
    sb.AppendFormat(" WHERE {0}", clause)
    sb.Append(" END ")

    Dim insertUpdateCommand As IGenericCommand = DirectCast(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sb.ToString(), True)
    ' Parameters are bound only after the full text is built; their names must match every
    ' @placeholder produced by the template and the update text.
    ChargenItemFillCommand(man, chargenItem, insertUpdateCommand)
    Return insertUpdateCommand
  End Function

  Friend Shared Function ChargenItemSelectCommand(ByVal man As Mandant, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal charge As String, ByVal mitArtikelVarianten As Boolean) As IGenericCommand
    Dim clause As New StringBuilder
    clause.Append(ChargenItemClause(man, artikelnummer, auspraegungId, charge, mitArtikelVarianten))

    Dim select1 As New StringBuilder
    ' The ReadUncommitted hint reads without waiting on locks and can return rows from uncommitted
    ' transactions.
    select1.AppendFormat("SELECT * FROM ELBELORChargen WITH (ReadUncommitted) WHERE {0}", clause.ToString)
    Dim selectCommand1 As IGenericCommand = DirectCast(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(select1.ToString(), True)
    Return selectCommand1
  End Function

#Region "Helper"

  Private Shared Function ChargenItemSqlInsertCommandTemplate(ByVal man As Mandant, ByVal chargenItem As ChargenItem) As String
    Dim sb As New StringBuilder
    sb.Append("{0}Mandant ")
    sb.Append(", {0}Artikel")
    If chargenItem.ChargeMitArtikelVarianten Then
      sb.Append(", {0}AuspraegungID")
    End If
    sb.Append(", {0}Charge")
    sb.Append(", {0}Langtext")
    sb.Append(", {0}Verfallsdatum")

    ' Calculated fields are skipped here, but special-value fields such as USER_IstFreigegeben
    ' stay in the column list and take their value from the parameter bound after the fill loop.
    For Each prop As UserDefinedField In chargenItem.UserProperties
      'calculated fields
      If DbFieldIsCalculated(prop.Name) = True Then
        Continue For
      End If

      'spezial-Insert
      sb.Append(", {0}")
      sb.Append(prop.Name)
    Next

    Return sb.ToString
  End Function

  Private Shared Function ChargenItemSqlUpdateCommandText(ByVal man As Mandant, ByVal chargenItem As ChargenItem) As String
    Dim sb As New StringBuilder
    ' ISNULL still covers a NULL @Langtext, even though the fill method already replaces a blank
    ' Langtext with ".".
    sb.Append(" Langtext = ISNULL(@Langtext, '.')")
    sb.Append(", Verfallsdatum = @Verfallsdatum")

    For Each prop As UserDefinedField In chargenItem.UserProperties
      'calculated fields
      If DbFieldIsCalculated(prop.Name) = True Then
        Continue For
      End If
      sb.AppendFormat(", {0} = @{0}", prop.Name)
    Next

    Return sb.ToString
  End Function

  ''' <summary>
  ''' Binds every parameter the save text refers to: the key fields, Langtext and Verfallsdatum,
  ''' each non-calculated user field, and finally USER_IstFreigegeben derived from FreigabeStatus.
  ''' </summary>
  Private Shared Sub ChargenItemFillCommand(ByVal man As Mandant, ByVal chargenItem As ChargenItem, ByVal command As IGenericCommand)
    'insert-part
    command.AppendInParameter("Mandant", GetType(Short), man.Id)
    command.AppendInParameter("Artikel", GetType(String), chargenItem.Artikelnummer)
    ' Bound also without variants: abaGetFreigabeStatusCharge always reads @AuspraegungID.
    command.AppendInParameter("AuspraegungID", GetType(Integer), chargenItem.AuspraegungID)
    command.AppendInParameter("Charge", GetType(String), chargenItem.Charge)
    'Vorsicht ELBELORChargen.Langtext is NOT NULL
    If String.IsNullOrWhiteSpace(chargenItem.Langtext) Then
      ' Null, empty or whitespace-only text becomes "." because the column does not accept NULL.
      command.AppendInParameter("Langtext", GetType(String), ".")
    Else
      command.AppendInParameter("Langtext", GetType(String), chargenItem.Langtext)
    End If
    ' A date that DateTimeHelper rejects is stored as NULL instead of being sent as a date.
    If DateTimeHelper.IsValidDate(chargenItem.Verfallsdatum) = True Then
      command.AppendInParameter("Verfallsdatum", GetType(DateTime), chargenItem.Verfallsdatum)
    Else
      command.AppendInParameter("Verfallsdatum", GetType(DateTime), DBNull.Value)
    End If

    For Each prop As UserDefinedField In chargenItem.UserProperties
      'calculated fields
      If DbFieldIsCalculated(prop.Name) = True Then
        Continue For
      End If

      'special driven fields
      If DbFieldIsSpecialValue(prop.Name) = True Then
        ' USER_IstFreigegeben is bound once after the loop from FreigabeStatus; binding it here as
        ' well would add the same parameter name twice.
        Continue For
      End If

      ' Each value is converted to the type bound for it; Boolean fields are sent as Short through
      ' ToInt16, and Nothing or DBNull becomes a NULL parameter.
      Select Case prop.Typ
        Case UserDefinedFieldType.Boolean, UserDefinedFieldType.Short
          If prop.Value Is DBNull.Value Or prop.Value Is Nothing Then
            command.AppendInParameter(prop.Name, GetType(Short), DBNull.Value)
          Else
            command.AppendInParameter(prop.Name, GetType(Short), ConversionHelper.ToInt16(prop.Value))
          End If
        Case UserDefinedFieldType.Integer
          If prop.Value Is DBNull.Value Or prop.Value Is Nothing Then
            command.AppendInParameter(prop.Name, GetType(Short), DBNull.Value)
          Else
            command.AppendInParameter(prop.Name, GetType(Integer), ConversionHelper.ToInt32(prop.Value))
          End If
        Case UserDefinedFieldType.Decimal
          If prop.Value Is DBNull.Value Or prop.Value Is Nothing Then
            command.AppendInParameter(prop.Name, GetType(Decimal), DBNull.Value)
          Else
            command.AppendInParameter(prop.Name, GetType(Decimal), ConversionHelper.ToDecimal(prop.Value))
          End If
        Case UserDefinedFieldType.DateTime
          If DateTimeHelper.IsValidDate(prop.Value) = False Then
            command.AppendInParameter(prop.Name, GetType(DateTime), DBNull.Value)
          Else
            command.AppendInParameter(prop.Name, GetType(DateTime), ConversionHelper.ToDateTime(prop.Value))
          End If
        Case UserDefinedFieldType.String
          If prop.Value Is DBNull.Value Or prop.Value Is Nothing Then
            command.AppendInParameter(prop.Name, GetType(String), DBNull.Value)
          Else
            command.AppendInParameter(prop.Name, GetType(String), ConversionHelper.ToString(prop.Value))
          End If
      End Select
    Next

    ' Eingeschränkt maps to 0, Nicht_freigegeben and Preset_freigegeben both map to -1, and any
    ' other status sends NULL to abaGetFreigabeStatusCharge.
    Select Case chargenItem.FreigabeStatus
      Case belnetor.OfficeLine.Integration.abaEnum.abaFREIGABE_STATUS.Eingeschränkt
        command.AppendInParameter("USER_IstFreigegeben", GetType(Short), CType(0, Int16))
      Case belnetor.OfficeLine.Integration.abaEnum.abaFREIGABE_STATUS.Nicht_freigegeben
        command.AppendInParameter("USER_IstFreigegeben", GetType(Short), CType(-1, Int16))
      Case belnetor.OfficeLine.Integration.abaEnum.abaFREIGABE_STATUS.Preset_freigegeben
        command.AppendInParameter("USER_IstFreigegeben", GetType(Short), CType(-1, Int16))
      Case Else
        command.AppendInParameter("USER_IstFreigegeben", GetType(Short), DBNull.Value)
    End Select

  End Sub

  ''' <summary>
  ''' Compares upper-invariant forms, so "ABAFREIGABESTATUS" or "abaartikelcharge" also match; these
  ''' fields are left out of the insert columns, update text and parameters.
  ''' </summary>
  Private Shared Function DbFieldIsCalculated(ByVal fieldName As String) As Boolean
    Dim oUp As String = fieldName.ToUpperInvariant
    If oUp = "abaFreigabeStatus".ToUpperInvariant Then
      Return True
    End If
    If oUp = "abaArtikelCharge".ToUpperInvariant Then
      Return True
    End If

    Return False
  End Function

  ''' <summary>
  ''' Marks fields that stay in the SQL text but whose parameter is bound separately rather than
  ''' from the user property value.
  ''' </summary>
  Private Shared Function DbFieldIsSpecialValue(ByVal fieldName As String) As Boolean
    Dim oUp As String = fieldName.ToUpperInvariant
    If oUp = "USER_IstFreigegeben".ToUpperInvariant Then
      Return True
    End If

    Return False
  End Function

#End Region 'Helper

End Class
