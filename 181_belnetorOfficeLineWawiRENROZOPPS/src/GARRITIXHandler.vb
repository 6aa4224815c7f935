Imports System.Text

Imports Renlarex.OfficeLine.Wawi.Utilities
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi
Imports Renlarex.Core.Tools

' Declaring the GarritixHandler
<Assembly: Renlarex.OfficeLine.Shared.Customizing.GarritixHandler( _
  GetType(belnetor.OfficeLine.Wawi.RENROZO.PPS.GARRITIX.GARRITIXHandler))>

''' <summary>
''' Registered as the callback handler by the assembly attribute above. It holds no instance state,
''' so every call works only on what the passed context carries.
''' </summary>
Public Class GARRITIXHandler

    Implements Renlarex.OfficeLine.Shared.Customizing.IGarritixCallback

    ''' <summary>
    ''' Returns False only when a pre-save step for a Rueckmeldung, the Einlasten check or a
    ''' pre/post order step reports failure. ListIds that are not handled fall through to True, so
    ''' the host continues normally.
    ''' </summary>
    Public Function Entry(ByVal context As Renlarex.OfficeLine.Shared.Customizing.IGarritixContext) As Boolean Implements Renlarex.OfficeLine.Shared.Customizing.IGarritixCallback.Entry
        Dim succeeded As Boolean = True

        Try
            ' Each Case narrows the generic context to the engine-specific parameter bag or
            ' document context by assignment. A context of the wrong shape for its ListId fails
            ' here and ends in the Catch below.
            Select Case context.ListId

                Case Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId.Rueckmeldungen_Before_Saving

                    'Folgendes muss gemacht werden:
                    '* Bei der Stammdaten Sperrprüfung die Rueckmeldetyp berücksichtigen (geht ohne direkten Eingriff)
                    '* Die Prüfung (auf Ziellagerplatz) ist nur bei Fertigmeldungumbuchung und Endabmeldung notwendig (soll erst in einer Folge-Version eingebaut werden)
                    Dim garritixContext As Renlarex.OfficeLine.Pps.RueckmeldungEngine.GarritixContextParameterBag = context
                    ' rueckmeldungSaving runs four steps in order. Its False stops the save before
                    ' the palette work of the later Saved event.
                    succeeded = rueckmeldungSaving(garritixContext)
                    If Not succeeded Then Return False

                Case Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId.Rueckmeldungen_Before_Delete
                    Dim garritixContext As Renlarex.OfficeLine.Pps.RueckmeldungEngine.GarritixContextParameterBag = context
                    ' The delete and saved handlers return their result directly. Return succeeded
                    ' below gives the same outcome as an early return.
                    succeeded = rueckmeldungDeleting(garritixContext)

                Case Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId.Rueckmeldungen_Saved
                    Dim garritixContext As Renlarex.OfficeLine.Pps.RueckmeldungEngine.GarritixContextParameterBag = context
                    succeeded = rueckmeldungSaved(garritixContext)

                Case Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId.FertigungsAuftrag_Before_Einlasten

                    Dim garritixContext As Renlarex.OfficeLine.Pps.Fertigungsauftrag.GarritixContextParameterBag = context

                    ' The handler returns True or throws. The False check is kept so that this
                    ' case matches the others.
                    succeeded = FertigungsAuftragBeforeEinlasten(garritixContext)
                    If Not succeeded Then Return False

                Case Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId.FertigungsAuftrag_Before_END
                    succeeded = fertigungsauftragBeforeEnd(context)
                    If Not succeeded Then Return False

                Case Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId.FertigungsAuftrag_After_END
                    succeeded = fertigungsAuftragAfterEnd(context)
                    If Not succeeded Then Return False

                Case Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId.FertigungsAuftrag_Beleg_Before_Save
                    succeeded = fertigungsAuftragBeforeSave(context)
                    If Not succeeded Then Return False

                Case Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId.FertigungsAuftrag_Beleg_After_Save
                    succeeded = fertigungsAuftragAfterSave(context)
                    If Not succeeded Then Return False


                ' Events that this handler does not subscribe to are accepted without side
                ' effects.
                Case Else
                    succeeded = True
            End Select

            Return succeeded

        Catch ex As System.Exception
            ' Every exception is logged through the palette trace log and then rethrown unchanged.
            ' The host still sees the original error and can roll back.
            belnetor.OfficeLine.Wawi.RENROZO.Paletten.TraceLog.LogException(ex)
            Throw
        End Try

    End Function


    Private Function GetLagerPosition(ByVal rm As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung, ByVal platzId As Long) As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition
        Dim lp As New Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition
        Dim found As Boolean = False
        For Each lp In rm.Lagerplaetze
            If lp.PlatzHandle = platzId Then
                found = True
                Exit For
            End If
        Next
        If Not found Then
            lp = New Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition
            lp.PlatzHandle = CInt(platzId)
        End If
        Return lp
    End Function


    Private Function rueckmeldungDeleting(ByVal context As Renlarex.OfficeLine.Pps.RueckmeldungEngine.GarritixContextParameterBag)

        ' The Rueckmeldung travels in the Bag under the key "Rueckmeldung". Without it there is
        ' nothing to undo, and the delete is refused with False.
        Dim rueckmeldung = CType(context.Bag.ObjectValues("Rueckmeldung"), Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung)
        If rueckmeldung Is Nothing Then Return False
        ' When the GarritixProperties parameter belnetorRVBIgnoreGARRITIX is set to -1, all
        ' palette and history cleanup is skipped and the delete is allowed as is.
        If rueckmeldung.GarritixProperties.ExistParameter("belnetorRVBIgnoreGARRITIX") Then
            If rueckmeldung.GarritixProperties.ShortValues("belnetorRVBIgnoreGARRITIX") = -1 Then Return True
        End If


        'Update Lagerplatz
        If faBelPosHatMaterialHerkunftFuerEntnahmen(context.Mandant, rueckmeldung.BelegHandle, rueckmeldung.BelegPositionsHandle, 0, True) Then
            If rueckmeldung.Lagerplaetze IsNot Nothing Then
                For Each lp As LagerEngine.LagerPosition In rueckmeldung.Lagerplaetze
                    ' The first call, with platz 0, checks whether the position has any material
                    ' origin at all. Only then is each booked Lagerplatz checked one by one and
                    ' its assignment reset to empty.
                    If faBelPosHatMaterialHerkunftFuerEntnahmen(context.Mandant, rueckmeldung.BelegHandle, rueckmeldung.BelegPositionsHandle, lp.PlatzHandle, True) Then
                        SqlPps.FaBelPosPpsMaterialHerkunftFuerEntnahmenResetLagerplatzLeer(context.Mandant, rueckmeldung.BelegHandle, rueckmeldung.BelegPositionsHandle, lp.PlatzHandle)
                    End If
                Next
            End If
        End If


        'Behandlung für Paletten
        If rueckmeldung.Lagerplaetze Is Nothing Then rueckmeldung.Lagerplaetze = New Renlarex.OfficeLine.Wawi.LagerEngine.LagerPositionCollection
        ' Palette reversal below needs at least one Lagerplatz to fall back on. This block
        ' guarantees that, so Lagerplaetze(0) further down cannot be out of range.
        If rueckmeldung.Lagerplaetze.Count = 0 Then
            Dim sb As New System.Text.StringBuilder
            ' The filter finds out whether the Beleg is a production order with Fertigungsart
            ' 'FF'. GetLagerplatzForRueckmeldung uses that flag to choose the fallback platz.
            sb.AppendFormat("Mandant = {0} AND BelID = {1} AND Fertigungsart = 'FF'", context.Mandant.Id, rueckmeldung.BelegHandle)
            Dim existsFaBeleg As Boolean = context.Mandant.MainDevice.GenericConnection.Lookup.RowExists("BelID",
                 "ELBELORPpsFaBelege WITH (ReadUnCommitted)", sb.ToString)

            Dim ahol As New belnetor.OfficeLine.Integration.ArtikelHelperOL(context.Mandant, rueckmeldung.Artikelnummer,
                                                                          rueckmeldung.AuspraegungsHandle, New Renlarex.OfficeLine.Shared.ApplicationStateInfo)
            Dim lander As New LagerEngine.LagerPosition
            lander.Menge = rueckmeldung.Menge
            ' MengeBasis is derived from the Rueckmeldung's quantity through the article helper,
            ' so the synthetic position carries both units.
            lander.MengeBasis = ahol.GetMengeBasis(lander.Menge)
            lander.PlatzHandle = Basic.BasicFunctions.GetLagerplatzForRueckmeldung(context.Mandant, rueckmeldung, existsFaBeleg)
            ' A PlatzHandle of 0 means no platz could be found. "*" is then used as the
            ' Kurzbezeichnung, which is also the key when the position is added to the collection.
            If lander.PlatzHandle = 0 Then
                lander.Kurzbezeichnung = "*"
            Else
                lander.Kurzbezeichnung = Renlarex.OfficeLine.Wawi.Tools.LagerHelper.GetLagerkennung(context.Mandant, lander.PlatzHandle)
            End If
            rueckmeldung.Lagerplaetze.Add(lander, lander.Kurzbezeichnung)
        End If
        Dim palettenManager = Paletten.BasicFunctions.GetPalettenManager(context.Mandant, rueckmeldung)
        ' A delete that happens while the Rueckmeldung is inside its save process turns palette
        ' handling off. This is read through reflection on the IsInSaveProcess property, and a
        ' missing value converts to False.
        If palettenManager.IgnoreGARRITIX = False Then palettenManager.IgnoreGARRITIX = ConversionHelper.ToBoolean(belnetor.Shared.Tools.ReflectionHelper.GetPropertyValue(rueckmeldung, "IsInSaveProcess"))
        Dim palOriginal As Paletten.PalettenCollection = Nothing
        If palettenManager.IgnoreGARRITIX = False Then
            ' Reverce flips the manager's booking behaviour so that the AddPalette calls below
            ' book back what the Rueckmeldung once booked. It is not flipped back in this method.
            palettenManager.BehaviorConfig.Reverce()
            ' The clone must be taken before Clear, because Clear empties the live collection and
            ' the loop below needs the original palettes and positions to re-add them.
            palOriginal = Paletten.PalettenDataProvider.GetPaletten(context.Mandant, rueckmeldung).Clone
            Paletten.PalettenDataProvider.GetPaletten(context.Mandant, rueckmeldung).Clear()

            For Each pal As Paletten.Palette In palOriginal
                For Each pos As Paletten.PalettePosition In pal.Positionen
                    Dim lp = Paletten.PalettenConvertor.ToLagerPosition(pos)
                    Dim posGefunden As Boolean = False
                    If rueckmeldung.Lagerplaetze Is Nothing Then rueckmeldung.Lagerplaetze = New Renlarex.OfficeLine.Wawi.LagerEngine.LagerPositionCollection
                    ' A position counts as found when some Lagerplatz on the same PlatzHandle
                    ' holds at least its MengeBasis. Example: a palette position of 10 on platz 5
                    ' against a Lagerplatz 5 with 8 is not found.
                    For Each rlp As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition In rueckmeldung.Lagerplaetze
                        If rlp.PlatzHandle = lp.PlatzHandle Then
                            If rlp.MengeBasis < lp.MengeBasis Then
                                Continue For
                            End If
                            posGefunden = True
                        End If
                    Next
                    ' A position that is not found is booked back against the first Lagerplatz,
                    ' which exists because of the block above.
                    If Not posGefunden Then lp.PlatzHandle = rueckmeldung.Lagerplaetze(0).PlatzHandle ' Strategie: den ersten Platz verwenden
                    palettenManager.AddPalette(pos, lp, Nothing, Nothing, rueckmeldung)
                Next
            Next
            ' ExecuteBeforeOL and ExecuteAfterOL apply the queued reversal. Any collected error is
            ' copied into the Rueckmeldung's Errors and then thrown as code 25020, so the delete
            ' is aborted.
            palettenManager.ExecuteBeforeOL()
            palettenManager.ExecuteAfterOL()
            If palettenManager.Errors.NumberOfErrors > 0 Then

                palettenManager.Errors.CopyTo(rueckmeldung.Errors)
                Throw New Renlarex.OfficeLine.Shared.OfficeLineException(25020 _
                , palettenManager.Errors.GetDescriptionSummary())
            End If
        End If

        'Palettenetiketten-Jobs aktualisieren
        If palOriginal IsNot Nothing And rueckmeldung.RueckmeldungTyp = 6 Then
            For Each pal As Paletten.Palette In palOriginal
                For Each pos As Paletten.PalettePosition In pal.Positionen
                    If pos.Artikelnummer <> rueckmeldung.Artikelnummer Or
                       pos.AuspraegungID <> rueckmeldung.AuspraegungsHandle Then Continue For
                    Me.refreshPalettenEtikettenJob(context.Mandant, pos, rueckmeldung)
                Next
            Next
        End If

        ' The palette records of the Rueckmeldung are removed only after reversal and label
        ' updates, because both of those steps still read palette data.
        Paletten.PalettenDataProvider.Delete(context.Mandant, rueckmeldung)

        'Rueckmeldung- und Material-Historie löschen
        Try
            ' Booking and material history of the Rueckmeldung is deleted last. An exception here
            ' propagates and aborts the delete.
            SqlPps.HistorieBuchungenDelete(context.Mandant, rueckmeldung).ExecuteNonQuery()
        Catch ex As Exception
            Throw
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Applies only to Eigenfertigung and only when palette handling is not switched off. It fills
    ''' the Rueckmeldung's Lagerplaetze with stock through the palette data provider and passes that
    ''' result back.
    ''' </summary>
    Private Function rueckmeldungSavingMA(ByVal man As Mandant, ByVal rm As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung)
        If rm.RueckmeldungTyp <> belnetor.OfficeLine.Integration.Paletten.RueckmeldungType.Eigenfertigung Then Return True
        Dim palettenManager = Paletten.BasicFunctions.GetPalettenManager(man, rm)
        If palettenManager.IgnoreGARRITIX Then Return True
        Return Paletten.PalettenDataProvider.FillLagerPositionenMitBestand(man, rm)
    End Function
    ''' <summary>
    ''' HandleRMBeforeSave does the palette work. When it fails, CancelSave is set to -1 and the
    ''' message is appended as error 25020 before the rethrow, so the host sees the cancellation and
    ''' its reason.
    ''' </summary>
    Private Function rueckmeldungSavingVS(ByVal man As Mandant, ByVal rm As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung)
        Try
            PalettenRMHandler.HandleRMBeforeSave(man, rm)
        Catch ex As System.Exception
            rm.Bag.ShortValues("CancelSave") = -1
            rm.Errors.AppendError(25020, ex.Message)
            Throw
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Runs before a production order is scheduled (Einlasten). The order document arrives in the
    ''' Bag under "FABeleg", and the Bag flag "CancelEinlasten" records a cancellation.
    ''' </summary>
    Private Function FertigungsAuftragBeforeEinlasten(ByVal garritixContextFaBeleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.GarritixContextParameterBag) As Boolean
        Dim ahol As New Renlarex.OfficeLine.Shared.ApplicationStateInfo
        Dim beleg = DirectCast(garritixContextFaBeleg.Bag.ObjectValues("FABeleg"), Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg)
        Dim checkValue As Boolean = False
        ' Reading a ShortValues key that is not in the Bag throws, so this read only tests whether
        ' "CancelEinlasten" already exists.
        Try
            Dim temp As Short = garritixContextFaBeleg.Bag.ShortValues("CancelEinlasten")
            checkValue = True
        Catch ex As Exception
            checkValue = False
        End Try
        If checkValue Then
            ' A flag that is already -1 means an earlier handler cancelled Einlasten. The method
            ' then returns at once, without moving positions a second time.
            If garritixContextFaBeleg.Bag.ShortValues("CancelEinlasten") = -1 Then Return True
        Else
            ' A missing flag is created as 0, so that the later write of -1 and any later readers
            ' find the key.
            garritixContextFaBeleg.Bag.ShortValues("CancelEinlasten") = 0
        End If

        Dim mover As New FertigungsPositionMover()
        mover.Initialize(garritixContextFaBeleg.Mandant, beleg, ahol)
        ' FertigungsPositionMover inserts sub-orders for the document. On failure the flag goes to
        ' -1 and the mover's errors are copied into the Beleg, and then the exception carries the
        ' errors' summary text.
        If mover.UnterFaEinfuegen() Then
            Return True
        Else
            garritixContextFaBeleg.Bag.ShortValues("CancelEinlasten") = -1
            If mover.errors.Count > 0 Then
                mover.errors.CopyTo(beleg.Errors)
            End If
            Throw New Renlarex.OfficeLine.Shared.OfficeLineException(String.Format("Einlastung abgebrochen. Grund: {0}", mover.errors.GetDescriptionSummary))
        End If
    End Function

    Private Function fertigungsAuftragAfterEnd(ByVal context As Renlarex.OfficeLine.Pps.Fertigungsauftrag.GarritixContextBeleg) As Boolean
        ' The reservation object is built from the order's BelegHandle. ZielLp 0 means there is no
        ' target platz, so there are no reservations to move back and the method ends.
        Dim ppsReservierung = New PPSReservierung(context.Mandant, context.Beleg.BelegHandle, Nothing)
        If ppsReservierung.ZielLp = 0 Then Return True
        Try
            ' Palette moves must be prepared before ExecuteFaAfterEnd carries them out together
            ' with the reservation cleanup.
            ppsReservierung.PreparePalettenUmbuchen()
            ppsReservierung.ExecuteFaAfterEnd()
        Catch ex As Exception
            ' The failure is recorded on the document with a heading line before the rethrow, so
            ' the user sees the context as well as the inner message.
            context.Beleg.Errors.AppendError(25020, String.Format("Löschen/Zurückbuchen von Reservierungen:{0}{1}", System.Environment.NewLine, ex.Message))
            Throw
        End Try
        Return True
    End Function


    Private Function fertigungsauftragBeforeEnd(ByVal context As Renlarex.OfficeLine.Pps.Fertigungsauftrag.GarritixContextBeleg) As Boolean
        ' ValidateUnterauftraege reports problems into the Beleg's Errors. Their summary becomes
        ' the message of the exception that stops the end of the order.
        If ValidateUnterauftraege(context.Mandant, context.Beleg) = False Then
            Throw New Renlarex.OfficeLine.Shared.OfficeLineException(25020, context.Beleg.Errors.GetDescriptionSummary())
        End If

        Return True
    End Function

    Private Function fertigungsAuftragBeforeSave(ByVal context As Renlarex.OfficeLine.Pps.Fertigungsauftrag.GarritixContextSave) As Boolean
        ' The Sperrstatus check runs before the scheduling configuration is read for the document.
        ' Both run before the save, and any failure surfaces as an exception.
        ValidateFertigungsauftragSperrstatus(context.Mandant, context.Beleg, True)
        ArtikelFaTerminierungsConfig.GetTerminierungsConfig(context.Mandant, context.Beleg)

        Return True
    End Function

    Private Function fertigungsAuftragAfterSave(ByVal context As Renlarex.OfficeLine.Pps.Fertigungsauftrag.GarritixContextSave) As Boolean
        ' Scheduling (Terminierung) runs after the save, so FaTerminierungsHelper works on the
        ' stored document. Errors propagate as exceptions because the result is always True.
        Dim helper As New FaTerminierungsHelper( _
          context.Mandant, context.Beleg)

        helper.ExecuteTerminierung()
        Return True
    End Function

    Private Function rueckmeldungSaving(ByVal context As Renlarex.OfficeLine.Pps.RueckmeldungEngine.GarritixContextParameterBag) As Boolean
        ' The shrinkage quantity comes first because it raises Menge. The material origin
        ' distribution then splits the raised Menge, and active batches are set on the
        ' Lagerplaetze that the earlier steps built.
        rueckmeldungSavingSetSchwundMenge(context)
        rueckmeldungSavingSetMaterialHerkunft(context)
        If Not rueckmeldungSavingPaletten(context) Then Return False
        If Not rueckmeldungFillAktiveChargen(context) Then Return False
        Return True
    End Function

    Private Function rueckmeldungSavingPalettenZugangFertigMeldung_obsolete(ByVal man As Mandant, ByVal rm As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung) As Boolean
        'Kann entfallen! Ist jetzt mit der Eigenfertigung zusammengefasst worden!
        Dim palettenManager = Paletten.BasicFunctions.GetPalettenManager(man, rm)
        If rm.RueckmeldungTyp <> 6 Then Return True
        If Not man.MainDevice.GenericConnection.Lookup.RowExists("RueckmeldungId",
                "abaPPSPaletten", String.Format("Mandant = {0} AND RueckmeldungId = {1}",
                                               man.Id, rm.RueckmeldungsHandle)) Then Return True
        Try
            Dim palTemp As Paletten.PalettenCollection = Paletten.PalettenDataProvider.GetPaletten(man, rm).Clone
            If palTemp.Count <> 1 Then Return True
            If rm.Lagerplaetze.Count <> 1 Then Return True ' wenn es nicht nur einen Lagerplatz gibt

            Paletten.PalettenDataProvider.GetPaletten(man, rm).Clear()
            For Each palettePosReference As belnetor.OfficeLine.Integration.Paletten.IPalette In palTemp
                Dim lp = New LagerEngine.LagerPosition
                lp.Menge = rm.Lagerplaetze(0).Menge
                lp.MengeBasis = rm.Lagerplaetze(0).MengeBasis
                lp.PlatzHandle = rm.Lagerplaetze(0).PlatzHandle
                lp.ChargenCollection = rm.Lagerplaetze(0).ChargenCollection
                lp.SeriennummernEintraege = rm.Lagerplaetze(0).SeriennummernEintraege


                Dim palette = palettenManager.GetPalette(palettePosReference.Versandeinheit, palettePosReference.Belegjahr)
                Dim lagerPlatzId As Integer = palette.LagerplatzID
                palettenManager.BehaviorConfig.IgnoreResetMenge = True
                palettenManager.AddPalette(palettePosReference.Positionen(0), lp, Nothing, Nothing, rm)

                'Update Position am Palettenkopf (unabhängig ob der Palettenkopf geändert wird oder nicht)
                If rm.StatusBatch = Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung.StatusBatchEnum.Neu Then
                    palette = palettenManager.GetPalette(palettePosReference.Versandeinheit, palettePosReference.Belegjahr)
                    If palette.LagerplatzID <> lagerPlatzId Then
                        palettenManager.MovePalette(palette, lagerPlatzId, "", True, 0)
                    End If
                End If


            Next


        Catch ex As System.Exception
            rm.Bag.ShortValues("CancelSave") = -1
            rm.Errors.AppendError(25020, ex.Message)
            Throw
        End Try
        Return True
    End Function

    Private Function rueckmeldungSavingPalettenZugang_obsolete(ByVal man As Mandant, ByVal rm As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung) As Boolean
        Dim palettenManager = Paletten.BasicFunctions.GetPalettenManager(man, rm)
        If palettenManager.IgnoreGARRITIX Then Return True
        If rm.RueckmeldungTyp <> 7 Then Return True

        Try
            Dim ahol As New belnetor.OfficeLine.Integration.ArtikelHelperOL(man, rm.Artikelnummer, rm.AuspraegungsHandle, New Renlarex.OfficeLine.Shared.ApplicationStateInfo)
            Dim mengeBasisNochZurueckbuchen As Decimal = ahol.GetMengeBasis(rm.Menge)
            Using rdr As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(Me.getQry4Versnitt(man, rm))
                While rdr.Read()
                    If mengeBasisNochZurueckbuchen = 0 Then
                        Return True
                    Else
                        'Lagerposition je Rückmeldung ermitteln
                        Dim lp = Me.getDeltaLagerPos(man, ConversionHelper.ToString(rdr("Versandeinheit")), ConversionHelper.ToInt16(rdr("BelegJahr")), rm, ahol)
                        If lp.MengeBasis = 0 Then Continue While
                        'Palette holen
                        Dim palTemp = palettenManager.GetPalette(ConversionHelper.ToString(rdr("Versandeinheit")), ConversionHelper.ToInt16(rdr("BelegJahr")))
                        'palette ist zu findende Lieferschein-Palette!
                        For Each pos As Paletten.PalettePosition In palTemp.Positionen
                            If pos.Artikelnummer = ahol.Artikelnummer And pos.AuspraegungID = ahol.AuspraegungId Then
                                If mengeBasisNochZurueckbuchen >= lp.MengeBasis Then
                                    mengeBasisNochZurueckbuchen -= lp.MengeBasis
                                    palettenManager.AddPalette(pos, lp, Nothing, Nothing, rm)
                                    'Chargen, die aus der Palette zurückgebucht werden, in den Lagerplatz übernehmen
                                    For Each ce In lp.ChargenCollection
                                        If rm.Lagerplaetze(0).ChargenCollection Is Nothing Then rm.Lagerplaetze(0).ChargenCollection = New LagerEngine.ChargenEintragCollection
                                        Dim foundCharge As Boolean = False
                                        For Each fr In rm.Lagerplaetze(0).ChargenCollection
                                            If fr.Charge = ce.Charge Then
                                                fr.Menge += ce.Menge
                                                foundCharge = True
                                            End If
                                        Next
                                        If Not foundCharge Then rm.Lagerplaetze(0).ChargenCollection.Add(ce)
                                    Next
                                Else
                                    Dim lagerPlatzCopy As New LagerEngine.LagerPosition
                                    lagerPlatzCopy.ChargenCollection = New LagerEngine.ChargenEintragCollection
                                    lagerPlatzCopy.MengeBasis = mengeBasisNochZurueckbuchen
                                    lagerPlatzCopy.Menge = ahol.GetMenge(mengeBasisNochZurueckbuchen, Renlarex.OfficeLine.Engine.ArtikelMengenart.LagerMengeneinheit)
                                    lagerPlatzCopy.PlatzHandle = rm.Lagerplaetze(0).PlatzHandle ' ins Warenlager zurückbuchen (geht ja nur ums Saldieren!!!)
                                    Dim garritix As Decimal = mengeBasisNochZurueckbuchen
                                    For Each co In lp.ChargenCollection ' für BME aus palette die mengen gegenprüfen und ggf. korrigieren
                                        If co.Menge > garritix Then
                                            co.Menge = garritix
                                            lagerPlatzCopy.ChargenCollection.Add(co)
                                            garritix = 0
                                        Else
                                            garritix -= co.Menge
                                            lagerPlatzCopy.ChargenCollection.Add(co)
                                        End If
                                        ' füllung des in Gegenbuchungen verwendeten Lagerplatz 
                                        If rm.Lagerplaetze(0).ChargenCollection Is Nothing Then rm.Lagerplaetze(0).ChargenCollection = New LagerEngine.ChargenEintragCollection
                                        Dim foundCharge As Boolean = False
                                        For Each fr In rm.Lagerplaetze(0).ChargenCollection
                                            If fr.Charge = co.Charge Then
                                                fr.Menge += co.Menge
                                                foundCharge = True
                                            End If
                                        Next
                                        If Not foundCharge Then rm.Lagerplaetze(0).ChargenCollection.Add(co)


                                        If garritix = 0 Then Exit For
                                    Next
                                    mengeBasisNochZurueckbuchen -= lagerPlatzCopy.MengeBasis
                                    palettenManager.AddPalette(pos, lagerPlatzCopy, Nothing, Nothing, rm)
                                End If


                            End If
                        Next
                        If mengeBasisNochZurueckbuchen = 0 Then Return True
                    End If
                End While
            End Using
        Catch ex As System.Exception
            rm.Bag.ShortValues("CancelSave") = -1
            rm.Errors.AppendError(25020, ex.Message)
            Throw
        End Try
        Return True
    End Function

    Private Function getMengeBasisTotal(ByVal palTemp As Paletten.PalettenCollection) As Decimal
        Dim mengeBasisTotal As Decimal

        For Each pal As Paletten.Palette In palTemp
            For Each pos As Paletten.PalettePosition In pal.Positionen
                mengeBasisTotal += pos.MengeBasis
            Next
        Next
        Return mengeBasisTotal
    End Function

    Private Function rueckmeldungPreparePalettenAbgang_obsolete(ByVal man As Mandant, ByVal rm As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung, ByVal palettenManager As Paletten.PalettenManager) As Boolean
        Dim ladeHinweis As String = ""
        Dim palTemp As Paletten.PalettenCollection = Paletten.PalettenDataProvider.GetPaletten(man, rm).Clone

        'Chargenprüfung
        If rm.Lagerplaetze(0).ChargenCollection Is Nothing Then
            rm.Lagerplaetze(0).ChargenCollection = New LagerEngine.ChargenEintragCollection
        End If

        If rm.Lagerplaetze(0).ChargenCollection IsNot Nothing Then

            If rm.Lagerplaetze(0).ChargenCollection.Count > 1 Then
                Throw New Renlarex.OfficeLine.Shared.OfficeLineException(25020 _
                , "Die Rückmeldung darf nicht geändert werden, da mehrere Chargen/Paletten enthalten sind.")
            ElseIf rm.Lagerplaetze(0).ChargenCollection.Count = 1 Then
                ladeHinweis = rm.Lagerplaetze(0).ChargenCollection(0).Charge
            End If
        End If

        'LadeHinweis
        If Not String.IsNullOrEmpty(ladeHinweis) Then
            Dim found As Boolean = False
            For Each ce As LagerEngine.ChargenEintrag In palTemp(0).Positionen(0).Chargen
                found = ce.Charge = ladeHinweis
                If found Then Exit For
            Next
            If Not found Then Throw New Renlarex.OfficeLine.Shared.OfficeLineException(25020 _
          , String.Format("Die Rückmeldung darf nicht geändert werden, da Charge '{0}' in Palette '{1}' nicht enthalten sind.", ladeHinweis, palTemp.ToString))

        End If
        ' existierende Paletten löschen
        Paletten.PalettenDataProvider.GetPaletten(man, rm).Clear()

        ' Paletten als neu anzulegen in AddPalette() vorbereiten
        For Each pal As Paletten.Palette In palTemp

            Dim lp = New LagerEngine.LagerPosition
            lp.Menge = rm.Lagerplaetze(0).Menge
            lp.MengeBasis = rm.Lagerplaetze(0).MengeBasis
            lp.PlatzHandle = rm.Lagerplaetze(0).PlatzHandle
            lp.ChargenCollection = rm.Lagerplaetze(0).ChargenCollection
            lp.SeriennummernEintraege = rm.Lagerplaetze(0).SeriennummernEintraege


            Dim palette = palettenManager.GetPalette(pal.Versandeinheit, pal.Belegjahr)
            Dim lagerPlatzId As Integer = palette.LagerplatzID
            palettenManager.AddPalette(pal.Positionen(0), lp, Nothing, Nothing, rm)

        Next

    End Function

    ''' <summary>
    ''' Builds the user message that is stored in Rueckmeldung.Meldung. The first palette is
    ''' prefixed by the text from the "$PaletteLang$" placeholder, and later ones follow a space and
    ''' a line break. Example for palettes P1 and P2: "&lt;label&gt; P1 " + newline + " P2". An
    ''' empty collection gives "".
    ''' </summary>
    Private Function getMessageFromPaletten(ByVal man As Mandant, ByVal rm As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung) As String
        Dim palettenCollection As Paletten.PalettenCollection = Paletten.PalettenDataProvider.GetPaletten(man, rm)
        Dim msg As String = ""
        For Each palette As Paletten.Palette In palettenCollection
            If Not String.IsNullOrEmpty(msg) Then
                msg = String.Format("{0} {1}", msg, vbNewLine)
            Else
                msg = Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, "$PaletteLang$")
            End If
            msg = String.Format("{0} {1}", msg, palette.ToString())
        Next
        Return msg
    End Function


    ''' <summary>
    ''' Distributes the quantity of an Eigenfertigung over the default platzes from the position's
    ''' material origin table. This runs only when the position has such origins, when no palettes
    ''' exist, and when no Lagerplatz already carries batches or serial numbers.
    ''' </summary>
    Private Sub rueckmeldungSavingSetMaterialHerkunft(ByVal context As Renlarex.OfficeLine.Pps.RueckmeldungEngine.GarritixContextParameterBag)

        Dim rueckmeldung = CType(context.Bag.ObjectValues("Rueckmeldung"), Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung)
        If rueckmeldung Is Nothing Then Return
        Dim man = context.Mandant

        If rueckmeldung.RueckmeldungTyp <> belnetor.OfficeLine.Integration.Paletten.RueckmeldungType.Eigenfertigung Then Return


        'Materialherkunft für Entnahmen vorhanden?
        Dim faHasObjKopieEntnahmen = faBelPosHatMaterialHerkunftFuerEntnahmen(man, rueckmeldung.BelegHandle, rueckmeldung.BelegPositionsHandle)
        If Not faHasObjKopieEntnahmen Then Return

        'Paletten prüfen
        Dim palTemp = Paletten.PalettenDataProvider.GetPaletten(man, rueckmeldung)
        If palTemp.Count > 0 Then Return

        Dim ahol = New belnetor.OfficeLine.Integration.ArtikelHelperOL(man, rueckmeldung.Artikelnummer, rueckmeldung.AuspraegungsHandle, New Renlarex.OfficeLine.Shared.ApplicationStateInfo)

        Try
            ' The original LagerplatzHandle is kept so that any quantity left after the
            ' distribution can be booked there.
            Dim lpBackup = rueckmeldung.LagerplatzHandle
            Dim mengeBasisNochVerteilen As Decimal = ahol.GetMengeBasis(rueckmeldung.Menge)
            Dim mengeBasisNochVerteilenOrg = mengeBasisNochVerteilen

            'Lagerplätze noch nicht gefüllt
            If rueckmeldung.Lagerplaetze Is Nothing Then
                rueckmeldung.Lagerplaetze = New Renlarex.OfficeLine.Wawi.LagerEngine.LagerPositionCollection
            Else

                For Each lp In rueckmeldung.Lagerplaetze
                    ' A Lagerplatz that already has batches or serial numbers shows a manual
                    ' choice. The method returns without changing anything, so that choice stays.
                    If lp.ChargenCollection IsNot Nothing AndAlso lp.ChargenCollection.Count > 0 Then Return
                    If lp.SeriennummernEintraege IsNot Nothing AndAlso lp.SeriennummernEintraege.Count > 0 Then Return
                Next

            End If

            Using rdr As IGenericReader = SqlPps.FaBelPosPpsMaterialHerkunftFuerEntnahmenSelectCommand(man, rueckmeldung.BelegHandle, rueckmeldung.BelegPositionsHandle).ExecuteReader()
                ' Existing Lagerplaetze are replaced only when the origin table returns rows.
                ' Otherwise they stay, and the leftover step below handles them.
                If rdr.HasRows Then rueckmeldung.Lagerplaetze.Clear()

                ' Rows are consumed while quantity remains to be distributed. Rows with a PlatzID
                ' of 0 or less are ignored.
                Do While rdr.Read() And mengeBasisNochVerteilen > 0

                    Dim platzID As Integer = rdr.GetInt32("PlatzID")

                    Dim bestandBasis As Decimal = 0
                    Dim verfuegbareMengeBasis As Decimal = 0
                    Dim resetSelectionPlatz As Boolean = False
                    If platzID > 0 Then
                        'VorgabeLagerplatz  ist physisch vorhanden?
                        bestandBasis = LagerEngine.BasicFunctions.GetArtikelLagerplatzBestand(man, rueckmeldung.Artikelnummer, rueckmeldung.AuspraegungsHandle, platzID)
                        If bestandBasis > 0 Then
                            verfuegbareMengeBasis = ahol.GetMengeBasis(bestandBasis)
                        Else
                            resetSelectionPlatz = True ' if nein - wird der VorgabeLagerplatz entfernt
                        End If

                        If verfuegbareMengeBasis > 0 And mengeBasisNochVerteilen > 0 Then
                            ' Each platz takes at most its available stock. Example with a unit
                            ' factor of one: 100 to distribute, platz 3 with 60 and platz 4 with
                            ' 80, gives 60 to platz 3 and 40 to platz 4.
                            Dim mengeBasisFuerPlatz = Math.Min(verfuegbareMengeBasis, mengeBasisNochVerteilen)
                            Dim mengeFuerPlatz = ahol.GetMenge(mengeBasisFuerPlatz, Renlarex.OfficeLine.Engine.ArtikelMengenart.LagerMengeneinheit)

                            'Anpassung von LagerplatzHandle
                            If rueckmeldung.LagerplatzHandle <> platzID AndAlso rueckmeldung.Lagerplaetze.Count = 0 Then rueckmeldung.LagerplatzHandle = platzID

                            Dim lp = New LagerEngine.LagerPosition
                            lp.PlatzHandle = platzID
                            lp.Kurzbezeichnung = Renlarex.OfficeLine.Wawi.Tools.LagerHelper.GetLagerkennung(man, lp.PlatzHandle)
                            lp.Menge = mengeFuerPlatz
                            lp.MengeBasis = mengeBasisFuerPlatz
                            rueckmeldung.Lagerplaetze.Add(lp, lp.Kurzbezeichnung)

                            If mengeFuerPlatz >= bestandBasis Then resetSelectionPlatz = True

                            mengeBasisNochVerteilen -= mengeBasisFuerPlatz
                        End If

                        'Verteilung im Material Herkunftstabelle aufheben
                        If resetSelectionPlatz Then SqlPps.FaBelPosMaterialHerkunftFuerEntnahmenSetLagerplatzLeer(man _
                                                                                    , rueckmeldung.BelegHandle, rueckmeldung.BelegPositionsHandle _
                                                                                    , platzID)
                    End If
                Loop
            End Using
            'Vorgabelagerplatz noch Übrig
            If mengeBasisNochVerteilen > 0 Then
                Dim anpassungVorgarbe As Boolean = False
                For Each lp In rueckmeldung.Lagerplaetze
                    If lp.PlatzHandle = lpBackup Then ' in Lagerplatztabelle vorhanden, Anpassung reicht
                        anpassungVorgarbe = True
                        lp.MengeBasis += mengeBasisNochVerteilen
                        lp.Menge += ahol.GetMenge(mengeBasisNochVerteilen, Renlarex.OfficeLine.Engine.ArtikelMengenart.LagerMengeneinheit)
                        Exit For

                    End If
                Next
                If Not anpassungVorgarbe Then
                    'Anpassung von LagerplatzHandle
                    If rueckmeldung.LagerplatzHandle <> lpBackup AndAlso rueckmeldung.Lagerplaetze.Count = 0 Then rueckmeldung.LagerplatzHandle = lpBackup

                    'VorgabeLagerPlatz in LagerplatzTabelle einfügen
                    Dim lp = New LagerEngine.LagerPosition
                    lp.PlatzHandle = lpBackup
                    lp.Kurzbezeichnung = Renlarex.OfficeLine.Wawi.Tools.LagerHelper.GetLagerkennung(man, lp.PlatzHandle)
                    lp.Menge = ahol.GetMenge(mengeBasisNochVerteilen, Renlarex.OfficeLine.Engine.ArtikelMengenart.LagerMengeneinheit)
                    lp.MengeBasis = mengeBasisNochVerteilen
                    rueckmeldung.Lagerplaetze.Add(lp, lp.Kurzbezeichnung)
                End If
            End If
        Catch ex As System.Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Derives the shrinkage quantity (SchwundMenge) of an Eigenfertigung from the order position.
    ''' The MengeGut/SchwundMenge guard keeps it from running again once these values are set.
    ''' </summary>
    Private Sub rueckmeldungSavingSetSchwundMenge(ByVal context As Renlarex.OfficeLine.Pps.RueckmeldungEngine.GarritixContextParameterBag)

        Dim rueckmeldung = CType(context.Bag.ObjectValues("Rueckmeldung"), Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung)
        If rueckmeldung Is Nothing Then Return
        If rueckmeldung.RueckmeldungTyp <> belnetor.OfficeLine.Integration.Paletten.RueckmeldungType.Eigenfertigung Then Return
        Dim man = context.Mandant

        If rueckmeldung.MengeGut <> 0 OrElse rueckmeldung.SchwundMenge <> 0 Then Return

        ' Reads Schwund and Schwundart of the position directly. The query uses a single row and
        ' dirty reads.
        Dim sql As String = "SELECT Schwund, Schwundart FROM ELBELORPpsFaBelegePositionen WITH(Readuncommitted) WHERE Mandant = " & man.Id & " AND BelPosID = " & rueckmeldung.BelegPositionsHandle

        'Set SchwundMenge
        Using rd As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sql, GenericReaderBehaviour.SingleRow)
            If rd.Read Then
                Dim schwundart = rd.GetString("Schwundart")
                ' Schwundart "%" is a percentage of Menge, rounded to the stock decimals
                ' (NksLager). Any other Schwundart is an absolute quantity. Example: Menge 200
                ' with 5 % gives SchwundMenge 10.
                If schwundart = "%" Then
                    rueckmeldung.SchwundMenge = (rueckmeldung.Menge / 100) * rd.GetDecimal("Schwund")
                    rueckmeldung.SchwundMenge = CommonTools.RoundLagerbestand(rueckmeldung.SchwundMenge, rueckmeldung.NksLager)
                Else
                    rueckmeldung.SchwundMenge = rd.GetDecimal("Schwund")
                End If

                ' With a nonzero Menge the booked quantity becomes the good quantity, and Menge
                ' grows by the shrinkage. Continuing the example: MengeGut 200 and Menge 210.
                If rueckmeldung.Menge - rueckmeldung.SchwundMenge <> rueckmeldung.MengeGut Or rueckmeldung.Menge <> 0 Then
                    rueckmeldung.MengeGut = rueckmeldung.Menge
                    rueckmeldung.Menge += rueckmeldung.SchwundMenge
                End If
            End If
        End Using


    End Sub


    ''' <summary>
    ''' Prepares palette bookings before an Eigenfertigung is saved. The database writes follow in
    ''' rueckmeldungSaved.
    ''' </summary>
    Private Function rueckmeldungSavingPaletten(ByVal context As Renlarex.OfficeLine.Pps.RueckmeldungEngine.GarritixContextParameterBag) As Boolean
        Dim rueckmeldung = CType(context.Bag.ObjectValues("Rueckmeldung"), Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung)
        If rueckmeldung Is Nothing Then Return True
        If rueckmeldung.RueckmeldungTyp <> belnetor.OfficeLine.Integration.Paletten.RueckmeldungType.Eigenfertigung Then Return True
        If rueckmeldung.GarritixProperties.ExistParameter("belnetorRVBIgnoreGARRITIX") Then
            If rueckmeldung.GarritixProperties.ShortValues("belnetorRVBIgnoreGARRITIX") = -1 Then Return True
        End If
        Dim palettenManager = Paletten.BasicFunctions.GetPalettenManager(context.Mandant, rueckmeldung)
        If palettenManager.IgnoreGARRITIX Then Return True
        Dim positionReferencen As belnetor.OfficeLine.Integration.Paletten.PalettePosReferenceCollection = Paletten.PalPosReferenceDataProvider.GetPalPosReferencen(context.Mandant, rueckmeldung)
        Dim palettenListe = Paletten.PalettenDataProvider.GetPaletten(context.Mandant, rueckmeldung)
        ' Position references that exist while the in-memory palette list is empty show that the
        ' palettes were not loaded. They are rebuilt from the database state, booked back, and
        ' then re-added from each reference with its reserved Lagerplatz.
        If positionReferencen.Count > 0 And palettenListe.Count = 0 Then
            'the collection must be filled with the values from the base device
            palettenListe = Paletten.PalettenDataProvider.GetPalettenDataBaseState(context.Mandant, rueckmeldung)
            'remove the palettes from the device
            RemovePalettenFromRM(palettenManager, rueckmeldung, palettenListe)
            'Paletten erzeugen
            Paletten.PalettenDataProvider.GetPaletten(context.Mandant, rueckmeldung).Clear()
            For Each ppr As belnetor.OfficeLine.Integration.Paletten.PalettePosReference In positionReferencen
                Dim ppEntity = palettenManager.GetPalettePos(ppr.Versandeinheit, ppr.BelegJahr, ppr.StId)
                palettenManager.AddPalette(ppEntity, ppr.ReservedLagerPos, Nothing, Nothing, rueckmeldung)
            Next

            ' Meldung is set here as well, because this branch returns before the common message
            ' step at the end.
            rueckmeldung.Meldung = Me.getMessageFromPaletten(context.Mandant, rueckmeldung)

            Return True
        End If

        ' Articles that are not palette articles only get their Rueckmeldung filled by the
        ' provider, and no palette bookings are made.
        If Not Basic.BasicFunctions.IstPalettenArtikel(context.Mandant, rueckmeldung.Artikelnummer) Then
            Paletten.PalettenDataProvider.FillRueckmeldung(context.Mandant, rueckmeldung)
            Return True
        End If


        ' nachfolgende Methode für weitere Warenlagerbuchungen aufrufen
        If rueckmeldung.RueckmeldungTyp = belnetor.OfficeLine.Integration.Paletten.RueckmeldungType.Eigenfertigung Then
            Me.rueckmeldungSavingMA(context.Mandant, rueckmeldung)
        ElseIf rueckmeldung.RueckmeldungTyp = 7 Then
            Me.rueckmeldungSavingVS(context.Mandant, rueckmeldung)
        End If
        ' The message reflects the palettes as they stand after the type-specific step.
        rueckmeldung.Meldung = Me.getMessageFromPaletten(context.Mandant, rueckmeldung)

        Return True

    End Function


    ''' <summary>
    ''' Books back the given palettes against the Rueckmeldung's Lagerplaetze. It uses the same
    ''' matching rule as the delete path: a position stays on its platz only if a Lagerplatz there
    ''' holds at least its MengeBasis.
    ''' </summary>
    Private Sub RemovePalettenFromRM(ByVal palettenManager As Paletten.PalettenManager, ByVal rm As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung, ByVal palettenListe As Paletten.PalettenCollection)

        'reverce the BehaviorConfig - Default behavior avoid to subtract the value from the lager
        palettenManager.BehaviorConfig.Reverce()

        For Each palette As Paletten.Palette In palettenListe
            For Each pos As Paletten.PalettePosition In palette.Positionen
                Dim lp = Paletten.PalettenConvertor.ToLagerPosition(pos)
                Dim posGefunden As Boolean = False
                If rm.Lagerplaetze Is Nothing Then rm.Lagerplaetze = New Renlarex.OfficeLine.Wawi.LagerEngine.LagerPositionCollection
                For Each rlp As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition In rm.Lagerplaetze
                    If rlp.PlatzHandle = lp.PlatzHandle Then
                        If rlp.MengeBasis < lp.MengeBasis Then
                            Continue For
                        End If
                        posGefunden = True
                    End If
                Next
                ' Unlike the delete path, this fallback to the first platz is skipped when there
                ' is no Lagerplatz, and the position then keeps its own platz.
                If Not posGefunden AndAlso rm.Lagerplaetze.Count > 0 Then lp.PlatzHandle = rm.Lagerplaetze(0).PlatzHandle ' Strategie: den ersten Platz verwenden
                palettenManager.AddPalette(pos, lp, Nothing, Nothing, rm)
            Next
        Next

        ' The second Reverce restores the manager's booking behaviour, so later AddPalette calls
        ' in the save book forward again.
        palettenManager.BehaviorConfig.Reverce()
    End Sub


    Private Function rueckmeldungDeleting_obsolete(ByVal context As Renlarex.OfficeLine.Pps.RueckmeldungEngine.GarritixContextParameterBag)

        Dim rueckmeldung = CType(context.Bag.ObjectValues("Rueckmeldung"), Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung)
        If rueckmeldung Is Nothing Then Return False

        'Behandlung für Paletten
        Dim palettenManager = Paletten.BasicFunctions.GetPalettenManager(context.Mandant, rueckmeldung)
        If palettenManager.IgnoreGARRITIX = False Then
            palettenManager.BehaviorConfig.Reverce()
            Dim palori = Paletten.PalettenDataProvider.GetPaletten(context.Mandant, rueckmeldung).Clone

            If palori.Count > 1 And rueckmeldung.StatusBatch = Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung.StatusBatchEnum.Neu Then
                Throw New Renlarex.OfficeLine.Shared.OfficeLineException(25020 _
                , "Die Rückmeldung darf nicht geändert werden, da mehrere Paletten enthalten sind.")
            End If

            Paletten.PalettenDataProvider.GetPaletten(context.Mandant, rueckmeldung).Clear()
            For Each pal As Paletten.Palette In palori
                For Each pos As Paletten.PalettePosition In pal.Positionen
                    Dim lp = Paletten.PalettenConvertor.ToLagerPosition(pos)
                    lp.PlatzHandle = rueckmeldung.LagerplatzHandle
                    palettenManager.AddPalette(pos, lp, Nothing, Nothing, rueckmeldung)
                Next
            Next
            palettenManager.ExecuteBeforeOL()
            palettenManager.ExecuteAfterOL()
            If palettenManager.Errors.NumberOfErrors > 0 Then
                palettenManager.Errors.CopyTo(rueckmeldung.Errors)
                Throw New Renlarex.OfficeLine.Shared.OfficeLineException(25020 _
                , palettenManager.Errors.GetDescriptionSummary)
            End If
        End If

        If rueckmeldung.StatusBatch = Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung.StatusBatchEnum.Storno Then
            Paletten.PalettenDataProvider.Delete(context.Mandant, rueckmeldung)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Stores the palettes prepared during the pre-save steps, and then lets the manager run its
    ''' queued warehouse postings.
    ''' </summary>
    Private Function rueckmeldungSaved(ByVal context As Renlarex.OfficeLine.Pps.RueckmeldungEngine.GarritixContextParameterBag) As Boolean
        Dim rueckmeldung = CType(context.Bag.ObjectValues("Rueckmeldung"), Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung)
        ' The same ignore parameter as in the delete and pre-save paths. With -1 nothing is
        ' stored.
        If rueckmeldung IsNot Nothing AndAlso rueckmeldung.GarritixProperties.ExistParameter("belnetorRVBIgnoreGARRITIX") Then
            If rueckmeldung.GarritixProperties.ShortValues("belnetorRVBIgnoreGARRITIX") = -1 Then Return True
        End If
        Dim palettenManager = Paletten.BasicFunctions.GetPalettenManager(context.Mandant, rueckmeldung)
        Dim palTemp As Paletten.PalettenCollection = Paletten.PalettenDataProvider.GetPaletten(context.Mandant, rueckmeldung)
        Try
            ' Palettes are saved even when the manager ignores GARRITIX. Only the postings below
            ' depend on that flag and on a non-empty collection.
            Paletten.PalettenDataProvider.Save(context.Mandant, palTemp, rueckmeldung)
        Catch ex As Exception
            rueckmeldung.Errors.AppendException(ex)
            Throw
        End Try

        If palettenManager.IgnoreGARRITIX Then Return True
        If palTemp.Count = 0 Then Return True

        Try
            ' A False result from either phase turns the manager's error summary into exception
            ' 25020. The catch records it on the Rueckmeldung and rethrows it.
            If palettenManager.ExecuteBeforeOL() = False Then
                Throw New Renlarex.OfficeLine.Shared.OfficeLineException(25020 _
                , palettenManager.Errors.GetDescriptionSummary())
            End If
            If palettenManager.ExecuteAfterOL() = False Then
                Throw New Renlarex.OfficeLine.Shared.OfficeLineException(25020 _
                , palettenManager.Errors.GetDescriptionSummary())
            End If
            ' The manager is disposed only after both phases have succeeded.
            palettenManager.Dispose()
            palettenManager = Nothing
        Catch ex As Exception
            rueckmeldung.Errors.AppendException(ex)
            Throw
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Pre-fills the active batch of the Arbeitsplatz (work station) into every Lagerplatz of a
    ''' batch-managed Eigenfertigung that has no batch yet.
    ''' </summary>
    Private Function rueckmeldungFillAktiveChargen(ByVal context As Renlarex.OfficeLine.Pps.RueckmeldungEngine.GarritixContextParameterBag) As Boolean
        Dim charge As String = String.Empty
        Dim arbeitsplatz As String = String.Empty

        Dim rueckmeldung = CType(context.Bag.ObjectValues("Rueckmeldung"), Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung)
        If rueckmeldung Is Nothing Then Return True
        If rueckmeldung.Menge = 0 Then Return True
        Try
            If rueckmeldung.RueckmeldungTyp <> belnetor.OfficeLine.Integration.Paletten.RueckmeldungType.Eigenfertigung Then Return True
            Dim ahol As New belnetor.OfficeLine.Integration.ArtikelHelperOL(context.Mandant, rueckmeldung.Artikelnummer, rueckmeldung.AuspraegungsHandle, New Renlarex.OfficeLine.Shared.ApplicationStateInfo)

            ' A Rueckmeldung that is not yet marked as batch-managed is marked when the article's
            ' Chargenpflicht is nonzero. With zero the method ends.
            If Not rueckmeldung.IstChargenPflichtig Then
                If ConversionHelper.ToInt32(ahol.Chargenpflicht) = 0 Then Return True
                rueckmeldung.IstChargenPflichtig = True
            End If

            If rueckmeldung.Lagerplaetze Is Nothing Then Return True


            For Each lp As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition In rueckmeldung.Lagerplaetze
                If lp.ChargenCollection Is Nothing Then lp.ChargenCollection = New LagerEngine.ChargenEintragCollection
                ' As soon as one Lagerplatz already carries batches, the whole loop stops.
                ' Positions handled before it keep the batch added to them.
                If lp.ChargenCollection.Count > 0 Then Return True ' return , weil bereits Charge(n) ausgewählt wurde(n)
                If String.IsNullOrEmpty(charge) Then
                    ' The Arbeitsplatz comes from the Rueckmeldung, or else from the palette batch
                    ' helper. The active batch is looked up once, with a date range from OLE date
                    ' 0 to the creation date, and reused for all later Lagerplaetze.
                    If String.IsNullOrEmpty(arbeitsplatz) AndAlso String.IsNullOrEmpty(rueckmeldung.Arbeitsplatznummer) = False Then
                        arbeitsplatz = rueckmeldung.Arbeitsplatznummer
                    End If
                    If String.IsNullOrEmpty(arbeitsplatz) Then
                        arbeitsplatz = Chargen.BasicFunctions.GetArbeitsplatz4Rueckmeldung(context.Mandant, rueckmeldung)
                    End If
                    If Not String.IsNullOrEmpty(arbeitsplatz) Then
                        charge = Chargen.BasicFunctions.GetAktiveCharge(context.Mandant, rueckmeldung.Artikelnummer, rueckmeldung.AuspraegungsHandle, arbeitsplatz, Date.FromOADate(0), rueckmeldung.DatumErstellt)
                    End If
                End If
                If Not String.IsNullOrEmpty(charge) Then
                    'Chargenpflichtiger Artikel und aktive Charge gefunden, wird direkt gebucht!
                    Dim ce As New LagerEngine.ChargenEintrag
                    ce.Charge = charge
                    ce.Menge = lp.Menge    'no GetLagermenge(), because LagerPosition.Menge holds the Unit-Quantity 
                    lp.ChargenCollection.Add(ce)
                    ce = Nothing
                End If
            Next
        Catch ex As System.Exception
            ' On failure the save is marked cancelled and the message is kept as error 25020
            ' before the rethrow.
            rueckmeldung.Bag.ShortValues("CancelSave") = -1
            rueckmeldung.Errors.AppendError(25020, ex.Message)
            Throw
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Builds a query for the palettes of type 2 Rueckmeldungen on the same Beleg, article and
    ''' Auspraegung, with the highest RueckmeldungID first. The Artikelnummer is quoted through
    ''' SqlStrings.ToSqlString, and the numbers are formatted into the text.
    ''' </summary>
    Private Function getQry4Versnitt(ByVal man As Mandant, ByVal rm As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung) As String
        Dim sql As New StringBuilder
        sql.Append(" SELECT p.Versandeinheit, p.BelegJahr, pp.Artikelnummer, pp.AuspraegungID, pp.MengeBasis ")
        sql.Append(" FROM abaPpsPaletten p with (readuncommitted) ")
        sql.Append(" INNER JOIN abaPpsPalettenPos pp with (readuncommitted) ")
        sql.Append(" ON p.Mandant = pp.Mandant ")
        sql.Append(" AND p.Versandeinheit = pp.Versandeinheit ")
        sql.Append(" AND p.Belegjahr = pp.Belegjahr ")
        sql.Append(" AND p.RueckmeldungID = pp.RueckmeldungID ")
        sql.Append(" INNER JOIN ELBELORPpsRueckmeldungen rm with (readuncommitted) ")
        sql.Append(" ON p.Mandant = rm.Mandant ")
        sql.Append(" AND p.RueckmeldungID = rm.RueckmeldungID ")
        sql.AppendFormat(" WHERE p.Mandant = {0} And rm.BelId = {1} And rm.Typ = 2", man.Id, rm.BelegHandle)
        sql.AppendFormat(" And rm.Artikelnummer = {0} AND rm.AuspraegungID = {1}", SqlStrings.ToSqlString(rm.Artikelnummer), rm.AuspraegungsHandle)
        sql.Append(" ORDER BY rm.RueckmeldungID DESC ")
        Return sql.ToString
    End Function

    ''' <summary>
    ''' Computes what is still on one palette (Versandeinheit and Belegjahr) for this Beleg and
    ''' article: quantities of type 2 Rueckmeldungen count positive and those of type 7 negative.
    ''' Rows of other types yield NULL and drop out of SUM.
    ''' </summary>
    Private Function getDeltaLagerPos(ByVal man As Mandant, ByVal versandinheit As String, ByVal belegJahr As Short _
    , ByVal rm As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung, ByVal artikelHelper As belnetor.OfficeLine.Integration.ArtikelHelperOL) As LagerEngine.LagerPosition
        Dim sql As New System.Text.StringBuilder
        Dim lp As New LagerEngine.LagerPosition
        lp.ChargenCollection = New LagerEngine.ChargenEintragCollection

        ' Bit 1 of Chargenpflicht selects the per-batch query. Other articles get one total.
        If BitOperations.IsTrue(artikelHelper.Chargenpflicht, 1) = True Then
            'Chargenartikel
            sql.Append(" SELECT Charge, SUM(MengeBasis) MengeBasis ")
            sql.Append(" FROM ")
            sql.Append(" ( ")
            sql.Append(" SELECT ")
            sql.Append(" Case rm.Typ ")
            sql.Append(" when 2 then ppc.Menge ")
            sql.Append(" when 7 then (-1) * ppc.Menge ")
            sql.Append(" end  MengeBasis ")
            sql.Append(" , ppc.Charge ")
            sql.Append(" FROM abaPpsPalettenPos pp ")
            sql.Append(" INNER JOIN abaPpsPalettenPosChargen ppc ")
            sql.Append(" ON pp.Mandant = ppc.Mandant ")
            sql.Append(" AND pp.Versandeinheit = ppc.Versandeinheit ")
            sql.Append(" AND pp.Belegjahr = ppc.Belegjahr ")
            sql.Append(" AND pp.StID = ppc.StID ")
            sql.Append(" AND pp.RueckmeldungID = ppc.RueckmeldungID ")
            sql.Append(" INNER JOIN ELBELORPpsRueckmeldungen rm ")
            sql.Append(" ON rm.Mandant = pp.Mandant ")
            sql.Append(" AND rm.RueckmeldungID = pp.RueckmeldungID ")
            sql.Append(" AND rm.Artikelnummer = pp.Artikelnummer ")
            sql.AppendFormat(" WHERE rm.Mandant = {0} AND rm.BelId = {1} ", man.Id, rm.BelegHandle)
            sql.AppendFormat(" AND pp.Artikelnummer = {0} AND pp.AuspraegungId = {1} ", SqlStrings.ToSqlString(artikelHelper.Artikelnummer), artikelHelper.AuspraegungId)
            sql.AppendFormat(" AND pp.Versandeinheit = {0} AND pp.BelegJahr = {1} ", SqlStrings.ToSqlString(versandinheit), belegJahr)
            sql.Append(" ) v1 ")
            sql.Append(" GROUP BY Charge ")

            Using rdr As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)

                Do While rdr.Read()
                    ' Only positive net sums are kept. Example: batch A with 50 under type 2 and
                    ' 20 under type 7 adds 30, while a batch that nets to 0 or less is dropped.
                    If ConversionHelper.ToDecimal(rdr("MengeBasis")) > 0 Then
                        lp.MengeBasis += ConversionHelper.ToDecimal(rdr("MengeBasis"))

                        Dim charge As New LagerEngine.ChargenEintrag
                        charge.Charge = ConversionHelper.ToString(rdr("Charge"))
                        charge.Menge = ConversionHelper.ToDecimal(rdr("MengeBasis"))

                        lp.ChargenCollection.Add(charge)

                    End If

                Loop

            End Using

        Else
            'Standardartikel
            sql.Append(" SELECT SUM(MengeBasis) MengeBasis ")
            sql.Append(" FROM ")
            sql.Append(" ( ")
            sql.Append(" SELECT ")
            sql.Append(" Case rm.Typ ")
            sql.Append(" when 2 then pp.MengeBasis ")
            sql.Append(" when 7 then (-1) * pp.MengeBasis ")
            sql.Append(" end  MengeBasis ")
            sql.Append(" FROM abaPpsPalettenPos pp ")
            sql.Append(" INNER JOIN ELBELORPpsRueckmeldungen rm ")
            sql.Append(" ON rm.Mandant = pp.Mandant ")
            sql.Append(" AND rm.RueckmeldungID = pp.RueckmeldungID ")
            sql.Append(" AND rm.Artikelnummer = pp.Artikelnummer ")
            sql.Append(" AND rm.AuspraegungId = pp.AuspraegungId ")
            sql.AppendFormat(" WHERE rm.Mandant = {0} AND rm.BelId = {1} ", man.Id, rm.BelegHandle)
            sql.AppendFormat(" AND pp.Artikelnummer = {0} AND pp.AuspraegungId = {1} ", SqlStrings.ToSqlString(artikelHelper.Artikelnummer), artikelHelper.AuspraegungId)
            sql.AppendFormat(" AND pp.Versandeinheit = {0} AND pp.BelegJahr = {1} ", SqlStrings.ToSqlString(versandinheit), belegJahr)
            sql.Append(" ) v1 ")

            Using rdr As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)

                Do While rdr.Read()
                    If ConversionHelper.ToDecimal(rdr("MengeBasis")) > 0 Then
                        lp.MengeBasis += ConversionHelper.ToDecimal(rdr("MengeBasis"))
                    End If

                Loop

            End Using

        End If


        ' Menge is derived from the summed MengeBasis in the storage unit. With no rows both stay
        ' 0.
        lp.Menge = artikelHelper.GetMenge(lp.MengeBasis, Renlarex.OfficeLine.Engine.ArtikelMengenart.LagerMengeneinheit)

        Return lp

    End Function

    ''' <summary>
    ''' Reduces the actual quantities of the label job that is linked to the position's palette by
    ''' the position's quantity.
    ''' </summary>
    Private Sub refreshPalettenEtikettenJob(ByVal man As Mandant, ByVal palPos As belnetor.OfficeLine.Wawi.RENROZO.Paletten.PalettePosition, ByVal rm As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung)
        'PalettenJobId holen
        Dim filter As String = String.Format("Mandant = {0} AND Versandeinheit = {1} AND Belegjahr = {2} AND ISNULL(IstGeloescht, 0) = 0", man.Id _
                                         , SqlStrings.ToSqlString(palPos.Versandeinheit), palPos.Belegjahr)
        ' The job is read from the non-deleted palette record. A result of 0 or less means no job
        ' is linked, and nothing is updated.
        Dim jobId As Integer = man.MainDevice.GenericConnection.Lookup.GetInt32("PalettenEtikettenJob", "abaPaletten WITH (ReadUnCommitted)", filter)
        If jobId <= 0 Then Exit Sub
        Dim ahol As New belnetor.OfficeLine.Integration.ArtikelHelperOL(man, palPos.Artikelnummer, palPos.AuspraegungID, New Renlarex.OfficeLine.Shared.ApplicationStateInfo)


        'PalettenEtikettenJob - Istmenge und IstmengeBasis aktualisieren
        Dim sql As New System.Text.StringBuilder
        sql.Append("UPDATE abaPalettenEtikettenJobs")
        ' NULL counts as 0, and the result can go negative. Example: Istmenge 100 minus a position
        ' of 40 leaves 60, while NULL minus 40 gives -40.
        sql.Append(" SET Istmenge = ISNULL(Istmenge ,0) - @Istmenge")
        sql.Append(" , IstmengeBasis = ISNULL(IstmengeBasis ,0) - @IstmengeBasis")

        sql.Append(" WHERE Mandant = @Mandant")
        sql.Append(" AND PalettenJob = @PalettenJob")


        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)
        'Wert-Zuweisung der Variablen
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        ' Istmenge is passed in the storage unit derived from MengeBasis, and IstmengeBasis as the
        ' base quantity itself. Both are bound as parameters.
        cmd.AppendInParameter("Istmenge", GetType(Decimal), ahol.GetMenge(palPos.MengeBasis, Renlarex.OfficeLine.Engine.ArtikelMengenart.LagerMengeneinheit))
        cmd.AppendInParameter("IstmengeBasis", GetType(Decimal), palPos.MengeBasis)
        cmd.AppendInParameter("PalettenJob", GetType(Integer), jobId)

        Try
            cmd.ExecuteNonQuery()

        Catch ex2 As Exception
            Throw
        End Try

    End Sub

End Class
