' Books captured MDE positions into target documents. For each reference of an MDE article
' position, it finds the document position or parts-list element, adds the referenced base
' quantity and copies user fields. It then passes storage, serial numbers, batches and pallets on,
' and recalculates. addPosition calls itself for parts-list elements: once with the parent
' position as posMain and the element as stueck, and again for each child of the MDE position's
' own parts list. Errors collect per call in a local ApplicationStateInfo and are merged into
' mdePos.Errors and the class-wide Errors near the end. GetAbfBelegPosition handles replacement
' articles by looking up both the original and the replacement position and letting the
' replacement take the original's slot.
Imports belnetor.OfficeLine.Integration
Imports belnetor.Sage100.Integration.Reservierung
Imports belnetor.Sage100.Integration.Telrirel
Imports belnetor.Shared
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.Core.Tools
Imports Ao = Renlarex.OfficeLine.Wawi.BelegEngine

Partial Public Class MdeBuildAbf
    Inherits MdeBuildBase

    ''' <summary>
    ''' Returns True when every processed reference and every parts-list child was booked without
    ''' error. With posMain Nothing the call books a main position. With posMain set it books
    ''' quantities into the element stueck of posMain, searching for one first when stueck is
    ''' Nothing.
    ''' </summary>
    Private Function addPosition(mdePos As MdeBelegPosition, posMain As Ao.BelegPosition, stueck As Ao.BelegStueckliste, zusammenfassen As Boolean) As Boolean

        Dim retval As Boolean = False
        ' Holds the position booked by the latest reference of a main call; stays Nothing in
        ' element calls and in the pallet branch.
        Dim actPos As Ao.BelegPosition = Nothing
        Dim hasError As Boolean = False

        ' Collects errors and warnings of this call only; helpers write into it, and it is merged
        ' into mdePos.Errors and Errors after the references are processed.
        Dim posErrors As New ApplicationStateInfo

        Dim addPositionOk As Boolean

        Dim MessageText As String

        Try
            hasError = False
            ' Only Is Nothing tests are combined, so the non-short-circuit And is harmless; the
            ' trace is written only for element calls that already know their element.
            If (Not posMain Is Nothing) And Not stueck Is Nothing _
                Then Debug.Print($"{mdePos.Errors.ParentErrorPrefix} Methode '{Me.GetType.Name}::AddPosition' für Stueckliste '{posMain.Artikelnummer}' St.-Element '{stueck.Artikelnummer}' (St.-Typ '{mdePos.StuecklistenTyp}') aufgerufen.")

            ' mdePos mit d. Daten für stPos füllen und Positions
            If prepareMdePosForInsert(mdePos) = False Then
                ' Exit Try skips the merging of posErrors below; only the Finally trace runs, and
                ' False is returned.
                hasError = True
                retval = False
                Exit Try
            End If

            If mdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then

                ' actCount is Count - 1, so an empty reference list runs the loop zero times and
                ' no position is touched.
                Dim actCount As Integer = mdePos.MdePosReferenzen.Count - 1
                ' eine Referenz entspricht einem Beleg bzw. einem Lieferschein
                ' in dem die Posten zur MdeBelegPos zusammengefasst wurden
                For i As Integer = 0 To actCount
                    Dim mdeRef As MdePositionReferenz = mdePos.MdePosReferenzen(i)

                    ' A reference with zero base quantity is skipped only for purchase or sales
                    ' capture, and only when the mandant property read for that capture kind is
                    ' true; otherwise it is booked like any other reference.
                    If mdeRef.MengeBasis = 0 Then

                        If (_erfassungsArt = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf) OrElse (_erfassungsArt = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Verkauf) Then

                            If (_erfassungsArt = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf) Then
                                If ConversionHelper.ToBoolean(Man.PropertyManager.GetValue(250200453)) = True Then
                                    Continue For
                                End If
                            ElseIf (_erfassungsArt = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Verkauf) Then
                                If ConversionHelper.ToBoolean(Man.PropertyManager.GetValue(250200454)) = True Then
                                    Continue For
                                End If
                            End If

                        End If

                    End If

                    ' Placed after the skip test, so an error from one reference stops the loop at
                    ' the next reference that is not skipped; the remaining steps of the failing
                    ' reference still run unless it jumped to NextMdeRef.
                    If hasError Then Exit For

                    If posMain Is Nothing Then
                        '  *** Hauptposition wird eingefügt.
                        ' Creates a new position on the basis of the corresponding data from an external program.
                        actPos = Nothing
                        ' The six-argument overload below handles replacement articles. The result
                        ' may wrap a document position or a parts-list element, and for an element
                        ' its parent position becomes actPos.
                        Dim abfPos = GetAbfBelegPosition(Man, mdeRef, posErrors, zusammenfassen, IgnoreReferenzBelPosId, mdePos.IstErsatzartikel)
                        If abfPos IsNot Nothing Then
                            If abfPos.istBelegPosition Then
                                actPos = abfPos.BelegPosition
                            ElseIf (abfPos.istBelegStueckliste) Then
                                actPos = abfPos.BelegStueckliste.Parent
                            End If
                        End If

                        ' Jumping to NextMdeRef skips quantity, fields and calculation for this
                        ' reference; hasError then ends the loop at the next reference.
                        If actPos Is Nothing Then
                            hasError = True
                            posErrors.AppendError(5403, $"Belegposition zu MDE-Pos. {mdeRef.Parent.PosIndex} konnte nicht ermittelt werden.")
                            retval = False
                            GoTo NextMdeRef
                        End If

                        If mdeRef.ReferenzBelPosStId > 0 Then
                            hasError = hasError
                        End If

                        ' When the match is a parts-list element, the whole MDE position is booked
                        ' through a recursive call with the parent as posMain and the element as
                        ' stueck. The rest of this iteration is skipped because the recursive call
                        ' does that work.
                        If (Not abfPos Is Nothing) AndAlso (abfPos.istBelegStueckliste) Then
                            addPositionOk = addPosition(mdePos, actPos, abfPos.BelegStueckliste, zusammenfassen)
                            If Not addPositionOk Then
                                ' Element ist in posMain (Stückliste der Handelsstückliste)
                                hasError = True

                                MessageText = $"{mdePos.Errors.ParentErrorPrefix} Stuecklistenelement hinzufügen fehlgeschlagen."
                                MessageText = String.Format(My.Resources.Resources.errPosMeldung, mdePos.PosIndex, MessageText)

                                Errors.AppendError(5403, MessageText)
                                mdePos.Errors.AppendError(5403, MessageText)

                                ' hasError is True at this point, so retval becomes False.
                                retval = Not hasError
                                GoTo NextMdeRef
                            End If

                            retval = True
                            GoTo NextMdeRef


                        End If

                        abfPos = Nothing

                    Else

                        ' *** Stuecklisten Element soll eingefügt/gespeichert werden
                        If stueck Is Nothing Then
                            ' Takes the first element of posMain's parts list for which
                            ' GetAbfBelegStueckliste returns a match. Because stueck is a
                            ' parameter, the element found for the first reference is kept for
                            ' every later reference of this call.
                            For Each actStueck As Ao.BelegStueckliste In posMain.Stueckliste
                                stueck = GetAbfBelegStueckliste(Man, posMain, actStueck, mdeRef, posErrors, zusammenfassen, IgnoreReferenzBelPosId)
                                If stueck IsNot Nothing Then Exit For
                            Next
                        End If

                        If stueck Is Nothing Then

                            hasError = True
                            posErrors.AppendError(5403, $"Stücklistenelement zu MDE-Pos. {mdeRef.Parent.PosIndex} konnte nicht ermittelt werden.")
                            retval = False
                            GoTo NextMdeRef

                        End If

                    End If



#Region "Pos./Stueck.Element mengenmäßig einfuegen."
                    '------------------------------------------------------------------------------
                    ' *** Mengenmäßig einfügen ******************
                    If (posMain Is Nothing) Then

                        ', bzw. an aktuellen Vorgang anschließen
                        actPos.MengeBasis = actPos.MengeBasis + mdeRef.MengeBasis
                        ' MengeBasis accumulates in base units, while Menge receives the same
                        ' amount converted to the position's quantity kind by ConvertBasisMenge,
                        ' so both fields grow in step. For example, references of 4 and 6 base
                        ' units add 10 base units in total.
                        actPos.Menge = actPos.Menge + mdePos.ConvertBasisMenge(mdeRef.MengeBasis, actPos.Mengenart)

                    Else
                        ' Only the base quantity is raised for an element; its other values are
                        ' left to CalculateStuecklistenelement further down.
                        stueck.MengeBasis = stueck.MengeBasis + mdeRef.MengeBasis
                    End If
#End Region

                    '------------------------------------------------------------------------------
                    ' In Online-Modus wird Positionsreferenz angepasst ...
                    If (Me.MdeBelegHelper.MdeBelegArtHelper.BelegArt.OnlineProduktionModus <> 0) Then

                        ' Every online production item whose MdePos is this exact MDE position
                        ' object is linked, not just the first. Main calls link actPos; element
                        ' calls link posMain and stueck.
                        If Me.MdeBelegHelper.MdeOnlineProduktionCollection.Count > 0 Then

                            Dim _onlineProduktionItemRead As Boolean = False
                            For Each mdeOnlinePosItem In Me.MdeBelegHelper.MdeOnlineProduktionCollection
                                If mdeOnlinePosItem.MdePos Is mdePos Then
                                    If posMain Is Nothing Then
                                        mdeOnlinePosItem.BelPos = actPos
                                    Else
                                        mdeOnlinePosItem.BelPos = posMain
                                        mdeOnlinePosItem.BelPosSt = stueck
                                    End If
                                    _onlineProduktionItemRead = True
                                End If
                            Next
                            ' ***
                            If Not _onlineProduktionItemRead Then
                                ' hier keine Handlungsweise ....
                            End If

                        End If

                    End If
                    '------------------------------------------------------------------------------
                    ' *** Weitere Felder: POS-Properties ******************
                    Dim BelPositionUsrFields As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
                    ' For elements the fields are written into a new collection that is not
                    ' attached to any document object, so copied values reach the document only
                    ' for main positions.
                    If posMain Is Nothing Then
                        BelPositionUsrFields = actPos.UserProperties
                    Else
                        BelPositionUsrFields = New Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
                    End If

                    Dim mdePosUsrFields As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection = mdePos.UserProperties
                    Dim newFld As Renlarex.OfficeLine.Engine.UserDefinedField
                    Dim actFld As Renlarex.OfficeLine.Engine.UserDefinedField

                    ' Feldliste mit Nicht-Leerfeldern füllen ...
                    If (mdePosUsrFields.Count > 0) And (BelPositionUsrFields.Count > 0) Then

                        ' Only fields present in both collections by name are copied. Names
                        ' containing USER_ColliAnzahl are summed as decimals, so with several
                        ' references the count adds up; for example, 2 then 3 adds 5 to the
                        ' existing value. All other fields are overwritten with the MDE value, and
                        ' the last reference wins.
                        For Each actFld In mdePosUsrFields
                            ' By default, collections of type KeyedCollection contain an index for fast retrieval but
                            ' are not otherwise sorted. To sort, use the Resort method ...
                            If BelPositionUsrFields.Contains(actFld.Name) Then
                                newFld = BelPositionUsrFields(actFld.Name)
                                If newFld.Name.Contains("USER_ColliAnzahl") Then
                                    newFld.Value = ConversionHelper.ToDecimal(newFld.Value) +
                                                    ConversionHelper.ToDecimal(actFld.Value)
                                Else
                                    newFld.Value = actFld.Value
                                End If

                            End If
                        Next
                    End If
                    '------------------------------------------------------------------------------


                    addPositionLager(mdePos, posMain, stueck, zusammenfassen, actPos, mdeRef)
                    '------------------------------------------------------------------------------


                    '------------------------------------------------------------------------------
                    ' *** MDE ermittelte Referenzen übertragen ***
                    If ConversionHelper.ToBoolean(mdePos.Nachweispflicht) Then
                        If (posMain Is Nothing) Then
                            ' Serial numbers and batches go to the storage location of the booked
                            ' main position or of the element. A failure marks the error, but the
                            ' reference is still processed to its end.
                            If Not PositionAddSeriennummern(Man, actPos.Lagerplatz, mdePos, mdeRef, posErrors) Then hasError = True
                        Else
                            If Not PositionAddSeriennummern(Man, stueck.Lagerplatz, mdePos, mdeRef, posErrors) Then hasError = True
                        End If
                    End If

                    If ConversionHelper.ToBoolean(mdePos.Chargenpflicht) Then
                        If (posMain Is Nothing) Then
                            If Not PositionAddChargen(Man, actPos.Lagerplatz, mdePos, mdeRef, posErrors) Then hasError = True
                        Else
                            If Not PositionAddChargen(Man, stueck.Lagerplatz, mdePos, mdeRef, posErrors) Then hasError = True
                        End If
                    End If
                    '------------------------------------------------------------------------------
                    '------------------------------------------------------------------------------

                    If MitPaletten And mdeRef.MdePosRefPaletten.Count > 0 Then
                        ' Runs only when pallet handling is on and this reference carries pallets;
                        ' with VB And, both sides are evaluated regardless.
                        addPositionPaletten(mdePos, posMain, stueck, zusammenfassen, actPos, mdeRef, posErrors, hasError)
                    End If

                    ' *** mdePos Referenz positionieren 
                    mdeRef.ZielBelegPosition = posMain
                    If posMain Is Nothing Then
                        ' The target of the reference is the element's parent for element calls
                        ' and the booked position for main calls.
                        mdeRef.ZielBelegPosition = actPos
                    End If

                    ' NachRechnungsArbeit
                    ' ---------------------------------------------------------
                    ' *** Haupt-Position einfügen/aktualisieren. Ausgangsartikel geliefert/abgebucht
                    If posMain Is Nothing Then

                        ' ========================================
                        ' ***
                        setVorgangsposition(actPos, mdeRef)
                        updateVorgangsReferenzen(actPos)
                        updateEinzelpreis(actPos, mdeRef)

                        'Calculate unter Berücksichtigung v. Fixbeträgen ...
                        Dim actStueckliste = actPos.CloneStueckliste
                        ' The parts list is cloned before Calculate and put back after it.
                        ' Whatever the calculation changes in the element values is discarded, and
                        ' only the position's own values keep the recalculated result.
                        actPos.Calculate()
                        actPos.Stueckliste = actStueckliste
                        actStueckliste = Nothing

                        setLiefertermin(actPos)
                        ' ========================================

                    Else
                        ' ****
                        If stueck.MengeFaktor <> 0 Then
                            ' The element is recalculated from base quantity per factor; for
                            ' example, MengeBasis 6 with MengeFaktor 2 passes 3. A factor of zero
                            ' skips the recalculation and so avoids division by zero.
                            posMain.CalculateStuecklistenelement(stueck.MengeBasis / stueck.MengeFaktor, stueck, False)
                            Debug.Print($"Stueck.MengeBasis '{stueck.MengeBasis}', Stueck.MengeFaktor '{stueck.MengeFaktor}'")
                        End If

                    End If
                    ' ---------------------------------------------------------
NextMdeRef:
                    ' NextMdeRef is the jump target for failed or fully delegated references; the
                    ' loop then continues with the next index.
                    mdeRef = Nothing

                Next

            ElseIf mdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypPalette Then

                Dim mdeRef As MdePositionReferenz
                Dim actCount As Integer = mdePos.MdePosReferenzen.Count - 1
                For i As Integer = 0 To actCount
                    mdeRef = mdePos.MdePosReferenzen(i)

                    ' Pallet positions act only on references that carry pallets; references
                    ' without pallets are passed over.
                    If mdeRef.MdePosRefPaletten.Count > 0 Then

                        If posMain Is Nothing Then

                            Dim abfBel As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg
                            ' Pallets are booked into the document named by the reference type, ID
                            ' and number; actPos is passed as it stands in this branch.
                            abfBel = getAbfBeleg(mdeRef.ReferenzTyp, mdeRef.ReferenzBelId, mdeRef.Referenznummer)

                            If positionAddPaletten(Man, abfBel, actPos, mdePos, mdeRef, posErrors, IgnoreReferenzBelPosId) = False Then
                                ' The pallet manager's error summary is stored on the reference
                                ' with code 25020 and repeated in posErrors, so it reaches mdePos
                                ' and Errors below.
                                mdeRef.Errors.AppendError(25020, PalettenManager.Errors.GetDescriptionSummary)
                                posErrors.AppendError(5403, $"MDE-Pos. {mdeRef.Parent.PosIndex}: Palette einfügen fehlgeschlagen. {PalettenManager.Errors.GetDescriptionSummary}")
                                hasError = True
                            End If

                        Else
                            ' Pallets can be attached only when booking a main position; element
                            ' calls with pallet references fail.
                            posErrors.AppendError(25020, "Handelstücklisten mit Paletten werden nicht unterstützt.")
                            hasError = True
                        End If

                    End If

                    mdeRef = Nothing
                Next

            Else
                ' Any other MDE position type fails the call.
                hasError = True
                MessageText = $"MDE-Positionstyp {mdePos.lPosType.ToString} wird ignoriert."

                posErrors.AppendError(25020, MessageText)

            End If

            If posErrors.NumberOfWarnings > 0 Then
                ' Warnings are joined with line breaks. mdePos.Errors gets the raw text, while the
                ' class-wide list gets it formatted with the position index through the
                ' errPosMeldung resource.
                MessageText = ToolsPaletten.Warnungen(posErrors, vbCrLf)
                mdePos.Errors.AppendWarning(5403, MessageText)
                MessageText = String.Format(My.Resources.Resources.errPosMeldung, mdePos.PosIndex, MessageText)
                Errors.AppendWarning(5403, MessageText)
            End If

            If posErrors.NumberOfErrors > 0 Then
                ' Any error gathered in posErrors, including those written by helpers, makes the
                ' call fail even if hasError was not set directly.
                hasError = True
                MessageText = posErrors.GetDescriptionSummary
                mdePos.Errors.AppendError(5403, MessageText)
                MessageText = String.Format(My.Resources.Resources.errPosMeldung, mdePos.PosIndex, MessageText)
                Errors.AppendError(5403, MessageText)
            End If

            If Not hasError Then
                ' Storage location assignment on the booked main position is rejected as an error;
                ' element calls leave actPos Nothing and skip this check.
                If (Not actPos Is Nothing) AndAlso actPos.HatLagerplatzzuordnung Then
                    MessageText = "Lagerplatzzuordnung ist nicht zulässig"
                    MessageText = String.Format(My.Resources.Resources.errPosMeldung, mdePos.PosIndex, MessageText)
                    Errors.AppendError(5403, MessageText)
                    mdePos.Errors.AppendError(5403, MessageText)
                    hasError = True
                End If
            End If

            If Not hasError Then
                ' Children of the MDE parts list are matched to document elements by article
                ' number and variant, and each match is booked by a recursive call.
                If (Not mdePos.StuecklistenTyp = Renlarex.OfficeLine.Wawi.Tools.StuecklistenTyp.None) Then
                    ' Voraussetzung ist hierbei: MDE.AuspraegungID >= 0
                    '   **** Stueckliste ********************************

                    For Each actMdeStPosition As MdeBelegPosition In mdePos.Stueckliste()

                        If hasError Then Exit For
                        Dim itemAdded As Boolean = False

                        If (stueck Is Nothing) Then

                            ' In a main call, the children are matched against the parts list of
                            ' actPos, which is the position from the last processed reference. The
                            ' first element with an equal article number and variant handle is
                            ' used.
                            For Each actPosStueck As Ao.BelegStueckliste In actPos.Stueckliste
                                If (actPosStueck.Artikelnummer = actMdeStPosition.Artikelnummer) And (actPosStueck.AuspraegungsHandle = actMdeStPosition.AuspraegungID) Then
                                    hasError = Not addPosition(actMdeStPosition, actPos, actPosStueck, zusammenfassen)
                                    If hasError Then
                                        MessageText = $"{actMdeStPosition.Errors.ParentErrorPrefix} Stuecklistenelement hinzufügen fehlgeschlagen.)"
                                        MessageText = String.Format(My.Resources.Resources.errPosMeldung, mdePos.PosIndex, MessageText)
                                        Errors.AppendError(5403, MessageText)
                                        mdePos.Errors.AppendError(5403, MessageText)
                                    End If
                                    itemAdded = True
                                    Exit For

                                End If
                            Next

                        Else
                            ' In an element call, the children are matched against the nested
                            ' parts lists of the current element and booked with the same posMain,
                            ' so deeper levels keep the main position as parent.
                            For Each actPosStueck As Ao.BelegStueckliste In stueck.Stuecklisten
                                If (actPosStueck.Artikelnummer = actMdeStPosition.Artikelnummer) And (actPosStueck.AuspraegungsHandle = actMdeStPosition.AuspraegungID) Then
                                    hasError = Not addPosition(actMdeStPosition, posMain, actPosStueck, zusammenfassen)
                                    If hasError Then
                                        MessageText = $"{actMdeStPosition.Errors.ParentErrorPrefix} Stuecklistenelement hinzufügen fehlgeschlagen."
                                        MessageText = String.Format(My.Resources.Resources.errPosMeldung, mdePos.PosIndex, MessageText)
                                        Errors.AppendError(5403, MessageText)
                                        mdePos.Errors.AppendError(5403, MessageText)
                                    End If
                                    itemAdded = True
                                    Exit For
                                End If
                            Next
                        End If

                        ' A child without a matching element counts as an error. It is added to
                        ' posErrors after the merge above, so it shows only through the False
                        ' result.
                        If Not itemAdded Then
                            hasError = True
                            posErrors.AppendError(5403, $"{actMdeStPosition.Errors.ParentErrorPrefix} Stücklistenelement konnte nicht ermittelt werden.")
                        End If

                    Next
                End If

            End If

            ' The result is the negation of hasError, which by now covers reference, merge,
            ' storage-location and parts-list errors.
            retval = Not hasError
            Exit Try
        Catch ex As Exception
            ' The exception is logged into both the local and the class-wide error lists. retval
            ' keeps the value it held when the exception was raised, and Return follows the
            ' Finally block.
            belnetor.OfficeLine.Integration.Tools.LogError(ex, posErrors)
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)

        Finally
            ' Traces the result with the class-wide error and warning counts; it runs on every
            ' exit path, including Exit Try and exceptions.
            Debug.Print($"{mdePos.Errors.ParentErrorPrefix} Methode '{Me.GetType.Name}::AddPosition' mit '{retval}' beendet. ({Errors.NumberOfErrors} Fehler, {Errors.NumberOfWarnings} Warnungen)")

        End Try

        Return retval

    End Function

    ''' <summary>
    ''' Resolves the document position for a reference, treating replacement articles specially;
    ''' without the flag it delegates to the five-argument overload. With the flag, the original
    ''' article is read from the referenced position row, and both positions are looked up with the
    ''' MDE parent switched between the two articles. The replacement then takes the original's
    ''' number, price and slot. Exceptions thrown here reach the caller's Catch.
    ''' </summary>
    Private Function GetAbfBelegPosition(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
                                        ByVal mdePosRef As MdePositionReferenz, _
                                        ByVal errors As ApplicationStateInfo, _
                                        zusammenfassen As Boolean, _
                                        ignoreReferenzBelPosId As Boolean, _
                                        ByVal istErsatzArtikel As Boolean) As AbfBelegPositionsBaseElement

        ' The document is loaded up front because it supplies the capture kind and the position
        ' list that is reordered below.
        Dim abfBel As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg = getAbfBeleg(mdePosRef.ReferenzTyp, mdePosRef.ReferenzBelId, mdePosRef.Referenznummer)

        If (Not istErsatzArtikel) Then
            Return GetAbfBelegPosition(man, mdePosRef, errors, zusammenfassen, ignoreReferenzBelPosId)
        End If


        Dim MainArtikelNummer As String = String.Empty
        Dim MainArtikelAuspraegungID As Integer = 0
        Dim ErsatzArtikelNummer As String = String.Empty
        Dim ErsatzArtikelAuspraegungID As Integer = 0
        Dim MainPos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition = Nothing
        Dim ErsatzPos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition = Nothing
        ' Nothing for an Integer is 0; iPos gets a real value only when the original is found in
        ' the position list.
        Dim iPos As Integer = Nothing
        ' die Argumentüberprüfung übernimmt die Routine
        If mdePosRef.ReferenzBelPosId = 0 Then
            ' A replacement article needs a referenced position ID to find the original, so zero
            ' is rejected with an exception.
            Throw New OfficeLineException(My.Resources.Resources.ErrFailed2RetrieveMainArtikel4ErsatzArtikel)
        End If

        ' The original's article number and variant are read directly from the mandant's positions
        ' table: sales positions by default, purchase positions when the document is captured as
        ' purchase.
        Dim whereStr As String = String.Format("Mandant = {0} AND BelPosID = {1}", man.Id.ToString, mdePosRef.ReferenzBelPosId.ToString)
        Dim tableName As String = "KHKVKBelegePositionen"
        If (abfBel.Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf) Then
            tableName = "KHKEKBelegePositionen"
        End If

        MainArtikelNummer = man.MainDevice.GenericConnection.Lookup.GetString("Artikelnummer", tableName, whereStr)
        MainArtikelAuspraegungID = man.MainDevice.GenericConnection.Lookup.GetInt32("AuspraegungID", tableName, whereStr)

        ' An empty lookup result aborts with an exception before the MDE parent is modified.
        If String.IsNullOrEmpty(MainArtikelNummer) Then
            Throw New Renlarex.OfficeLine.Shared.OfficeLineException(My.Resources.Resources.ErrFailed2RetrieveMainArtikel4ErsatzArtikel)
        End If

        ' The replacement article and variant are saved so they can be put back after the original
        ' has been looked up.
        ErsatzArtikelNummer = mdePosRef.Parent.Artikelnummer
        ErsatzArtikelAuspraegungID = mdePosRef.Parent.AuspraegungID

        ' Artikelnummer und Ausprägung temp. auf den Hauptartikel setzen.
        mdePosRef.Parent.Artikelnummer = MainArtikelNummer
        mdePosRef.Parent.AuspraegungID = MainArtikelAuspraegungID
        Dim abfPosElement As AbfBelegPositionsBaseElement = Nothing

        ' Looking up with the original's article yields the original position, which is then
        ' marked as done.
        abfPosElement = GetAbfBelegPosition(man, mdePosRef, errors, zusammenfassen, ignoreReferenzBelPosId)
        If Not abfPosElement Is Nothing Then
            MainPos = abfPosElement.BelegPosition
        End If

        ' Hier kann auch erst nachträglich nach einer "Nachfolger"-Position gesucht werden.
        abfPosElement = Nothing

        If Not MainPos Is Nothing Then
            ' Denke, dass MainPos die erledigt ist
            MainPos.IstErledigt = True
        End If

        ' Ersatzartikel-Flag und Ersatzartikel-Nummer wieder hinzufügen
        mdePosRef.Parent.IstErsatzartikel = False
        mdePosRef.Parent.Artikelnummer = ErsatzArtikelNummer
        mdePosRef.Parent.AuspraegungID = ErsatzArtikelAuspraegungID

        ' Lieferung/Buchen Ersatzartikel
        abfPosElement = GetAbfBelegPosition(man, mdePosRef, errors, zusammenfassen, ignoreReferenzBelPosId)
        ' The second lookup runs with the flag cleared and the replacement article restored, so it
        ' yields the replacement's position.
        If Not abfPosElement Is Nothing Then
            ErsatzPos = abfPosElement.BelegPosition
        End If
        abfPosElement = Nothing

        ' The replacement takes over the original's data and place only when the original and the
        ' replacement positions were found.
        If Not MainPos Is Nothing AndAlso Not ErsatzPos Is Nothing Then
            ' vorher Main und Ersatzartikel
            With ErsatzPos
                ' The replacement keeps a reference to the original under the key VorPosReplaced
                ' and inherits its position number and unit price. It also gets a note naming the
                ' original article, appended to its dimension text on a new line, and is then
                ' recalculated.
                .GARRITIXProperties.ObjectValues("VorPosReplaced") = MainPos
                .Positionsnummer = MainPos.Positionsnummer
                If Not Info.IsNullOrEmpty(.Dimensionstext) Then
                    .Dimensionstext = .Dimensionstext & Environment.NewLine
                End If
                .Dimensionstext = .Dimensionstext & String.Format(My.Resources.Resources.AustauschArtikelText, MainPos.Artikelnummer)
                .Einzelpreis = MainPos.Einzelpreis
                .Calculate()
            End With
            ' *** Positionsverschiebung sicherstellen - Ersatz.-Pos vor Ausgangs.-Pos schieben, weil in UserInterface zu wenig am Bildschirm sichtbar
            For i As Integer = abfBel.Positionen.Count - 1 To 0 Step -1
                Dim actPosition As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition = abfBel.Positionen(i)
                If actPosition Is MainPos Then
                    iPos = i
                    abfBel.Positionen.RemoveAt(i)
                End If
                If actPosition Is ErsatzPos Then abfBel.Positionen.RemoveAt(i)
            Next

            abfBel.Positionen.Insert(ErsatzPos, iPos, True)
        End If

        ' The flag is set back on the MDE parent because it was cleared for the second lookup.
        mdePosRef.Parent.IstErsatzartikel = True

        ' The returned element wraps the replacement position, which is Nothing when the second
        ' lookup found none.
        Return New AbfBelegPositionsBaseElement(ErsatzPos)

    End Function

End Class
