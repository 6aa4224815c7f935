' Converts document positions and their parts-list entries into MDE positions, and copies MDE
' positions from one MDE document into another. ConvertAbfBelegPos2MdeBelegPosLagerpos wraps the
' source in an AbfBelegPositionsBaseElement and either reuses a matching position or creates one
' through AddMdeArtikelPosition. It then accumulates quantities with MengenHinzufuegen and
' tolerance limits with ToleranzmengenHinzufuegen, adds a reference and copies user fields. A
' manufactured article then hands over to ConvertPpsRessourcenKopf2MdeBelegPos.
' ConvertMdeBelegPos2MdeBelegPos merges a source position, scaled by a part factor, into the first
' matching target position or a new one, then copies user fields and references. ToleranzEngine is
' created on first use and kept on the instance, and its errors are moved into this converter's
' Errors.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports belnetor.OfficeLine.Wawi.MDE.Entity
Imports belnetor.OfficeLine.Integration
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps.Ressourcenliste
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.Tools


Partial Public MustInherit Class MdeBelegConverterBaseAbf
    Inherits MdeBelegConverterBase

    ''' <summary>
    ''' Adds a base quantity to an MDE position and raises the displayed Menge by the same amount
    ''' converted into the position's quantity kind, so repeated calls for a merged position keep
    ''' both totals in step. Every zero conversion factor is replaced by 1 before
    ''' ArtikelMengen.Transform is called. For a packaging kind the two factors are multiplied
    ''' first, so if either is 0 (say 2 and 0) the product 0 falls back to 1, not to the other
    ''' factor. A quantity kind not listed leaves Menge unchanged while MengeBasis still grows.
    ''' </summary>
    Private Overloads Shared Sub MengenHinzufuegen(ByVal mdePos As MdeBelegPosition, ByVal posElement As AbfBelegPositionsBaseElement, ByVal mengeBasis As Decimal)
        Dim umrechnungsfaktor As Decimal

        ' MengeBasis is accumulated before and regardless of the quantity kind, so it stays the
        ' running sum of every base quantity added to this position.
        mdePos.MengeBasis += mengeBasis
        ' The stored short MengeArt is cast back to ArtikelMengenart to pick how the base quantity
        ' is turned into the unit the position is shown in.
        Select Case CType(mdePos.MengeArt, ArtikelMengenart)
            Case ArtikelMengenart.Lagermengeneinheit
                mdePos.Menge += mengeBasis
            Case ArtikelMengenart.Lagermengeneinheit_nachkommastelllen
                ' In this case the factor and decimal places come from the element itself, for a
                ' document position and a parts-list entry alike.
                umrechnungsfaktor = posElement.UmrechnungsfaktorLagerME
                If umrechnungsfaktor = Decimal.Zero Then
                    umrechnungsfaktor = 1
                End If
                ' Rounding uses the element's stock decimal places, and the converted amount is
                ' added to Menge.
                mdePos.Menge += ArtikelMengen.Transform(mengeBasis, umrechnungsfaktor, False, posElement.MengeLagerNks)
            Case ArtikelMengenart.Handelsmengeneinheit
                ' A parts-list entry takes the sales factor and decimals from the article helper;
                ' a document position takes them from its own document position.
                If posElement.istBelegStueckliste Then
                    umrechnungsfaktor = mdePos.ArtikelHelper.UmrechnungsfaktorVK
                    If umrechnungsfaktor = Decimal.Zero Then
                        umrechnungsfaktor = 1
                    End If
                    mdePos.Menge += ArtikelMengen.Transform(mengeBasis, umrechnungsfaktor, False, mdePos.ArtikelHelper.DezimalstellenVK)
                Else
                    umrechnungsfaktor = posElement.BelegPosition.UmrechnungsfaktorHandelME
                    If umrechnungsfaktor = Decimal.Zero Then
                        umrechnungsfaktor = 1
                    End If
                    mdePos.Menge += ArtikelMengen.Transform(mengeBasis, umrechnungsfaktor, False, posElement.BelegPosition.MengeHandelNks)
                End If
            Case ArtikelMengenart.Verkaufsverpackungsmengeneinheit
                If posElement.istBelegStueckliste Then
                    ' Sales factor times sales packaging factor: 3 units per sales unit and 4
                    ' sales units per package give a factor of 12.
                    umrechnungsfaktor = mdePos.ArtikelHelper.UmrechnungsfaktorVK * mdePos.ArtikelHelper.UmrechnungsfaktorVPVK
                    If umrechnungsfaktor = Decimal.Zero Then
                        umrechnungsfaktor = 1
                    End If
                    mdePos.Menge += ArtikelMengen.Transform(mengeBasis, umrechnungsfaktor, False, mdePos.ArtikelHelper.DezimalstellenVK)
                Else
                    ' Same product as for a parts-list entry, but built from the document
                    ' position's trade and packaging factors, and rounded with its packaging
                    ' decimals.
                    umrechnungsfaktor = posElement.BelegPosition.UmrechnungsfaktorHandelME * posElement.BelegPosition.VKUmrechnungsfaktorVerpackungsME
                    If umrechnungsfaktor = Decimal.Zero Then
                        umrechnungsfaktor = 1
                    End If
                    mdePos.Menge += ArtikelMengen.Transform(mengeBasis, umrechnungsfaktor, False, posElement.BelegPosition.VKMengeVerpackungNks)
                End If
        End Select

        ' The total price is recomputed from the whole accumulated Menge, not added to, so after a
        ' merge it reflects all quantities at once.
        If posElement.istBelegStueckliste Then
            ' For a parts-list entry the entry's quantity factor scales the price: Menge 4,
            ' Einzelpreis 2.50 and MengeFaktor 3 give a Gesamtpreis of 30.
            mdePos.Gesamtpreis = mdePos.Menge * mdePos.Einzelpreis * posElement.BelegStueckliste.MengeFaktor
            ' The position's factor is synced to the entry's, so the next price recomputation for
            ' the same position uses the same factor.
            If mdePos.MengeFaktor <> posElement.BelegStueckliste.MengeFaktor Then
                mdePos.MengeFaktor = posElement.BelegStueckliste.MengeFaktor
            End If
        Else
            ' Menge 4 at Einzelpreis 2.50 gives 10; unlike the total price, the discount amount
            ' below is added to whatever earlier merges left.
            mdePos.Gesamtpreis = mdePos.Menge * mdePos.Einzelpreis
            mdePos.Rabattbetrag += posElement.BelegPosition.RabattBetrag
        End If
    End Sub

    ''' <summary>
    ''' Adds lower and upper tolerance quantities for an article position, derived from the same
    ''' base quantity that MengenHinzufuegen added. Nothing is added for non-article positions, when
    ''' the document type's tolerance mode is Keine, or when no tolerance item exists for the
    ''' article and characteristic.
    ''' </summary>
    Private Sub ToleranzmengenHinzufuegen(ByVal mdePos As MdeBelegPosition, ByVal posElement As AbfBelegPositionsBaseElement, ByVal mengeBasis As Decimal)
        Dim mengeBasisToleranz As Decimal

        Try
            ' Tolerance limits are kept only for article positions; every other position type
            ' leaves without touching MengeBasisMin or MengeBasisMax.
            If Not mdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then
                Return
            End If

            If Not Me.MdeBelegart.ToleranzModus = MDE.MdeEnum.MdeToleranzModus.Keine Then
                ' The engine is built once per converter instance for the current MDE document and
                ' reused for every later position.
                If ToleranzEngine Is Nothing Then
                    ToleranzEngine = New LagerToleranzEngine(Man, Me.MdeBeleg, Nothing, New ApplicationStateInfo)
                End If

                ' The tolerance item is looked up per article and characteristic with the document
                ' type's tolerance mode.
                Dim toleranzItem As belnetor.OfficeLine.Wawi.MDE.Entity.MdeBelegartToleranzItem = ToleranzEngine.GetToleranzItem(posElement.Artikelnummer, posElement.AuspraegungsHandle, Me.MdeBelegart.ToleranzModus)
                If toleranzItem IsNot Nothing Then
                    If toleranzItem.UnterlieferungProzent.HasValue Then
                        ' Under-delivery percent lowers the limit: mengeBasis 100 with 5 percent
                        ' adds 95 to MengeBasisMin.
                        mengeBasisToleranz = mengeBasis * (1 - (toleranzItem.UnterlieferungProzent.Value / 100))
                        mdePos.MengeBasisMin += mengeBasisToleranz
                    End If

                    If toleranzItem.UeberlieferungProzent.HasValue Then
                        ' Over-delivery percent raises the limit: mengeBasis 100 with 10 percent
                        ' adds 110 to MengeBasisMax. Both limits accumulate like MengeBasis when
                        ' positions are merged.
                        mengeBasisToleranz = mengeBasis * (1 + (toleranzItem.UeberlieferungProzent.Value / 100))
                        mdePos.MengeBasisMax += mengeBasisToleranz
                    End If
                End If

                ' Engine errors are moved into this converter's Errors and then cleared, so a
                ' later position does not copy the same errors again.
                If ToleranzEngine.Errors.Any() Then
                    ToleranzEngine.Errors.CopyTo(Me.Errors)
                    ToleranzEngine.Errors.Clear()
                End If
            End If
        Catch ex As Exception
            ' The exception is rethrown unchanged to the caller.
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' 2.4 LAGER-Positionen - Material aus Fertigung ans Lager zurückgeben (Lagerbewegung)
    ''' </summary>
    Public Overridable Function ConvertAbfBelegPos2MdeBelegPosLagerpos(ByVal pos As BelegPosition, ByVal stueck As BelegStueckliste, ByVal ebene As Integer _
                                                                        , ByVal mengeBasis As Decimal _
                                                                        , ByVal platzId As Integer _
                                                                        , ByVal charge As String _
                                                                        , ByVal mdePosParent As MdeBelegPosition _
                                                                        , ByRef mdePosResult As MdeBelegPosition) As Boolean
        ' Converts one stock document position, or one of its parts-list entries when stueck is
        ' given, into an MDE position and returns it through mdePosResult. The result is True when
        ' nothing is to be created as well as on success; it is False only when the resource-list
        ' conversion for a manufactured article fails.
        Dim mdePos As MdeBelegPosition
        Dim mdePosVorhanden As MdeBelegPosition
        Dim posElement As AbfBelegPositionsBaseElement
        Dim mdePosRef As MdePositionReferenz
        Dim posUDFs As UserDefinedFieldCollection
        Dim mdePosUDFs As UserDefinedFieldCollection
        Dim posUdf As UserDefinedField
        Dim mdePosUdfZiel As UserDefinedField
        Dim istFertigungsArtikel As Boolean
        Dim MdeAuflosenMode As MdeEnum.MDE_FREIGABE_STUECKLISTEN_AUFLOESEN_MODES

        Try
            ' Logs the handle of the document position for every call, also when a parts-list
            ' entry is being converted.
            LoggerNLog.Info(String.Format("Freigabe Abf (ConvertAbfBelegPos2MdeBelegPosLagerpos): BelPosID: {0}", pos.Handle))

            mdePosVorhanden = Nothing

            ' The parts-list resolve mode is read from the property manager on every call and cast
            ' to the MDE enumeration.
            MdeAuflosenMode = CType(ConversionHelper.ToInt32(Me.Man.PropertyManager.GetValue(250200460)), MdeEnum.MDE_FREIGABE_STUECKLISTEN_AUFLOESEN_MODES)
            ' A given parts-list entry takes precedence; the element then reads article,
            ' quantities and prices from the entry instead of the position.
            If stueck Is Nothing Then
                posElement = New AbfBelegPositionsBaseElement(pos)
            Else
                posElement = New AbfBelegPositionsBaseElement(stueck)
            End If

            ' 1. Grundlegende Daten
            '   siehe 2.4 LAGER Rückgabe
            '   (BelPos-Artikelnummer = Lagerartikel beim Vater ist Fertigungartikel, der INT-"in Rückgabe-Bel-Pos" wird als LagerArtikelnummer eingetragen)

            istFertigungsArtikel = MdeBasicFunctions.IstFertigungsartikel(Me.Man, posElement.Artikelnummer)


            'Im nicht MDE-Modus Bei Bel-löst bel-Pos aus Vater-Stückliste mit statisch-Mengen auf
            If posElement.Stuecklistentyp = Renlarex.OfficeLine.Wawi.Tools.Stuecklistentyp.Standard Then
                ' In this mode a static standard parts list is not taken over: the function
                ' returns True with no MDE position created and mdePosResult left as the caller
                ' passed it.
                If MdeAuflosenMode = MdeEnum.MDE_FREIGABE_STUECKLISTEN_AUFLOESEN_MODES.MDE_FREIGABE_STUECKLISTEN_AUFLOESEN_MODE_BEI_FREIGABE Then
                    'Statische-Standard Stückliste wird im Modus MDE_FREIGABE_STUECKLISTEN_AUFLOESEN_MODE_BEI_FREIGABE nicht übernommen
                    Return True
                End If
            End If

            ' Existierende MDE-POS suchen, wenn Positionen zusammengefasst werden sollen
            If Me.MdeBelegart.IstSollPositionenZusammenfassen Then
                ' The lookup uses the element, location, parent and manufactured flag; without
                ' consolidation every call creates a new position.
                mdePosVorhanden = GetExistingMdePosition(posElement, platzId, mdePosParent, istFertigungsArtikel)
            End If

            ' A batch was given, so a found position is checked once more before it may be reused.
            If Not Info.IsNullOrEmpty(charge) Then
                'existierende MDE-POS wird nur mit SubCharenmenge verwendet, wenn sie passt
                If mdePosVorhanden IsNot Nothing Then
                    ' If the existing position's sub-batch does not fit this batch, the lookup
                    ' result is dropped and a new position is created below.
                    If Not GetExistingMdePosSubChargenValid(posElement, mdePosVorhanden, charge) Then
                        mdePosVorhanden = Nothing
                    End If
                End If
            End If

            ' Either way mdePosResult points at the position that receives the quantities, so the
            ' caller can go on with it.
            If mdePosVorhanden IsNot Nothing Then
                ' ...vorhandene Position übernehmen
                mdePos = mdePosVorhanden
                mdePosResult = mdePos
            Else
                ' neue MDE-Position übernehmen und initialisieren
                mdePos = AddMdeArtikelPosition(posElement, mdePosParent, platzId, istFertigungsArtikel)
                mdePosResult = mdePos
            End If

            ' Quantities are added only after the position exists; a reused position has its
            ' totals increased, a new one starts from zero.
            MengenHinzufuegen(mdePos, posElement, mengeBasis)

            'Toleranzmengen übertragen
            ToleranzmengenHinzufuegen(mdePos, posElement, mengeBasis)

            ' Referenzen ergänzen
            mdePosRef = AddMdePosReferenz(mdePos, mengeBasis, posElement, Nothing, charge)

            ' Only a document position passes its own user fields; a parts-list entry gets an
            ' empty collection, so the loop below copies nothing.
            If stueck Is Nothing Then
                posUDFs = posElement.BelegPosition.UserProperties
            Else
                posUDFs = New Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
            End If
            mdePosUDFs = mdePos.UserProperties
            ' Fields are matched by name and copied only when the MDE position has a field of that
            ' name, overwriting its value.
            For Each posUdf In posUDFs
                Try
                    ' UDF von Belegposition werden übernommen, wenn vorhanden
                    If mdePosUDFs.Contains(posUdf.Name) Then
                        mdePosUdfZiel = mdePosUDFs.Item(posUdf.Name)
                        If mdePosUdfZiel IsNot Nothing Then
                            mdePosUdfZiel.Value = posUdf.Value
                        End If
                    End If
                Catch ex As Exception
                    'Fehler bei Übernahme der Udf werden ignoriert, da sie nicht wichtig für Fertigung / Arbeitsplan sind
                End Try
            Next

            'Bei Stückliste UDF vom Kopf mit übernehmen - "Isp_Qmfpr" usw
            If posElement.istBelegPosition Then
                ' Header user fields of the document fill only MDE fields that are still empty, so
                ' values from the position copied above are kept.
                For Each posUdfVater In posElement.BelegPosition.Parent.UserProperties
                    Try
                        ' UDF von Belegposition werden übernommen, wenn vorhanden
                        If mdePos.UserProperties.Contains(posUdfVater.Name) Then
                            Dim tmpUdf As UserDefinedField = mdePos.UserProperties.Item(posUdfVater.Name)
                            If tmpUdf IsNot Nothing Then
                                If tmpUdf.Value Is Nothing OrElse String.IsNullOrEmpty(ConversionHelper.ToString(tmpUdf.Value)) Then
                                    'Es wird nur übertragen, wenn UDF in Position nicht gefüllt ist - zB. Bestell-Pos hat bereits anderen Wert
                                    tmpUdf.Value = posUdfVater.Value
                                End If
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                Next
            End If

            ' A manufactured article also takes over its resource list, using the resulting MDE
            ' position as the position it belongs to.
            If istFertigungsArtikel Then
                LoggerNLog.Info("Freigabe Abf (Call ConvertPpsRessourcenKopf2MdeBelegPos): istFertigungsarikel = True")
                ' The same position, entry, level, base quantity, location and batch are handed
                ' on; a failure there makes this function return False.
                If Not ConvertPpsRessourcenKopf2MdeBelegPos(pos, stueck, Nothing, ebene, mengeBasis, platzId, charge, mdePosResult, Nothing) Then
                    Return False
                End If
            End If

            ' Reached after a normal conversion; the early return for a standard parts list also
            ' returns True.
            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds a new MDE position for the article of a document position or parts-list entry, with the
    ''' element's texts, quantity kind, unit and price and the given location, in the parts list of
    ''' mdePosParent when one is given. Quantities are added by the caller.
    ''' </summary>
    Private Function AddMdeArtikelPosition(ByVal posElement As AbfBelegPositionsBaseElement, ByVal mdePosParent As MdeBelegPosition,
                                           ByVal platzId As Integer, ByVal istFertigungsartikel As Boolean) As MdeBelegPosition
        ' The position is added to the MDE document first and only afterwards initialised for the
        ' article.
        Dim mdePos As MdeBelegPosition = Me.MdeBeleg.addPosition

        ' A failed article initialisation ends the conversion with OfficeLineException 5405,
        ' naming the article number in the message.
        If Not mdePos.InitArtikel(posElement.Artikelnummer, posElement.AuspraegungsHandle, True) Then
            Throw New OfficeLineException(5405, String.Format(My.Resources.errX0InitFailed, "Artikel '" & posElement.Artikelnummer & "'"))
        End If

        With mdePos
            .LagerplatzID = platzId

            SetArtikelBezeichnung(Man, mdePos, .ArtikelHelper, posElement)

            ' The quantity kind brings the article's factor and decimals; the unit and price are the
            ' element's, as GetExistingMdePosition compares them.
            .MengeArt = CShort(posElement.Mengenart)
            .Mengeneinheit = posElement.Mengeneinheit
            .Einzelpreis = posElement.Einzelpreis

            ' A manufactured article carries its resolved resource list as parts list.
            If istFertigungsartikel Then
                .StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypPpsRessourcenliste
            End If

            ' Colour ID and hex colour are filled from the converter's position colours only when
            ' initialisation left them unset (an ID not above 0 or a blank hex string).
            If Not (.FarbeID > 0) Then .FarbeID = PosFarbeId
            If String.IsNullOrWhiteSpace(.FarbeIDHex) Then .FarbeIDHex = PosFarbeIdHex
        End With

        ' With a parent, the new position is also registered as a parts-list item of that parent;
        ' a refusal throws OfficeLineException 5405.
        If mdePosParent IsNot Nothing Then
            If Not mdePosParent.addMdePositionStuecklistenItem(mdePos) Then
                Throw New OfficeLineException(5405, "Stücklistenelement einfügen fehlgeschlagen.")
            End If
        End If

        Return mdePos
    End Function

    ''' <summary>
    ''' Merges a source MDE position into the MDE document myMdeBeleg, scaling its quantities,
    ''' prices and references by teilmengeFaktor (0.5 takes half). A new location ID above 0
    ''' replaces the source location both when searching and when filling a new position. Returns
    ''' False only when myMdeBeleg is Nothing. Otherwise it returns True, also when the source is
    ''' skipped. Any error is rethrown as OfficeLineException 5405 with the source PosIndex and the
    ''' original message.
    ''' </summary>
    Public Function ConvertMdeBelegPos2MdeBelegPos(ByVal mdePosSource As MdeBelegPosition _
                                                , ByVal myMdeBeleg As MdeBeleg _
                                                , ByVal teilmengeFaktor As Double _
                                                , ByVal lagerplatzIdNeu As Integer _
                                                , ByVal herkunftslagerplatzIdNeu As Integer _
                                                , ByVal ziellagerplatzIdNeu As Integer _
                                                ) As Boolean

        Dim mdePos As MdeBelegPosition
        Dim mdePosFound As MdeBelegPosition
        Dim istGleichePos As Boolean
        Dim pnr As Integer
        Dim mdePosRef As MdePositionReferenz
        Dim mdePosRefNew As MdePositionReferenz

        Try
            ' Exit Function leaves the result at its default False, and myMdeBeleg stays
            ' unchanged.
            If myMdeBeleg Is Nothing Then
                Exit Function
            End If

            ' Position soll automatisch als Beleginhalt übernommen werden
            ' Textpositionen bleiben unberücksichtigt => es kann aber auch TextPos mit MengeBasis<>0 geben
            If mdePosSource.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Or (mdePosSource.lPosType = 0 AndAlso Not mdePosSource.MengeBasis = 0) Then

                ' SuchAi MDEPOS
                ' ################################################################################
                If MdeBelegarten.MdeBelegartMitPositionsReferenzen(Me.Man, mdePosSource.Parent.MdeBelegKennzeichen) Then
                    ' MdeBelegarten mit Werte-Vorgabe
                    ' =================================================
                Else
                    ' MdeBelegarten mit Erfassung der Positionsdaten
                    ' =================================================
                End If

                ' istGleichePos starts False so that an empty target document, where the loop
                ' never runs, leads to a new position.
                mdePos = Nothing
                istGleichePos = False
                pnr = 0
                With myMdeBeleg.MdePositionen
                    ' Linear search for the first target position whose key fields match; each
                    ' comparison runs only while all previous ones matched.
                    For i As Integer = 0 To .Count - 1
                        ' The search checks, in order, article, characteristic, quantity kind,
                        ' unit, factor, price, discount, evidence and batch duty, then locations
                        ' chosen by the target document type.
                        mdePosFound = .Item(i)

                        ' Positionsdaten vergleichen, die aus Beleg sind !!! (abhängig von )
                        ' ---------------------------------------------------------------------------------
                        istGleichePos = True

                        ' Artikelnummer
                        If istGleichePos Then istGleichePos = mdePosSource.Artikelnummer = mdePosFound.Artikelnummer
                        ' Auspraegung
                        If istGleichePos Then istGleichePos = mdePosSource.AuspraegungID = mdePosFound.AuspraegungID
                        ' Mengenart
                        If istGleichePos Then istGleichePos = mdePosSource.MengeArt = mdePosFound.MengeArt
                        ' Mengeneinheit
                        If istGleichePos Then istGleichePos = mdePosSource.Mengeneinheit = mdePosFound.Mengeneinheit
                        ' Umrechnungsfaktor
                        If istGleichePos Then istGleichePos = mdePosSource.Umrechnungsfaktor = mdePosFound.Umrechnungsfaktor
                        ' Einzelpreis
                        If istGleichePos Then istGleichePos = mdePosSource.Einzelpreis = mdePosFound.Einzelpreis
                        ' Rabatt
                        If istGleichePos Then istGleichePos = mdePosSource.Rabatt = mdePosFound.Rabatt
                        ' Nachweispflicht
                        If istGleichePos Then istGleichePos = mdePosSource.Nachweispflicht = mdePosFound.Nachweispflicht
                        ' Chargenpflicht
                        If istGleichePos Then istGleichePos = mdePosSource.Chargenpflicht = mdePosFound.Chargenpflicht

                        ' lagerplatzIdNeu wird als bevorzugt übertragen
                        ' ... und auch ErfassungsModus berücksichtigen
                        If MdeBelegarten.MdeBelegartIstEK(Me.Man, myMdeBeleg.MdeBelegKennzeichen) Or MdeBelegarten.MdeBelegartIstVK(Me.Man, myMdeBeleg.MdeBelegKennzeichen) Then

                            ' When a new location is given, the found position's location is
                            ' compared with it instead of with the source location.
                            If lagerplatzIdNeu > 0 Then
                                ' Lagerplatz
                                If istGleichePos Then istGleichePos = mdePosFound.LagerplatzID = lagerplatzIdNeu
                            Else
                                ' Lagerplatz
                                If istGleichePos Then istGleichePos = mdePosSource.LagerplatzID = mdePosFound.LagerplatzID
                            End If

                        ElseIf MdeBelegarten.MdeBelegartIstLagerbewegung(Me.Man, myMdeBeleg.MdeBelegKennzeichen) Or MdeBelegarten.MdeBelegartIstKommissionierung(Me.Man, myMdeBeleg.MdeBelegKennzeichen) Or MdeBelegarten.MdeBelegartIstPPS(Me.Man, myMdeBeleg.MdeBelegKennzeichen) Then

                            ' von Platz UND nach Platz

                            If herkunftslagerplatzIdNeu > 0 Then
                                ' Lagerplatz Herkunft
                                If istGleichePos Then istGleichePos = mdePosFound.HerkunftsLPKennung = herkunftslagerplatzIdNeu
                            Else
                                ' Lagerplatz Herkunft
                                If istGleichePos Then istGleichePos = mdePosSource.HerkunftsLPKennung = mdePosFound.HerkunftsLPKennung
                            End If
                            ' For movements, picking and production the target location is matched
                            ' as well as the origin, each against the new ID when given, otherwise
                            ' against the source.
                            If ziellagerplatzIdNeu > 0 Then
                                ' Lagerplatz Ziel
                                If istGleichePos Then istGleichePos = mdePosFound.LagerplatzID = ziellagerplatzIdNeu
                            Else
                                ' Lagerplatz Ziel
                                If istGleichePos Then istGleichePos = mdePosSource.LagerplatzID = mdePosFound.LagerplatzID
                            End If

                        Else
                            ' Sonstige Fälle inkl. LAGER
                            ' --------------------------------------
                            If lagerplatzIdNeu > 0 Then
                                ' Lagerplatz
                                If istGleichePos Then istGleichePos = mdePosFound.LagerplatzID = lagerplatzIdNeu

                            Else
                                ' Lagerplatz
                                If istGleichePos Then istGleichePos = mdePosSource.LagerplatzID = mdePosFound.LagerplatzID
                            End If
                        End If

                        ' On a match pnr holds the found index and the loop stops; if no position
                        ' matches, istGleichePos stays False from the last comparison.
                        If istGleichePos Then
                            pnr = i
                            Exit For
                        End If
                    Next
                End With

                ' From here on the found position is addressed through pnr alone.
                mdePosFound = Nothing
                If istGleichePos Then
                    ' Position für Update wurde gefunden
                    ' ..................................................................
                    mdePos = myMdeBeleg.MdePositionen.Item(pnr)
                    ' Teilmengen addieren
                    With mdePos
                        ' Each amount is scaled in Double and converted back with CDec: Menge 10
                        ' with factor 0.5 adds 5 to the found position.
                        .Menge = .Menge + CDec(mdePosSource.Menge * teilmengeFaktor)
                        ' Base quantity, total price and discount amount are increased the same
                        ' way, so the merged position keeps its totals consistent.
                        .MengeBasis = .MengeBasis + CDec(mdePosSource.MengeBasis * teilmengeFaktor)
                        .Gesamtpreis = .Gesamtpreis + CDec(mdePosSource.Gesamtpreis * teilmengeFaktor)
                        .Rabattbetrag = .Rabattbetrag + CDec(mdePosSource.Rabattbetrag * teilmengeFaktor)
                    End With
                Else
                    ' Position mit neuer Pos.-Nummer muss erst eingefügt werden
                    ' ..................................................................
                    mdePos = myMdeBeleg.addPosition
                    ' Teilmengen auf Faktor x übertragen
                    With mdePos
                        ' A new target position is initialised for the source article and
                        ' characteristic; failure throws OfficeLineException 5405.
                        If Not .InitArtikel(mdePosSource.Artikelnummer, mdePosSource.AuspraegungID, True) = True Then
                            Throw New Renlarex.OfficeLine.Shared.OfficeLineException(5405, String.Format("Artikel {0} initialisieren fehlgeschlagen.", mdePosSource.Artikelnummer))
                        End If

                        ' Lagerplatz berücksichtigen
                        If MdeBelegarten.MdeBelegartIstEK(Me.Man, myMdeBeleg.MdeBelegKennzeichen) Or MdeBelegarten.MdeBelegartIstVK(Me.Man, myMdeBeleg.MdeBelegKennzeichen) Then
                            ' With a purchase or sales target, the location is taken from the new
                            ' ID when above 0, otherwise from the source, depending on the source
                            ' document type.
                            If MdeBelegarten.MdeBelegartIstEK(Me.Man, mdePosSource.Parent.MdeBelegKennzeichen) Or MdeBelegarten.MdeBelegartIstVK(Me.Man, mdePosSource.Parent.MdeBelegKennzeichen) Then
                                If lagerplatzIdNeu > 0 Then
                                    .LagerplatzID = lagerplatzIdNeu
                                Else
                                    .LagerplatzID = mdePosSource.LagerplatzID
                                End If
                            ElseIf MdeBelegarten.MdeBelegartIstLagerbewegung(Me.Man, mdePosSource.Parent.MdeBelegKennzeichen) Or MdeBelegarten.MdeBelegartIstKommissionierung(Me.Man, mdePosSource.Parent.MdeBelegKennzeichen) Or MdeBelegarten.MdeBelegartIstPPS(Me.Man, mdePosSource.Parent.MdeBelegKennzeichen) Then
                                ' A movement, picking or production source has no new ID here, so
                                ' its target location is tried first, then its origin location,
                                ' each only while the position's location is still empty.
                                If lagerplatzIdNeu > 0 Then
                                    .LagerplatzID = lagerplatzIdNeu
                                Else
                                    If Info.IsNullOrEmpty(.LagerplatzID) Then .LagerplatzID = mdePosSource.LagerplatzID
                                    If Info.IsNullOrEmpty(.LagerplatzID) Then .LagerplatzID = mdePosSource.HerkunftsLPKennung
                                End If
                            Else
                                If lagerplatzIdNeu > 0 Then
                                    .LagerplatzID = lagerplatzIdNeu
                                Else
                                    .LagerplatzID = mdePosSource.LagerplatzID
                                End If
                            End If
                        ElseIf MdeBelegarten.MdeBelegartIstLagerbewegung(Me.Man, myMdeBeleg.MdeBelegKennzeichen) Or MdeBelegarten.MdeBelegartIstKommissionierung(Me.Man, myMdeBeleg.MdeBelegKennzeichen) Or MdeBelegarten.MdeBelegartIstPPS(Me.Man, myMdeBeleg.MdeBelegKennzeichen) Then
                            ' A purchase or sales source has one location, so when no new IDs are
                            ' given it becomes both origin and target of the movement.
                            If MdeBelegarten.MdeBelegartIstEK(Me.Man, mdePosSource.Parent.MdeBelegKennzeichen) Or MdeBelegarten.MdeBelegartIstVK(Me.Man, mdePosSource.Parent.MdeBelegKennzeichen) Then
                                If herkunftslagerplatzIdNeu > 0 Then
                                    .HerkunftsLPKennung = herkunftslagerplatzIdNeu
                                Else
                                    .HerkunftsLPKennung = mdePosSource.LagerplatzID
                                End If
                                If ziellagerplatzIdNeu > 0 Then
                                    .LagerplatzID = ziellagerplatzIdNeu
                                Else
                                    .LagerplatzID = mdePosSource.LagerplatzID
                                End If
                            ElseIf MdeBelegarten.MdeBelegartIstLagerbewegung(Me.Man, mdePosSource.Parent.MdeBelegKennzeichen) Or MdeBelegarten.MdeBelegartIstKommissionierung(Me.Man, mdePosSource.Parent.MdeBelegKennzeichen) Or MdeBelegarten.MdeBelegartIstPPS(Me.Man, mdePosSource.Parent.MdeBelegKennzeichen) Then
                                ' A movement-like source passes its origin and target on unless
                                ' new IDs override them; other source document types leave the
                                ' locations as initialised.
                                If herkunftslagerplatzIdNeu > 0 Then
                                    .HerkunftsLPKennung = herkunftslagerplatzIdNeu
                                Else
                                    .HerkunftsLPKennung = mdePosSource.HerkunftsLPKennung
                                End If
                                If ziellagerplatzIdNeu > 0 Then
                                    .LagerplatzID = ziellagerplatzIdNeu
                                Else
                                    .LagerplatzID = mdePosSource.LagerplatzID
                                End If
                            End If
                        Else
                            ' alle anderen MDE-Belege inkl.Lager
                            If lagerplatzIdNeu > 0 Then
                                ' Remaining target document types use only the single location:
                                ' the new ID when above 0, otherwise the source location.
                                .LagerplatzID = lagerplatzIdNeu
                            Else
                                .LagerplatzID = mdePosSource.LagerplatzID
                            End If
                        End If

                        ' Texts come from the source position; the following fields copy unit,
                        ' factor, decimals, price and discount and set Menge, base quantity, total
                        ' and discount amount to the scaled source values.
                        SetArtikelBezeichnung(Me.Man, mdePos, mdePosSource)

                        ' Mengenart
                        .MengeArt = mdePosSource.MengeArt
                        ' Menge
                        .Menge = (mdePosSource.Menge * teilmengeFaktor)
                        ' Teilmengen addieren
                        .MengeBasis = .MengeBasis + CDec(mdePosSource.MengeBasis * teilmengeFaktor)
                        ' Mengeneinheit
                        .Mengeneinheit = mdePosSource.Mengeneinheit
                        ' Umrechnungsfaktor
                        .Umrechnungsfaktor = mdePosSource.Umrechnungsfaktor
                        ' Dezimalstellen
                        .Dezimalstellen = mdePosSource.Dezimalstellen
                        ' Einzelpreis
                        .Einzelpreis = mdePosSource.Einzelpreis
                        ' Teilmengen addieren
                        .Gesamtpreis = (mdePosSource.Gesamtpreis * teilmengeFaktor)
                        ' Rabatt
                        .Rabatt = mdePosSource.Rabatt
                        ' Teilmengen addieren
                        .Rabattbetrag = (mdePosSource.Rabattbetrag * teilmengeFaktor)
                    End With
                End If

                ' UserProperties von MDEPOS übertragen
                For Each udf In mdePosSource.UserProperties
                    ' Each user field is copied on its own, so a field that fails is skipped and
                    ' the rest are still copied.
                    Try
                        If mdePos.UserProperties.Contains(udf.Name) Then
                            Dim udfTarget As Renlarex.OfficeLine.Engine.UserDefinedField
                            udfTarget = mdePos.UserProperties(udf.Name)
                            If udfTarget IsNot Nothing Then
                                udfTarget.Value = udf.Value
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                Next

                ' UserProperties von MDEHEAD übertragen
                For Each udf In mdePosSource.Parent.UserProperties
                    ' Source header user fields fill only target fields that are still empty, so
                    ' values copied from the source position above win.
                    Try
                        If mdePos.UserProperties.Contains(udf.Name) Then
                            Dim udfTarget As Renlarex.OfficeLine.Engine.UserDefinedField
                            udfTarget = mdePos.UserProperties(udf.Name)
                            If udfTarget IsNot Nothing Then
                                If udfTarget.Value Is Nothing OrElse String.IsNullOrEmpty(ConversionHelper.ToString(udfTarget.Value)) Then
                                    'Es wird nur übertragen, wenn UDF in Position nicht gefüllt ist - zB. Bestell-Pos hat bereits anderen Wert
                                    udfTarget.Value = udf.Value
                                End If
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next


                ' When both documents keep position references, every source reference is copied
                ' to the target position with its quantities scaled.
                If MdeBelegarten.MdeBelegartMitPositionsReferenzen(Me.Man, mdePosSource.Parent.MdeBelegKennzeichen) And MdeBelegarten.MdeBelegartMitPositionsReferenzen(Me.Man, myMdeBeleg.MdeBelegKennzeichen) Then
                    ' Source UND Ziel sind Belege mit Positionsreferenzen
                    ' ==========================================================
                    ' Position wurde im Ziel-Beleg bereits in ConvertMdeBelegKopf2MdeBeleg erzeugt !
                    ' Nur Referenzen in die Positionen übertragen
                    ' ....................................................
                    For i As Integer = 0 To mdePosSource.MdePosReferenzen.Count - 1
                        ' References are read by index from the source and a new reference is
                        ' added on the target for each one.
                        mdePosRef = mdePosSource.MdePosReferenzen.Item(i)
                        mdePosRefNew = mdePos.addMdePositionReferenz


                        With mdePosRefNew
                            ' Übertragung Referenz-Daten
                            ' ............................................

                            ' Übertragung Referenz-Beleg / Referenz-Pos-ID
                            .ReferenzTyp = mdePosRef.ReferenzTyp
                            .ReferenzBelId = mdePosRef.ReferenzBelId
                            .Referenznummer = mdePosRef.Referenznummer
                            .ReferenzA0Empfaenger = mdePosRef.ReferenzA0Empfaenger
                            .ReferenzA1AdressNr = mdePosRef.ReferenzA1AdressNr
                            .ReferenzBelPosId = mdePosRef.ReferenzBelPosId
                            .ReferenzBelPosStId = mdePosRef.ReferenzBelPosStId
                            ' Reference Menge 8 with factor 0.25 gives 2 on the copied reference;
                            ' MengeBasis is scaled the same way.
                            .Menge = mdePosRef.Menge * teilmengeFaktor
                            .MengeBasis = mdePosRef.MengeBasis * teilmengeFaktor
                            .VorPosId = mdePosRef.VorPosId
                            ' Delivery date and predecessor position ID are carried over unchanged
                            ' so the target reference points at the same origin.
                            .Liefertermin = mdePosRef.Liefertermin
                            If MdeBelegarten.MdeBelegartSollChargenModus(Me.Man, myMdeBeleg.MdeBelegKennzeichen) > 0 Then
                                ' MdePositionen mit Chargen..!

                            End If


                        End With

                    Next
                ElseIf MdeBelegarten.MdeBelegartMitPositionsReferenzen(Me.Man, mdePosSource.Parent.MdeBelegKennzeichen) Then
                    ' Source ist Beleg mit Positionsreferenz, Ziel ist OHNE Posreferenz
                    ' ==================================================================
                    ' Neue Referenz eintragen und aus Kopf die Referenz als Pos.Referenz übertragen
                    ' ....................................................
                    mdePosRefNew = mdePos.addMdePositionReferenz
                    ' Only the source keeps references, so exactly one reference is built from the
                    ' source header with the scaled source quantities.
                    With mdePosRefNew
                        ' Übertragung Referenz-Daten
                        ' ............................................

                        ' Übertragung Referenz-Beleg / Referenz-Pos-ID
                        .ReferenzTyp = mdePosSource.Parent.ReferenzTyp
                        .ReferenzBelId = mdePosSource.Parent.ReferenzBelId
                        .Referenznummer = mdePosSource.Parent.Referenznummer
                        .ReferenzA0Empfaenger = mdePosSource.Parent.ReferenzA0Empfaenger
                        .ReferenzA1AdressNr = mdePosSource.Parent.ReferenzA1AdressNr
                        .Versandart = mdePosSource.Parent.Versandart
                        .Lieferbedingung = mdePosSource.Parent.Lieferbedingung
                        ' Position and parts-list IDs and the predecessor ID are set to 0, as the
                        ' reference here points at the header only.
                        .ReferenzBelPosId = 0
                        .ReferenzBelPosStId = 0
                        .Menge = mdePosSource.Menge * teilmengeFaktor
                        .MengeBasis = mdePosSource.MengeBasis * teilmengeFaktor
                        .VorPosId = 0
                        If MdeBelegarten.MdeBelegartSollChargenModus(Me.Man, myMdeBeleg.MdeBelegKennzeichen) > 0 Then
                            ' MdePositionen mit Chargen..!

                        End If
                    End With
                End If
                ' The position's delivery date becomes the earliest date over all its references,
                ' including references added by earlier merges into the same position.
                If mdePos IsNot Nothing Then
                    ' Mit spätesten Liefertermin übertragen (min), dann passt es für Ziel Wareneingang
                    mdePos.Liefertermin = mdePos.MdePosReferenzen.Min(Function(x) x.Liefertermin)
                End If
            End If

            ' Also returned for source positions that were skipped because they are neither
            ' articles nor text positions with a base quantity.
            Return True
        Catch ex As Exception
            ' Any failure, including the ones thrown above, is rethrown as a single
            ' OfficeLineException 5405 carrying the source PosIndex and the inner message.
            Throw New Renlarex.OfficeLine.Shared.OfficeLineException(5405, String.Format("MDE-Pos.{0}: Beleg-Übernahme fehlgeschlagen. {1}", mdePosSource.PosIndex, ex.Message))
        End Try
    End Function


End Class
