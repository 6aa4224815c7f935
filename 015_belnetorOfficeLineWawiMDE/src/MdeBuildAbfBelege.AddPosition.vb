' Transfers one captured MDE position into an AbfBeleg document. For each of the position's
' references it finds the matching document position or bill-of-materials element, adds the
' reference's base quantity, and records storage locations, serial numbers, batches and pallets
' before recalculating. AddPosition is the entry point and calls itself for bill-of-materials
' elements, passing the parent document position as posMain and a single reference as
' mdePosRefStueck. Whether posMain is Nothing picks the mode in every method: Nothing means a
' top-level position held in pos, otherwise the work happens on the element stueck below posMain.
' Failures are raised as OfficeLineException 5403 and caught in AddPosition, which logs them and
' returns False.
Imports System.Reflection
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Wawi.Extension
Imports belnetor.OfficeLine.Wawi.MDE.Tools
Imports belnetor.OfficeLine.Wawi.MDE.MdeEnum
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.Core.Tools.ConversionHelper

Partial Public Class MdeBuildAbfBelege
    Inherits MdeBuildBase


#Region "Methods"


#Region "Functions"

    '#####################
    '       AddPosition
    '#####################
    ''' <summary>
    ''' Fügt eine Posistion zu einem AbfBeleg hinzu. (ohne Paletten)
    ''' </summary>
    ''' <returns></returns>
    Public Function AddPosition(ByVal mdePos As MdeBelegPosition, ByVal posMain As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition, ByVal stueck As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste, ByVal mdePosRefStueck As MdePositionReferenz, ByVal zusammenfassen As Boolean) As Boolean
        ' bReturn is set to True only as the last step of the Try block, so an early Return False,
        ' a cancel from the after-add hook or any caught exception all give False.
        Dim bReturn As Boolean = False
        ' pos holds the top-level document position resolved for the current reference and is read
        ' again after the reference loop, when the after-add hook is run.
        Dim pos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition = Nothing
        bReturn = False

        Try

            ' Traces only calls made for a bill-of-materials element, that is, when both the
            ' parent position and the element are given.
            If posMain IsNot Nothing And stueck IsNot Nothing Then Debug.Print(String.Format("{0} Methode '{1}' für Stueckliste '{2}' St.-Element '{3}' (St.-Typ '{4}') aufgerufen.", mdePos.Errors.ParentErrorPrefix, TypeName(Me) & "::" & MethodBase.GetCurrentMethod().Name, posMain.Artikelnummer, stueck.Artikelnummer, mdePos.StuecklistenTyp))

            'Mdeposition vorbereiten
            If Not prepareMdePosForInsert(mdePos) Then Return False

            ' Article positions are handled reference by reference, and pallet positions take the
            ' separate branch below. Any other position type throws and ends up as an error
            ' through the Catch block.
            If mdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then  'Artikelposition

                For mdePosRefIndex = 0 To mdePos.MdePosReferenzen.Count - 1

                    Dim mdePosRef As MdePositionReferenz = mdePos.MdePosReferenzen(mdePosRefIndex)


                    ' Recursive calls pass a single reference in mdePosRefStueck, so such a call
                    ' handles only that reference of the MDE position and skips all the others.
                    If mdePosRefStueck IsNot Nothing Then
                        If mdePosRefStueck IsNot mdePosRef Then Continue For
                    End If

                    '##################################################################################
                    If mdePosRef.MengeBasis = 0 Then
                        ' A reference with zero base quantity is skipped only when the property
                        ' flag for the document's capture type (order or delivery note) is true.
                        ' With any other capture type, or with the flag false, it is processed
                        ' like any other reference.
                        If Beleg.Erfassungsart = aoAbfBelegErfassungsart.abfAuftrag Then
                            If ToBoolean(Man.PropertyManager.GetValue(250200453)) Then Continue For
                        ElseIf Beleg.Erfassungsart = aoAbfBelegErfassungsart.abfLieferschein Then
                            If ToBoolean(Man.PropertyManager.GetValue(250200454)) Then Continue For
                        End If
                    End If
                    '##################################################################################

                    If posMain Is Nothing Then
                        ' pos is cleared for each reference so that a position resolved for an
                        ' earlier reference cannot be reused when the lookup fails.
                        pos = Nothing
                        Dim ok As ApplicationStateInfo = New ApplicationStateInfo()
                        ' The lookup yields either a document position or a bill-of-materials
                        ' element, and it collects problems in ok instead of throwing.
                        Dim abfBelPos As AbfBelegPositionsBaseElement = Me.GetAbfBelegPosition(Man, mdePosRef, ok, zusammenfassen, ignorereferenzbelposid, mdePos.IstErsatzartikel)
                        Dim Warningmsg As String

                        ' Warnings go to three lists: plain to the MDE position, and with the
                        ' position's prefix to its parent and to this builder. Any error in ok
                        ' aborts this reference through an exception. ok is cleared once it has
                        ' been reported.
                        If ok.Count > 0 Then
                            If ok.NumberOfWarnings > 0 Then
                                Warningmsg = ToolsPaletten.Warnungen(ok, vbCrLf)
                                mdePos.Errors.AppendWarning(5403, Warningmsg)
                                Dim prefixedWarningmsg As String = $"{mdePos.Errors.ParentErrorPrefix}{Warningmsg}"
                                mdePos.Parent.Errors.AppendWarning(5403, prefixedWarningmsg)
                                Me.Errors.AppendWarning(5403, prefixedWarningmsg)
                            End If
                            If ok.NumberOfErrors > 0 Then
                                Warningmsg = ok.GetDescriptionSummary()
                                Throw New OfficeLineException(5403, Warningmsg)
                            End If

                            ok.Clear()
                        End If
                        If abfBelPos IsNot Nothing Then
                            ' An element result is mapped to its parent position, so pos always
                            ' holds a top-level BelegPosition and never an element.
                            If abfBelPos.istBelegPosition Then
                                pos = abfBelPos.BelegPosition
                            ElseIf abfBelPos.istBelegStueckliste Then
                                pos = abfBelPos.BelegStueckliste.Parent
                            End If
                        End If
                        If pos Is Nothing Then
                            Warningmsg = $"Belegposition zu MDE-Pos. {mdePosRef.Parent.PosIndex} konnte nicht ermittelt werden."
                            Throw New OfficeLineException(5403, Warningmsg)
                        End If
                        ' abfBelPos cannot be Nothing here, because a Nothing result leaves pos
                        ' Nothing and throws above. For an element, the recursive call handles
                        ' this one reference against the element. Continue For then skips the
                        ' top-level quantity, storage and recalculation steps for it.
                        If abfBelPos.istBelegStueckliste Then
                            If AddPosition(mdePos, pos, abfBelPos.BelegStueckliste, mdePosRef, zusammenfassen) = False Then
                                Warningmsg = "Stuecklistenelement hinzufügen fehlgeschlagen."
                                Throw New OfficeLineException(5403, Warningmsg)
                            End If
                            abfBelPos = Nothing
                            Continue For
                        Else
                            abfBelPos = Nothing
                        End If
                    Else
                        ' In element mode without a given element, the first element of posMain
                        ' for which GetAbfBelegStueckliste returns a result is used. stueck is a
                        ' parameter, so once found it stays set for the later references of this
                        ' call.
                        If stueck Is Nothing Then
                            For Each testStueck As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste In posMain.Stueckliste
                                stueck = GetAbfBelegStueckliste(Man, posMain, testStueck, mdePosRef, zusammenfassen, ignorereferenzbelposid)
                                If stueck IsNot Nothing Then
                                    Exit For
                                End If
                            Next
                        End If
                        If stueck Is Nothing Then
                            Dim Warningmsg = $"Stücklistenelement zu MDE-Pos. {mdePosRef.Parent.PosIndex} konnte nicht ermittelt werden."
                            Throw New OfficeLineException(5403, Warningmsg)
                        End If
                    End If

                    ' Top-level mode adds the base quantity and derives Menge from the new total,
                    ' e.g. 10 + 5 = 15 base units converted with aoSonderMEart. Element mode adds
                    ' only the base quantity, and the element is recalculated further down.
                    If posMain Is Nothing Then
                        CheckRundungsdifferenzen(mdePosRef, pos)
                        pos.MengeBasis += mdePosRef.MengeBasis
                        pos.Menge = pos.MengeMitMengenart(pos.MengeBasis, aoMengenart.aoSonderMEart, False)
                    Else
                        stueck.MengeBasis += mdePosRef.MengeBasis
                    End If

                    ' With an online production mode other than 0, every production item whose
                    ' MdePos is this MDE position is linked to the document position. In element
                    ' mode the link is to posMain plus the element.
                    If Not Me.MdeBelegHelper.MdeBelegArtHelper.BelegArt.OnlineProduktionModus = 0 Then
                        If Me.MdeBelegHelper.MdeOnlineProduktionCollection.Count > 0 Then
                            Dim pOk As Boolean = False
                            For Each item As MdeOnlineProduktionItem In Me.MdeBelegHelper.MdeOnlineProduktionCollection
                                If item.MdePos Is mdePos Then
                                    If posMain Is Nothing Then
                                        item.BelPos = pos
                                    Else
                                        item.BelPos = posMain
                                        item.BelPosSt = stueck
                                    End If
                                    pOk = True
                                End If
                            Next
                            If pOk = False Then
                            End If
                        End If
                    End If



                    ' In element mode the new, empty collection fails the Count check below, so
                    ' user-defined fields are copied only for top-level positions.
                    Dim posUserProperties As UserDefinedFieldCollection
                    If posMain Is Nothing Then
                        posUserProperties = pos.UserProperties
                    Else
                        posUserProperties = New UserDefinedFieldCollection
                    End If

                    Dim mdePosUserProperties As UserDefinedFieldCollection = mdePos.UserProperties
                    If mdePosUserProperties.Count > 0 And posUserProperties.Count > 0 Then
                        For Each mdeProp As UserDefinedField In mdePosUserProperties
                            If posUserProperties.Contains(mdeProp.Name) Then
                                Dim posProp As UserDefinedField = posUserProperties.Item(mdeProp.Name)
                                ' Fields whose name contains USER_ColliAnzahl are summed, e.g. 3
                                ' on the position plus 2 captured gives 5, so repeated additions
                                ' to one position accumulate. Every other field present on both
                                ' sides is overwritten with the captured value.
                                If posProp.Name.Contains("USER_ColliAnzahl") Then
                                    posProp.Value = ToDecimal(posProp.Value) + ToDecimal(mdeProp.Value)
                                Else
                                    posProp.Value = mdeProp.Value
                                End If
                            End If
                        Next
                    End If

                    ' Top-level mode passes pos, and element mode passes Nothing, which makes
                    ' addPositionLager work on stueck instead.
                    If posMain Is Nothing Then
                        addPositionLager(mdePos, posMain, stueck, zusammenfassen, pos, mdePosRef)
                    Else
                        addPositionLager(mdePos, posMain, stueck, zusammenfassen, Nothing, mdePosRef)
                    End If


                    ' Serial numbers and batches are booked against the storage entries of the
                    ' position or the element. A False result returns False directly, without an
                    ' exception, so the Catch block records nothing for it.
                    If ToBoolean(mdePos.Nachweispflicht) Then
                        If posMain Is Nothing Then
                            If Not PositionAddSeriennummern(Man, pos.Lagerplatz, mdePos, mdePosRef) Then Return False
                        Else
                            If Not PositionAddSeriennummern(Man, stueck.Lagerplatz, mdePos, mdePosRef) Then Return False
                        End If
                    End If

                    If ToBoolean(mdePos.Chargenpflicht) Then
                        If posMain Is Nothing Then
                            If Not PositionAddChargen(Man, pos.Lagerplatz, mdePos, mdePosRef) Then Return False
                        Else
                            If Not PositionAddChargen(Man, stueck.Lagerplatz, mdePos, mdePosRef) Then Return False
                        End If
                    End If

                    ' Pallets are added only when this builder runs with pallets and the reference
                    ' actually carries pallet entries; addPositionPaletten relies on at least one
                    ' being present.
                    If mitPaletten And mdePosRef.MdePosRefPaletten.Count > 0 Then
                        addPositionPaletten(mdePos, posMain, stueck, zusammenfassen, pos, mdePosRef)
                    End If

                    ' Top-level finalisation: the reference data and unit price are applied first,
                    ' then the position is recalculated. The bill of materials is cloned before
                    ' Calculate and assigned back afterwards, so the element quantities set by the
                    ' recursive calls replace whatever Calculate leaves in pos.Stueckliste.
                    If posMain Is Nothing Then
                        setVorgangsposition(pos, mdePosRef)
                        updateVorgangsReferenzen(pos)
                        updateEinzelpreis(pos, mdePosRef)
                        'kompletter Positions-Recalc an renlaRex übergeben
                        Dim copyStueckliste = pos.CloneStueckliste

                        pos.HatLagerplatzzuordnung = False
                        pos.Calculate()
                        pos.Stueckliste = copyStueckliste
                        copyStueckliste = Nothing

                        setLiefertermin(pos)
                    Else
                        ' The element is recalculated from its accumulated base quantity divided
                        ' by its factor, e.g. base 12 with factor 4 passes 3. A factor of 0 skips
                        ' the recalculation and so avoids the division.
                        If stueck.MengeFaktor <> 0 Then
                            posMain.CalculateStuecklistenelement(stueck.MengeBasis / stueck.MengeFaktor, stueck, False)
                            Debug.Print($"Stueck.MengeBasis '{stueck.MengeBasis}', Stueck.MengeFaktor '{stueck.MengeFaktor}'")
                        End If
                    End If

                    'MDE_8348 In eine zusammengefasste Position technischer Artikeln ebenfalls zusammengefasst werden
                    Dim bRefStueckOK As Boolean
                    If mdePosRefStueck IsNot Nothing Then
                        If mdePosRefStueck Is mdePosRef Then
                            bRefStueckOK = False
                        End If
                    End If

                    Dim bEOK As Boolean = True
                    ' For MDE positions with a bill of materials, every sub-position reference
                    ' with the same ReferenzBelPosId and ReferenzBelPosStId as the current
                    ' reference is added recursively. The target element is found by article
                    ' number and characteristic (AuspraegungsHandle against AuspraegungID).
                    If Not mdePos.StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypKeineStueckliste Then
                        For Each mdePosStueck As MdeBelegPosition In mdePos.Stueckliste
                            ' MDE-Referenz suchen.  ' Handelsstückliste haben keine Referenzen.
                            For Each refStueck As MdePositionReferenz In mdePosStueck.MdePosReferenzen.Where(
                                Function(r As MdePositionReferenz) r.ReferenzBelPosId = mdePosRef.ReferenzBelPosId And
                                                r.ReferenzBelPosStId = mdePosRef.ReferenzBelPosStId
                            ).ToList

                                If mdePosRefStueck IsNot Nothing Then
                                    If mdePosRefStueck IsNot refStueck Then
                                        bEOK = False
                                    End If
                                End If

                                'Suchen passende Stueckliste
                                Dim bEFT As Boolean = False
                                ' Without an element, the sub-position is matched among pos's
                                ' elements. With one, it is matched among the nested elements of
                                ' stueck, with posMain staying the parent. Each recursive call
                                ' receives refStueck, so it handles just that reference.
                                If stueck Is Nothing Then
                                    For Each posStueck As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste In pos.Stueckliste
                                        If posStueck.Artikelnummer = mdePosStueck.Artikelnummer And posStueck.AuspraegungsHandle = mdePosStueck.AuspraegungID Then
                                            Dim bFOk As Boolean = False
                                            ' A failed nested call has already logged its own
                                            ' error through its Catch block and returned False.
                                            ' This level then throws a second message carrying the
                                            ' sub-position's prefix.
                                            If Not AddPosition(mdePosStueck, pos, posStueck, refStueck, zusammenfassen) Then
                                                Dim msg As String = String.Format("{0} Stuecklistenelement hinzufügen fehlgeschlagen.)", mdePosStueck.Errors.ParentErrorPrefix)
                                                Throw New OfficeLineException(5403, msg)
                                            Else
                                                bEFT = True
                                                Exit For
                                            End If
                                        End If
                                    Next
                                Else
                                    For Each stuecklisteStueckliste As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste In stueck.Stuecklisten
                                        If stuecklisteStueckliste.Artikelnummer = mdePosStueck.Artikelnummer And stuecklisteStueckliste.AuspraegungsHandle = mdePosStueck.AuspraegungID Then
                                            Dim bFOk As Boolean = False
                                            If Not AddPosition(mdePosStueck, posMain, stuecklisteStueckliste, refStueck, zusammenfassen) Then
                                                Dim msg As String = String.Format("{0} Stuecklistenelement hinzufügen fehlgeschlagen.)", mdePosStueck.Errors.ParentErrorPrefix)
                                                Throw New OfficeLineException(5403, msg)
                                            Else
                                                bEFT = True
                                                Exit For
                                            End If
                                        End If
                                    Next

                                End If
                                ' A sub-position reference for which no element with the same
                                ' article and characteristic exists aborts the whole reference.
                                If bEFT = False Then
                                    Dim msg As String = String.Format("{0} Stuecklistenelement hinzufügen fehlgeschlagen.", mdePosStueck.Errors.ParentErrorPrefix)
                                    Throw New OfficeLineException(5403, msg)
                                End If
                            Next
                        Next
                    End If

                    mdePosRef = Nothing
                Next
            ElseIf mdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypPalette Then
                'Palettenposition

                For mdePosRefIndex = 0 To mdePos.MdePosReferenzen.Count - 1

                    Dim mdePosRef As MdePositionReferenz = mdePos.MdePosReferenzen(mdePosRefIndex)

                    ' References without pallet entries are skipped. Pallet positions are
                    ' supported only at top level, and element mode throws.
                    If mdePosRef.MdePosRefPaletten.Count > 0 Then

                        If posMain Is Nothing Then

                            ' The pallet manager's error summary is copied into the message and
                            ' then cleared, so the same errors do not show up again in the next
                            ' pallet call.
                            If Not positionAddPaletten(Man, Me.Beleg, pos, mdePos, mdePosRef, ignorereferenzbelposid) Then
                                Dim msg As String = $"Palette einfügen fehlgeschlagen. {PalettenManager.Errors.GetDescriptionSummary}."
                                PalettenManager.Errors.Clear()
                                Throw New OfficeLineException(5403, msg)
                            End If
                        Else
                            Dim msg As String = $"Handelstücklisten mit Paletten werden nicht unterstützt."
                            Throw New OfficeLineException(5403, msg)
                        End If
                    Else
                    End If

                    mdePosRef = Nothing
                Next

            Else
                ' Any position type other than article or pallet is turned into an exception, and
                ' the Catch block records it as an error.
                Dim msg As String = $"MDE-Positionstyp '{mdePos.lPosType.ToString}' wird ignoriert."
                Throw New OfficeLineException(5403, msg)
            End If

            Dim bAOK As Boolean = True
            ' Top-level calls run the after-add-position definition list through Man, with a
            ' context holding this builder, the MDE position, pos and the builder's errors. If the
            ' list sets Cancel, the method returns False before bReturn is set.
            If posMain Is Nothing Then
                Dim garritixContext As GarritixContextMdeBuildAbf = New GarritixContextMdeBuildAbf(Me, mdePos, pos, Me.Errors)
                Man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBuildAbfAfterAddPosition), garritixContext)
                If garritixContext.Cancel Then Return False
            Else
                If stueck Is Nothing Then
                End If
            End If

            bReturn = True

        Catch ex As Exception
            ' Every exception is stored in full on the MDE position, and its message with the
            ' position's prefix is stored on the parent and on this builder. The method then
            ' returns False instead of rethrowing.
            mdePos.Errors.AppendException(ex)
            Dim errorMsg As String = $"{mdePos.Errors.ParentErrorPrefix}{ex.Message}"
            mdePos.Parent.Errors.AppendError(5403, errorMsg)
            Me.Errors.AppendError(5403, errorMsg)

        Finally
            ' The error and warning counts printed are the builder-wide totals, not only those
            ' raised by this call.
            Debug.Print(String.Format("{0} Methode '{1}' mit '{2}' beendet. ({3} Fehler, {4} Warnungen)", mdePos.Errors.ParentErrorPrefix, TypeName(Me) & "::" & MethodBase.GetCurrentMethod().Name, bReturn, Me.Errors.NumberOfErrors, Me.Errors.NumberOfWarnings))

        End Try
        Return bReturn
    End Function
    ''' <summary>
    ''' Converts the base quantity into the position's unit of quantity and back. If the round trip
    ''' does not give the original value, for example 10 becoming 3.33 and then 9.99, it throws and
    ''' names the unit, so that the position quantity is never increased by a rounded amount.
    ''' Positions using aoSonderMEart are not checked.
    ''' </summary>
    Private Shared Sub CheckRundungsdifferenzen(mdePosRef As MdePositionReferenz, pos As BelegPosition)
        'Prüfen ob durch Umrechnung in Mengenart Rundungsdifferenzen entstehen
        If pos.Mengenart = aoArtikelMengenart.aoSonderMEart Then Return

        Dim menge = mdePosRef.Parent.ConvertBasisMenge(mdePosRef.MengeBasis, pos.Mengenart)
        Dim mengeBasis = mdePosRef.Parent.ConvertToBasisMenge(menge, pos.Mengenart)
        If mengeBasis <> mdePosRef.MengeBasis Then
            Dim mengenartBez As String = ""
            ' Maps the unit type to the German label used in the message; any type not listed is
            ' reported as the base unit.
            Select Case pos.Mengenart
                Case aoArtikelMengenart.aoPreisME
                    mengenartBez = "Verkaufseinheit"
                Case aoArtikelMengenart.aoUmPackME
                    mengenartBez = "Verpackungseinheit"
                Case aoArtikelMengenart.aoLagerME
                    mengenartBez = "Lagereinheit"
                Case Else
                    mengenartBez = "Basisseinheit"
            End Select
            Dim msg As String = $"Rundungsdifferenzen bei Mengenumrechnung in Mengenart '{mengenartBez}'. (Basismenge: {mdePosRef.MengeBasis.ToString("N")} {pos.BasisMengeneinheit} / Menge: {menge.ToString("N")} {pos.Mengeneinheit})"
            Throw New OfficeLineException(5403, msg)
        End If
    End Sub
#End Region

#Region "Sub"


    '#######################
    '      AddPositionLager
    '#######################
    Private Sub addPositionLager(mdePos As MdeBelegPosition, posMain As BelegPosition, stueck As BelegStueckliste, zusammenfassen As Boolean, pos As BelegPosition, mdePosRef As MdePositionReferenz)
        ' Finds or creates the storage entry for the MDE position's LagerplatzID, on pos in
        ' top-level mode or on stueck in element mode, and adds the reference's base quantity to
        ' it.
        Dim lagerpos As LagerPosition = Nothing
        Dim bFound = False
        Dim mengenart As ArtikelMengenart

        ' A top-level trading bill of materials captured without MDE components gets the storage
        ' location on every component instead of on itself. No quantity is booked here, and the
        ' method returns after recalculating pos.
        If Not pos Is Nothing Then
            'jede Komponente bekommt jeweils die Lagerposition
            If pos.Stuecklistentyp = Stuecklistentyp.Handelsstueckliste And mdePos.StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypKeineStueckliste Then
                For Each stecklistenPos As BelegStueckliste In pos.Stueckliste
                    SetHandelsstuecklistenLagerplatzID(mdePos, posMain, stueck, stecklistenPos, pos, mdePosRef)
                Next
                pos.Calculate()
                Return
            End If
        End If

        ' The first entry whose PlatzHandle equals the MDE position's LagerplatzID is reused, so
        ' quantities for the same storage place accumulate in one entry.
        If posMain Is Nothing Then
            For Each posLager As LagerPosition In pos.Lagerplatz

                If posLager.PlatzHandle = mdePos.LagerplatzID Then
                    lagerpos = posLager
                    bFound = True
                    Exit For
                End If
            Next
        Else
            For Each stuecklistenLager As LagerPosition In stueck.Lagerplatz

                If stuecklistenLager.PlatzHandle = mdePos.LagerplatzID Then
                    lagerpos = stuecklistenLager
                    bFound = True
                    Exit For
                End If
            Next
        End If

        If posMain Is Nothing Then
            mengenart = pos.Mengenart
        Else
            mengenart = aoArtikelMengenart.aoSonderMEart
        End If


        ' An existing entry grows, e.g. 4 + 6 = 10 base units. Top-level quantities are converted
        ' through the position, while element entries keep Menge equal to the base quantity.
        If bFound = True Then
            lagerpos.MengeBasis = lagerpos.MengeBasis + mdePosRef.MengeBasis

            If posMain Is Nothing Then
                lagerpos.Menge = pos.MengeMitMengenart(lagerpos.MengeBasis, aoMengenart.aoSonderMEart, False)
            Else
                lagerpos.Menge = lagerpos.MengeBasis
            End If
        Else
            ' The trace only flags a storage place ID that is not positive; the entry is still
            ' created with that ID.
            If Not mdePos.LagerplatzID > 0 Then Debug.Print($"    Lagerposition mit PlatzID '{mdePos.LagerplatzID}' hinzufügen!")

            lagerpos = New LagerPosition
            lagerpos.MengeBasis = mdePosRef.MengeBasis
            If posMain Is Nothing Then
                lagerpos.Menge = pos.MengeMitMengenart(lagerpos.MengeBasis, aoMengenart.aoSonderMEart, False)
            Else
                lagerpos.Menge = lagerpos.MengeBasis
            End If
            lagerpos.PlatzHandle = mdePos.LagerplatzID
            ' The short name from LagerHelper also serves as the key when the entry is added to
            ' the collection.
            lagerpos.Kurzbezeichnung = LagerHelper.GetLagerkennung(Man, mdePos.LagerplatzID)
            If posMain Is Nothing Then
                pos.Lagerplatz.Add(lagerpos, lagerpos.Kurzbezeichnung)
            Else
                stueck.Lagerplatz.Add(lagerpos, lagerpos.Kurzbezeichnung)
            End If

        End If

        lagerpos = Nothing

    End Sub
    ''' <summary>
    ''' Only top-level positions are supported: element mode throws NotSupportedException, which
    ''' AddPosition's Catch block records. Nested trading bills of materials are walked recursively
    ''' down to their leaf elements.
    ''' </summary>
    Private Sub SetHandelsstuecklistenLagerplatzID(mdePos As MdeBelegPosition, posMain As BelegPosition, stueck As BelegStueckliste, posStueck As BelegStueckliste, pos As BelegPosition, mdePosRef As MdePositionReferenz)
        Dim lagerpos As LagerPosition = Nothing
        Dim bFound = False

        If posMain Is Nothing Then
        Else
            Throw New NotSupportedException("Lagerplatzzuordnung für Handelstücklisten wird nicht unterstützt.")
        End If

        If posStueck.Stuecklistentyp = Stuecklistentyp.Handelsstueckliste Then
            For Each x As BelegStueckliste In posStueck.Stuecklisten
                SetHandelsstuecklistenLagerplatzID(mdePos, posMain, stueck, x, pos, mdePosRef)
            Next
        Else
            If posStueck.Lagerplatz Is Nothing Then
                posStueck.Lagerplatz = New LagerPositionCollection()
            End If
            ' The loop runs backwards so that RemoveAt does not shift the indexes still to be
            ' visited. Every entry for another storage place is removed, and only entries for the
            ' MDE position's storage place are kept.
            For i = posStueck.Lagerplatz.Count - 1 To 0 Step -1
                Dim x = posStueck.Lagerplatz.Item(i)
                If x.PlatzHandle <> mdePos.LagerplatzID Then
                    posStueck.Lagerplatz.RemoveAt(i)
                Else
                    bFound = True
                    lagerpos = x
                End If
                x = Nothing
            Next
            '----------------
            Dim mengenart As ArtikelMengenart = aoArtikelMengenart.aoSonderMEart

            ' Neither a kept entry nor a new one gets a quantity here; quantities come from the
            ' pos.Calculate call that follows in addPositionLager.
            If bFound = True Then
            Else
                If Not mdePos.LagerplatzID > 0 Then Debug.Print($"    Lagerposition mit PlatzID '{mdePos.LagerplatzID}' hinzufügen!")

                lagerpos = New LagerPosition

                lagerpos.PlatzHandle = mdePos.LagerplatzID
                lagerpos.Kurzbezeichnung = LagerHelper.GetLagerkennung(Man, mdePos.LagerplatzID)
                posStueck.Lagerplatz.Add(lagerpos, lagerpos.Kurzbezeichnung)

            End If

            lagerpos = Nothing
        End If

    End Sub

    '########################
    '       Addpositionpaletten
    '########################
    Private Sub addPositionPaletten(ByVal mdePos As MdeBelegPosition, ByVal posMain As BelegPosition, stueck As BelegStueckliste, ByVal zusammenfassen As Boolean, ByVal pos As BelegPosition, ByVal mdePosRef As MdePositionReferenz)


        Dim msg As String



        ' Top-level mode attaches the pallets to pos, and element mode to posMain. For trading and
        ' production bills of materials, a trace warns that an element carries pallets. On
        ' failure, the first pallet's Versandeinheit names it in the message, which is logged on
        ' the reference and thrown, and the pallet manager's errors are cleared.
        If posMain Is Nothing Then

            If positionAddPaletten(Man, Beleg, pos, mdePos, mdePosRef, ignorereferenzbelposid) = False Then
                msg = $"Palette {mdePosRef.MdePosRefPaletten.Item(0).Versandeinheit} einfügen fehlgeschlagen. {PalettenManager.Errors.GetDescriptionSummary}"
                PalettenManager.Errors.Clear()
                mdePosRef.Errors.AppendError(5403, msg)
                Throw New OfficeLineException(5403, msg)
            End If
        Else
            If mdePos.StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypHandel Then
                Debug.Print($"Achtung! MDE-Position {mdePos.PosIndex} (StuecklistenTyp {mdePos.StuecklistenTyp}) enthält Paletten!")
            ElseIf mdePos.StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypProduktion Then
                Debug.Print($"Achtung! MDE-Position {mdePos.PosIndex} (StuecklistenTyp {mdePos.StuecklistenTyp}) enthält Paletten!")
            Else

            End If
            If positionAddPaletten(Man, Beleg, posMain, mdePos, mdePosRef, ignorereferenzbelposid) = False Then

                msg = $"Palette {mdePosRef.MdePosRefPaletten.Item(0).Versandeinheit} einfügen fehlgeschlagen. {PalettenManager.Errors.GetDescriptionSummary}"
                PalettenManager.Errors.Clear()
                mdePosRef.Errors.AppendError(5403, msg)
                Throw New OfficeLineException(5403, msg)
            End If
        End If


    End Sub

#End Region


#End Region


End Class
