Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.Extension

Partial Public Class MdeBelegHelper

    ''' <summary>
    ''' Returns True only when a positive quantity is taken from this pallet row, and only then
    ''' updates lagerPosImportiert, palettenLagerpositionen, veStId and veReferenzStId. When it
    ''' returns False, none of the ByRef arguments is changed.
    ''' </summary>
    Private Function FillPaletteLagerposition(ByVal veNve As Long, _
                                              ByVal veBelegjahr As Short, _
                                              ByRef veStId As Integer, _
                                              ByRef veReferenzStId As Integer, _
                                              ByVal lagerPos As LagerPositionWithArtikel, _
                                              ByVal bestandsWirkung As Short, _
                                              ByVal reader As Renlarex.OfficeLine.Data.IGenericReader, _
                                              ByRef lagerPosImportiert As LagerPositionWithArtikel, _
                                              ByRef palettenLagerpositionen As PalettenLagerpositionen) As Boolean
        Try

            Dim fuelleMenge As Decimal = CDec(0)
            Dim isPosMengeEnthalten As Decimal = CDec(0)
            Dim lPosPalletteMengeBasis As Decimal = 0
            Dim snPaloMenge As Decimal = 0

            Dim chargenNr As String = reader.GetString("Charge")
            Dim sn As String = reader.GetString("Seriennummer")
            Dim invPosKey As String = String.Empty

            ' snPaloMenge later caps the quantity taken for outgoing stock. It is the
            ' serial-number quantity when a serial number is present, otherwise the batch quantity
            ' when a batch is present, otherwise the row's MengeBasis.
            If Not Info.IsNullOrEmpty(sn) Then

                '>>>>>>>> Seriennummer-Menge. Könnte für den Fall von mehreren Seriennummern zur gleichen Position relevant sein.?
                snPaloMenge = reader.GetDecimal("SeriennummerMenge")      'Menge auf dieser Palette

                ' A serial number whose recorded quantity is 0 counts as one piece.
                If snPaloMenge = 0 Then
                    snPaloMenge = 1D
                End If
                '<<<<<<<<<<<<<<<<
            ElseIf Not Info.IsNullOrEmpty(chargenNr) Then
                snPaloMenge = reader.GetDecimal("ChargeMenge")
            Else
                snPaloMenge = reader.GetDecimal("MengeBasis")
            End If

            ' For a row with neither serial number nor batch, this equals snPaloMenge, so the cap
            ' below has no extra effect.
            lPosPalletteMengeBasis = reader.GetDecimal("MengeBasis")        'Unsere Palette kann womöglich schon anderweitig entnommen werden und hat einen Saldo von gr. 0 und kleiner MengeBasis

            ' invPosKey is the key under which this row's taken quantity is stored at the end and
            ' looked up below.
            invPosKey = PalettenLagerpositionen.MakeKey(veNve, veBelegjahr, reader.GetInt32("StID"))

            ' if there are any items inside pallet

            Dim strokVe As Boolean = True
            Dim tmpVeKey As String
            Dim subPalId As PalettenLagerpositionen = Nothing
            'Wir prüfen ob in unserer bestehenden PalettenlagerpositionsDic noch etwas existiert, was wir evt. weiterbearbeiten können.
            tmpVeKey = PalettenLagerpositionen.MakeKey(veNve, veBelegjahr, 0)
            ' Drops the final character of the key built with StID 0. The Like filter then selects
            ' every entry of palettenLagerpositionen whose key begins with the remaining prefix.
            tmpVeKey = Left(tmpVeKey, Len(tmpVeKey) - 1)
            Dim subPalDic As Dictionary(Of String, LagerPositionWithArtikel) = Nothing
            Dim subPalQuery = From ps In palettenLagerpositionen Where ps.Key Like tmpVeKey & "*"
            subPalDic = subPalQuery.ToDictionary(Function(x) x.Key, Function(x) x.Value)
            ' subPalId wraps a dictionary that is rebuilt on each call from the current
            ' palettenLagerpositionen, so it includes whatever earlier calls merged into it.
            subPalId = New PalettenLagerpositionen(subPalDic)

            'In unsere sub-palettenliste prüfen, ob da schon Mengen existieren (evt. wurde schon in einem andern Artikel weiter entnommen)
            ' --> Key formuliert: StPalId
            If subPalId.ContainsKey(invPosKey) Then
                ' isPosMengeEnthalten is the base quantity already recorded for this row by
                ' earlier calls. Without an entry it stays 0.
                isPosMengeEnthalten = CType(subPalId.Item(invPosKey), LagerPosition).MengeBasis
            Else
                'Das Teil gibt es eigentlich gat nicht mehr auf dieser Palette und  ging schon kpl. irgendwo anders 'fremd'.
            End If

            ' Outgoing stock is limited by what remains on the pallet and by snPaloMenge. Example:
            ' pallet MengeBasis 10 with 4 already recorded leaves 6. A position needing 5 takes 5,
            ' or less if snPaloMenge is smaller. A position needing 8 takes 6. With 10 already
            ' recorded, it takes nothing.
            If bestandsWirkung < 0 Then

                If isPosMengeEnthalten >= lPosPalletteMengeBasis Then
                    fuelleMenge = 0D        'Nichts mehr von unserem Artikel drauf. / kpl. anderweitig entnommen
                ElseIf lPosPalletteMengeBasis - isPosMengeEnthalten >= lagerPos.MengeBasis Then

                    fuelleMenge = lagerPos.MengeBasis
                    fuelleMenge = Math.Min(fuelleMenge, snPaloMenge)

                ElseIf lPosPalletteMengeBasis - isPosMengeEnthalten > 0 Then
                    fuelleMenge = lPosPalletteMengeBasis - isPosMengeEnthalten
                    fuelleMenge = Math.Min(fuelleMenge, snPaloMenge)

                Else
                    fuelleMenge = 0D
                End If

            Else
                ' Incoming or neutral stock takes the full position quantity, with no cap from the
                ' pallet balance or from snPaloMenge.
                fuelleMenge = lagerPos.MengeBasis
            End If

            ' A result of zero or below leads to False with no side effects. This also covers
            ' incoming stock whose lagerPos.MengeBasis is zero or negative.
            If fuelleMenge > 0 Then

                ' The clone is emptied of quantities, batches and serial numbers, so only this
                ' row's share is merged. Menge stays 0 and only MengeBasis is set.
                Dim neueLager As LagerPositionWithArtikel = lagerPos.Clone()

                neueLager.Menge = 0D
                neueLager.MengeBasis = 0D
                neueLager.ChargenCollection.Clear()
                neueLager.SeriennummernEintraege.Clear()

                neueLager.Menge = 0
                neueLager.MengeBasis = fuelleMenge '>>> Hier wird die Menge eingesetzt, von unserer gesamten Palette

                If Not Info.IsNullOrEmpty(chargenNr) Then
                    ' The batch entry carries the same base quantity as the new position.
                    neueLager.ChargenCollection.Add(New Charge With {.Charge = chargenNr, .Menge = fuelleMenge})
                End If

                If Not Info.IsNullOrEmpty(sn) Then
                    neueLager.SeriennummernEintraege.Add(New Seriennummer With {.Seriennummer = sn})
                End If

                ' The return value of Merge replaces lagerPosImportiert. The entry recorded under
                ' invPosKey is where the next call for the same row reads isPosMengeEnthalten
                ' from.
                lagerPosImportiert = lagerPosImportiert.Merge(neueLager)
                palettenLagerpositionen.Merge(invPosKey, neueLager)

                ' The caller receives the StID and ReferenzStID of the last row that contributed a
                ' quantity.
                If veStId <> reader.GetInt32("StID") Then
                    veStId = reader.GetInt32("StID")
                End If

                If veReferenzStId <> reader.GetInt32("ReferenzStID") Then
                    veReferenzStId = reader.GetInt32("ReferenzStID")
                End If

                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Shared Sub FertigungsauftragBeenden(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
                                               ByVal faBelID As Integer, _
                                               ByVal errors As ApplicationStateInfo)

        ' The order object is created and initialized before the Try. A failure there therefore
        ' reaches the caller as an exception instead of as an entry in errors.
        Dim belegFa As New Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg(man)
        belegFa.Initialize()

        Try
            ' The mode is read as an integer from the Mandant's property manager and cast to the
            ' enum. Any value not handled below falls to Case Else.
            Dim belObjModusFaBeenden As MdeEnum.MdeOnlineProduktionModusFaBeenden = CType(ConversionHelper.ToInt32(man.PropertyManager.GetValue(250200475)), MdeEnum.MdeOnlineProduktionModusFaBeenden)
            Dim gesamtFmRetrograd As IPpsGesamtFmRetrograd

            Select Case belObjModusFaBeenden
                Case MdeEnum.MdeOnlineProduktionModusFaBeenden.FertigungsauftragBeenden

                    belegFa.BelegBeenden(faBelID, man, False)

                Case MdeEnum.MdeOnlineProduktionModusFaBeenden.FertigungsauftragFertigmeldenUndBeenden

                    ' Runs ProcessGesamtFertigMeldung on an object created by PPSIntegration. Its
                    ' collected errors are copied into errors rather than raised here.
                    gesamtFmRetrograd = PPSIntegration.CreateGesamtFmRetrograd(man)
                    gesamtFmRetrograd.ProcessGesamtFertigMeldung(faBelID, False, True)

                    If gesamtFmRetrograd.Errors.Count > 0 Then
                        gesamtFmRetrograd.Errors.CopyTo(errors)
                    End If

                Case Else

                    Dim exBelObjModus As Exception = New NotImplementedException(String.Format("Modus '{0}' ist für Tagesaufträge beenden nicht implementiert.", belObjModusFaBeenden))

                    ' It is logged before being thrown, so the catch block below finds errors
                    ' non-empty and does not log it a second time.
                    Tools.LogError(exBelObjModus, errors)

                    Throw exBelObjModus

            End Select

            ' Any entry in errors triggers this, including entries the caller had already put
            ' there before the call.
            If errors.Count > 0 Then
                Throw New OfficeLineException(errors.GetDescriptionSummary())
            End If

        Catch ex As Exception
            ' Every exception ends up here, including the NotImplementedException and the
            ' OfficeLineException thrown above. It goes to Debug.Print, which writes
            ' nothing in a release build, and into errors when errors holds no entry yet.
            ' Callers learn about a failure only through the entries left in errors.
            Debug.Print(String.Format("MdeBelegHelper::getFaBelegForOnlineProduktion (alte Tagesaufträge beenden) - Fehler: {0}", ex.Message))
            If errors.Count = 0 Then Tools.LogError(ex, errors)
        End Try

        belegFa = Nothing

    End Sub

    ''' <summary>
    ''' Compares descriptive fields one after another and stops at the first mismatch. Quantity and
    ''' amount fields such as MengeBasis, Menge and Gesamtpreis are not compared, so positions that
    ''' differ only in quantity count as equal. deep adds the reference check, and subKeysOnly is
    ''' passed on to MdePosRefEquals as keysOnly.
    ''' </summary>
    Public Shared Function MdePosEquals(ByVal mdePos As MdeBelegPosition, ByVal mdePosA As MdeBelegPosition, ByVal deep As Boolean, ByVal subKeysOnly As Boolean) As Boolean

        Try

            Dim erg As Boolean = True

            If erg Then erg = mdePosA.Artikelnummer = mdePos.Artikelnummer
            If erg Then erg = mdePosA.AuspraegungID = mdePos.AuspraegungID
            If erg Then erg = mdePosA.Bezeichnung1 = mdePos.Bezeichnung1
            If erg Then erg = mdePosA.Bezeichnung2 = mdePos.Bezeichnung2
            If erg Then erg = mdePosA.Liefertermin = mdePos.Liefertermin
            If erg Then erg = mdePosA.Chargenpflicht = mdePos.Chargenpflicht
            If erg Then erg = mdePosA.EANNummer = mdePos.EANNummer
            If erg Then erg = mdePosA.Einzelpreis = mdePos.Einzelpreis
            If erg Then erg = mdePosA.FarbeID = mdePos.FarbeID
            If erg Then erg = mdePosA.FarbeIDHex = mdePos.FarbeIDHex
            If erg Then erg = mdePosA.HerkunftsLPKennung = mdePos.HerkunftsLPKennung
            If erg Then erg = mdePosA.IstEinzelpreisManuell = mdePos.IstEinzelpreisManuell
            If erg Then erg = mdePosA.IstErsatzartikel = mdePos.IstErsatzartikel
            If erg Then erg = mdePosA.Ladungstraeger = mdePos.Ladungstraeger
            If erg Then erg = mdePosA.LagerplatzID = mdePos.LagerplatzID
            If erg Then erg = mdePosA.lPosType = mdePos.lPosType
            If erg Then erg = mdePosA.Memo = mdePos.Memo
            If erg Then erg = mdePosA.MengeArt = mdePos.MengeArt
            If erg Then erg = mdePosA.MengeBasisEinheit = mdePos.MengeBasisEinheit
            If erg Then erg = mdePosA.MengeFaktor = mdePos.MengeFaktor
            If erg Then erg = mdePosA.Mengeneinheit = mdePos.Mengeneinheit
            If erg Then erg = mdePosA.Umrechnungsfaktor = mdePos.Umrechnungsfaktor
            If erg Then erg = mdePosA.Dezimalstellen = mdePos.Dezimalstellen
            If erg Then erg = mdePosA.MengeEKEinheit = mdePos.MengeEKEinheit
            If erg Then erg = mdePosA.MengeVKEinheit = mdePos.MengeVKEinheit
            If erg Then erg = mdePosA.MengeVPEinheit = mdePos.MengeVPEinheit
            If erg Then erg = mdePosA.Nachweispflicht = mdePos.Nachweispflicht
            If erg Then erg = mdePosA.Rabatt = mdePos.Rabatt
            If erg Then erg = mdePosA.StuecklistenTyp = mdePos.StuecklistenTyp
            If erg Then erg = mdePosA.UmrechnungsfaktorEK = mdePos.UmrechnungsfaktorEK
            If erg Then erg = mdePosA.UmrechnungsfaktorLME = mdePos.UmrechnungsfaktorLME
            If erg Then erg = mdePosA.UmrechnungsfaktorVK = mdePos.UmrechnungsfaktorVK
            If erg Then erg = mdePosA.UmrechnungsfaktorVPVK = mdePos.UmrechnungsfaktorVPVK

            If deep = False Then

                Return erg

            Else

                If erg Then

                    ' Every reference of mdePos must have an equal reference in mdePosA.
                    ' An empty list on either side leaves the result True.
                    For Each mdePosRef As MdePositionReferenz In mdePos.MdePosReferenzen

                        ' Example: mdePos with reference R1 and mdePosA with R1 and R2 compare
                        ' equal, because only the references of mdePos are looked up. With the
                        ' arguments swapped, the result is False unless R2 matches R1.
                        Dim refGefunden As Boolean = False

                        For Each mdePosRefA As MdePositionReferenz In mdePosA.MdePosReferenzen

                            If MdePosRefEquals(mdePosRefA, mdePosRef, deep, subKeysOnly) Then
                                refGefunden = True
                                Exit For
                            End If

                        Next

                        erg = refGefunden OrElse mdePosA.MdePosReferenzen.Count = 0
                        If erg = False Then Exit For

                    Next

                End If

                Return erg

            End If

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' ReferenzBelPosId and ReferenzBelPosStId are the keys and are always compared. keysOnly skips
    ''' the remaining fields and is also passed to the palette comparison, which takes no deep flag.
    ''' Quantities are not compared.
    ''' </summary>
    Public Shared Function MdePosRefEquals(ByVal mdePosRef As MdePositionReferenz, ByVal mdePosRefA As MdePositionReferenz, ByVal deep As Boolean, ByVal keysOnly As Boolean) As Boolean

        Try

            Dim erg As Boolean = True

            If erg Then erg = mdePosRefA.ReferenzBelPosId = mdePosRef.ReferenzBelPosId
            If erg Then erg = mdePosRefA.ReferenzBelPosStId = mdePosRef.ReferenzBelPosStId

            If keysOnly = False Then

                If erg Then erg = mdePosRefA.Kostenstelle = mdePosRef.Kostenstelle
                If erg Then erg = mdePosRefA.Kostentraeger = mdePosRef.Kostentraeger
                If erg Then erg = mdePosRefA.Liefertermin = mdePosRef.Liefertermin
                If erg Then erg = mdePosRefA.ReferenzBelId = mdePosRef.ReferenzBelId
                If erg Then erg = mdePosRefA.Referenznummer = mdePosRef.Referenznummer
                If erg Then erg = mdePosRefA.ReferenzTyp = mdePosRef.ReferenzTyp
                If erg Then erg = mdePosRefA.Typ = mdePosRef.Typ
                If erg Then erg = mdePosRefA.VorPosId = mdePosRef.VorPosId

            End If

            If deep = False Then

                Return erg

            Else

                ' Unlike the references in MdePosEquals, the palette lists must have the same
                ' count before each palette is looked up in the other list. Two empty lists
                ' compare equal.
                If erg Then erg = mdePosRef.CountPaletten() = mdePosRefA.CountPaletten()

                If erg Then

                    For Each mdePosRefPal As MdePositionRefPal In mdePosRef.MdePosRefPaletten

                        Dim palGefunden As Boolean = False

                        For Each mdePosRefPalA As MdePositionRefPal In mdePosRefA.MdePosRefPaletten

                            ' Lookup checks existence only. With equal counts, palette lists [P1,
                            ' P1] and [P1, P2] compare equal, because each P1 finds a match.
                            If MdePosRefPalEquals(mdePosRefPal, mdePosRefPalA, keysOnly) Then
                                palGefunden = True
                                Exit For
                            End If

                        Next

                        erg = palGefunden
                        If erg = False Then Exit For

                    Next

                End If

                Return erg

            End If

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Versandeinheit and Belegjahr are the keys and decide alone when keysOnly is True. Otherwise
    ''' AnzahlIEKartonProLage, Breite, Laenge and the GescanntMit values must match as well.
    ''' Quantities, StID and ReferenzStID are not compared.
    ''' </summary>
    Public Shared Function MdePosRefPalEquals(ByVal mdePosRefPal As MdePositionRefPal, ByVal mdePosRefPalA As MdePositionRefPal, ByVal keysOnly As Boolean) As Boolean

        Try

            Dim erg As Boolean = True

            If erg Then erg = mdePosRefPalA.Versandeinheit = mdePosRefPal.Versandeinheit
            If erg Then erg = mdePosRefPalA.Belegjahr = mdePosRefPal.Belegjahr

            If erg = False Then

                Return False

            Else

                If keysOnly = True Then

                    Return erg

                Else

                    If erg Then erg = mdePosRefPalA.AnzahlIEKartonProLage = mdePosRefPal.AnzahlIEKartonProLage
                    If erg Then erg = mdePosRefPalA.Breite = mdePosRefPal.Breite
                    If erg Then erg = mdePosRefPalA.Laenge = mdePosRefPal.Laenge
                    If erg Then erg = mdePosRefPalA.GescanntMitBelegJahr = mdePosRefPal.GescanntMitBelegJahr
                    If erg Then erg = mdePosRefPalA.GescanntMitVersandeinheit = mdePosRefPal.GescanntMitVersandeinheit

                    Return erg

                End If

            End If

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Adds the quantities and amounts of mdePosAdd to mdePos and then moves each reference of
    ''' mdePosAdd over. A reference goes onto a reference of mdePos that is deep keys-only equal, or
    ''' otherwise through AddMdePosRef. Menge is recomputed from the summed MengeBasis with mdePos's
    ''' own MengeArt rather than summed.
    ''' </summary>
    Public Shared Sub MergeMdePos(ByVal mdePos As MdeBelegPosition, ByVal mdePosAdd As MdeBelegPosition)

        Try

            mdePos.MengeBasis += mdePosAdd.MengeBasis
            mdePos.Menge = mdePos.ConvertBasisMenge(mdePos.MengeBasis, mdePos.MengeArt)
            mdePos.MengeVerarbeitet += mdePosAdd.MengeVerarbeitet
            mdePos.Rabattbetrag += mdePosAdd.Rabattbetrag
            mdePos.Gesamtpreis += mdePosAdd.Gesamtpreis

            ' Runs from the last index down, so entries still to be visited keep their index even
            ' if the list shrinks at or above i during the pass.
            For i As Integer = mdePosAdd.MdePosReferenzen.Count - 1 To 0 Step -1

                Dim mdePosRefAdd As MdePositionReferenz = mdePosAdd.MdePosReferenzen.Item(i)
                Dim refMerged As Boolean = False

                For j As Integer = mdePos.MdePosReferenzen.Count - 1 To 0 Step -1

                    Dim mdePosRef As MdePositionReferenz = mdePos.MdePosReferenzen.Item(j)

                    If MdePosRefEquals(mdePosRef, mdePosRefAdd, True, True) = True Then
                        ' mitMenge is False because the parent quantities were already added in
                        ' full at the top. Passing True would count them twice.
                        MergeMdePosRef(mdePosRef, mdePosRefAdd, False)
                        SubstractMdePosRef(mdePosAdd, mdePosRefAdd, True)
                        refMerged = True
                        Exit For
                    Else
                        ' A reference with the same keys but different palettes only produces this
                        ' debug note. It then goes to AddMdePosRef below, which finds it by the
                        ' same two keys and merges it into the first such reference anyway.
                        If MdePosRefEquals(mdePosRef, mdePosRefAdd, False, True) = True Then
                            Debug.Print(String.Format("MDE-PosRef '{0}' mengenmaessig bedingt zusammenfassbar", mdePosRefAdd.ToString))
                        End If
                    End If

                Next

                If refMerged = False Then
                    ' mitMenge is False for the same reason as in the merge above.
                    AddMdePosRef(mdePos, mdePosRefAdd, False)
                    SubstractMdePosRef(mdePosAdd, mdePosRefAdd, True)
                End If

            Next

        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Adds mdePosRefAdd into mdePosRef. Quantities go onto the reference, and with mitMenge also
    ''' onto its parent position. Batches, serial numbers and palettes are then each matched against
    ''' the existing entries of mdePosRef.
    ''' </summary>
    Public Shared Sub MergeMdePosRef(ByVal mdePosRef As MdePositionReferenz, ByVal mdePosRefAdd As MdePositionReferenz, ByVal mitMenge As Boolean)

        Try

            If mitMenge = True Then
                mdePosRef.Parent.MengeBasis += mdePosRefAdd.MengeBasis
                mdePosRef.Parent.Menge = mdePosRef.Parent.ConvertBasisMenge(mdePosRef.Parent.MengeBasis, mdePosRef.Parent.MengeArt)
                mdePosRef.Parent.MengeVerarbeitet += mdePosRefAdd.MengeVerarbeitet
                ' Max and min come from the parent of mdePosRefAdd, while the other parent sums
                ' use the values of the added reference itself.
                mdePosRef.Parent.MengeBasisMax += mdePosRefAdd.Parent.MengeBasisMax
                mdePosRef.Parent.MengeBasisMin += mdePosRefAdd.Parent.MengeBasisMin
            End If

            mdePosRef.MengeBasis += mdePosRefAdd.MengeBasis
            ' Menge is recomputed through the parent's conversion and MengeArt rather than summed.
            mdePosRef.Menge = mdePosRef.Parent.ConvertBasisMenge(mdePosRef.MengeBasis, mdePosRef.Parent.MengeArt)
            mdePosRef.MengeVerarbeitet += mdePosRefAdd.MengeVerarbeitet

            If mdePosRefAdd.MdePosRefChargen.Any Then

                For Each mdePosRefCharAdd As MdePositionRefCh In mdePosRefAdd.MdePosRefChargen

                    ' Batches are matched by their Charge text. A matched batch gains only Menge,
                    ' while a new batch takes all values of the added one.
                    Dim mdePosRefChar As MdePositionRefCh = (From c As MdePositionRefCh In mdePosRef.MdePosRefChargen Where c.Charge = mdePosRefCharAdd.Charge).FirstOrDefault

                    If mdePosRefChar Is Nothing Then

                        mdePosRefChar = mdePosRef.AddMdePositionCharge(mdePosRefCharAdd.Charge)
                        mdePosRefChar.CopyValues(mdePosRefCharAdd, True)

                    Else

                        mdePosRefChar.Menge += mdePosRefCharAdd.Menge

                    End If

                Next

            End If

            If mdePosRefAdd.MdePosRefSeriennummern.Any Then

                For Each mdePosRefSnNrAdd As MdePositionRefSn In mdePosRefAdd.MdePosRefSeriennummern

                    Dim mdePosRefSnNr As MdePositionRefSn = (From sn As MdePositionRefSn In mdePosRef.MdePosRefSeriennummern _
                                                             Where sn.Seriennummer = mdePosRefSnNrAdd.Seriennummer).FirstOrDefault

                    If mdePosRefSnNr Is Nothing Then
                        mdePosRefSnNr = mdePosRef.AddMdePositionSeriennummer(mdePosRefSnNrAdd.Seriennummer)
                        mdePosRefSnNr.CopyValues(mdePosRefSnNrAdd, True)
                    Else
                        ' A serial number may appear only once per reference. The exception leaves
                        ' in place the quantities added above and any batches and serial numbers
                        ' merged before it.
                        Throw New OfficeLineException(25020, _
                                                      String.Format("Seriennummer '{0}' bereits in MDE-Positionsreferenz vorhanden", _
                                                                    mdePosRefSnNrAdd.Seriennummer))
                    End If

                Next

            End If

            If mdePosRefAdd.MdePosRefPaletten.Any Then

                For Each mdePosRefPalAdd As MdePositionRefPal In mdePosRefAdd.MdePosRefPaletten

                    'Ich zeichne keine neuen mdePosRefPals ohne ähnliche mehr auf.  (StId und ReferenzStId bzw. VersandEinheit + BelegJahr)

                    Dim mdePosRefPal As MdePositionRefPal = Nothing

                    ' Palettes with a StID or ReferenzStID are matched on both IDs, all others on
                    ' Versandeinheit and Belegjahr. Example: StID 0 with ReferenzStID 7 matches
                    ' only a palette with StID 0 and ReferenzStID 7.
                    If mdePosRefPalAdd.StID > 0 OrElse mdePosRefPalAdd.ReferenzStID > 0 Then
                        mdePosRefPal = (From p As MdePositionRefPal In mdePosRef.MdePosRefPaletten _
                                        Where p.StID = mdePosRefPalAdd.StID _
                                        AndAlso p.ReferenzStID = mdePosRefPalAdd.ReferenzStID).FirstOrDefault
                    Else
                        mdePosRefPal = (From p As MdePositionRefPal In mdePosRef.MdePosRefPaletten _
                                        Where p.Versandeinheit = mdePosRefPalAdd.Versandeinheit _
                                        AndAlso p.Belegjahr = mdePosRefPalAdd.Belegjahr).FirstOrDefault
                    End If

                    If mdePosRefPal Is Nothing Then
                        mdePosRefPal = mdePosRef.AddMdePositionPalette(mdePosRefPalAdd.Versandeinheit, mdePosRefPalAdd.Belegjahr, mdePosRefPalAdd.StID, mdePosRefPalAdd.ReferenzStID)
                        mdePosRefPal.CopyValues(mdePosRefPalAdd, True, True)
                    Else
                        ' A matched palette adds MengeBasis, Menge and Nettogewicht, and its other
                        ' values stay as they were.
                        mdePosRefPal.MengeBasis += mdePosRefPalAdd.MengeBasis
                        mdePosRefPal.Menge += mdePosRefPalAdd.Menge
                        mdePosRefPal.Nettogewicht += mdePosRefPalAdd.Nettogewicht
                    End If

                Next

            End If

        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Looks for a reference of mdePos with the same ReferenzBelPosId and ReferenzBelPosStId and
    ''' merges into it, or creates a new reference filled from mdePosRefAdd. With mitMenge, the
    ''' position's quantities are raised first.
    ''' </summary>
    Public Shared Sub AddMdePosRef(ByVal mdePos As MdeBelegPosition, ByVal mdePosRefAdd As MdePositionReferenz, ByVal mitMenge As Boolean)

        Try


            If mitMenge = True Then
                mdePos.MengeBasis += mdePosRefAdd.MengeBasis
                mdePos.Menge = mdePos.ConvertBasisMenge(mdePos.MengeBasis, mdePos.MengeArt)
                mdePos.MengeVerarbeitet += mdePosRefAdd.MengeVerarbeitet
            End If

            Dim mdePosRef As MdePositionReferenz = (From ref As MdePositionReferenz In mdePos.MdePosReferenzen _
                                                        Where ref.ReferenzBelPosId = mdePosRefAdd.ReferenzBelPosId _
                                                        AndAlso ref.ReferenzBelPosStId = mdePosRefAdd.ReferenzBelPosStId).FirstOrDefault

            If mdePosRef Is Nothing Then

                mdePosRef = mdePos.addMdePositionReferenz()
                mdePosRef.CopyValues(mdePosRefAdd, True, True)

            Else

                ' Always False, so the parent quantities change only through the mitMenge block
                ' above.
                MergeMdePosRef(mdePosRef, mdePosRefAdd, False)

            End If

        Catch ex As Exception
            Throw
        End Try

    End Sub

End Class
