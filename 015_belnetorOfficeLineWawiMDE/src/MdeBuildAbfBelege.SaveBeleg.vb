' Saves the target document built from MDE data, optionally inside a transaction it opens itself,
' and writes the outcome back onto the MDE document and its protocol. SaveBeleg runs pre-checks
' and validation, sets GGErfuellt on the process positions of predecessors replaced by substitute
' items, registers the pallet manager, saves the document through Beleg.Save and then runs
' follow-up steps such as online-production data, freight notes, signature and target-document
' updates. A single cancel flag carries failure through every stage and decides between commit and
' rollback. It is also handed to updateStatusAndProtokoll, which runs in the Finally block.
' GetAbfBelegPosition for substitute items builds the main position and the substitute position,
' links them through the "VorPosReplaced" key that SaveBeleg reads later, and puts the substitute
' into the main position's slot.
Imports System.Data.Common
Imports System.Text
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Chargen
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Integration.Tools
Imports belnetor.Sage100.Integration.Telrirel
Imports belnetor.Sage100.Integration.Reservierung
Imports Renlarex.Core.MultiUser
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Devices
Imports Renlarex.OfficeLine.Data.Devices.Main
Imports Renlarex.OfficeLine.Data.Entities
Imports Renlarex.OfficeLine.Data.Filters
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports Renlarex.OfficeLine.Pps.Ressourcenliste
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.Shared.RealTimeData.Common

Partial Public Class MdeBuildAbfBelege
    Inherits MdeBuildBase

#Region " Property Definitions "

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Returns True only when no stage sets cancel and no exception occurs. silentValidation goes
    ''' to saveBelegValidation. With useOwnTransaction the method begins, commits and rolls back the
    ''' transaction itself; otherwise all writes join whatever transaction the caller holds on the
    ''' main connection.
    ''' </summary>
    Public Function SaveBeleg(ByVal silentValidation As Boolean, ByVal useOwnTransaction As Boolean) As Boolean
        '
        ' Cancel prüfen
        '
        Dim cancel = False
        ' True only between BeginTransaction and the matching commit or rollback; Catch and
        ' Finally both test it so a transaction opened here is rolled back on an early exit.
        Dim ownTransaction = False  ' Eigene Transaktion gestartet

        ' Only set from cancel at the very end of the Try block, so every Exit Try and every
        ' exception leaves it False.
        Dim result As Boolean = False

        Try
            Debug.Print("{0} Methode '{1}' aufgerufen.", Me.MdeBeleg.Errors.ParentErrorPrefix,
                         (TypeName(Me) & "::" & Reflection.MethodBase.GetCurrentMethod.Name))
            ' In automatic processing even warnings already collected block the save; otherwise
            ' only errors do. Exit Try still passes through Finally, which records status and
            ' protocol with cancel = True.
            If Me.AutoVerarbeiten And Me.Errors.NumberOfWarnings > 0 Then cancel = True : result = False : Exit Try
            If Me.Errors.NumberOfErrors > 0 Then cancel = True : result = False : Exit Try
            If cancel = False Then
                ' A connection already marked for rollback would discard anything written here, so
                ' the save is refused before any write.
                If Me.Man.MainDevice.GenericConnection.PendingRollback Then
                    cancel = True
                    Me.Errors.AppendError(5400, "Verarbeitung abgebrochen, da die Transaktion bereits den Rollback Status besitzt.")
                    result = False
                    Exit Try
                End If
            End If

            If cancel = False Then
                ' A failed validation leaves through Exit Try like the checks above, so no
                ' transaction has been opened yet.
                If Me.saveBelegValidation(silentValidation) = False Then cancel = True : result = False : Exit Try
            End If

            ' //////////////// ISLOCKED ZURÜCKSETZEN /////////////////
            If Not Me.PalettenManager Is Nothing Then
                '' alle Paletten nische in Bestand und deren Menge auf Null setzen.
                If Me.PalettenManager.BehaviorConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.PalLW_Palette Then
                    ' Applies only when pallets carry the stock effect; every picking document's
                    ' result pallet is taken out of stock and its quantity reset before the
                    ' document is saved.
                    For Each KommBeleg In Me.PalettenManager.KommBelegManager.KomBelege
                        KommBeleg.ResultPalette.IstInBestand = False
                        KommBeleg.ResultPalette.ResetMenge()
                    Next
                    ' !!! Nur die TU wird umgehängt.
                    Me.PalettenManager.BehaviorConfig.Split = False
                End If
            End If

            '' Mdemeter
            If Me.UseOwnMeter Then
                If Me._abfBeleg.Erfassungsart = Erfassungsart.EinkaufBeleg Then
                    ' The meter is started with 3 steps; two MeterUpdate events follow later in
                    ' this method before MeterRemove.
                    RaiseEvent MeterInit(Me, New TaskMeterInitEventArgs(My.Resources.Resources.SaveEKBeleg, 3))
                Else
                    RaiseEvent MeterInit(Me, New TaskMeterInitEventArgs(My.Resources.Resources.SaveVKBeleg, 3))
                End If
            Else
                If Me._abfBeleg.Erfassungsart = Erfassungsart.EinkaufBeleg Then
                    RaiseEvent StatusSet(Me, New TaskStatusSetEventArgs(My.Resources.Resources.SaveEKBeleg))
                Else
                    RaiseEvent StatusSet(Me, New TaskStatusSetEventArgs(My.Resources.Resources.SaveVKBeleg))
                End If
            End If


            ' Each earlier check leaves through Exit Try, so cancel is still False here on every
            ' path that reaches this line.
            If cancel = False Then
                If useOwnTransaction Then
                    ' From here up to the commit or rollback, the UPDATE below, BeforeOLSave,
                    ' Beleg.Save and the follow-up writes all run in this transaction.
                    Me.Man.MainDevice.GenericConnection.BeginTransaction()
                    ownTransaction = True
                End If

                ' Purchase documents use KHKEKVorgaengePositionen; every other capture type uses
                ' the sales table.
                Dim sJoinTable As String = "KHKVKVorgaengePositionen"
                If _abfBeleg.Erfassungsart = Erfassungsart.EinkaufBeleg Then
                    sJoinTable = "KHKEKVorgaengePositionen"
                End If

                '' GGErfüllt aktualisieren.
                '' ----------------------
                For Each posAbf In _abfBeleg.Positionen

                    '' Key gesetzt ?!
                    If Not posAbf.GARRITIXProperties.ExistParameter("VorPosReplaced") Then
                        ' Only substitute positions built by GetAbfBelegPosition carry this key;
                        ' all other positions are skipped.
                        Continue For
                    End If

                    '' Vorgänger auslesen
                    Dim posVor As BelegEngine.BelegPosition = posAbf.GARRITIXProperties.ObjectValues("VorPosReplaced")

                    ' Example: tenant 1 and predecessor handle 4711 give " UPDATE
                    ' KHKVKVorgaengePositionen SET GGErfuellt = -1 WHERE Mandant = 1  AND VorPosID
                    ' = 4711", setting the flag on every process position whose VorPosID is that
                    ' handle.
                    Dim sb As New StringBuilder
                    sb.AppendFormat(" UPDATE {0}", sJoinTable)
                    sb.Append(" SET GGErfuellt = -1")
                    sb.AppendFormat(" WHERE Mandant = {0}", Man.Id.ToString())
                    sb.AppendFormat("  AND VorPosID = {0}", posVor.VorgangspositionsHandle.ToString())

                    Man.MainDevice.GenericConnection.ExecuteNonQuery(sb.ToString())

                Next

                If Me.UseOwnMeter Then
                    ' First of the two meter steps; raised only when the transaction part above
                    ' was reached.
                    RaiseEvent MeterUpdate(Me, New TaskMeterUpdateEventArgs())
                End If

                ' The base-class hook runs after the GGErfuellt updates and inside the same
                ' transaction.
                MyBase.BeforeOLSave()

            End If


            If cancel = False Then

                '
                ' Die Palettenmanager findet ihren Zielbeleg über den alten Code (PoistionsTag).
                '
                If Not Me.PalettenManager Is Nothing Then
                    ' Registration happens before Beleg.Save so the pallet integration is tied to
                    ' this document during the save.
                    PalettenIntegrationFactory.SetPalettenManager(Me.PalettenManager, Me.Beleg)
                End If

            End If

            If cancel = False Then
                '
                ' Besonderheit für Abf-Beleg bei Onlineproduktion.
                '
                If Me.MdeBelegHelper.MdeBelegArtHelper.BelegArt.OnlineProduktionModus <> MdeOnlineProduktionModus.None Then
                    ' A failure here sets cancel without leaving the Try block; the debug listing
                    ' below still runs, and the cancel check before Beleg.Save then skips the
                    ' save.
                    If Not Me.SaveOnlineProduktion() Then cancel = True
                End If
                ' //////////////// SPEICHERN DES BELEGS /////////////////

                ' Ausgabe der Positionen des Abfbelegs
                Debug.Print("ABF-Beleg mit {0} Positionen speichern:", Me.Beleg.Positionen.Count)
                ' Diagnostic listing only: positions, their storage places, batches and piece-list
                ' components go to Debug output and no state changes.
                For Each p As BelegEngine.BelegPosition In Me.Beleg.Positionen
                    Debug.Print("Pos. {0}: Postyp '{1}', Artikel '{2}' ('{3})', Menge/M.Basis '{4}'/'{5}', Ch.pflicht '{6}'",
                                p.Positionsnummer, p.Positionstyp, p.Artikelnummer, p.Bezeichnung1, p.Menge, p.MengeBasis, p.ChargenPflicht)
                    ' Lagerplatzdaten anzeigen.
                    For Each lplatz As LagerPosition In p.Lagerplatz
                        ' Each storage place is printed in its own Try, so an error while reading
                        ' one place drops only that place's output.
                        Try
                            With lplatz
                                Debug.Print("    PlatzID. {0} ('{1}'): Menge '{2}' Chargen/SN '{3}'/'{4}' BestandBuchen {5}",
                                                .PlatzHandle, .Kurzbezeichnung, .Menge,
                                                If(.ChargenCollection Is Nothing, 0, .ChargenCollection.Count),
                                                If(.SeriennummernEintraege Is Nothing, 0, .SeriennummernEintraege.Count),
                                                .BestandBuchen)
                                If Not .ChargenCollection Is Nothing Then
                                    For Each ch As ChargenEintrag In lplatz.ChargenCollection
                                        Debug.Print("        Charge '{0}'({1})", ch.Charge, ch.Menge)
                                    Next
                                End If
                            End With
                        Catch ex As Exception
                        End Try
                    Next

                    ' Stücklistenpositionen anzeigen.
                    If p.Stuecklistentyp <> artArtstkLtyp.None Then
                        ' Prints 0 as component count when the piece list is Nothing, then lists
                        ' each component with its storage places in the same way.
                        Debug.Print("    Stuecklistentyp '{0}'({1})", p.Stuecklistentyp, If(p.Stueckliste Is Nothing, 0, p.Stueckliste.Count))
                        If Not p.Stueckliste Is Nothing Then
                            For Each s As BelegStueckliste In p.Stueckliste
                                Debug.Print("        Stueck '{0}'({1}) MengeBasis {2} MengeFaktor {3} Stuecklistentyp '{4}'",
                                            s.Artikelnummer, s.Bezeichnung1, s.MengeBasis, s.MengeFaktor, s.Stuecklistentyp)
                                For Each lplatz As LagerPosition In s.Lagerplatz
                                    Try
                                        With lplatz
                                            Debug.Print("    PlatzID. {0} ('{1}'): Menge '{2}' Chargen/SN '{3}'/'{4}' BestandBuchen {5}",
                                                            .PlatzHandle, .Kurzbezeichnung, .Menge,
                                                            If(.ChargenCollection Is Nothing, 0, .ChargenCollection.Count),
                                                            If(.SeriennummernEintraege Is Nothing, 0, .SeriennummernEintraege.Count),
                                                            .BestandBuchen)
                                            If Not .ChargenCollection Is Nothing Then
                                                For Each ch As ChargenEintrag In lplatz.ChargenCollection
                                                    Debug.Print("        Charge '{0}'({1})", ch.Charge, ch.Menge)
                                                Next
                                            End If
                                        End With
                                    Catch ex As Exception
                                    End Try
                                Next
                            Next
                        End If
                    End If
                    Debug.Print("")
                Next
            End If

            If cancel = False Then
                '
                ' Quell- und Zielpaletten anzeigen.
                '
                If Not (Me.QuellPaletten Is Nothing And Me.ZielPaletten Is Nothing) Then
                    Debug.Print("Quellpaletten: {0};  Zielpaletten: {1}",
                        If(Me.QuellPaletten Is Nothing, 0, Me.QuellPaletten.Count), If(Me.ZielPaletten Is Nothing, 0, Me.ZielPaletten.Count))
                End If
            End If

            '' Mdemeter
            If Me.UseOwnMeter Then
                ' Second meter step, raised whether or not the save was cancelled.
                RaiseEvent MeterUpdate(Me, New TaskMeterUpdateEventArgs())
            End If

            If cancel = False Then
                ' Puts this builder into the document's GarritixProperties under its runtime type
                ' name before the save.
                Beleg.GarritixProperties.ObjectValues(Me.GetType.ToString) = Me

                Beleg.IstDirtyStatistik = True

                ' Passes the negation of TrotzWarnungSpeichern to Save; a False result only sets
                ' cancel, and the document's errors are merged into Errors further down.
                If Beleg.Save(Not Me.TrotzWarnungSpeichern) Then
                    '
                    ' SUCCESS!
                    '
                    If Me.MdeBelegHelper.MdeBelegArtHelper.BelegArt.OnlineProduktionModus <> MdeOnlineProduktionModus.None Then
                        Try
                            ' Online-production items are written only after the document itself
                            ' was saved; an exception is logged into Errors and turns into cancel,
                            ' which leads to the rollback of an own transaction.
                            MdeOnlineProduktionItemDataProvider.Save(Me.Man, Me.MdeBelegHelper.MdeOnlineProduktionCollection)
                        Catch ex As Exception
                            cancel = True
                            belnetor.OfficeLine.Integration.Tools.LogError(ex, Me.Errors)
                        End Try
                    End If

                    ' Freight notes and pallet printing are prepared after any successful
                    ' Beleg.Save, even when the online-production save just failed, since these
                    ' two calls do not test cancel.
                    Me.PrepareFrachtzettel(Me.ZielPaletten)
                    Me.PrintPalettenPrepare()

                    ' PELRIRO-Übergabe gleich ausführen:
                    If (Beleg.Erfassungsart = Erfassungsart.Faktura) And Me.Man.PropertyManager.PropertiesAllUsers.SchnittstelleRechnungswesenRechnungsuebergabe > 0 Then
                        Beleg.PelriroUebergabe(Beleg.Belegdatum)
                    End If
                Else
                    '
                    ' ERROR!
                    '
                    cancel = True
                End If

                ' Unterschrift in ABF speichern 
                If cancel = False Then
                    ' The signature is stored only if every step so far succeeded; a False result
                    ' cancels the whole save.
                    If Not Me.SaveUnterschriftToAbfBeleg(Man, Beleg, MdeBeleg, Errors) Then cancel = True
                End If

                If cancel Then
                    Debug.Print("Fehler bei ABF-Beleg speichern: " & Beleg.Errors.GetDescriptionSummary)
                End If

            End If

            ' Document errors are merged whether or not the save was cancelled. For a collective
            ' document they become one message prefixed with ReferenzBelId, an error if any error
            ' exists, otherwise a warning; otherwise they are copied one by one, skipped when both
            ' collections are the same object to avoid duplicates.
            If Beleg.Errors.Count > 0 Then
                If Me.MdeBeleg.IstSammelbeleg Then
                    If Beleg.Errors.NumberOfErrors > 0 Then
                        Errors.AppendError(5400, String.Format("MDE-Sammelbeleg (Referenz: {0}): {1}", Me.ReferenzBelId, Beleg.Errors.GetDescriptionSummary))
                    Else
                        Errors.AppendWarning(5400, String.Format("MDE-Sammelbeleg (Referenz: {0}): {1}", Me.ReferenzBelId, Beleg.Errors.GetDescriptionSummary))
                    End If
                Else
                    If Beleg.Errors IsNot Errors Then
                        Beleg.Errors.CopyTo(Errors)
                    End If
                End If
            End If

            '' Mdemeter
            If Me.UseOwnMeter Then
                RaiseEvent MeterRemove(Me, New EventArgs)
            Else
                RaiseEvent StatusReset(Me, New EventArgs)
            End If
            ' //////////////// ENDE SPEICHERN DES BELEGS /////////////////

            If cancel = False And Man.MainDevice.GenericConnection.PendingRollback Then
                cancel = True
                Errors.AppendError(5400, "Verarbeitung abgebrochen, da die Transaktion bereits den Rollback Status besitzt.")
            End If

            ' //////////////// NACHBEARBEITUNG /////////////
            Me.UpdateBelegStatus(Not cancel)

            ' //////////////// NACHBEARBEITUNG /////////////
            If cancel = False Then
                ' Target-document update and closing the transport unit run only after success and
                ' still before the commit, so they share its outcome.
                Me.SollbelegUpdate()

                If Me.MdeBeleg.TransporteinheitSchliessen Then
                    MdeBasicFunctions.TransporteinheitSchliessen(Man, Me.MdeBeleg.TransportEinheit, Errors)
                End If
            End If

            ' //////////////// RESULTAT /////////////////
            If cancel = False Then
                Debug.Print("SaveBeleg: Beleg speichern ok")
                If ownTransaction Then
                    ' Commit happens only when this method opened the transaction; with a
                    ' caller-owned transaction, success leaves committing to the caller.
                    Me.Man.MainDevice.GenericConnection.CommitTransaction()
                    ownTransaction = False
                    Debug.Print("SaveBeleg: CommitTransaction wurde ausgeführt")
                End If
            Else
                Debug.Print("SaveBeleg: Beleg speichern fehlgeschlagen!")
                Debug.Print("  Beleg.Errors: " & Beleg.Errors.GetDescriptionSummary)
                Debug.Print("  MdeBeleg.Errors: " & MdeBeleg.Errors.GetDescriptionSummary)
                Debug.Print("  Me.Errors: " & Errors.GetDescriptionSummary)
                If ownTransaction Then
                    ' A caller-owned transaction is not rolled back here; failure is reported only
                    ' through the return value and Errors.
                    Me.Man.MainDevice.GenericConnection.RollbackTransaction()
                    ownTransaction = False
                    Debug.Print("SaveBeleg: RollbackTransaction wurde ausgeführt")
                End If
            End If

            result = Not cancel
        Catch ex As Exception
            ' Any exception in the steps above ends here: cancel is set so Finally records the
            ' document as not processed.
            cancel = True
            If ownTransaction Then
                Me.Man.MainDevice.GenericConnection.RollbackTransaction()
                ownTransaction = False
            End If
            LogError(ex, Me.Errors)
            result = False
        Finally
            ' Last guard, reached with the flag still True only if the rollback in Catch did not
            ' complete.
            If ownTransaction = True Then
                Me.Man.MainDevice.GenericConnection.RollbackTransaction()
                ownTransaction = False
            End If

            ' Disposes _semaphoreAbfZielbeleg whenever it is set, on success, cancel and exception
            ' alike.
            If Me._semaphoreAbfZielbeleg IsNot Nothing Then
                Me._semaphoreAbfZielbeleg.Dispose()
            End If

            ' Runs after commit or rollback, so the status and protocol it writes are not
            ' discarded with a rolled-back own transaction.
            Me.updateStatusAndProtokoll(cancel)

            Debug.Print("{0} Methode '{1}' mit '{2}' beendet. ({3} Fehler, {4} Warnungen)",
                             Me.MdeBeleg.Errors.ParentErrorPrefix,
                             (TypeName(Me) & "::" & Reflection.MethodBase.GetCurrentMethod.Name),
                             result, Errors.NumberOfErrors, Errors.NumberOfWarnings)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Copies Errors onto the MDE document, adds a protocol entry with the document's amounts and
    ''' counts, then persists status and protocol.
    ''' </summary>
    Private Sub updateStatusAndProtokoll(ByVal cancel As Boolean)
        If Me.Errors.Count > 0 Then
            If Not Me.MdeBeleg.Errors Is Me.Errors Then
                Me.Errors.CopyTo(Me.MdeBeleg.Errors)
            End If
        End If

        ' Example: 5 positions give 5 processed and 0 failed on success, and 0 processed and 5
        ' failed when cancelled.
        Me.MdeProtokoll.AddItem(Me.MdeBeleg,
                           Me.Beleg.Wkz, Me.Beleg.Bruttobetrag, Me.Beleg.Nettobetrag,
                           IIf(cancel = False, Me.Beleg.Positionen.Count, 0), IIf(cancel = False, 0, Me.Beleg.Positionen.Count),
                           Me.Beleg.Belegjahr, Me.Beleg.Belegdatum, Me.MdeBeleg.BelIdELBELOR, Me.MdeBeleg.BelegnummerELBELOR,
                           Me.Errors.GetDescriptionSummary)
        ' When the save is cancelled but the MDE document already shows a ELBELOR document handle or a
        ' processed flag, the status is written again as unprocessed. This time it runs outside
        ' the transaction that was rolled back.
        If cancel And (Me.MdeBeleg.BelIdELBELOR > 0 Or Me.MdeBeleg.IstVerarbeitet) Then
            ' Passing False makes UpdateBelegStatus write handle 0 and an empty number to every
            ' matched reference.
            Me.UpdateBelegStatus(Not cancel)
        End If
        ' Status and protocol are saved last, after all in-memory updates above.
        Me.SaveBelegStatus()
        Me.MdeProtokoll.Save()

    End Sub

    ''' <summary>
    ''' With istVerarbeitet True the document handle and formatted number are passed on; with False,
    ''' or without a document, 0 and an empty string are passed. Example: a position whose
    ''' USER_ReferenzBelPosID is 812 updates the first reference with ReferenzBelPosId 812 in each
    ''' MDE position.
    ''' </summary>
    Public Overloads Sub UpdateBelegStatus(ByVal istVerarbeitet As Boolean)
        Try
            Dim abfBelHandle As Integer = 0
            Dim abfBelnummerFormatiert As String = String.Empty

            If istVerarbeitet And Me.Beleg IsNot Nothing Then
                abfBelHandle = Me.Beleg.Handle
                abfBelnummerFormatiert = Me.Beleg.BelegnummerFormatiert
            End If

            If Me.Beleg IsNot Nothing Then
                For i As Int32 = 0 To Me.Beleg.Positionen.Count - 1
                    Dim bp = Me.Beleg.Positionen.ItemByIndex(i)

                    Dim ok As Boolean = False

                    For o As Int32 = 0 To Me.MdeBeleg.MdePositionen.Count - 1
                        Dim mdeBelPos = Me.MdeBeleg.MdePositionen(o)
                        ' Exit For leaves only this inner loop, so one document position can still
                        ' match references in further MDE positions.
                        For p As Int32 = 0 To mdeBelPos.MdePosReferenzen.Count - 1
                            Dim posRef = mdeBelPos.MdePosReferenzen(p)

                            If ConversionHelper.ToInt32(bp.UserDefinedProperty("USER_ReferenzBelPosID")) = posRef.ReferenzBelPosId Then
                                ok = True
                                ' Passes the document position's own handle so each reference
                                ' points at the position that now holds its quantity.
                                UpdatePosReferenzStatus(istVerarbeitet, posRef, abfBelHandle, abfBelnummerFormatiert, bp.Handle)
                                Exit For
                            End If
                        Next
                    Next
                Next
            End If

            ' After the position references, the same handle and number are handed to the other
            ' overload.
            UpdateBelegStatus(istVerarbeitet, abfBelHandle, abfBelnummerFormatiert)

        Catch ex As Exception
            ' Exceptions are logged into Errors rather than rethrown, so SaveBeleg carries on
            ' after a failed status update.
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Me.Errors)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' With istErsatzArtikel False this just delegates to the five-argument overload. For a
    ''' substitute item the order matters: read the main item from the referenced position, build
    ''' the main position with the main item written into the MDE position, restore the substitute
    ''' item, build the substitute position, then link the two and swap them in the list.
    ''' </summary>
    Private Function GetAbfBelegPosition(ByVal aktuellerMandant As Mandant, ByVal mdePosRef As MdePositionReferenz, ByVal fehlerInfo As ApplicationStateInfo,
                                          ByVal zusammenfassen As Boolean, ByVal ignoreReferenzBelPosId As Boolean, ByVal istErsatzArtikel As Boolean) _
                                    As AbfBelegPositionsBaseElement
        If istErsatzArtikel = False Then
            Return GetAbfBelegPosition(aktuellerMandant, mdePosRef, fehlerInfo, zusammenfassen, ignoreReferenzBelPosId)
        End If

        Dim hauptartikelnummer As String = String.Empty
        Dim hauptAuspraegungID As Integer = 0
        Dim ersatzartikelnummer As String = String.Empty
        Dim ersatzAuspraegungID As Integer = 0

        ' Beleg ermitteln, der hinter dem Vorgänger hängt. Zur Bestimmung des Artikels,
        ' der normaerweise auf dieser Position ist. 
        If mdePosRef.ReferenzBelPosId = 0 Then
            ' Without a referenced position there is no row to read the main item from, so the
            ' substitute cannot be placed.
            Throw New OfficeLineException(My.Resources.Resources.ErrFailed2RetrieveMainArtikel4ErsatzArtikel)
        End If

        ' Example: tenant 1 and reference 812 give "Mandant = 1 AND BelPosID = 812".
        Dim where As String = String.Format("Mandant = {0} AND BelPosID = {1}",
                                            aktuellerMandant.Id.ToString(), mdePosRef.ReferenzBelPosId.ToString())
        Dim sTableJoin As String = "KHKVKBelegePositionen"

        If Me.Beleg.Erfassungsart = Erfassungsart.EinkaufBeleg Then
            sTableJoin = "KHKEKBelegePositionen"
        End If

        ' The item number and variant are read from the document positions table matching the
        ' capture type; an empty item number aborts with the same error.
        hauptartikelnummer = aktuellerMandant.MainDevice.GenericConnection.Lookup.GetString("Artikelnummer", sTableJoin, where)
        hauptAuspraegungID = aktuellerMandant.MainDevice.GenericConnection.Lookup.GetInt32("AuspraegungID", sTableJoin, where)

        If String.IsNullOrEmpty(hauptartikelnummer) Then
            Throw New OfficeLineException(My.Resources.Resources.ErrFailed2RetrieveMainArtikel4ErsatzArtikel)
        End If

        ' Ersatzposition erzeugen
        ersatzartikelnummer = mdePosRef.Parent.Artikelnummer
        ersatzAuspraegungID = mdePosRef.Parent.AuspraegungID

        ' Temporary overwrite so the next call builds the position for the main item; the
        ' substitute values are written back after it.
        mdePosRef.Parent.Artikelnummer = hauptartikelnummer
        mdePosRef.Parent.AuspraegungID = hauptAuspraegungID
        Dim posAlt As AbfBelegPositionsBaseElement = Nothing
        Dim positionenHaupt As BelegEngine.BelegPosition = Nothing
        Dim positionenErsatz As BelegEngine.BelegPosition = Nothing
        Dim positionIndex As Int32

        posAlt = GetAbfBelegPosition(aktuellerMandant, mdePosRef, fehlerInfo, zusammenfassen, ignoreReferenzBelPosId)
        If Not posAlt Is Nothing Then
            positionenHaupt = posAlt.BelegPosition
        End If
        posAlt = Nothing

        ' Hauptposition von Ersatzartikel-Handling ausschließen
        If Not positionenHaupt Is Nothing Then
            positionenHaupt.IstErledigt = True
        End If

        ' Cleared for the second call and set back to True before returning on every path that
        ' does not throw.
        mdePosRef.Parent.IstErsatzartikel = False
        mdePosRef.Parent.Artikelnummer = ersatzartikelnummer
        mdePosRef.Parent.AuspraegungID = ersatzAuspraegungID

        posAlt = GetAbfBelegPosition(aktuellerMandant, mdePosRef, fehlerInfo, zusammenfassen, ignoreReferenzBelPosId)
        If Not posAlt Is Nothing Then
            positionenErsatz = posAlt.BelegPosition
        End If
        posAlt = Nothing

        If Not positionenHaupt Is Nothing AndAlso Not positionenErsatz Is Nothing Then
            ' SaveBeleg reads this key to mark the process positions of the replaced main position
            ' as fulfilled.
            positionenErsatz.GARRITIXProperties.ObjectValues("VorPosReplaced") = positionenHaupt
            ' Positionsnummer übernehmen
            positionenErsatz.Positionsnummer = positionenHaupt.Positionsnummer
            '
            ' Ersatzpostion kommen im Dimensionstext die alternative Hauptartikelnummer hinzufügen.
            ' Wird gebraucht, damit die Verrechnungslogik / Umwandlung in die Zielbelegarten richtig
            ' funktioniert.
            '
            If Not Info.IsNullOrEmpty(positionenErsatz.Dimensionstext) Then
                ' A line break is added only when text already exists, so an empty text receives
                ' just the replacement line.
                positionenErsatz.Dimensionstext &= Environment.NewLine
            End If
            positionenErsatz.Dimensionstext &= String.Format(My.Resources.Resources.AustauschArtikelText, positionenHaupt.Artikelnummer)

            ' Preis aus Hauptposition
            positionenErsatz.Einzelpreis = positionenHaupt.Einzelpreis
            ' Calculate runs after the price is copied from the main position, so the substitute's
            ' amounts follow that price.
            positionenErsatz.Calculate()

            ' Die positionen in der Liste des Zielbelegs ersetzen. Hauptposition 
            ' muss erhalten bleiben.
            For i As Int32 = Me.Beleg.Positionen.Count - 1 To 0 Step -1
                Dim position As BelegEngine.BelegPosition = Me.Beleg.Positionen.Item(i)
                If position Is positionenHaupt Then
                    positionIndex = i
                    Me.Beleg.Positionen.RemoveAt(i)
                End If

                If position Is positionenErsatz Then
                    Me.Beleg.Positionen.RemoveAt(i)
                End If
            Next

            ' Insert wirs die Hauptposition durch die Ersatzpositionen ersetzen.
            Me.Beleg.Positionen.Insert(positionenErsatz, positionIndex, True)
        End If
        ' Restored even when one of the two positions was not found, so the MDE position keeps its
        ' substitute marking.
        mdePosRef.Parent.IstErsatzartikel = True

        ' Callers receive the substitute position, not the main one.
        Return New AbfBelegPositionsBaseElement(positionenErsatz)
    End Function

#End Region

End Class
