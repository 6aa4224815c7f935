' Finds or creates the Beleg position, storage-place entries and pallets for one MDE position
' reference within the Abf Beleg that getAbfBeleg returns for that reference. GetAbfBelegPosition
' either reuses a matching article position, clones it when a manual price differs, descends into
' component lists, or appends a new article position with quantity zero. addPositionLager then
' books the referenced base quantity onto a storage-place entry of the article position or of a
' list component. For trade component lists it hands over to SetHandelsstuecklistenLagerplatzID,
' which walks the list recursively. addPositionPaletten attaches pallets through
' positionAddPaletten and reports failures through the reference's errors, errorsAdd and the ByRef
' cancel flag.
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Chargen
Imports belnetor.OfficeLine.Integration.Paletten
Imports Renlarex.Core.Tools
Imports Renlarex.Licensing.OfficeLine
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools

Partial Public Class MdeBuildAbf
    Inherits MdeBuildBase

#Region "abf"

#Region "bel"

#Region "pos"

    ''' <summary>
    ''' Returns a wrapper around either a Beleg position or a component-list entry, or Nothing when
    ''' the article is a replacement article, SetArtikel fails or an exception is logged to Errors.
    ''' With zusammenfassen False no search takes place, so a new position is always appended.
    ''' </summary>
    Private Function GetAbfBelegPosition(man As Mandant, mdePosRef As MdePositionReferenz, errorsPos As ApplicationStateInfo, zusammenfassen As Boolean, ignoreReferenzBelPosId As Boolean) As AbfBelegPositionsBaseElement

        ' True once a position of the Beleg matches the MDE position on every checked criterion.
        Dim istGleichartig = False
        ' Set when a match exists but the MDE carries a manual price or discount that the matched
        ' position does not have, so a priced copy is needed instead of reuse.
        Dim artikelneuEinzelpreis = False

        Dim beleg As Beleg = getAbfBeleg(mdePosRef.ReferenzTyp, mdePosRef.ReferenzBelId, mdePosRef.Referenznummer)
        Dim posIndex As Integer
        Dim pos As BelegPosition = Nothing
        Dim stuecklOem As BelegStueckliste = Nothing

        Try
            If zusammenfassen Then
                ' Each pass resets both flags, so after the loop they only reflect a match found
                ' before Exit For or Return.
                For i = 0 To beleg.Positionen.Count - 1
                    istGleichartig = False
                    artikelneuEinzelpreis = False
                    posIndex = 0

                    pos = beleg.Positionen.ItemByIndex(i)
                    If pos.Positionstyp = Positionstyp.Artikel Then

                        istGleichartig = True

                        ' The checks are chained, so once one criterion fails the later
                        ' comparisons are skipped: article number first, then variant handle.
                        If istGleichartig Then istGleichartig = (pos.Artikelnummer = mdePosRef.Parent.Artikelnummer)
                        If istGleichartig Then istGleichartig = (pos.AuspraegungsHandle = mdePosRef.Parent.AuspraegungID)

                        If istGleichartig Then

                            ' With a referenced source position, the match is made only through
                            ' the user-defined field holding that position's ID, not through date
                            ' or descriptions.
                            If Not ignoreReferenzBelPosId And (mdePosRef.ReferenzBelPosId > 0) Then
                                Dim referenzBelPosID = 0
                                Try
                                    ' Any conversion failure is swallowed, leaving 0, which never
                                    ' equals a ReferenzBelPosId above zero, so such a position
                                    ' does not match.
                                    referenzBelPosID = ConversionHelper.ToInt32(pos.UserDefinedProperty("USER_ReferenzBelPosID"))
                                Catch
                                End Try

                                If istGleichartig Then istGleichartig = (referenzBelPosID = mdePosRef.ReferenzBelPosId)

                            Else
                                ' The delivery date only counts when the MDE date is valid; after
                                ' that both descriptions must be equal.
                                If DateTimeHelper.IsValidDate(mdePosRef.Liefertermin) Then
                                    If istGleichartig Then istGleichartig = (pos.Liefertermin = mdePosRef.Liefertermin)
                                End If
                                If istGleichartig Then istGleichartig = (pos.Bezeichnung1 = mdePosRef.Parent.Bezeichnung1)
                                If istGleichartig Then istGleichartig = (pos.Bezeichnung2 = mdePosRef.Parent.Bezeichnung2)
                            End If

                            If istGleichartig Then

                                ' Prices only matter for Beleg types with prices and a manually
                                ' priced MDE position. Example: the existing position is manual at
                                ' 10.00 with 5 percent discount and the MDE has 10.00 with 0
                                ' percent, so a new priced copy is flagged.
                                If CBool(MdeBelegarten.MdeBelegartMitPreis(man, MdeBeleg.MdeBelegKennzeichen)) And mdePosRef.Parent.IstEinzelpreisManuell Then
                                    If pos.IstEinzelpreisManuell Then
                                        If pos.Einzelpreis = mdePosRef.Parent.Einzelpreis And pos.Rabatt = mdePosRef.Parent.Rabatt Then
                                        Else
                                            artikelneuEinzelpreis = True
                                        End If
                                    Else
                                        artikelneuEinzelpreis = True
                                    End If
                                Else
                                    'Preisänderung nicht zu berücksichtigen
                                End If
                                'ausgebaut 2023-01-25: in LagerEngine2020 wird nur noch ein Lagerplatz je Position gehalten (für jede Lagerplatzzuordnung wird eine eingene Position angelegt)
                                'ist wahrscheinlich nicht mehr notwendig mit entsprechender Artikelkonfiguration
                                If Not LicenseService.LicenseInfo.OptionAvailable(LicenseOptionsWawi.ArtikelLagerLagerungsort) Then 'vor LE2020: Wenn Lageraustausch nicht vorhanden 
                                    If pos.Lagerplatz IsNot Nothing Then
                                        If pos.Lagerplatz.Count > 0 Then
                                            ' Without the storage-location licence option, a
                                            ' position with quantity 0 has its first storage place
                                            ' rewritten to the MDE place and therefore still
                                            ' matches. A position holding quantity must already
                                            ' sit on that exact place.
                                            If pos.Menge = 0 Then
                                                'natürlich geht das nur gerade bei einer Neuanlage des Beleges! ?
                                                pos.Lagerplatz(0).PlatzHandle = mdePosRef.Parent.LagerplatzID
                                                pos.Lagerplatz(0).Kurzbezeichnung = LagerHelper.GetLagerkennung(man, mdePosRef.Parent.LagerplatzID)
                                            Else
                                                If istGleichartig Then istGleichartig = (pos.Lagerplatz(0).PlatzHandle = mdePosRef.Parent.LagerplatzID)
                                            End If

                                        End If
                                    End If
                                End If

                            End If
                        End If

                        If istGleichartig Then
                            posIndex = i
                            Exit For
                        Else
                            ' A non-matching position that has a component list is searched
                            ' through its entries for a matching component.
                            If pos.Stuecklistentyp <> 0 Then

                                Dim posStueck As BelegStueckliste = Nothing
                                For Each s In pos.Stueckliste
                                    ' A fresh ApplicationStateInfo is passed, so errors raised
                                    ' while probing the components are not kept.
                                    posStueck = GetAbfBelegStueckliste(man, pos, s, mdePosRef, New ApplicationStateInfo, zusammenfassen, ignoreReferenzBelPosId)
                                    If Not posStueck Is Nothing Then
                                        istGleichartig = True
                                        stuecklOem = posStueck
                                        Exit For
                                    End If
                                Next

                                ' The first matching component wins and the function returns
                                ' immediately, skipping price handling and the creation of a new
                                ' position.
                                If Not stuecklOem Is Nothing Then
                                    pos = Nothing
                                    Return New AbfBelegPositionsBaseElement(stuecklOem)
                                End If

                            End If
                        End If
                    End If
                    ' Clears pos, so after a loop without a match pos is Nothing and only the
                    ' creation branch below can fill it.
                    pos = Nothing
                Next
            End If

            If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then
                If istGleichartig Then
                    Debug.Print(String.Format("MDE-Pos. {0} Artikel '{1}': gleichartige Artikelposition im Beleg vorhanden", CStr(mdePosRef.Parent.PosIndex), mdePosRef.Parent.Artikelnummer))
                Else
                    Debug.Print(String.Format("MDE-Pos. {0} Artikel '{1}': keine gleichartige Artikelposition im Beleg vorhanden", CStr(mdePosRef.Parent.PosIndex), mdePosRef.Parent.Artikelnummer))
                End If
            End If

            ' Three outcomes: no match appends a new position, a match with a differing manual
            ' price appends a clone, and a plain match falls through to return the existing
            ' position unchanged.
            If Not istGleichartig Or (istGleichartig And artikelneuEinzelpreis) Then
                'neue Artikelposition hinzufügen 
                If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then Debug.Print("neue Artikelposition hinzufügen")
                If istGleichartig And artikelneuEinzelpreis Then
                    Dim p As BelegPosition = Nothing
                    If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then Debug.Print("Einzelpreis/Rabatt geändert, Position clonen")
                    ' The clone keeps the data of the matched position. Its pallets are cleared
                    ' and it is linked to the same process position as the original, so it can
                    ' carry its own price while staying tied to that origin.
                    p = pos.CloneData()
                    MdeBasicFunctions.PosClearPaletten(man, p)
                    p.SetVorgangspositionsReferenz(pos.VorgangspositionsHandle)
                    p.IstEinzelpreisManuell = True
                    pos = Nothing
                    pos = p
                    p = Nothing
                Else
                    If mdePosRef.Parent.IstErsatzartikel Then
                        ' Exit Try leads to the final Return Nothing, so replacement articles
                        ' never get a new position here.
                        Exit Try
                    End If

                    'neue Artikelposition hinzufügen mit Werten aus der Warenreferenzposition                

                    pos = New BelegPosition(beleg)
                    If Not pos.Initialize(Positionstyp.Artikel) Then
                        ' Err.Raise throws, so control goes to the Catch block, which logs into
                        ' Errors; the function then returns Nothing.
                        Err.Raise(5200, "MdeBuildAbf::GetAbfBelegPosition", StringHelper.ReplaceString(MdeConst.LoadResString(200), String.Format("{0}.Initialize", TypeName(pos))), Nothing, Nothing)
                        Return Nothing
                    End If

                    'Artikel setzen
                    If Not pos.SetArtikel(mdePosRef.Parent.Artikelnummer, mdePosRef.Parent.AuspraegungID) Then
                        ' The message is extended with the last error of the parent Beleg, and all
                        ' errors are passed on to the MDE position and the MDE Beleg before the
                        ' function gives up.
                        Dim msgError As String = String.Empty
                        msgError = StringHelper.ReplaceString(MdeConst.LoadResString(200), String.Format("{0}.SetArtikel", TypeName(pos)))
                        If pos.Parent.Errors.Count > 0 Then
                            msgError = String.Format("{0}{1}{2}", msgError, Environment.NewLine, pos.Parent.Errors.Item(pos.Parent.Errors.Count - 1).Description)
                        End If
                        Errors.AppendError(5200, msgError)
                        pos.Parent.Errors.CopyTo(mdePosRef.Parent.Errors)
                        Errors.CopyTo(MdeBeleg.Errors)
                        Exit Try
                    End If

                    ' The MDE quantity type is only taken over when the position has no referenced
                    ' source Beleg at either level. Negative values and the value 3 are excluded.
                    If mdePosRef.ReferenzBelId = 0 And mdePosRef.Parent.Parent.ReferenzBelId = 0 Then
                        'Mengeneinheiten übernehmen
                        If mdePosRef.Parent.MengeArt <> pos.Mengenart AndAlso mdePosRef.Parent.MengeArt >= 0 AndAlso mdePosRef.Parent.MengeArt <> 3 Then

                            ' Changing Mengenart can alter MengeBasis, so the base quantity is
                            ' saved first. Example: a base quantity of 10 is restored after the
                            ' switch to packaging units, and Menge is recomputed with the
                            ' packaging decimal places.
                            Dim menge As Decimal = pos.MengeBasis

                            pos.Mengenart = CType(mdePosRef.Parent.MengeArt, ArtikelMengenart)

                            Select Case pos.Mengenart
                                Case ArtikelMengenart.Verpackung
                                    pos.Mengeneinheit = pos.VKVerpackungsMengeneinheit
                                Case ArtikelMengenart.Handel
                                    pos.Mengeneinheit = pos.HandelMengeneinheit
                                Case Else
                                    pos.Mengeneinheit = pos.BasisMengeneinheit
                            End Select

                            If Not pos.MengeBasis.Equals(menge) Then
                                pos.MengeBasis = menge
                                Select Case pos.Mengenart
                                    Case ArtikelMengenart.Verpackung
                                        pos.RefreshMenge(True, pos.VKMengeVerpackungNks)
                                    Case ArtikelMengenart.Handel
                                        pos.RefreshMenge(True, pos.MengeHandelNks)
                                    Case Else
                                        pos.RefreshMenge(True, pos.MengeBasisNks)
                                End Select
                            End If
                        End If
                    End If

                    ' Positions built from a referenced Beleg get number "0"; otherwise the next
                    ' free number is computed by GetNextPosNumber.
                    If mdePosRef.ReferenzBelId > 0 Or mdePosRef.Parent.Parent.ReferenzBelId > 0 Then
                        pos.Positionsnummer = "0"
                    Else
                        pos.Positionsnummer = GetNextPosNumber(pos, True)
                    End If
                End If

                'Liefertermin setzen
                pos.Liefertermin = beleg.Liefertermin
                ' The Beleg delivery date is the default, and a valid MDE date overrides it. This
                ' applies to new positions and to clones alike.
                If DateTimeHelper.IsValidDate(mdePosRef.Liefertermin) Then
                    pos.Liefertermin = mdePosRef.Liefertermin
                End If

                ' Setting this process reference after the 144 assignment replaces the reference a
                ' clone got from its original.
                If mdePosRef.VorPosId > 0 Then
                    'herausgefunden, die Referenzierung zum Vorgang muss vor dem Setzen der Menge durchgeführt werden, sonst wird die Menge der Vorgangsposition bei Handelsware nicht ermittelt
                    pos.SetVorgangspositionsReferenz(mdePosRef.VorPosId)
                End If

                'hat wohl Auswirkung auf die Preisberechnung?
                If Not ignoreReferenzBelPosId And (mdePosRef.ReferenzBelPosId > 0) Then
                    ' The referenced position ID is stored in the same user-defined field the
                    ' matching loop reads, so later MDE positions with that reference can find
                    ' this position. A failure to write the field is ignored.
                    Try
                        pos.UserDefinedProperty("USER_ReferenzBelPosID") = mdePosRef.ReferenzBelPosId
                    Catch ex As Exception
                    End Try

                End If

                ' For priced Beleg types with a manual MDE price, price and discount are fixed as
                ' manual. Otherwise any nonzero price or discount is applied, with a recalculation
                ' after each of the two assignments.
                If CBool(MdeBelegarten.MdeBelegartMitPreis(man, MdeBeleg.MdeBelegKennzeichen)) And mdePosRef.Parent.IstEinzelpreisManuell Then
                    pos.Einzelpreis = mdePosRef.Parent.Einzelpreis
                    pos.Rabatt = mdePosRef.Parent.Rabatt
                    pos.IstEinzelpreisManuell = True
                    pos.Calculate()
                Else
                    If mdePosRef.Parent.Einzelpreis <> 0 Or mdePosRef.Parent.Rabatt <> 0 Then
                        pos.Einzelpreis = mdePosRef.Parent.Einzelpreis
                        pos.Calculate()
                        pos.Rabatt = mdePosRef.Parent.Rabatt
                        pos.Calculate()
                    End If

                End If

                ' The position always starts with quantity zero and an empty storage collection;
                ' quantities are booked later onto storage entries, as in addPositionLager.
                pos.Menge = 0
                pos.MengeBasis = 0
                pos.RefreshMenge()

                'Lagerplatz nicht setzen!
                'geht nur gerade bei einer Neuanlage des Beleges!
                'merken für übergbe an MDE (LagerplatzID)

                pos.Lagerplatz = New LagerPositionCollection

                beleg.Positionen.Add(pos)

            End If


            ' A plain match reaches this line with the existing position, so it is returned
            ' without being added again.
            Return New AbfBelegPositionsBaseElement(pos)

        Catch ex As Exception
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Books mdePosRef.MengeBasis onto the storage entry for mdePos.LagerplatzID. The target is the
    ''' article position when posMain is Nothing, otherwise the component entry stueck.
    ''' zusammenfassen plays no part here.
    ''' </summary>
    Private Sub addPositionLager(mdePos As MdeBelegPosition, posMain As BelegPosition, stueck As BelegStueckliste, zusammenfassen As Boolean, pos As BelegPosition, mdePosRef As MdePositionReferenz)

        Dim lagerPos As LagerPosition = Nothing
        Dim bExist As Boolean = False

        If Not pos Is Nothing Then
            ' A trade component list fed by an MDE position without a list of its own is handled
            ' per component, then recalculated; no quantity is booked on the article position
            ' itself.
            If pos.Stuecklistentyp = Stuecklistentyp.Handel And mdePos.StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypKeineStueckliste Then
                For Each s In pos.Stueckliste
                    SetHandelsstuecklistenLagerplatzID(mdePos, posMain, stueck, s, pos, mdePosRef)
                Next
                pos.Calculate()
                Exit Sub
            End If
        End If

        ' Only the first entry whose place handle equals the MDE storage place is used.
        If posMain Is Nothing Then
            'Lagerplatz in Artikelposition
            For Each l As LagerPosition In pos.Lagerplatz
                If l.PlatzHandle = mdePos.LagerplatzID Then
                    lagerPos = l
                    bExist = True
                    Exit For
                End If
            Next
        Else
            'Lagerplatz in Auflösungsposition 
            For Each l As LagerPosition In stueck.Lagerplatz
                If l.PlatzHandle = mdePos.LagerplatzID Then
                    lagerPos = l
                    bExist = True
                    Exit For
                End If
            Next
        End If

        ' Only article positions pass their quantity type into the conversion. Component entries
        ' use the enum default from Nothing.
        Dim mengenart As ArtikelMengenart = Nothing
        If posMain Is Nothing Then
            mengenart = pos.Mengenart
        End If

        ' Example: an existing entry holding base quantity 5 that receives 3 ends at 8, and Menge
        ' grows by the converted 3.
        If bExist Then
            lagerPos.MengeBasis += mdePosRef.MengeBasis
            lagerPos.Menge += mdePos.ConvertBasisMenge(mdePosRef.MengeBasis, mengenart)
        Else
            'Lagerposition neu anlegen und zuordnen
            If mdePos.LagerplatzID <= 0 Then
                ' A place ID of zero or below is only reported in debug output; the entry is still
                ' created with that handle.
                Debug.Print(String.Format("    Lagerposition mit PlatzID '{0}' hinzufügen!", mdePos.LagerplatzID))
            End If

            lagerPos = New LagerPosition
            lagerPos.MengeBasis = mdePosRef.MengeBasis
            lagerPos.Menge = mdePos.ConvertBasisMenge(mdePosRef.MengeBasis, mengenart)
            lagerPos.PlatzHandle = mdePos.LagerplatzID
            lagerPos.Kurzbezeichnung = LagerHelper.GetLagerkennung(Man, mdePos.LagerplatzID)

            ' New entries are added under their place short name as key, to the position or to the
            ' component, matching where the search ran.
            If posMain Is Nothing Then
                pos.Lagerplatz.Add(lagerPos, lagerPos.Kurzbezeichnung)
            Else
                stueck.Lagerplatz.Add(lagerPos, lagerPos.Kurzbezeichnung)
            End If
        End If

        lagerPos = Nothing

    End Sub

    ''' <summary>
    ''' Makes each non-trade component of a trade list hold only entries for the MDE storage place,
    ''' recursing into nested trade lists. No quantities are set here.
    ''' </summary>
    Private Sub SetHandelsstuecklistenLagerplatzID(mdePos As MdeBelegPosition, posMain As BelegPosition, stueck As BelegStueckliste, posStueck As BelegStueckliste, pos As BelegPosition, mdePosRef As MdePositionReferenz)
        Dim lagerPos As LagerPosition = Nothing
        Dim bExist As Boolean = False
        If posMain Is Nothing Then
            ' Only process if no main position
        Else
            ' Only article-level trade lists are handled. Any call with a main position raises
            ' NotSupportedException before the list is touched.
            Throw New NotSupportedException("Lagerplatzzuordnung für Handelstücklisten wird nicht unterstützt.")
        End If
        If posStueck.Stuecklistentyp = Stuecklistentyp.Handel Then
            For Each posStueckUnter As BelegStueckliste In posStueck.Stuecklisten
                SetHandelsstuecklistenLagerplatzID(mdePos, posMain, stueck, posStueckUnter, pos, mdePosRef)
            Next
        Else
            If posStueck.Lagerplatz Is Nothing Then
                posStueck.Lagerplatz = New LagerPositionCollection
            End If
            ' The loop runs backwards so that RemoveAt does not shift entries that have not yet
            ' been checked. Every entry for another place is removed and those for the MDE place
            ' are kept.
            For i As Integer = posStueck.Lagerplatz.Count - 1 To 0 Step -1
                Dim l = posStueck.Lagerplatz.Item(i)
                If l.PlatzHandle <> mdePos.LagerplatzID Then
                    posStueck.Lagerplatz.RemoveAt(i)
                Else
                    bExist = True
                    lagerPos = l
                End If
                l = Nothing
            Next
            If bExist Then
                'Lagerposition exisitiert und ist korrekt zugeordnet / Menge wird immer durch Artikelposition aufgeteilt (nie hinzufügen)
            Else
                ' When no entry for the place remains, an empty entry with handle and short name
                ' is added; a place ID of zero or below is only reported in debug output.
                If mdePos.LagerplatzID <= 0 Then
                    Debug.Print(String.Format("    Lagerposition mit PlatzID '{0}' hinzufügen!", mdePos.LagerplatzID))
                End If
                'Lagerposition neu anlegen und zuordnen (Wenn die Abfbewegung im Gerät zuerst synchronisiert wird und erst dann die Lagerplatzänderung kommt, 
                ' muss manchmal hier eine Position neu zugeordnet werden, dannach bewegt das Gerät den Bestand auf den vorher bestätigten Lagerplatz)
                'Die Änderung sollte auf keinen Fall im Gerät passieren (Gerät hat auch keine Bestände je Platz, so wäre es unnötig aufwendig)
                lagerPos = New LagerPosition
                lagerPos.PlatzHandle = mdePos.LagerplatzID
                lagerPos.Kurzbezeichnung = LagerHelper.GetLagerkennung(Man, mdePos.LagerplatzID)
                posStueck.Lagerplatz.Add(lagerPos, lagerPos.Kurzbezeichnung)
            End If
            lagerPos = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Adds the pallets of mdePosRef to the article position pos, or to posMain when the MDE
    ''' position belongs to a component list. zusammenfassen and stueck play no part here. On
    ''' failure cancel is set to True and otherwise left unchanged.
    ''' </summary>
    Private Sub addPositionPaletten(mdePos As MdeBelegPosition, posMain As BelegPosition, stueck As BelegStueckliste, zusammenfassen As Boolean, pos As BelegPosition, mdePosRef As MdePositionReferenz, errorsAdd As ApplicationStateInfo, ByRef cancel As Boolean)

        Dim msgError As String
        Dim beleg As Beleg = getAbfBeleg(mdePosRef.ReferenzTyp, mdePosRef.ReferenzBelId, mdePosRef.Referenznummer)

        If posMain Is Nothing Then
            If Not positionAddPaletten(Man, beleg, pos, mdePos, mdePosRef, errorsAdd, IgnoreReferenzBelPosId) Then
                ' When the pallet manager writes into this object's Errors list, its details are
                ' already there and only the short message is built. Otherwise its error summary
                ' is appended. The first pallet's shipping unit names the failure.
                If PalettenManager.Errors Is Errors Then
                    msgError = String.Format("Palette {0} einfügen fehlgeschlagen. ", mdePosRef.MdePosRefPaletten(0).Versandeinheit)
                Else
                    'fehler global zeigen
                    msgError = String.Format("Palette {0} einfügen fehlgeschlagen. {1}", mdePosRef.MdePosRefPaletten(0).Versandeinheit, PalettenManager.Errors.GetDescriptionSummary())
                End If
                ' The error goes to both the MDE reference and the caller's error list under code
                ' 5403.
                mdePosRef.Errors.AppendError(5403, msgError)
                errorsAdd.AppendError(5403, msgError)
                cancel = True
            End If
        Else
            ' Pallets on trade or production component positions only trigger a debug warning and
            ' are still added to posMain.
            If mdePos.StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypHandel Then
                Debug.Print(String.Format("Achtung! MDE-Position {0} (StuecklistenTyp {1}) enthält Paletten!", mdePos.PosIndex, mdePos.StuecklistenTyp))
            ElseIf mdePos.StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypProduktion Then
                Debug.Print(String.Format("Achtung! MDE-Position {0} (StuecklistenTyp {1}) enthält Paletten!", mdePos.PosIndex, mdePos.StuecklistenTyp))
            Else
            End If

            If Not positionAddPaletten(Man, beleg, posMain, mdePos, mdePosRef, errorsAdd, IgnoreReferenzBelPosId) Then
                If PalettenManager.Errors Is Errors Then
                    msgError = String.Format("Palette {0} einfügen fehlgeschlagen.", mdePosRef.MdePosRefPaletten(0).Versandeinheit)
                Else
                    'fehler global zeigen
                    msgError = String.Format("Palette {0} einfügen fehlgeschlagen. {1}", mdePosRef.MdePosRefPaletten(0).Versandeinheit, PalettenManager.Errors.GetDescriptionSummary())
                End If
                mdePosRef.Errors.AppendError(5403, msgError)
                errorsAdd.AppendError(5403, msgError)
                cancel = True
            End If


        End If

    End Sub

#End Region

#End Region

#End Region

End Class
