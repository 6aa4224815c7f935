' Handles the release side of the Abf converter for MDE target documents: it splits a collective
' MDE document into one document per referenced purchase or sales document, saves the MDE target
' document between a before-save and an after-save GARRITIX run, collects documents for printing,
' and undoes a release by deleting the matching MDE document headers. The members share the
' converter's current MdeBeleg, its Errors collection, _printAbfBelege and PrintMdeBelege.
' initializeObjects must have created _printAbfBelege before AddPrintBeleg runs, and Dispose
' clears and releases both Abf lists before the base class is disposed.
Imports belnetor.OfficeLine.Integration.Chargen
Imports belnetor.OfficeLine.Wawi.LagerEngine
Imports belnetor.Sage100.Integration
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.Shared.Core
Imports belnetor.OfficeLine.Erweiterungen.Chargen
Imports belnetor.OfficeLine.Wawi.abaTools
Imports Renlarex.OfficeLine.Wawi.Utilities
Imports Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart
Imports BelegZuordnung = belnetor.OfficeLine.Wawi.Extension.BelegZuordnung

Partial Public MustInherit Class MdeBelegConverterBaseAbf
    Inherits MdeBelegConverterBase

    ''' <summary>
    ''' Builds one new, non-collective MdeBeleg for each distinct (ReferenzTyp, ReferenzBelId) pair
    ''' found in the position references. For example, references EK/100, EK/101 and VK/200 give
    ''' three documents, as long as the helper returns positions for each pair. The input document
    ''' is only read and is never changed.
    ''' </summary>
    Private Shared Function MdeSammelbelegAufloesen(
        ByVal man As Mandant,
        ByVal mdeSammelbeleg As MdeBeleg) As MdeBelege

        Dim mdeHlp As MdeBelegHelper
        Dim mdeBelegKopf As MdeBeleg
        Dim mdePositionen As MdePositionen
        Dim listOfLieferantenScanZuordnung As Collections.Generic.IList(Of String)
        Dim listOfBelIds As Collections.Generic.IList(Of Integer)
        Dim referenznummer As String
        Dim empfaenger As String
        Dim vorgangId As Integer
        Dim sqlClause As String

        Dim mdeBelege As MdeBelege = New MdeBelege()

        Try
            mdeHlp = New MdeBelegHelper()
            ' The helper is bound to the collective document, and silentMode is set, before it is
            ' asked for positions by reference.
            mdeHlp.Initialize(man, mdeSammelbeleg,
                          silentMode:=True)

            ' References with a blank type or a negative BelID are dropped, so they never produce
            ' a document of their own. Distinct keeps each type once, in the order it is first
            ' seen.
            listOfLieferantenScanZuordnung = _
                (From mdePos In mdeSammelbeleg.MdePositionenAll
                 From mdePosRef In mdePos.MdePosReferenzen.Where(Function(r) Not (String.IsNullOrWhiteSpace(r.ReferenzTyp) OrElse r.ReferenzBelId < 0))
                 Select mdePosRef.ReferenzTyp).Distinct.ToList()

            For Each referenzTyp As String In listOfLieferantenScanZuordnung
                ' Collects the BelIDs for this type only, using the same "not negative" rule as
                ' the type filter above, so every pair found here passes both filters.
                listOfBelIds =
                    (From mdePos In mdeSammelbeleg.MdePositionenAll
                     From mdePosRef In mdePos.MdePosReferenzen.Where(Function(r) r.ReferenzTyp = referenzTyp AndAlso r.ReferenzBelId >= 0)
                     Select mdePosRef.ReferenzBelId).Distinct.ToList()

                For Each referenzBelId As Integer In listOfBelIds
                    ' MDE Belegposition lesen
                    mdePositionen = mdeHlp.GetMdePositionenByReferenz(mdeSammelbeleg,
                                                                         referenzTyp,
                                                                         referenzBelId)

                    ' If no positions come back for a pair, no header is created, so the result
                    ' can hold fewer documents than there are pairs.
                    If mdePositionen.Any Then
                        ' All positions in the group carry the same pair, so the reference number
                        ' of the first matching reference is used. The value is Nothing if no
                        ' reference matches.
                        referenznummer = (From mdePos In mdePositionen
                                          From mdePosRef In mdePos.MdePosReferenzen.Where(Function(r) r.ReferenzTyp = referenzTyp AndAlso r.ReferenzBelId = referenzBelId)
                                          Select refNr = mdePosRef.Referenznummer).FirstOrDefault

                        ' Both values are reset on every pass, so a reference type other than EK
                        ' or VK cannot inherit the recipient or process ID of the previous pair.
                        empfaenger = ""
                        vorgangId = 0
                        ' The filter uses the current client and the referenced BelID. The same
                        ' clause serves both the header table and the process table of the chosen
                        ' side.
                        sqlClause = String.Format("Mandant = {0} AND BelID = {1}", man.Id.ToString(), referenzBelId.ToString())
                        If (referenzTyp = "EK") Then
                            ' Returns the recipient and the process ID of the referenced purchase
                            ' document. The VK branch reads the matching sales tables in the same
                            ' way.
                            empfaenger = man.MainDevice.GenericConnection.Lookup.GetString("A0Empfaenger", "KHKEKBelege", sqlClause)
                            vorgangId = man.MainDevice.GenericConnection.Lookup.GetInt32("VorID", "KHKEKBelegeVorgaenge", sqlClause)
                        ElseIf (referenzTyp = "VK") Then
                            empfaenger = man.MainDevice.GenericConnection.Lookup.GetString("A0Empfaenger", "KHKVKBelege", sqlClause)
                            vorgangId = man.MainDevice.GenericConnection.Lookup.GetInt32("VorID", "KHKVKBelegeVorgaenge", sqlClause)
                        End If

                        mdeBelegKopf = New MdeBeleg()
                        mdeBelegKopf.Initialize(man, mdeSammelbeleg.Belegjahr, mdeSammelbeleg.MdeBelegKennzeichen)
                        ' The new header takes its year and code from the collective document and
                        ' then its other values, before the reference fields below overwrite what
                        ' belongs to the single document.
                        mdeBelegKopf.CopyValues(mdeSammelbeleg, False, True)

                        mdeBelegKopf.ReferenzTyp = referenzTyp
                        mdeBelegKopf.ReferenzBelId = referenzBelId
                        mdeBelegKopf.Referenznummer = referenznummer
                        mdeBelegKopf.IstSammelbeleg = False
                        ' A blank lookup result leaves the recipient copied from the collective
                        ' document in place, and a process ID of zero or less leaves the copied
                        ' VorgangID in place.
                        If Not String.IsNullOrWhiteSpace(empfaenger) Then
                            mdeBelegKopf.Empfaenger = empfaenger
                        End If
                        If vorgangId > 0 Then
                            mdeBelegKopf.VorgangID = vorgangId
                        End If

                        ' Each source position is copied into a fresh position created on the new
                        ' header, so the new document does not share position objects with the
                        ' collective document.
                        For Each mdePosition As MdeBelegPosition In mdePositionen
                            Dim mdeBelegPos As MdeBelegPosition = mdeBelegKopf.addPosition()
                            mdeBelegPos.CopyValues(mdePosition, True, True)
                        Next

                        mdeBelege.Add(mdeBelegKopf)

                    End If

                Next

            Next

            Return mdeBelege
        Catch ex As Exception
            ' The bare Throw rethrows the original exception with its stack trace unchanged.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves the current MDE document in three stages: an optional quantity check, a before-save
    ''' GARRITIX run that can cancel the save, and the save itself, followed by an after-save
    ''' GARRITIX run. quellBeleg must be a Beleg, because CType throws for any other type.
    ''' </summary>
    Public Overrides Sub SaveMdeSollbeleg(quellBeleg As Object)
        Try
            Dim beleg As Beleg
            Dim blnCancel As Boolean
            Dim positionen As MdePositionen
            Dim garritixList As String
            Dim garritixContext As GarritixContextMdeBelegConverterAbf

            beleg = CType(quellBeleg, Beleg)

            ' The quantity check runs unless the behaviour configuration explicitly turns it off.
            ' A missing configuration counts as "not turned off", so the check still runs.
            If Not (BehaviourConfiguration?.KeinePruefungAnzahlFreizugebenderPositionen).GetValueOrDefault Then

                positionen = Me.MdeBeleg.MdePositionen
                ' The save is cancelled when there are no positions, or when every position has a
                ' quantity of exactly zero. The first non-zero quantity ends the loop.
                If positionen.Count <= 0 Then
                    blnCancel = True
                Else
                    blnCancel = True
                    For Each position As MdeBelegPosition In positionen
                        If position.Menge <> 0D Then
                            blnCancel = False
                            Exit For
                        End If
                    Next
                End If

                If blnCancel Then
                    ' A document that has already been saved (MdeBelID > 0) is deleted before the
                    ' exception is thrown, so an empty target document does not stay in the
                    ' database.
                    If Me.MdeBeleg.MdeBelID > 0 Then
                        ' MDE-Beleg löschen
                        Me.MdeBeleg.Delete(False, MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD)
                    End If

                    Throw New OfficeLineException(My.Resources.errKeineFreizugebenenPositionen)
                End If

            End If


            blnCancel = True
            ' The context gives the GARRITIX scripts the converter, the MDE document, the source
            ' document, the collective-release flag and the error list. Its Cancel flag, set by
            ' the scripts, decides whether the save goes ahead.
            garritixList = MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBelegFreigabeAbfBeforeSave)
            garritixContext = New GarritixContextMdeBelegConverterAbf(Me,
                                                        Me.MdeBeleg,
                                                        beleg,
                                                        Me.IstSammelbelegFreigabe,
                                                        Me.Errors)
            Man.ExecuteGARRITIX(garritixList, garritixContext)
            blnCancel = garritixContext.Cancel

            If blnCancel Then
                ' The message comes from the context errors first, then from the MDE document's
                ' own errors, and only then falls back to a fixed text.
                If garritixContext.Errors IsNot Nothing AndAlso garritixContext.Errors.Count > 0 Then
                    Throw New OfficeLineException(garritixContext.Errors.GetDescriptionSummary())
                ElseIf garritixContext.MdeBeleg.Errors IsNot Nothing AndAlso garritixContext.MdeBeleg.Errors.Count > 0 Then
                    Throw New OfficeLineException(garritixContext.MdeBeleg.Errors.GetDescriptionSummary())
                Else
                    Throw New OfficeLineException("Abbruch aus CommonMethod.")
                End If
            End If


            Try
                RaiseEvent StatusSet(Me, New TaskStatusSetEventArgs(My.Resources.StatusBelegWirdGespeichert))
                ' A failed save raises StatusReset here and again in the Finally block, so
                ' listeners receive two resets for the same failure.
                If Not Me.MdeBeleg.Save(MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, True) Then
                    RaiseEvent StatusReset(Me, New EventArgs())
                    Throw New OfficeLineException("MDE-Beleg speichern fehlgeschlagen. " & Me.MdeBeleg.Errors.GetDescriptionSummary())
                End If
            Catch ex As Exception
                Throw
            Finally
                ' Finally resets the status after a successful save and after any exception thrown
                ' inside the Try block.
                RaiseEvent StatusReset(Me, New EventArgs())
            End Try


            blnCancel = True
            ' The after-save run receives a fresh context of the same shape. Its Cancel flag is
            ' not read, so it cannot undo the save that has already happened.
            garritixList = MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBelegFreigabeAbfAfterSave)
            garritixContext = New GarritixContextMdeBelegConverterAbf(Me,
                                                        Me.MdeBeleg,
                                                        beleg,
                                                        Me.IstSammelbelegFreigabe,
                                                        Me.Errors)
            Man.ExecuteGARRITIX(garritixList, garritixContext)

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Records the source document in _printAbfBelege and queues a copy of the current MDE header
    ''' in PrintMdeBelege. folgeFreigabe decides whether the document property stored in
    ''' abaEigenschaften can stop the header from being queued.
    ''' </summary>
    Public Overrides Sub AddPrintBeleg(quellBeleg As Object, folgeFreigabe As Boolean)
        Try
            Dim beleg As Beleg = CType(quellBeleg, Beleg)

            If beleg IsNot Nothing Then
                LoggerNLog.Info($"Freigabe Abf (AddPrintBeleg): BelID: {beleg.Handle} (Add To _printAbfBelege)")
                ' An existing entry with the same handle key is removed before the add, so
                ' releasing the same document again replaces its entry instead of duplicating it.
                If _printAbfBelege.Contains(beleg.Handle.ToString) Then
                    _printAbfBelege.Remove(beleg.Handle.ToString)
                End If
                _printAbfBelege.Add(beleg)
            End If

            If Me.MdeBeleg IsNot Nothing Then
                ' During a collective release of a collective document type, earlier queued
                ' headers are disposed and the queue is emptied, so only the header added below
                ' remains queued.
                If Me.IstSammelbelegFreigabe = True And Me.MdeBelegart.IstSammelbeleg = True Then
                    For Each belegItem As MdeBeleg In PrintMdeBelege
                        belegItem?.Dispose()
                    Next
                    PrintMdeBelege.Clear()
                End If
                Dim mdeBelegKopf As MdeBeleg = New MdeBeleg()
                mdeBelegKopf.Initialize(Man, Me.Belegjahr, Me.MdeBelegart.Kennzeichen)
                ' The print header is a separate copy built from the current MDE document, so
                ' later changes to MdeBeleg do not reach the queued entry.
                mdeBelegKopf.CopyValues(Me.MdeBeleg, True, False)
                If PrintMdeBelege.Contains(mdeBelegKopf) Then
                    PrintMdeBelege.Remove(mdeBelegKopf)
                End If

                ' The key joins the document code and the source handle, for example "LS::4711".
                ' When beleg is Nothing, the null-conditional chain yields Nothing and the key
                ' ends with "::".
                mdeBelegKopf.CollectionKey = Me.MdeBeleg.MdeBelegKennzeichen & "::" & beleg?.Handle.ToString

                ' Entries for client 0 or for the current client both match, and the code of the
                ' current MDE document is quoted by ToSqlString.
                Dim sqlClause As String = String.Format("Mandant IN(0,{0}) AND (Eigenschaft = 88 OR Eigenschaft = 40088) AND Bereich = {1}",
                                                        Man.Id, SqlStrings.ToSqlString(Me.MdeBeleg.MdeBelegKennzeichen))
                ' Both operands of And are always evaluated, so the lookup runs even when
                ' folgeFreigabe is False. Only a release with folgeFreigabe True and an existing
                ' property row lets the Wert flag decide. In every other case the header is queued
                ' without a condition.
                If Not String.IsNullOrWhiteSpace(Man.MainDevice.GenericConnection.Lookup.GetString("Bereich", "abaEigenschaften With(ReadUncommitted)", sqlClause)) And folgeFreigabe = True Then
                    If Man.MainDevice.GenericConnection.Lookup.GetBoolean("Wert", "abaEigenschaften With(ReadUncommitted)", sqlClause) Then

                        LoggerNLog.Info($"Freigabe Abf (AddPrintBeleg): BelID: {beleg?.Handle} (MdeBeleg Add To PrintMdeBelege (Eigenschaft 88/40088))")
                        PrintMdeBelege.Add(mdeBelegKopf)

                    End If
                Else

                    LoggerNLog.Info($"Freigabe Abf (AddPrintBeleg): BelID: {beleg?.Handle} (MdeBeleg Add To PrintMdeBelege (keine Eigenschaft 88/40088))")
                    PrintMdeBelege.Add(mdeBelegKopf)

                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' beim Löschen des Verkaufssollbeleges wird auch der entsprechende 
    ''' Sammelsollbeleg gelöscht.
    ''' </summary>
    ''' <param name="referenzBelId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function BelegFreigabeAbfDelete(ByVal referenzBelId As Integer) As Boolean
        ' Returns False when the user declines a prompt or an exception occurs, and True
        ' otherwise, including when nothing matched or when deletion is switched off in
        ' auto-release mode.
        Dim strSql As String
        Dim sqlClause As String
        Dim sqlClauseSammelbelegAnd As String = ""
        Dim sqlClauseBelegeGefunden As String
        Dim sqlClauseSammelbeleg As String
        Dim strMeldung As String
        Dim blnSubResult As Boolean = False
        Dim referenzTyp As String
        Dim referenzTypAnd As String
        Dim blnSammelbelegVorhanden As Boolean
        Dim blnSammelbelegGefunden As Boolean
        Dim sqlClauseReferenz As String
        Dim deleteBelege As MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE
        Dim sqlClauseAbfBeleg As String = String.Empty
        Try
            blnSammelbelegGefunden = False
            blnSammelbelegVorhanden = False
            deleteBelege = MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE.MDE_BELEGFREIGABE_DELETE_BELEGE_KEINE
            ' In shipping-sales mode, only document types flagged IstVersandVK are searched, and
            ' no filter for automatically released documents is applied.
            If _abfFreigabeMode = AbfFreigabeModes.AbfFreigabeModeVersandVk Then
                sqlClauseAbfBeleg = ""
                sqlClauseSammelbelegAnd = "abaMdeBelege.MdeBelegkennzeichen IN (SELECT Kennzeichen FROM abaMdeBelegarten WHERE (IstVersandVK = -1) )"
            Else
                ' In auto-release mode, a client property chosen by purchase or sales decides
                ' which documents may be deleted. NUR_AUTOFREIGABE limits the search to
                ' automatically released documents. ALLE and KEINE add no filter, but KEINE causes
                ' an early return before anything is deleted.
                If ModeAutoFreigabe = MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE Then
                    If Me.Erfassungsart = Erfassungsart.Einkauf Then
                        deleteBelege = CType(ConversionHelper.ToInt32(Man.PropertyManager.GetValue(250200433)), MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE)
                    Else
                        deleteBelege = CType(ConversionHelper.ToInt32(Man.PropertyManager.GetValue(250200436)), MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE)
                    End If

                    Select Case deleteBelege
                        Case MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE.MDE_BELEGFREIGABE_DELETE_BELEGE_KEINE
                            ' keine Automatische Belegfreigabeeinträge löschen
                        Case MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE.MDE_BELEGFREIGABE_DELETE_BELEGE_NUR_AUTOFREIGABE
                            sqlClauseAbfBeleg = "(abaMdeBelege.IstAutoFreigabe = -1)"
                        Case MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE.MDE_BELEGFREIGABE_DELETE_BELEGE_ALLE_BELEGE
                    End Select
                End If

                'immer nur die Zielbelegkennzeichen aller MDE-Belegarten also der Sammelbelegart belnetorMobile, Personalscan usw.
                sqlClauseSammelbelegAnd = "abaMdeBelege.MdeBelegkennzeichen IN (SELECT Kennzeichen FROM abaMdeBelegarten"
                If Me.Erfassungsart = Erfassungsart.Einkauf Then
                    sqlClauseSammelbelegAnd += " WHERE (IstEKBeleg = -1) OR (IstLagerbewegung = -1) )"
                Else
                    sqlClauseSammelbelegAnd += " WHERE (IstVKBeleg = -1) OR (IstLagerbewegung = -1) )"
                End If
            End If
            ' Every capture type other than Einkauf is treated as a sales reference.
            If Me.Erfassungsart = Erfassungsart.Einkauf Then
                referenzTyp = "EK"
            Else
                referenzTyp = "VK"
            End If
            referenzTypAnd = ""
            If Not String.IsNullOrEmpty(referenzTyp) Then
                referenzTypAnd = "(abaMdeBelege.ReferenzTyp = " & SqlStrings.ToSqlString(referenzTyp) & ")"
            End If
            ' This header-level filter matches documents whose own ReferenzTyp and ReferenzBelID
            ' point to the given document.
            referenzTypAnd = SqlStrings.ClauseAnd(referenzTypAnd, "(abaMdeBelege.ReferenzBelID = " & referenzBelId & ")", True)

            ' This position-level filter matches documents that have at least one position
            ' reference to the given document. It is joined on all four key columns, Mandant,
            ' MachineID, SessionID and MdeBelID.
            sqlClauseReferenz = "EXISTS("
            sqlClauseReferenz += " SELECT 1 FROM abaMdeBelegePositionenReferenz"
            sqlClauseReferenz += "  WHERE abaMdeBelege.Mandant = abaMdeBelegePositionenReferenz.Mandant"
            sqlClauseReferenz += "  AND abaMdeBelege.MachineID = abaMdeBelegePositionenReferenz.MachineID"
            sqlClauseReferenz += "  AND abaMdeBelege.SessionID = abaMdeBelegePositionenReferenz.SessionID"
            sqlClauseReferenz += "  AND abaMdeBelege.MdeBelID = abaMdeBelegePositionenReferenz.MdeBelID"
            If Not String.IsNullOrEmpty(referenzTyp) Then
                sqlClauseReferenz += "  AND abaMdeBelegePositionenReferenz.ReferenzTyp = " & SqlStrings.ToSqlString(referenzTyp) & ""
            End If
            sqlClauseReferenz += "  AND abaMdeBelegePositionenReferenz.ReferenzBelID = " & referenzBelId & ""
            sqlClauseReferenz += ")"

            ' Versuch: Hol den Sammelbeleg
            sqlClause = "(Mandant = " & Man.Id & ") AND (IstSollbeleg = -1)"
            sqlClause = SqlStrings.ClauseAnd(sqlClause, sqlClauseSammelbelegAnd, True)
            sqlClause = SqlStrings.ClauseAnd(sqlClause, sqlClauseAbfBeleg, True)
            ' The first attempt uses the header-level reference. In auto-release mode, the third
            ' argument passed to ClauseAnd is False.
            sqlClause = SqlStrings.ClauseAnd(sqlClause, referenzTypAnd, Not (ModeAutoFreigabe = MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE))
            sqlClauseSammelbeleg = sqlClause

            If Man.MainDevice.GenericConnection.Lookup.RowExists("MdeBelID", "abaMdeBelege", sqlClause) Then
                blnSammelbelegVorhanden = True
            End If

            ' Only if no header-level match exists is the search repeated with the position-level
            ' reference. Only this route sets blnSammelbelegGefunden, which marks the match as a
            ' collective document.
            If Not blnSammelbelegVorhanden Then
                ' Versuch: Hol den Sammelbeleg
                sqlClause = "(Mandant = " & Man.Id & ") AND (IstSollbeleg = -1)"
                sqlClause = SqlStrings.ClauseAnd(sqlClause, sqlClauseSammelbelegAnd, True)
                sqlClause = SqlStrings.ClauseAnd(sqlClause, sqlClauseAbfBeleg, True)
                sqlClause = SqlStrings.ClauseAnd(sqlClause, sqlClauseReferenz, Not (ModeAutoFreigabe = MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE))
                If Man.MainDevice.GenericConnection.Lookup.RowExists("MdeBelID", "abaMdeBelege", sqlClause) Then
                    blnSammelbelegVorhanden = True
                    blnSammelbelegGefunden = True
                    sqlClauseSammelbeleg = sqlClause
                End If
            End If

            ' The confirmation prompt appears only for a collective document found through its
            ' positions. Any answer other than 6 aborts and returns False. SuppressMessages skips
            ' this prompt and the next one and goes on as if confirmed.
            If blnSammelbelegVorhanden AndAlso blnSammelbelegGefunden Then
                If Not SuppressMessages Then
                    strMeldung = My.Resources.msgBelegfreigabeSammelbelegUndo
                    strMeldung = strMeldung.Replace("\n", Environment.NewLine)
                    If _message.DoMessageBox(7, strMeldung) <> 6 Then
                        Return False
                    End If
                End If
            End If

            If blnSammelbelegVorhanden Then
                ' A document counts as touched when InBearbeitung holds a non-blank value, or when
                ' IstBearbeitet or IstVerarbeitet is non-zero. Such a document needs a second
                ' confirmation.
                sqlClauseBelegeGefunden = "("
                sqlClauseBelegeGefunden += "  NOT((InBearbeitung IS NULL) OR (InBearbeitung = ''))"
                sqlClauseBelegeGefunden += "  OR (IstBearbeitet <> 0)"
                sqlClauseBelegeGefunden += "  OR (IstVerarbeitet <> 0)"
                sqlClauseBelegeGefunden += " )"
                sqlClause = SqlStrings.ClauseAnd(sqlClauseSammelbeleg, sqlClauseBelegeGefunden, True)
                If Man.MainDevice.GenericConnection.Lookup.RowExists("MdeBelID", "abaMdeBelege", sqlClause) Then
                    If Not SuppressMessages Then
                        strMeldung = My.Resources.msgBelegBearbeitetBelegfreigabeUndo
                        strMeldung = strMeldung.Replace("\n", Environment.NewLine)
                        If _message.DoMessageBox(7, strMeldung) <> 6 Then
                            Return False
                        End If
                    End If
                End If
            End If

            ' Belege löschen. (Verkaufssollbeleg und Sammelsollbeleg)
            strSql = "SELECT MachineID, SessionID, MdeBelID"
            ' If neither attempt matched, sqlClauseSammelbeleg still holds the first-attempt
            ' clause, so this query returns no rows.
            strSql += " FROM abaMdeBelege WHERE " & sqlClauseSammelbeleg & ""
            Using reader As IGenericReader = Man.MainDevice.GenericConnection.ExecuteReader(strSql)
                ' In auto-release mode, finding no rows or having deletion set to KEINE ends the
                ' method with True, and nothing is recorded in Errors.
                If (ModeAutoFreigabe = MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE) Then
                    If (Not reader.HasRows) Then
                        'Es wurden keine Belege (mehr) gefunden
                        reader.Close()
                        Return True
                    Else
                        If (deleteBelege = MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE.MDE_BELEGFREIGABE_DELETE_BELEGE_KEINE) Then
                            reader.Close()
                            Return True
                        End If
                    End If
                End If

                If (Not reader.HasRows) Then
                    ' Outside auto-release mode, finding no rows appends error 5405 to Errors.
                    ' Execution continues, the loop reads no rows, and the method still returns
                    ' True.
                    Errors.AppendError(5405, My.Resources.errSollbelegNichtGefunden)
                End If

                While reader.Read()
                    ' blnSubResult is only set to False in the code shown, so this exit is never
                    ' taken and every matched row is deleted.
                    If blnSubResult = True Then
                        Exit While
                    End If
                    Dim strMdeMashineID As String = reader.GetString("MachineID")
                    Dim strMdeSessionID As Integer = reader.GetInt32("SessionID")
                    Dim mdeBelID As Long = reader.GetInt64("MdeBelID")

                    ' Each matched header is deleted by its MachineID, SessionID and MdeBelID key.
                    MdeBelegDataProvider.DeleteMdeBelegkopf(Man, strMdeMashineID, strMdeSessionID, mdeBelID, MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, 0, True)
                End While
            End Using

            Return Not blnSubResult
        Catch ex As Exception
            ' Exceptions are logged into this converter's Errors, and False is returned instead of
            ' rethrowing.
            belnetor.Sage100.Integration.Tools.LogError(ex, Me.Errors)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Both Abf lists are cleared and then set to Nothing, so a second call to Dispose skips them.
    ''' The base class is disposed last.
    ''' </summary>
    Public Overrides Sub Dispose()
        If _printAbfBelege IsNot Nothing Then
            _printAbfBelege.Clear()
            _printAbfBelege = Nothing
        End If
        If _abfQuellbelege IsNot Nothing Then
            _abfQuellbelege.Clear()
            _abfQuellbelege = Nothing
        End If

        MyBase.Dispose()
    End Sub

    Private Sub initializeObjects()
        ' AddPrintBeleg calls Contains, Remove and Add on this list, so the list must exist before
        ' AddPrintBeleg runs and must not be used after Dispose.
        _printAbfBelege = New AbfBelege()
    End Sub


End Class
