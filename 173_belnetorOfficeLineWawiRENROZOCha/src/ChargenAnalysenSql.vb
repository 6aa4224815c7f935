' Builds, without running, the SQL Server commands for analysis rows in dalnoViaAnalysen: an
' insert-or-update save, a stored-procedure call that returns a Bewertung, a tolerance lookup
' through a scalar function, a count of recent analyses, a select of the Merkmal templates to
' copy, and an insert that turns one template row into a new analysis. Every builder gets its
' connection by casting man.MainDevice to GenericDevice and binds man.Id as the Int16 @Mandant, so
' every statement is scoped to that Mandant. The class keeps no state between calls. The copy path
' runs in two steps: the caller runs ZZ_SelectAnalysenMerkmaleForCopyCommand, then passes its
' reader, positioned on a row, to InsertAnalysenMerkmalCopyCommand, which reads the Bezeichnung
' and MerkmalGruppe columns that the select adds by name.
Imports System.Text
Imports Renlarex.OfficeLine.Engine
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports belnetor.OfficeLine.Integration.abaEnum
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Extensions

''' <summary>
''' Builds, but does not run, the parameterized commands for dalnoViaAnalysen; every command is
''' scoped to the client of the given Mandant.
''' </summary>
Public Class ChargenAnalysenSql


#Region "Implementation"

  Private Shared Function GetClause(ByVal man As Mandant, ByVal chargenAnalyse As dalnoViaAnalyse) As String
    Dim sqlline As StringBuilder = New StringBuilder
    ' The key is the pair (Mandant, AnalysenID). If it changes, FillCommand must still bind both
    ' names, because SaveCommand's final command only gets parameters from there.
    sqlline.Append("Mandant = @Mandant AND AnalysenID = @AnalysenID")

    Dim command = CType(man.MainDevice, Renlarex.OfficeLine.Data.GenericDevice).GenericConnection.CreateSqlStringCommand(sqlline.ToString())
    command.AppendInParameter("Mandant", GetType(Int16), man.Id)
    command.AppendInParameter("AnalysenID", GetType(Int32), chargenAnalyse.AnalysenID)

    ' Only this text leaves the method. The command object built above is dropped once it has
    ' produced it.
    Return command.DynamicSql
  End Function

  ''' <summary>
  ''' Builds a single-batch upsert: IF NOT EXISTS(row with key) BEGIN INSERT ... END ELSE BEGIN
  ''' UPDATE ... WHERE key END. Whether the row is inserted or updated is decided on the server in
  ''' one round trip, not by the caller. chargenAnalyse.AnalysenID must already hold the row's id,
  ''' because it is the lookup key in both branches.
  ''' </summary>
  Friend Shared Function SaveCommand(ByVal man As Mandant, ByVal chargenAnalyse As dalnoViaAnalyse) As Renlarex.OfficeLine.Data.IGenericCommand
    Dim sqlline As StringBuilder
    Dim clause As String
    ' The clause is fetched once and reused twice below, so the existence test and the UPDATE
    ' always filter on the identical condition.
    clause = GetClause(man, chargenAnalyse)
    sqlline = New StringBuilder

    ' AppendFormat puts the table name in {0} and the key clause in {1}, giving "IF NOT EXISTS
    ' (SELECT 1 FROM dalnoViaAnalysen WHERE Mandant = ... AND AnalysenID = ...)".
    sqlline.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", "dalnoViaAnalysen", clause)
    sqlline.Append(" BEGIN ")
    sqlline.AppendFormat(" INSERT INTO {0} ( ", "dalnoViaAnalysen")

    ' The same template is formatted twice, first with an empty prefix to get column names and
    ' then with "@" to get parameter names. For example " {0}Mandant, {0}AnalysenID" becomes "
    ' Mandant, AnalysenID" here and " @Mandant, @AnalysenID" for VALUES. This keeps both lists in
    ' the same order with the same count (33 entries).
    sqlline.Append(String.Format(SqlInsertCommandTemplate(chargenAnalyse, False), ""))


    sqlline.Append(")")
    sqlline.Append(" VALUES (")
    ' Formatting the values=True version with "@" turns each date entry into "CONVERT(datetime,
    ' @Datum)" and similar, while every other column is inserted from its parameter directly.
    sqlline.Append(String.Format(SqlInsertCommandTemplate(chargenAnalyse, True), "@"))
    sqlline.Append(")")
    sqlline.Append(" END ")

    ' The ELSE branch runs when the key already exists. It overwrites every column except the two
    ' key columns with the current values from chargenAnalyse.
    sqlline.Append(" ELSE ")

    sqlline.Append(" BEGIN ")
    sqlline.AppendFormat(" UPDATE {0} SET ", "dalnoViaAnalysen")
    sqlline.Append(SqlUpdateCommandText(chargenAnalyse))

    ' The UPDATE reuses the same key clause as the existence test, so it changes at most the one
    ' row that the test found.
    sqlline.AppendFormat(" WHERE {0}", clause)
    sqlline.Append(" END ")

    ' The SQL text is complete before parameters are added. FillCommand then binds every @name the
    ' text refers to, for both the INSERT and the UPDATE branch.
    Dim command = CType(man.MainDevice, Renlarex.OfficeLine.Data.GenericDevice).GenericConnection.CreateSqlStringCommand(sqlline.ToString(), True)

    ' One set of parameters serves both branches, because the INSERT values and the UPDATE
    ' assignments use the same @names.
    FillCommand(man, chargenAnalyse, command)

    Return command
  End Function

  ''' <summary>
  ''' Returns the 33-entry column list with a {0} placeholder in front of each name. The caller
  ''' decides with String.Format whether that becomes a column name ("") or a parameter name ("@").
  ''' The values flag only adds the CONVERT(datetime, ...) wrapper around the six date entries. The
  ''' column count and order must therefore be the same for both flag values, or INSERT columns and
  ''' VALUES would no longer line up.
  ''' </summary>
  Private Shared Function SqlInsertCommandTemplate(ByVal chargenAnalyse As dalnoViaAnalyse, ByVal values As Boolean) As String
    Dim sqlline As StringBuilder

    sqlline = New StringBuilder
    ' Each literal keeps its leading comma and space so that entries can be appended in any order
    ' without a trailing comma. The first entry has no comma.
    sqlline.Append(" {0}Mandant")
    sqlline.Append(", {0}AnalysenID")
    sqlline.Append(", {0}Artikelnummer")
    sqlline.Append(", {0}AuspraegungID")
    sqlline.Append(", {0}Charge")
    sqlline.Append(", {0}AnalysenReferenz")
    sqlline.Append(", {0}MerkmalID")
    sqlline.Append(", {0}Bezeichnung")
    sqlline.Append(", {0}AnalysenReferenzBezeichnung")
    sqlline.Append(", {0}MerkmalGruppe")
    sqlline.Append(", {0}ProbenPalette")
    sqlline.Append(", {0}ProbenQuelle")
    sqlline.Append(", {0}WiederholungsID")
    sqlline.Append(", {0}WiederholungsTyp")
    sqlline.Append(", {0}Bemerkungen")
    sqlline.Append(", {0}Bearbeiter")
    ' Only the VALUES side converts. The column-name side must stay the bare name, because CONVERT
    ' cannot appear in an INSERT column list.
    If values Then
      sqlline.Append(", CONVERT(datetime, {0}Datum)")
    Else
      sqlline.Append(", {0}Datum")
    End If
    sqlline.Append(", {0}StatusBearbeiter")
    If values Then
      sqlline.Append(", CONVERT(datetime, {0}StatusDatum)")
    Else
      sqlline.Append(", {0}StatusDatum")
    End If
    sqlline.Append(", {0}IstwertOperator")
    sqlline.Append(", {0}IstwertNum")
    sqlline.Append(", {0}IstwertText")
    If values Then
      sqlline.Append(", CONVERT(datetime, {0}IstwertDate)")
    Else
      sqlline.Append(", {0}IstwertDate")
    End If
    sqlline.Append(", {0}SollwertNum")
    sqlline.Append(", {0}SollwertText")
    If values Then
      sqlline.Append(", CONVERT(datetime, {0}SollwertDate)")
    Else
      sqlline.Append(", {0}SollwertDate")
    End If
    sqlline.Append(", {0}ToleranzAbsolutMinNum")
    sqlline.Append(", {0}ToleranzAbsolutMinText")
    If values Then
      sqlline.Append(", CONVERT(datetime, {0}ToleranzAbsolutMinDate)")
    Else
      sqlline.Append(", {0}ToleranzAbsolutMinDate")
    End If
    sqlline.Append(", {0}ToleranzAbsolutMaxNum")
    sqlline.Append(", {0}ToleranzAbsolutMaxText")
    If values Then
      sqlline.Append(", CONVERT(datetime, {0}ToleranzAbsolutMaxDate)")
    Else
      sqlline.Append(", {0}ToleranzAbsolutMaxDate")
    End If
    ' Bewertung is the last entry on both sides. New columns must be added to both branches of
    ' every values check, to SqlUpdateCommandText and to FillCommand.
    sqlline.Append(", {0}Bewertung")

    Return sqlline.ToString
  End Function

  ''' <summary>
  ''' Builds the SET list for the UPDATE branch of SaveCommand. It has the same 31 non-key columns
  ''' as the insert template, leaves out Mandant and AnalysenID, and wraps the same six date
  ''' parameters in CONVERT(datetime, ...).
  ''' </summary>
  Private Shared Function SqlUpdateCommandText(ByVal chargenAnalyse As dalnoViaAnalyse) As String

    Dim sqlline As StringBuilder
    sqlline = New StringBuilder
    ' The first assignment has no leading comma, because it directly follows " UPDATE
    ' dalnoViaAnalysen SET " in SaveCommand.
    sqlline.Append(" Artikelnummer = @Artikelnummer")
    sqlline.Append(", AuspraegungID = @AuspraegungID")
    sqlline.Append(", Charge = @Charge")
    sqlline.Append(", AnalysenReferenz = @AnalysenReferenz")
    sqlline.Append(", MerkmalID = @MerkmalID")
    sqlline.Append(", Bezeichnung = @Bezeichnung")
    sqlline.Append(", AnalysenReferenzBezeichnung = @AnalysenReferenzBezeichnung")
    sqlline.Append(", MerkmalGruppe = @MerkmalGruppe")
    sqlline.Append(", ProbenPalette = @ProbenPalette")
    sqlline.Append(", ProbenQuelle = @ProbenQuelle")
    sqlline.Append(", WiederholungsID = @WiederholungsID")
    sqlline.Append(", WiederholungsTyp = @WiederholungsTyp")
    sqlline.Append(", Bemerkungen = @Bemerkungen")
    sqlline.Append(", Bearbeiter = @Bearbeiter")
    sqlline.Append(", Datum = CONVERT(datetime, @Datum)")
    sqlline.Append(", StatusBearbeiter = @StatusBearbeiter")
    sqlline.Append(", StatusDatum = CONVERT(datetime, @StatusDatum)")
    sqlline.Append(", IstwertOperator = @IstwertOperator")
    sqlline.Append(", IstwertNum = @IstwertNum")
    sqlline.Append(", IstwertText = @IstwertText")
    sqlline.Append(", IstwertDate = CONVERT(datetime, @IstwertDate)")
    sqlline.Append(", SollwertNum = @SollwertNum")
    sqlline.Append(", SollwertText = @SollwertText")
    sqlline.Append(", SollwertDate = CONVERT(datetime, @SollwertDate)")
    sqlline.Append(", ToleranzAbsolutMinNum = @ToleranzAbsolutMinNum")
    sqlline.Append(", ToleranzAbsolutMinText = @ToleranzAbsolutMinText")
    sqlline.Append(", ToleranzAbsolutMinDate = CONVERT(datetime, @ToleranzAbsolutMinDate)")
    sqlline.Append(", ToleranzAbsolutMaxNum = @ToleranzAbsolutMaxNum")
    sqlline.Append(", ToleranzAbsolutMaxText = @ToleranzAbsolutMaxText")
    sqlline.Append(", ToleranzAbsolutMaxDate = CONVERT(datetime, @ToleranzAbsolutMaxDate)")
    sqlline.Append(", Bewertung = @Bewertung")

    Return sqlline.ToString
  End Function

  Private Shared Sub FillCommand(ByVal man As Mandant, ByVal chargenAnalyse As dalnoViaAnalyse, ByVal command As Renlarex.OfficeLine.Data.IGenericCommand)

    ' Mandant and AnalysenID are bound again here, even though GetClause already bound them. Its
    ' parameters stayed on a different command, and the key clause inside SaveCommand's text still
    ' refers to these names.
    command.AppendInParameter("Mandant", GetType(Int16), man.Id)
    command.AppendInParameter("AnalysenID", GetType(Int32), chargenAnalyse.AnalysenID)
    command.AppendInParameter("Artikelnummer", GetType(String), chargenAnalyse.Artikelnummer)
    command.AppendInParameter("AuspraegungID", GetType(Int32), chargenAnalyse.AuspraegungID)
    command.AppendInParameter("Charge", GetType(String), chargenAnalyse.Charge)
    command.AppendInParameter("AnalysenReferenz", GetType(String), chargenAnalyse.AnalysenReferenz)
    command.AppendInParameter("MerkmalID", GetType(Int32), chargenAnalyse.MerkmalID)
    command.AppendInParameter("Bezeichnung", GetType(String), chargenAnalyse.Bezeichnung)
    command.AppendInParameter("AnalysenReferenzBezeichnung", GetType(String), chargenAnalyse.AnalysenReferenzBezeichnung)
    command.AppendInParameter("MerkmalGruppe", GetType(Int32), chargenAnalyse.MerkmalGruppe)
    command.AppendInParameter("ProbenPalette", GetType(String), chargenAnalyse.ProbenPalette)
    command.AppendInParameter("ProbenQuelle", GetType(String), chargenAnalyse.ProbenQuelle)
    command.AppendInParameter("WiederholungsID", GetType(Int32), chargenAnalyse.WiederholungsID)
    command.AppendInParameter("WiederholungsTyp", GetType(String), chargenAnalyse.WiederholungsTyp)
    command.AppendInParameter("Bemerkungen", GetType(String), chargenAnalyse.Bemerkungen)
    command.AppendInParameter("Bearbeiter", GetType(String), chargenAnalyse.Bearbeiter)
    ' Datum and StatusDatum are passed to the OA-date helper as they are, with no Nothing check.
    ' The later date fields branch on Nothing first.
    command.AppendOaDateTimeInParameter("Datum", chargenAnalyse.Datum)
    command.AppendInParameter("StatusBearbeiter", GetType(String), chargenAnalyse.StatusBearbeiter)
    command.AppendOaDateTimeInParameter("StatusDatum", chargenAnalyse.StatusDatum)
    command.AppendInParameter("IstwertOperator", GetType(String), chargenAnalyse.IstwertOperator)

    ' Nullable numeric fields are mapped to DBNull.Value when empty, so the column gets SQL NULL
    ' and not zero. For example, IstwertNum = Nothing binds @IstwertNum as a Decimal-typed NULL.
    If chargenAnalyse.IstwertNum Is Nothing Then
      command.AppendInParameter("IstwertNum", GetType(Decimal), DBNull.Value)
    Else
      command.AppendInParameter("IstwertNum", GetType(Decimal), chargenAnalyse.IstwertNum)
    End If

    command.AppendInParameter("IstwertText", GetType(String), chargenAnalyse.IstwertText)

    ' An empty date is bound as a Double-typed DBNull under the same name the OA-date helper would
    ' use, so CONVERT(datetime, @IstwertDate) in the SQL receives NULL. The same pattern repeats
    ' for SollwertDate and both Toleranz dates below.
    If chargenAnalyse.IstwertDate Is Nothing Then
      command.AppendInParameter("IstwertDate", GetType(Double), DBNull.Value)
    Else
      command.AppendOaDateTimeInParameter("IstwertDate", chargenAnalyse.IstwertDate)
    End If

    If chargenAnalyse.SollwertNum Is Nothing Then
      command.AppendInParameter("SollwertNum", GetType(Decimal), DBNull.Value)
    Else
      command.AppendInParameter("SollwertNum", GetType(Decimal), chargenAnalyse.SollwertNum)
    End If

    command.AppendInParameter("SollwertText", GetType(String), chargenAnalyse.SollwertText)

    If chargenAnalyse.SollwertDate Is Nothing Then
      command.AppendInParameter("SollwertDate", GetType(Double), DBNull.Value)
    Else
      command.AppendOaDateTimeInParameter("SollwertDate", chargenAnalyse.SollwertDate)
    End If

    If chargenAnalyse.ToleranzAbsolutMinNum Is Nothing Then
      command.AppendInParameter("ToleranzAbsolutMinNum", GetType(Decimal), DBNull.Value)
    Else
      command.AppendInParameter("ToleranzAbsolutMinNum", GetType(Decimal), chargenAnalyse.ToleranzAbsolutMinNum)
    End If
    command.AppendInParameter("ToleranzAbsolutMinText", GetType(String), chargenAnalyse.ToleranzAbsolutMinText)
    If chargenAnalyse.ToleranzAbsolutMinDate Is Nothing Then
      command.AppendInParameter("ToleranzAbsolutMinDate", GetType(Double), DBNull.Value)
    Else
      command.AppendOaDateTimeInParameter("ToleranzAbsolutMinDate", chargenAnalyse.ToleranzAbsolutMinDate)
    End If
    If chargenAnalyse.ToleranzAbsolutMaxNum Is Nothing Then
      command.AppendInParameter("ToleranzAbsolutMaxNum", GetType(Decimal), DBNull.Value)
    Else
      command.AppendInParameter("ToleranzAbsolutMaxNum", GetType(Decimal), chargenAnalyse.ToleranzAbsolutMaxNum)
    End If
    command.AppendInParameter("ToleranzAbsolutMaxText", GetType(String), chargenAnalyse.ToleranzAbsolutMaxText)
    If chargenAnalyse.ToleranzAbsolutMaxDate Is Nothing Then
      command.AppendInParameter("ToleranzAbsolutMaxDate", GetType(Double), DBNull.Value)
    Else
      command.AppendOaDateTimeInParameter("ToleranzAbsolutMaxDate", chargenAnalyse.ToleranzAbsolutMaxDate)
    End If

    ' Bewertung is bound directly, without a Nothing check.
    command.AppendInParameter("Bewertung", GetType(Decimal), chargenAnalyse.Bewertung)

  End Sub

  ''' <summary>
  ''' Builds a call to the stored procedure dbo.dalnoViaAnalysenCalcBewertung. It passes the
  ''' article, Auspraegung and Merkmal keys plus one Istwert and one Sollwert, and reads the result
  ''' from the Decimal output parameter returnvalue once the caller has executed the command. Which
  ''' pair of actual and target fields is sent depends on the Type of
  ''' chargenAnalyse.abaAnalysenMerkmal: date fields for TYPE_DATE, text fields for TYPE_TEXT_75,
  ''' and numeric fields for every other type. The declared .NET type of the two parameters changes
  ''' to match.
  ''' </summary>
  Friend Shared Function RecalcBewertungCommand(ByVal man As Mandant, ByVal chargenAnalyse As dalnoViaAnalyse) As Renlarex.OfficeLine.Data.IGenericCommand

    Try

      ' Unlike the other builders, this one uses a stored-procedure command, so the parameter
      ' names must match the procedure's own parameter names and not placeholders in SQL text.
      Dim command = CType(man.MainDevice, Renlarex.OfficeLine.Data.GenericDevice).GenericConnection.CreateStoredProcCommand("dbo.dalnoViaAnalysenCalcBewertung")
      command.AppendInParameter("Mandant", GetType(Int16), man.Id)
      ' Artikelnummer is the only parameter here with an explicit size (31). The same field is
      ' bound without a size in FillCommand.
      command.AppendInParameter("Artikelnummer", GetType(String), 31, chargenAnalyse.Artikelnummer)
      command.AppendInParameter("AuspraegungID", GetType(Int32), chargenAnalyse.AuspraegungID)
      command.AppendInParameter("MerkmalID", GetType(Int32), chargenAnalyse.MerkmalID)
      ' Exactly one branch runs, so Istwert and Sollwert are each appended exactly once whatever
      ' the type.
      If chargenAnalyse.abaAnalysenMerkmal.Type = olUserType.TYPE_DATE Then ' Datumsfelder
        If chargenAnalyse.IstwertDate Is Nothing Then
          command.AppendInParameter("Istwert", GetType(DateTime), DBNull.Value)
        Else
          command.AppendInParameter("Istwert", GetType(DateTime), chargenAnalyse.IstwertDate)
        End If
        If chargenAnalyse.SollwertDate Is Nothing Then
          command.AppendInParameter("Sollwert", GetType(DateTime), DBNull.Value)
        Else
          command.AppendInParameter("Sollwert", GetType(DateTime), chargenAnalyse.SollwertDate)
        End If
      ElseIf chargenAnalyse.abaAnalysenMerkmal.Type = olUserType.TYPE_TEXT_75 Then
        ' Text values are tested with IsNullOrEmpty, so an empty string is also sent as NULL. For
        ' example, IstwertText = "" gives Istwert = DBNull, while "ok" is sent unchanged.
        If Not String.IsNullOrEmpty(chargenAnalyse.IstwertText) Then
          command.AppendInParameter("Istwert", GetType(String), chargenAnalyse.IstwertText)
        Else
          command.AppendInParameter("Istwert", GetType(String), DBNull.Value)
        End If
        If Not String.IsNullOrEmpty(chargenAnalyse.SollwertText) Then
          command.AppendInParameter("Sollwert", GetType(String), chargenAnalyse.SollwertText)
        Else
          command.AppendInParameter("Sollwert", GetType(String), DBNull.Value)
        End If
      Else
        ' The numeric branch is the fallback for every type other than date and TYPE_TEXT_75.
        ' Missing values are tested with HasValue and become NULL.
        If chargenAnalyse.IstwertNum.HasValue Then
          command.AppendInParameter("Istwert", GetType(Decimal), chargenAnalyse.IstwertNum)
        Else
          command.AppendInParameter("Istwert", GetType(Decimal), DBNull.Value)
        End If
        If chargenAnalyse.SollwertNum.HasValue Then
          command.AppendInParameter("Sollwert", GetType(Decimal), chargenAnalyse.SollwertNum)
        Else
          command.AppendInParameter("Sollwert", GetType(Decimal), DBNull.Value)
        End If
      End If
      ' The caller reads this output parameter after execution. Its name must match the
      ' procedure's output parameter.
      command.AppendOutParameter("returnvalue", GetType(Decimal))

      Return command

    Catch ex As Exception
      Throw
    End Try

  End Function

  ''' <summary>
  ''' Builds a one-row, one-column query that asks the scalar function
  ''' dbo.dalnoViaAnalysenGetInToleranz for a single analysis, identified by Mandant and AnalysenID.
  ''' The result column is aliased GetInToleranz, and callers read it under that name.
  ''' </summary>
  Friend Shared Function RefreshToleranzCommand(ByVal man As Mandant, ByVal chargenAnalyse As dalnoViaAnalyse) As Renlarex.OfficeLine.Data.IGenericCommand

    Try

      Dim sqlline As New StringBuilder
      ' The function is called inside a SELECT, so the result comes back as a row and not through
      ' an output parameter as in RecalcBewertungCommand.
      sqlline.Append("SELECT dbo.dalnoViaAnalysenGetInToleranz(@Mandant, @AnalysenID) AS GetInToleranz")

      ' The parameters are appended after the text is built. Both placeholder names in the SELECT
      ' are bound below.
      Dim command = CType(man.MainDevice, Renlarex.OfficeLine.Data.GenericDevice).GenericConnection.CreateSqlStringCommand(sqlline.ToString, True)
      command.AppendInParameter("Mandant", GetType(Int16), man.Id)
      command.AppendInParameter("AnalysenID", GetType(Int32), chargenAnalyse.AnalysenID)

      Return command

    Catch ex As Exception
      Throw
    End Try

  End Function

  ''' <summary>
  ''' für die Abfrage der Anzahl der Analysen innerhalb eines Intervallzeitraums
  ''' </summary>
  ''' <param name="intervallAnzahl"> anzahl der tage/stunden</param>
  Friend Shared Function SelectAnzahlAnalysenImIntervallZeitraumCommand(ByVal man As Mandant, ByVal artikelnummer As String, ByVal auspraegungId As Int32, ByVal merkmalId As Int32, ByVal intervallAnzahl As Integer, ByVal intervallModus As AnalyseIntervallModus) As Renlarex.OfficeLine.Data.IGenericCommand
    ' Computes a cutoff by going back intervallAnzahl days or hours from the local DateTime.Now.
    ' The query counts analyses of the given article, Auspraegung and Merkmal whose Datum is at or
    ' after that cutoff. For example, in hour mode with intervallAnzahl = 6 at 14:00, the cutoff
    ' is 08:00 the same day. With 0 the cutoff is the current moment.
    Dim compareDate As DateTime
    Try
      Select Case intervallModus
        Case AnalyseIntervallModus.Tage
          ' The count is negated so that DateAdd moves backwards in time. A negative
          ' intervallAnzahl would therefore put the cutoff in the future.
          compareDate = DateAdd(DateInterval.DayOfYear, (-1 * intervallAnzahl), DateTime.Now)
        Case AnalyseIntervallModus.Stunden
          compareDate = DateAdd(DateInterval.Hour, (-1 * intervallAnzahl), DateTime.Now)
        Case Else
          ' Any other mode is rejected before any SQL is built, so callers get an
          ' ArgumentException and never a command with an unset cutoff.
          Throw New ArgumentException(String.Format("IntervallModus '{0}' nicht zulässig", intervallModus))
      End Select

      Dim sqlline As New StringBuilder
      sqlline.Append("SELECT COUNT(*) AS Anzahl")
      ' The ReadUncommitted table hint allows dirty reads, so the count can include rows from
      ' transactions that have not committed.
      sqlline.Append(" FROM dalnoViaAnalysen  WITH(ReadUncommitted)")
      sqlline.Append(" WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID")
      sqlline.Append(" AND MerkmalID = @MerkmalID")

      ' The comparison is inclusive, so an analysis stamped exactly at the cutoff is counted.
      sqlline.Append(" AND Datum >= CONVERT(datetime, @datum)")

      Dim command = CType(man.MainDevice, Renlarex.OfficeLine.Data.GenericDevice).GenericConnection.CreateSqlStringCommand(sqlline.ToString, True)
      command.AppendInParameter("Mandant", GetType(Int16), man.Id)
      command.AppendInParameter("Artikelnummer", GetType(String), artikelnummer)
      command.AppendInParameter("AuspraegungID", GetType(Int32), auspraegungId)
      command.AppendInParameter("MerkmalID", GetType(Int32), merkmalId)
      ' The cutoff is bound through the same OA-date helper that is used for Datum when rows are
      ' saved, and it is converted with CONVERT(datetime, ...) in the SQL.
      command.AppendOaDateTimeInParameter("Datum", compareDate)

      Return command

    Catch ex As Exception
      Throw
    End Try

  End Function

  ''' <summary>
  ''' Selects the active Merkmal templates that are copied into new analyses. Artikel mode reads
  ''' abaArtikelAnalysenMerkmale. Konto mode reads abaArtikelAnalysenMerkmaleKto for one Kto with
  ''' AuspraegungID 0. Any other mode throws ArgumentException. Both modes join abaAnalysenMerkmale
  ''' to add Bezeichnung, MerkmalGruppe, Aktiv, Type (as MerkmalTyp) and Nullable, and order by
  ''' MerkmalID. When istStuecklistenelement is True, the filter compares the article with referenz
  ''' instead of artikel.
  ''' </summary>
  Friend Shared Function ZZ_SelectAnalysenMerkmaleForCopyCommand(ByVal man As Mandant, ByVal artikel As String, ByVal referenz As String, ByVal mode As abaEnum.AnalysenCopyModes, ByVal istStuecklistenelement As Boolean, ByVal wiederholungsTyp As abaWiederholungsTyp, ByVal kto As String) As Renlarex.OfficeLine.Data.IGenericCommand

    Dim sqlline As New StringBuilder()

    ' Both branches only append text to sqlline. The parameters are bound once after the If, so
    ' every branch must use only the names bound there.
    If mode = AnalysenCopyModes.AnalysenCopyModeArtikel Then

      sqlline.Append("SELECT abaArtikelAnalysenMerkmale.*")

      sqlline.Append(", abaAnalysenMerkmale.Bezeichnung")
      sqlline.Append(", abaAnalysenMerkmale.MerkmalGruppe")
      sqlline.Append(", abaAnalysenMerkmale.Aktiv")
      ' Type is wrapped in double quotes to use it as a quoted identifier, and it is aliased
      ' MerkmalTyp so the extra columns can be told apart from the template table's own columns.
      sqlline.Append(", abaAnalysenMerkmale.""Type"" AS MerkmalTyp")
      sqlline.Append(", abaAnalysenMerkmale.Nullable")

      sqlline.Append(" FROM abaArtikelAnalysenMerkmale WITH (ReadUncommitted)")

      'nur abaArtikelAnalysenMerkmale.* markieren,da sonst ein Konflikt zum Typ AnalysenMerkmal auftritt

      sqlline.Append(" INNER JOIN abaAnalysenMerkmale WITH (ReadUncommitted)")
      sqlline.Append("  ON abaArtikelAnalysenMerkmale.Mandant = abaAnalysenMerkmale.Mandant")
      sqlline.Append("  AND abaArtikelAnalysenMerkmale.MerkmalID = abaAnalysenMerkmale.MerkmalID")

      ' #11390 Wiederholungstyp beachten

      If wiederholungsTyp IsNot Nothing Then
        ' The repetition table is joined only when a repetition type is given. The WHERE below
        ' then keeps only the rows for that type.
        sqlline.Append(" INNER JOIN abaArtikelAnalysenMerkmaleWdh WITH (ReadUncommitted)")
        sqlline.Append("  ON abaArtikelAnalysenMerkmaleWdh.Mandant = abaArtikelAnalysenMerkmale.Mandant")
        sqlline.Append("  AND abaArtikelAnalysenMerkmaleWdh.Artikelnummer = abaArtikelAnalysenMerkmale.Artikelnummer")
        sqlline.Append("  AND abaArtikelAnalysenMerkmaleWdh.MerkmalID = abaArtikelAnalysenMerkmale.MerkmalID")
      End If

      sqlline.Append(" WHERE (abaArtikelAnalysenMerkmale.Mandant = @Mandant)")

      ' For a parts-list element the template is looked up under the referenced article
      ' (@Referenz) and not the article itself.
      If istStuecklistenelement = True Then
        sqlline.Append(" AND (abaArtikelAnalysenMerkmale.Artikelnummer = @Referenz)")
      Else
        sqlline.Append(" AND (abaArtikelAnalysenMerkmale.Artikelnummer = @Artikelnummer)")
      End If

      ' Without a repetition type, the NOT EXISTS excludes every Merkmal that has any repetition
      ' row. Such Merkmale are then only returned when a matching wiederholungsTyp is passed.
      If wiederholungsTyp Is Nothing Then
        sqlline.Append(" AND NOT EXISTS (SELECT 1 FROM abaArtikelAnalysenMerkmaleWdh WITH (ReadUncommitted)")
        sqlline.Append("                 WHERE abaArtikelAnalysenMerkmaleWdh.Mandant = abaArtikelAnalysenMerkmale.Mandant")
        sqlline.Append("                  AND abaArtikelAnalysenMerkmaleWdh.Artikelnummer = abaArtikelAnalysenMerkmale.Artikelnummer")
        sqlline.Append("                  AND abaArtikelAnalysenMerkmaleWdh.MerkmalID = abaArtikelAnalysenMerkmale.MerkmalID)")
      Else
        sqlline.Append(" AND (abaArtikelAnalysenMerkmaleWdh.WiederholungsTyp = @WiederholungsTyp)")
      End If

      ' Aktiv is compared with -1, so a template is only copied when both the Merkmal itself and
      ' its article assignment carry -1.
      sqlline.Append(" AND abaAnalysenMerkmale.Aktiv = -1")
      sqlline.Append(" AND abaArtikelAnalysenMerkmale.Aktiv = -1")

      sqlline.Append(" ORDER BY abaArtikelAnalysenMerkmale.MerkmalID")

    ElseIf mode = AnalysenCopyModes.AnalysenCopyModeKonto Then

      ' Konto mode selects the same extra columns as Artikel mode, so a reader can be handled the
      ' same way in both modes. It has no repetition filter and checks only the Merkmal's own
      ' Aktiv flag.
      sqlline.Append("SELECT abaArtikelAnalysenMerkmaleKto.*")

      sqlline.Append(", abaAnalysenMerkmale.Bezeichnung")
      sqlline.Append(", abaAnalysenMerkmale.MerkmalGruppe")
      sqlline.Append(", abaAnalysenMerkmale.Aktiv")
      sqlline.Append(", abaAnalysenMerkmale.""Type"" AS MerkmalTyp")
      sqlline.Append(", abaAnalysenMerkmale.Nullable")

      sqlline.Append(" FROM abaArtikelAnalysenMerkmaleKto WITH (ReadUncommitted)")

      'nur abaArtikelAnalysenMerkmaleKto.* markieren,da sonst ein Konflikt zum Typ AnalysenMerkmal auftritt

      sqlline.Append(" INNER JOIN abaAnalysenMerkmale WITH (ReadUncommitted)")
      sqlline.Append("  ON abaArtikelAnalysenMerkmaleKto.Mandant =  abaAnalysenMerkmale.Mandant")
      sqlline.Append("  AND abaArtikelAnalysenMerkmaleKto.MerkmalID =  abaAnalysenMerkmale.MerkmalID")

      sqlline.Append(" WHERE (abaArtikelAnalysenMerkmaleKto.Mandant =  @Mandant)")
      ' Konto-mode rows are narrowed to the given account first, then to the article or reference
      ' below.
      sqlline.Append(" AND (abaArtikelAnalysenMerkmaleKto.Kto = @Kto)")

      If istStuecklistenelement = True Then
        sqlline.Append(" AND (abaArtikelAnalysenMerkmaleKto.Artikelnummer = @Referenz)")
      Else
        sqlline.Append(" AND (abaArtikelAnalysenMerkmaleKto.Artikelnummer = @Artikelnummer)")
      End If

      ' Only templates stored with AuspraegungID 0 are returned in Konto mode.
      sqlline.Append(" AND (abaArtikelAnalysenMerkmaleKto.AuspraegungID = 0)")

      sqlline.Append(" AND abaAnalysenMerkmale.Aktiv = -1")

      sqlline.Append(" ORDER BY abaArtikelAnalysenMerkmaleKto.MerkmalID")

    Else
      ' Unsupported modes fail here, before any command is created.
      Throw New System.ArgumentException(String.Format(
            "Kopier-Modus '{0}' für Analysenmerkmale nicht unterstützt.", mode.ToString))
    End If

    ' Mandant, Artikelnummer, Referenz and Kto are bound in every mode, even when the SQL does not
    ' use some of them. For example, Artikel mode never uses @Kto.
    Dim command = CType(man.MainDevice, Renlarex.OfficeLine.Data.GenericDevice).GenericConnection.CreateSqlStringCommand(sqlline.ToString(), True)
    command.AppendInParameter("Mandant", GetType(Int16), man.Id)
    command.AppendInParameter("Artikelnummer", GetType(String), artikel)
    command.AppendInParameter("Referenz", GetType(String), referenz)
    command.AppendInParameter("Kto", GetType(String), kto)

    ' @WiederholungsTyp appears in the SQL only when a repetition type was given, so it is bound
    ' under the same condition.
    If wiederholungsTyp IsNot Nothing Then
      command.AppendInParameter("WiederholungsTyp", GetType(String), wiederholungsTyp.WiederholungsTyp)
    End If

    Return command

  End Function

  ''' <summary>
  ''' Builds an INSERT for one new dalnoViaAnalysen row from one template row of the reader. The
  ''' column list and the VALUES list are both assembled from the same two conditions: Istwert
  ''' columns only in Artikel mode, and one Sollwert/Toleranz triple chosen by merkmalTyp. The
  ''' parameters below follow the same conditions, so all three places must change together. For
  ''' example, Konto mode with TYPE_TEXT_75 inserts SollwertText, ToleranzAbsolutMinText and
  ''' ToleranzAbsolutMaxText and leaves out every Istwert column.
  ''' </summary>
  Friend Shared Function InsertAnalysenMerkmalCopyCommand(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String, ByVal mode As AnalysenCopyModes, ByVal referenz As String, ByVal wiederholungsTyp As abaWiederholungsTyp, ByVal wiederholungsId As Integer, ByVal reader As Renlarex.OfficeLine.Data.IGenericReader, ByVal merkmalId As Integer, ByVal isNullable As Boolean, ByVal merkmalTyp As obvetorEnum.olUserType, ByVal probenPalette As String, ByVal probenQuelle As String) As Renlarex.OfficeLine.Data.IGenericCommand

    Try
      ' The new AnalysenID is taken from BasicFunctions.GetChargenTan before the SQL is built and
      ' is bound below as @AnalysenID.
      Dim analysenId = BasicFunctions.GetChargenTan(man, "dalnoViaAnalysen", 1)
      Dim sqlline As New StringBuilder()
      sqlline.Append("INSERT INTO dalnoViaAnalysen")
      sqlline.Append(" (Mandant, AnalysenID")
      sqlline.Append(", Artikelnummer, AuspraegungID, Charge, MerkmalID, AnalysenReferenz")
      ' The three Istwert columns are inserted only in Artikel mode. In Konto mode they are not in
      ' the column list and get no parameters.
      If mode = AnalysenCopyModes.AnalysenCopyModeArtikel Then
        sqlline.Append(", IstwertDate, IstwertText, IstwertNum")
      End If
      ' Only the triple that matches the Merkmal type gets a value. TYPE_DATE uses the Date
      ' columns, TYPE_TEXT_75 the Text columns, and every other type the Num columns.
      Select Case merkmalTyp
        Case olUserType.TYPE_DATE
          sqlline.Append(", SollwertDate, ToleranzAbsolutMinDate, ToleranzAbsolutMaxDate")
        Case olUserType.TYPE_TEXT_75
          sqlline.Append(", SollwertText, ToleranzAbsolutMinText, ToleranzAbsolutMaxText")
        Case Else
          sqlline.Append(", SollwertNum, ToleranzAbsolutMinNum, ToleranzAbsolutMaxNum")
      End Select
      sqlline.Append(", Bezeichnung, MerkmalGruppe")
      sqlline.Append(", ProbenPalette, ProbenQuelle")
      sqlline.Append(", WiederholungsID, WiederholungsTyp")
      sqlline.Append(", Bearbeiter, StatusBearbeiter, Datum, StatusDatum)")
      sqlline.Append(" VALUES (")
      sqlline.Append(" @Mandant, @AnalysenID")
      sqlline.Append(", @Artikelnummer, @AuspraegungID, @Charge, @MerkmalID, @AnalysenReferenz")
      If mode = AnalysenCopyModes.AnalysenCopyModeArtikel Then

        sqlline.Append(", CONVERT(datetime, @IstwertDate), @IstwertText, @IstwertNum")

      End If

      ' This must mirror the column Select Case above entry for entry. Only the date triple is
      ' wrapped in CONVERT(datetime, ...).
      Select Case merkmalTyp
        Case olUserType.TYPE_DATE
          sqlline.Append(", CONVERT(datetime, @SollwertDate), CONVERT(datetime, @ToleranzAbsolutMinDate), CONVERT(datetime, @ToleranzAbsolutMaxDate)")
        Case olUserType.TYPE_TEXT_75
          sqlline.Append(", @SollwertText, @ToleranzAbsolutMinText, @ToleranzAbsolutMaxText")
        Case Else
          sqlline.Append(", @SollwertNum, @ToleranzAbsolutMinNum, @ToleranzAbsolutMaxNum")
      End Select
      sqlline.Append(", @Bezeichnung, @MerkmalGruppe")
      sqlline.Append(", @ProbenPalette, @ProbenQuelle")
      sqlline.Append(", @WiederholungsID, @WiederholungsTyp")
      sqlline.Append(", @Bearbeiter, @StatusBearbeiter, CONVERT(datetime, @Datum), CONVERT(datetime, @StatusDatum)")
      sqlline.Append(")")

      Dim command = CType(man.MainDevice, Renlarex.OfficeLine.Data.GenericDevice).GenericConnection.CreateSqlStringCommand(sqlline.ToString())

      ' The command is marked with the insert behaviour. No other builder in this class sets
      ' Behaviour.
      command.Behaviour = Renlarex.OfficeLine.Data.GenericCommandBehaviour.BehaviourInsertCommand

      command.AppendInParameter("Mandant", GetType(Int16), man.Id)
      command.AppendInParameter("AnalysenID", GetType(Int32), analysenId)
      command.AppendInParameter("Artikelnummer", GetType(String), artikel)
      command.AppendInParameter("AuspraegungID", GetType(Int32), auspraegungId)
      command.AppendInParameter("Charge", GetType(String), charge)
      command.AppendInParameter("MerkmalID", GetType(Int32), merkmalId)
      command.AppendInParameter("AnalysenReferenz", GetType(String), referenz)

      ' Initial Istwert values for Artikel-mode copies. A nullable Merkmal starts with all three
      ' Istwert fields empty. A non-nullable one gets a neutral starting value in the field that
      ' matches its type and NULL in the other two.
      If mode = AnalysenCopyModes.AnalysenCopyModeArtikel Then
        ' A nullable Merkmal leaves the Istwert empty whatever its type, so the type defaults
        ' below apply only to non-nullable ones.
        If isNullable Then
          command.AppendOaDateTimeInParameter("IstwertDate", Nothing)
          command.AppendInParameter("IstwertText", GetType(String), DBNull.Value)
          command.AppendInParameter("IstwertNum", GetType(Decimal), DBNull.Value)
        Else
          Select Case merkmalTyp
            Case olUserType.TYPE_DATE
              ' For a non-nullable date Merkmal the actual value starts at Date.FromOADate(0), the
              ' OLE Automation base date. Non-nullable text starts as an empty string and numeric
              ' starts at 0.
              command.AppendOaDateTimeInParameter("IstwertDate", Date.FromOADate(0))
              command.AppendInParameter("IstwertText", GetType(String), DBNull.Value)
              command.AppendInParameter("IstwertNum", GetType(Decimal), DBNull.Value)
            Case olUserType.TYPE_TEXT_75
              command.AppendOaDateTimeInParameter("IstwertDate", Nothing)
              command.AppendInParameter("IstwertText", GetType(String), "")
              command.AppendInParameter("IstwertNum", GetType(Decimal), DBNull.Value)
            Case Else
              command.AppendOaDateTimeInParameter("IstwertDate", Nothing)
              command.AppendInParameter("IstwertText", GetType(String), DBNull.Value)
              command.AppendInParameter("IstwertNum", GetType(Decimal), 0)
          End Select
        End If
      End If
      Select Case merkmalTyp
        Case olUserType.TYPE_DATE

          ' In Konto mode the Sollwert is always left empty. In Artikel mode it is copied from the
          ' template when the reader's column is not DBNull. The Toleranz minimum and maximum are
          ' copied from the reader in both modes.
          If mode = AnalysenCopyModes.AnalysenCopyModeKonto Then
            command.AppendOaDateTimeInParameter("SollwertDate", Nothing)
          Else
            If reader.IsDBNull("SollwertDate") Then
              command.AppendOaDateTimeInParameter("SollwertDate", Nothing)
            Else
              command.AppendOaDateTimeInParameter("SollwertDate", reader.GetDateTime("SollwertDate"))
            End If
          End If

          ' Each column is checked with IsDBNull before it is read, so an empty template field
          ' becomes an empty analysis field instead of a read error.
          If reader.IsDBNull("ToleranzAbsolutMinDate") Then
            command.AppendOaDateTimeInParameter("ToleranzAbsolutMinDate", Nothing)
          Else
            command.AppendOaDateTimeInParameter("ToleranzAbsolutMinDate", reader.GetDateTime("ToleranzAbsolutMinDate"))
          End If

          If reader.IsDBNull("ToleranzAbsolutMaxDate") Then
            command.AppendOaDateTimeInParameter("ToleranzAbsolutMaxDate", Nothing)
          Else
            command.AppendOaDateTimeInParameter("ToleranzAbsolutMaxDate", reader.GetDateTime("ToleranzAbsolutMaxDate"))
          End If

        Case olUserType.TYPE_TEXT_75

          If mode = AnalysenCopyModes.AnalysenCopyModeKonto Then
            command.AppendInParameter("SollwertText", GetType(String), DBNull.Value)
          Else
            If reader.IsDBNull("SollwertText") Then
              command.AppendInParameter("SollwertText", GetType(String), DBNull.Value)
            Else
              command.AppendInParameter("SollwertText", GetType(String), reader.GetString("SollwertText"))
            End If
          End If

          If reader.IsDBNull("ToleranzAbsolutMinText") Then
            command.AppendInParameter("ToleranzAbsolutMinText", GetType(String), DBNull.Value)
          Else
            command.AppendInParameter("ToleranzAbsolutMinText", GetType(String), reader.GetString("ToleranzAbsolutMinText"))
          End If

          If reader.IsDBNull("ToleranzAbsolutMaxText") Then
            command.AppendInParameter("ToleranzAbsolutMaxText", GetType(String), DBNull.Value)
          Else
            command.AppendInParameter("ToleranzAbsolutMaxText", GetType(String), reader.GetString("ToleranzAbsolutMaxText"))
          End If

        Case Else

          If mode = AnalysenCopyModes.AnalysenCopyModeKonto Then
            command.AppendInParameter("SollwertNum", GetType(Decimal), DBNull.Value)
          Else
            If reader.IsDBNull("SollwertNum") Then
              command.AppendInParameter("SollwertNum", GetType(Decimal), DBNull.Value)
            Else
              command.AppendInParameter("SollwertNum", GetType(Decimal), reader.GetDecimal("SollwertNum"))
            End If
          End If

          If reader.IsDBNull("ToleranzAbsolutMinNum") Then
            command.AppendInParameter("ToleranzAbsolutMinNum", GetType(Decimal), DBNull.Value)
          Else
            command.AppendInParameter("ToleranzAbsolutMinNum", GetType(Decimal), reader.GetDecimal("ToleranzAbsolutMinNum"))
          End If

          If reader.IsDBNull("ToleranzAbsolutMaxNum") Then
            command.AppendInParameter("ToleranzAbsolutMaxNum", GetType(Decimal), DBNull.Value)
          Else
            command.AppendInParameter("ToleranzAbsolutMaxNum", GetType(Decimal), reader.GetDecimal("ToleranzAbsolutMaxNum"))
          End If
      End Select

      ' Bezeichnung and MerkmalGruppe are two of the columns that the copy select adds by name
      ' from abaAnalysenMerkmale.
      If reader.IsDBNull("Bezeichnung") Then
        command.AppendInParameter("Bezeichnung", GetType(String), DBNull.Value)
      Else
        command.AppendInParameter("Bezeichnung", GetType(String), reader.GetString("Bezeichnung"))
      End If

      If reader.IsDBNull("MerkmalGruppe") Then
        command.AppendInParameter("MerkmalGruppe", GetType(Integer), DBNull.Value)
      Else
        command.AppendInParameter("MerkmalGruppe", GetType(Integer), reader.GetInt32("MerkmalGruppe"))
      End If


      '  Proben Palette
      command.AppendInParameter("ProbenPalette", GetType(String), probenPalette)
      '  Proben Quelle
      command.AppendInParameter("ProbenQuelle", GetType(String), probenQuelle)

      ' #11390 Wiederholungstyp beachten

      command.AppendInParameter("WiederholungsID", GetType(Integer), wiederholungsId)

      ' Without a repetition type, WiederholungsTyp is stored as an empty string, not NULL, while
      ' WiederholungsID is always stored as passed.
      If wiederholungsTyp Is Nothing Then
        command.AppendInParameter("WiederholungsTyp", GetType(String), "")
      Else
        command.AppendInParameter("WiederholungsTyp", GetType(String), wiederholungsTyp.WiederholungsTyp)
      End If

      ' The current user of the Mandant is recorded as both Bearbeiter and StatusBearbeiter of the
      ' new row.
      command.AppendInParameter("Bearbeiter", GetType(String), man.Benutzer.Name)
      command.AppendInParameter("StatusBearbeiter", GetType(String), man.Benutzer.Name)
      ' Datum and StatusDatum read DateTime.Now separately, so the two timestamps can differ
      ' slightly. Datum is also the column that SelectAnzahlAnalysenImIntervallZeitraumCommand
      ' compares against its cutoff.
      command.AppendOaDateTimeInParameter("Datum", DateTime.Now)
      command.AppendOaDateTimeInParameter("StatusDatum", DateTime.Now)

      ' The command is returned without running it. The reader is only read from here and is not
      ' advanced or closed.
      Return command

    Catch ex As Exception
      Throw
    End Try

  End Function

#End Region

End Class
