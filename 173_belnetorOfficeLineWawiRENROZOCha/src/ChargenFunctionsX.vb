' Maintains charge and pallet data in a shared partial class, each method taking a Mandant and
' reaching the database through its MainDevice connection or through data-provider helpers. The
' methods deactivate pallet rows, seed a charge's analysis characteristics from article or account
' defaults, ask a GARRITIX list to produce a sample charge, count pallets, merge workstation
' numbers into a charge, and copy a document position's user fields onto its charges. No state is
' kept between calls. Only the pallet deactivation manages a transaction, and it does so only when
' asked. Some methods report their own exceptions through Bfct.CatchException, while the others
' rethrow to the caller.
Imports System.Text
Imports Renlarex.Core.Tools
Imports Renlarex.Core.Tools.Info
Imports Renlarex.Core.Tools.ConversionHelper
Imports Renlarex.Core.Tools.Expression
Imports Renlarex.Core.Tools.StringHelper
Imports Renlarex.Core.Tools.XmlHelper
Imports Renlarex.EH.Shared
Imports Renlarex.Localization.Resource
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.OfficeLine.Integration.Chargen
Imports belnetor.OfficeLine.Erweiterungen.Chargen
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenDataProvider
Imports belnetor.RENROZO.ChargenAnalysen

Partial Public Class ChargenFunctions

#Region "abaPaletten"
    ''' <summary>
    ''' Clears Aktiv on the active abaPaletten rows of one shipping unit and document year, but
    ''' refuses when any of those rows is still in stock. It returns True on success. It returns
    ''' False when both keys are empty or when the stock check fails, and in that case error 5103
    ''' goes to errors. With useOwnTrans it opens, commits or rolls back its own transaction, so
    ''' pass False when the caller already holds one. countUpdated receives the number of rows
    ''' deactivated.
    ''' </summary>
    Public Shared Function PaletteInaktivSetzen(ByVal man As Mandant, _
                           Optional ByVal nve As String = "", _
                           Optional ByVal belegjahr As Int16 = 0, _
                           Optional ByVal guid As String = "", _
                           Optional ByRef useOwnTrans As Boolean = True, _
                           Optional ByRef countUpdated As Int32 = 0, _
                           Optional ByRef errors As ApplicationStateInfo = Nothing) As Boolean

        ' Stays False on every path except the successful one. The Exit Function after the stock
        ' check also yields False.
        Dim returnValue As Boolean = False
        ' Records whether this call opened the transaction, so only that transaction is committed
        ' or rolled back. It is reset after each of these so the catch block never rolls back a
        ' second time.
        Dim ownTrans As Boolean = False
        Try
            ' Without either key no row can be identified, so the method leaves before errors is
            ' created or a transaction is opened.
            If (IsNullOrEmpty(guid) And IsNullOrEmpty(nve)) Then
                Return False
            End If
            ' errors is ByRef, so the caller receives the instance created here and any error
            ' appended later.
            If errors Is Nothing Then errors = New ApplicationStateInfo()

            ' When nve is given, guid is ignored and belegjahr is used as passed, which is 0 by
            ' default. Otherwise PaletteGUID2Key fills nve and belegjahr from the guid.
            If IsNullOrEmpty(nve) Then
                'auflösen von nve
                BasicFunctions.PaletteGUID2Key(man, guid, nve, belegjahr)
            End If

            Dim currentTime As String = man.Benutzer.Name
            Dim currentDate As String = DateTimeHelper.DateToAdo(Today)
            Dim where As String = String.Empty
            ' Builds a quoted SQL literal, doubling embedded apostrophes, so O'K becomes 'O''K'.
            Dim nveSql As String = "'" & Replace(nve, "'", "''") & "'"


            ' The transaction starts after the key lookup, so the stock check, the count and the
            ' update all run inside it.
            If useOwnTrans Then
                man.MainDevice.GenericConnection.BeginTransaction()
                ownTrans = True
            End If

            ' Stock check filter: the code treats -1 as a set flag in IstInBestand and Aktiv, and
            ' writes 0 to clear a flag.
            where = "(Mandant=" & man.Id & ")"
            where &= " AND (Versandeinheit=" & nveSql & ")"
            where &= " AND (Belegjahr=" & belegjahr & ")"
            where &= " AND (IstInBestand = -1)"
            where &= " AND (Aktiv = -1)"

            ' A single in-stock row blocks the whole shipping unit, and nothing is updated.
            Dim countCheck As Boolean = man.MainDevice.Lookup.RowExists("Versandeinheit", "abaPaletten", where)
            If (countCheck = True) Then
                ' The text of resource 1103 first has its traceability placeholder replaced, then
                ' the shipping unit number is inserted.
                errors.AppendError(5103, StringHelper.ReplaceString(BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, LoadResString(1103)), nve))
                If ownTrans Then
                    man.MainDevice.GenericConnection.RollbackTransaction()
                    ownTrans = False
                End If
                Exit Function
            End If

            ' Same filter without the stock condition, so it matches exactly the rows the UPDATE
            ' below changes. It is reused for the count after the update.
            where = "(Mandant=" & man.Id & ")"
            where &= " AND (Versandeinheit=" & nveSql & ")"
            where &= " AND (Belegjahr=" & belegjahr & ")"
            where &= " AND (Aktiv = -1)"
            ' Number of active rows before the update, for example 3.
            Dim cntBefore As Int32 = man.MainDevice.Lookup.RowCount("abaPaletten", where)

            ' UPDATE … FROM form, with the same conditions as the filter above.
            Dim sql As String = "UPDATE abaPaletten"
            sql &= " SET Aktiv = " & 0
            sql &= " FROM abaPaletten"
            sql &= " WHERE (Mandant=" & man.Id & ")"
            sql &= " AND (Versandeinheit=" & nveSql & ")"
            sql &= " AND (Belegjahr=" & belegjahr & ")"
            sql &= " AND (Aktiv = -1)"

            man.MainDevice.GenericConnection.ExecuteNonQuery(sql, False, False)
            ' Counted inside the same transaction. After the update no row matches Aktiv = -1, so
            ' in the example this gives 0 and countUpdated becomes |0 − 3| = 3.
            Dim cntAfter As Int32 = man.MainDevice.Lookup.RowCount("abaPaletten", where)
            countUpdated = Math.Abs(cntAfter - cntBefore)

            If ownTrans Then
                man.MainDevice.GenericConnection.CommitTransaction()
                ownTrans = False
            End If
            returnValue = True

        Catch ex As Exception
            ' Rolls back only a transaction this call opened, then rethrows the original
            ' exception.
            If ownTrans Then
                man.MainDevice.GenericConnection.RollbackTransaction()
                ownTrans = False
            End If
            Throw
        End Try

        Return returnValue

    End Function

#End Region

    ''' <summary>
    ''' Copies default analysis characteristic values onto a charge. The first call passes the
    ''' marker "EMPTY" in the last argument, and then one call follows for each component article
    ''' that ArtikelGetStueckliste puts into the collection. The repetition and sample arguments are
    ''' passed as 0, Nothing and empty strings. Every exception, including the argument checks, is
    ''' reported through Bfct.CatchException with an OK-only box and does not reach the caller.
    ''' </summary>
    Public Shared Sub AnalysenMerkmaleCopyDefaults(ByVal man As Mandant, _
                                           ByVal artikel As String, _
                                           ByVal auspraegungId As Integer, _
                                           ByVal charge As String, _
                                           ByVal kto As String, _
                                           ByVal mode As abaEnum.AnalysenCopyModes)

        Try
            ' Thrown inside the Try, so an empty article or charge shows up as a reported message,
            ' not as an exception at the caller.
            If IsNullOrEmpty(artikel) Then Throw New ArgumentNullException("artikel")
            If IsNullOrEmpty(charge) Then Throw New ArgumentNullException("charge")
            Dim collection As New Collection
            'collection hier nicht notwendig - aber sicher ist sicher (und IsInStueckliste kann es nun mal )
            ArtikelGetStueckliste(man, artikel, auspraegungId, collection)
            ' CType on a string literal changes nothing. The value is the same "EMPTY" marker the
            ' other overload passes.
            AnalysenMerkmaleCopyValues(man, artikel, auspraegungId, charge, kto, 0, Nothing, "", "", mode, CType("EMPTY", String))

            ' Each collection item is read as a component article number. With no components, only
            ' the "EMPTY" call above runs.
            For Each art As String In collection
                AnalysenMerkmaleCopyValues(man, artikel, auspraegungId, charge, kto, 0, Nothing, "", "", mode, art)
            Next art

            collection.Clear()
            collection = Nothing
        Catch ex As Exception
            Bfct.CatchException(ex, "", MsgBoxStyle.OkOnly)
        End Try
    End Sub
    ''' <summary>
    ''' Same copy sequence as the simpler overload, but it also carries a repetition type and ID and
    ''' the sample pallet and sample source through to every copy.
    ''' </summary>
    Public Shared Sub AnalysenMerkmaleCopyDefaults(ByVal man As Mandant, _
                                               ByVal artikel As String, _
                                               ByVal auspraegungId As Integer, _
                                               ByVal charge As String, _
                                               ByVal kto As String, _
                                               ByVal wiederholungsID As Integer, _
                                               ByVal wiederholungsTyp As abaWiederholungsTyp, _
                                               ByVal probenPalette As String, _
                                               ByVal probenQuelle As String, _
                                               ByVal mode As abaEnum.AnalysenCopyModes)

        Try
            If IsNullOrEmpty(artikel) Then Throw New ArgumentNullException("artikel")
            If IsNullOrEmpty(charge) Then Throw New ArgumentNullException("charge")
            ' With a repetition type and no ID yet, a fresh ID is drawn once from the counter
            ' "abaWiederholungsID". The head copy and every component copy of this run therefore
            ' share that ID. Without a type, wiederholungsID is passed on unchanged, even when it
            ' is 0.
            If Not wiederholungsTyp Is Nothing Then
                If wiederholungsID <= 0 Then
                    wiederholungsID = BasicFunctions.GetChargenTan(man, "abaWiederholungsID", 1)
                End If
            End If
            Dim collection As New Collection
            'collection hier nicht notwendig - aber sicher ist sicher (und IsInStueckliste kann es nun mal )
            ArtikelGetStueckliste(man, artikel, auspraegungId, collection)
            AnalysenMerkmaleCopyValues(man, artikel, auspraegungId, charge, kto, wiederholungsID, wiederholungsTyp, probenPalette, probenQuelle, mode, "EMPTY")

            For Each art As String In collection
                AnalysenMerkmaleCopyValues(man, artikel, auspraegungId, charge, kto, wiederholungsID, wiederholungsTyp, probenPalette, probenQuelle, mode, art)
            Next art

            collection.Clear()
            collection = Nothing
        Catch ex As Exception
            Bfct.CatchException(ex, "", MsgBoxStyle.OkOnly)
        End Try
    End Sub
    ''' <summary>
    ''' Creates analysis proposals on a charge for characteristics analysed by day or hour interval,
    ''' but only when no analysis exists within that interval. The argument and mode checks sit
    ''' before the Try, so they reach the caller. Errors from reading or inserting are only reported
    ''' through Bfct.CatchException.
    ''' </summary>
    Public Shared Sub AnalysenMerkmaleCopyIntervallDefaults(ByVal man As Mandant, _
                           ByVal artikel As String, _
                           ByVal auspraegungId As Integer, _
                           ByVal charge As String, _
                           ByVal kto As String, _
                           ByVal mode As abaEnum.AnalysenCopyModes)

        If IsNullOrEmpty(artikel) Then Throw New ArgumentNullException("artikel")
        If IsNullOrEmpty(charge) Then Throw New ArgumentNullException("charge")

        ' Only the article and account modes are supported. The empty Case branches let them pass,
        ' and any other mode throws ArgumentException.
        Select Case mode
            Case abaEnum.AnalysenCopyModes.AnalysenCopyModeArtikel
            Case abaEnum.AnalysenCopyModes.AnalysenCopyModeKonto
            Case Else
                Throw New ArgumentException(String.Format("Kopier-Modus '{0}' für Analysenmerkmale nicht unterstützt.", mode.ToString()))
        End Select

        ' The same "EMPTY" marker goes to the select commands and to each inserted copy.
        Dim merkmal As String = "EMPTY"

        Try
            Dim cmd As IGenericCommand = Nothing

            Select Case mode
                Case abaEnum.AnalysenCopyModes.AnalysenCopyModeArtikel
                    ' Article mode reads the article's characteristics. Account mode reads those
                    ' defined for kto on this article.
                    cmd = AnalysenMerkmalFunctionsSql.ArtikelAnalysenMerkmaleSelectCommand(man, artikel, auspraegungId, Nothing, False, merkmal)
                Case abaEnum.AnalysenCopyModes.AnalysenCopyModeKonto
                    cmd = AnalysenMerkmalFunctionsSql.KontoAnalysenMerkmaleSelectCommand(man, artikel, auspraegungId, kto, True, False, merkmal)
            End Select

            ' Using disposes the reader even when an insert throws mid-loop.
            Using reader As IGenericReader = cmd.ExecuteReader()
                While reader.Read()
                    Dim analyseIntervallModus As abaEnum.AnalyseIntervallModus = CType(reader.GetInt16("AnalyseIntervallModus"), abaEnum.AnalyseIntervallModus)
                    ' Count-based intervals are never proposed here. Only time-based intervals go
                    ' on.
                    If analyseIntervallModus = abaEnum.AnalyseIntervallModus.Anzahl Then Continue While
                    Dim analyseIntervall As Short = reader.GetInt16("AnalyseIntervall")
                    ' A zero or negative interval cannot define a period, so the row is skipped.
                    If analyseIntervall <= 0 Then Continue While
                    Dim merkmalId As Integer = reader.GetInt32("MerkmalID")
                    Dim merkmalTyp As obvetorEnum.olUserType = CType(reader.GetInt16("MerkmalTyp"), obvetorEnum.olUserType)
                    Dim nullable As Boolean = False
                    'neu 2.5:
                    nullable = reader.GetDBBoolean("Nullable")

                    Dim merkmalAktiv As Boolean = reader.GetDBBoolean("Aktiv")

                    ' Only active characteristics that allow NULL values get a proposal.
                    If Not merkmalAktiv Then Continue While
                    If Not nullable Then Continue While

                    Dim createProposal As Boolean = False
                    Dim counter As Int16 = reader.GetInt16("AnalyseIntervallCounter")
                    ' createProposal stays False for every mode other than days or hours. With an
                    ' interval of 7 days, zero analyses in the period leads to an insert, while
                    ' one or more skips the row.
                    If analyseIntervallModus = abaEnum.AnalyseIntervallModus.Tage OrElse analyseIntervallModus = abaEnum.AnalyseIntervallModus.Stunden Then
                        Dim cntAnalysen As Int32 = ChargenAnalysenDataProvider.AnzahlAnalysenImIntervallZeitraum(man, artikel, auspraegungId, merkmalId, analyseIntervall, analyseIntervallModus)
                        'wenn nicht ausgewertet, dann automatisch anlegen
                        If cntAnalysen = 0 Then createProposal = True Else createProposal = False
                    End If

                    If createProposal Then
                        Dim wiederholungsTyp As abaWiederholungsTyp = Nothing
                        Dim wiederholungsID As Integer = 0
                        ' The proposal carries no repetition type, ID 0 and empty sample fields.
                        ' The open reader is passed so the insert can take its values from the
                        ' current row.
                        ChargenAnalysenDataProvider.InsertAnalysenMerkmalCopy(man, artikel, auspraegungId, charge, mode, merkmal, wiederholungsTyp, wiederholungsID, reader, merkmalId, nullable, merkmalTyp, "", "")
                    End If
                End While
            End Using
        Catch ex As Exception
            Bfct.CatchException(ex, "", MsgBoxStyle.OkOnly)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the GARRITIX evaluation list CommonChargenEvaluation_ for a charge item. It returns the
    ''' charge the list produced, or the incoming charge when the list sets none. When the list
    ''' cancels, error 5100 is appended and an empty string is returned. errors is used without a
    ''' null check, so callers must pass an instance.
    ''' </summary>
    Public Shared Function CreateChargeExample(ByVal man As Mandant, _
                              ByVal chargenItem As ChargenItem, _
                              ByVal errors As ApplicationStateInfo) As String

        Dim chargeOut As String = ""
        Dim stopCreateCharge As Boolean = False
        Dim useCharge As Boolean = False
        Dim stopReason As String = String.Empty
        Try
            If stopCreateCharge = False Then
                Dim garritixCharge As New GarritixContextChargen(chargenItem)
                garritixCharge.Cancel = False

                ' The incoming charge is kept as the fallback result and handed to the list as
                ' Method. The item's charge is then cleared, so a non-empty charge after the run
                ' is one the list set.
                chargeOut = chargenItem.Charge
                garritixCharge.Method = chargeOut

                garritixCharge.ChargenItem.Charge = ""
                man.ExecuteGARRITIX(RueckverfolgbarkeitGarritixHelper.GetDefinitionListname(belnetor.OfficeLine.Integration.abaEnum.abaGarritixListId.CommonChargenEvaluation_), garritixCharge)

                ' Errors raised by the list are copied into the caller's collection before the
                ' cancel flag is examined.
                If garritixCharge.Errors.Count > 0 Then
                    garritixCharge.Errors.CopyTo(errors)
                End If
                If garritixCharge.Cancel = True Then
                    ' Builds the message by inserting the abort text into the create-failed
                    ' template, then prefixing it with the line saying the example failed.
                    stopReason = My.Resources.ErrAbbruchAusCommonMethod
                    stopReason = String.Format(My.Resources.ErrCreateChargeFailedX0, stopReason)
                    stopReason = My.Resources.ErrBeispielFuerChargensonderregelFehlgeschlagen & Environment.NewLine & _
                                 stopReason
                    ' The source is recorded as "ClassName::MethodName" via reflection, here
                    ' ChargenFunctions::CreateChargeExample.
                    errors.AppendErrorWithSource(5100, stopReason, System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.Name + "::" + System.Reflection.MethodBase.GetCurrentMethod().Name)
                    stopCreateCharge = True
                ElseIf garritixCharge.ChargenItem.Charge IsNot Nothing AndAlso _
                       garritixCharge.ChargenItem.Charge.Length > 0 Then
                    useCharge = True
                    chargeOut = garritixCharge.ChargenItem.Charge
                End If
            End If

            ' When the list did not cancel, this returns either the list's charge or the original
            ' one.
            If stopCreateCharge = False Then
                Return chargeOut
            Else
                ' On cancel the reason is rebuilt from the error summary, which already holds the
                ' 5100 entry added above. The empty template is used only when the summary is
                ' empty.
                If IsNullOrEmpty(errors.GetDescriptionSummary()) Then
                    stopReason = String.Format(My.Resources.ErrCreateChargeFailedX0, "")
                Else
                    stopReason = errors.GetDescriptionSummary()
                End If
                If useCharge Then Throw New OfficeLineException(5100, stopReason)
                Return String.Empty
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

#Region "Freigabe"
    ''' <summary>
    ''' Counts the charge's pallets through ChargenFreigabeDataProvider. With freigabeStatusPruefen
    ''' the count is limited to the given release status, otherwise the status argument is ignored.
    ''' </summary>
    Public Shared Function ChargeCountPaletten(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String, _
                                                      ByVal freigabeStatusPruefen As Boolean, ByVal freigabeStatus As belnetor.OfficeLine.Integration.abaEnum.abaFREIGABE_STATUS) As Int32
        Dim countCheck As Int32 = 0
        Try
            If freigabeStatusPruefen Then
                countCheck = ChargenFreigabeDataProvider.ChargeCountPaletten(man, artikel, auspraegungId, charge, freigabeStatus)
            Else
                countCheck = ChargenFreigabeDataProvider.ChargeCountPaletten(man, artikel, auspraegungId, charge)
            End If
        Catch
            Throw
        End Try

        Return countCheck
    End Function
#End Region

#Region "Fertigungs-Reservierung"

    ''' <summary>
    ''' Adds machine numbers from a comma-separated list to the charge's USER_MaschinenNr, skipping
    ''' empty parts and numbers already stored, compared case-insensitively. It returns False when
    ''' the charge row is not found, and True otherwise, even when nothing new was added.
    ''' </summary>
    Public Shared Function ChargeAddArbeitsplatz(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String, ByVal maschinennummer As String) As Boolean
        If IsNullOrEmpty(artikel) Then Throw New ArgumentNullException("artikel")
        If IsNullOrEmpty(charge) Then Throw New ArgumentNullException("charge")
        If IsNullOrEmpty(charge) Then Throw New ArgumentNullException("maschinennummer")
        Dim arbeitsplaetze As String
        Dim append As String
        Dim existing As String
        Dim neu As String
        Dim reader As IGenericReader = Nothing
        Try
            ' The reader is closed right after the stored value is read. The Finally block also
            ' closes it on the early return and on exceptions.
            reader = ChargenDataProvider.getChargenArbeitspatzReader(man, artikel, auspraegungId, charge)
            If reader.Read Then
                existing = reader.GetString("USER_MaschinenNr")
            Else
                Return False
            End If
            Bfct.DisposeReader(reader)
            arbeitsplaetze = ""
            ' Walks the input parts by 1-based index using StringHelper's Count and Parse. For
            ' example, stored "M1,M2" and input "m2,M3" leave only M3 to add.
            For i As Int16 = 1 To CShort(Count(maschinennummer, ","))
                append = Parse(maschinennummer, i, ",")
                If Not IsNullOrEmpty(append) Then
                    Dim exists As Boolean = False
                    For e As Int16 = 1 To CShort(Count(existing, ","))
                        neu = Parse(existing, e, ",")
                        If String.Equals(neu, append, StringComparison.InvariantCultureIgnoreCase) Then
                            exists = True
                            Exit For
                        End If
                    Next
                    If Not exists Then
                        If arbeitsplaetze.Length > 0 Then arbeitsplaetze &= ","
                        arbeitsplaetze &= append
                    End If
                End If
            Next
            ' Writes only when something new was found. Without a stored value the new list is
            ' written without a leading comma, so the example above stores "M1,M2,M3".
            If Not IsNullOrEmpty(arbeitsplaetze) Then
                If IsNullOrEmpty(existing) Then
                    ChargenDataProvider.ChargeArbeitspatzSetzenCommand(man, artikel, auspraegungId, charge, arbeitsplaetze).ExecuteNonQuery()
                Else
                    ChargenDataProvider.ChargeArbeitspatzSetzenCommand(man, artikel, auspraegungId, charge, existing & "," & arbeitsplaetze).ExecuteNonQuery()
                End If
            End If
            Return True
        Catch
            Throw
        Finally
            Bfct.DisposeReader(reader)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Writes the position's user fields to ELBELORChargen for every charge of every storage entry.
    ''' Returns without writing when the position has no storage entries or no field matches.
    ''' </summary>
    Public Shared Sub SaveUserFieldsToCharge(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal belegPosition As BelegPosition)
        ' An empty but non-null storage list passes this check and simply writes nothing, because
        ' the loops below do not run.
        If belegPosition.Lagerplatz Is Nothing Then Return

        ' Only user fields defined for charges can become SET columns. A position field with no
        ' charge counterpart is ignored.
        Dim userDefinedFieldColl As UserDefinedFieldCollection = man.UserDefinedFieldManager.GetUserDefinedFields("Charge")

        Dim sqlUpdate As New StringBuilder
        Dim sqlSet As New StringBuilder

        'alle Spalten sammeln die einen UserDefinedField-Wert haben
        For Each userField As UserDefinedField In belegPosition.UserProperties
            For Each udf As UserDefinedField In userDefinedFieldColl
                ' A field matches when a Charge user field has the same name.
                If Not String.Equals(udf.Name, userField.Name, StringComparison.Ordinal) Then Continue For

                If sqlSet.Length > 0 Then sqlSet.Append(", ")
                ' Each match adds "Name = @Name", using the field name as both column and
                ' parameter name. Position fields A and B with charge fields B and C give "B =
                ' @B". Matching is ordinal and case-sensitive.
                sqlSet.AppendFormat("{0} = @{0}", userField.Name)
            Next 'udf
        Next 'userField

        'keine Spalten mit UserDefinedField-Wert vorhanden.
        If sqlSet.Length <= 0 Then Return

        'SQL für Update der Chargen-Daten aufbauen
        sqlUpdate.Append("UPDATE ELBELORChargen")
        ' The key values in the WHERE clause are bound as parameters for each charge further down.
        sqlUpdate.AppendFormat(" SET {0}", sqlSet.ToString())
        sqlUpdate.Append(" WHERE Mandant = @Mandant")
        sqlUpdate.Append("  AND Charge = @Charge")
        sqlUpdate.Append("  AND Artikel = @Artikel")
        sqlUpdate.Append("  AND AuspraegungID = @AuspraegungID")

        Dim cmd As IGenericCommand

        'Alle Positionen mit Lagerplatz durchlaufen.
        For Each position As LagerPosition In belegPosition.Lagerplatz
            ' Storage entries without a charge collection contribute no update.
            If position.ChargenCollection Is Nothing Then Continue For

            For Each chargenItem As ChargenEintrag In position.ChargenCollection
                'SQL-Command erzeugen und Schreiben der UserFieldProperties
                '(Werte werden erst als Parameter bekannt gemacht)
                cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlUpdate.ToString(), True)

                ' Repeats exactly the matching used to build the SET clause, so the parameters
                ' line up with the placeholders.
                For Each userField As UserDefinedField In belegPosition.UserProperties
                    For Each udf As UserDefinedField In userDefinedFieldColl
                        If Not String.Equals(udf.Name, userField.Name, StringComparison.Ordinal) Then Continue For

                        'Datentyp des Merkmals gegen den Datentyp im Userfield abprüfen.
                        Select Case userField.Typ
                            Case UserDefinedFieldType.ShortValue, UserDefinedFieldType.BooleanValue
                                ' Boolean and short fields are both written as Int16. A null or
                                ' DBNull value becomes a typed NULL parameter.
                                If userField.Value Is DBNull.Value Or userField.Value Is Nothing Then
                                    cmd.AppendInParameter(userField.Name, GetType(System.Int16), DBNull.Value)
                                Else
                                    cmd.AppendInParameter(userField.Name, GetType(System.Int16), ConversionHelper.ToInt16(userField.Value))
                                End If
                            Case UserDefinedFieldType.IntegerValue
                                If userField.Value Is DBNull.Value Or userField.Value Is Nothing Then
                                    cmd.AppendInParameter(userField.Name, GetType(System.Int16), DBNull.Value)
                                Else
                                    cmd.AppendInParameter(userField.Name, GetType(System.Int32), ConversionHelper.ToInt32(userField.Value))
                                End If
                            Case UserDefinedFieldType.CurrencyValue
                                If userField.Value Is DBNull.Value Or userField.Value Is Nothing Then
                                    cmd.AppendInParameter(userField.Name, GetType(System.Decimal), DBNull.Value)
                                Else
                                    cmd.AppendInParameter(userField.Name, GetType(System.Decimal), ConversionHelper.ToDecimal(userField.Value))
                                End If
                            Case UserDefinedFieldType.DateTimeValue
                                ' Dates are checked for validity rather than for null, and any
                                ' value DateTimeHelper rejects is written as NULL.
                                If Not DateTimeHelper.IsValidDate(userField.Value) Then
                                    cmd.AppendInParameter(userField.Name, GetType(System.DateTime), DBNull.Value)
                                Else
                                    cmd.AppendInParameter(userField.Name, GetType(System.DateTime), ConversionHelper.ToDateTime(userField.Value))
                                End If
                            Case UserDefinedFieldType.StringValue
                                If userField.Value Is DBNull.Value Or userField.Value Is Nothing Then
                                    cmd.AppendInParameter(userField.Name, GetType(System.String), DBNull.Value)
                                Else
                                    cmd.AppendInParameter(userField.Name, GetType(System.String), ConversionHelper.ToString(userField.Value))
                                End If
                        End Select
                    Next 'udf
                Next 'userField

                Try
                    ' The article and variant come from the position and the charge from each
                    ' entry, so every charge under every storage entry receives the same user
                    ' field values.
                    cmd.AppendInParameter("Mandant", GetType(System.Int16), man.Id)
                    cmd.AppendInParameter("Artikel", GetType(System.String), belegPosition.Artikelnummer)
                    cmd.AppendInParameter("AuspraegungID", GetType(System.Int32), belegPosition.AuspraegungId)
                    cmd.AppendInParameter("Charge", GetType(System.String), chargenItem.Charge)
                    cmd.ExecuteNonQuery()
                Catch
                    Throw
                End Try

            Next 'ChargenItem

        Next 'LagerPosition
    End Sub

End Class
