' Prepares the production part of MDE document positions: a PPS resource list becomes PPS feedback
' (Rueckmeldung) objects, an internal production BOM becomes consumption and receipt stock
' bookings, and a mixed pallet gets its commissioning document. The PPS path first creates
' feedbacks for the position or for each of its references, caching a handle per reference. It
' then walks the BOM backwards and creates material feedbacks against the FA document found
' through that cache. Feedbacks go into MdeOnlineProduktionCollection and stock bookings into
' Lagerbuchungen, while handled BOM lines are removed from mdePos.Stueckliste and added to
' _mdePositionenToRemove. Pallet effects are switched by pushing and popping behaviour
' configurations on the shared PalettenManager, and each function logs exceptions through Errors
' and reports them as False.
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten

Partial Public Class MdeBelegHelper

    ''' <summary>
    ''' Builds feedbacks for a position of type PPS resource list: first for the produced article
    ''' (per reference, or once for the position), then one per plain article BOM line against the
    ''' same FA document. Returns False for another type, when any GetRueckmeldung returns Nothing,
    ''' or on any exception (logged). True means every requested feedback was created and queued.
    ''' mdePosRefPalZielPalette is used only as the target pallet when a recoded source pallet is
    ''' added.
    ''' </summary>
    Private Function prepareOnlineProduktionSubPps(mdePos As MdeBelegPosition, mdePosRefPalZielPalette As MdePositionRefPal) As Boolean
        ' Key is the ReferenzBelPosId of a parent reference (or 0 when the position has none); the
        ' value is later passed to GetRueckmeldung as the FA document handle. Dictionary.Add
        ' throws on a repeated key, so two parent references with the same ReferenzBelPosId end in
        ' the Catch with a False result.
        Dim lPpsBelegCache As New Dictionary(Of Integer, Integer)  'Cache for productive FertigungsauftragsBelege (with numbers) and the corresponding faBelegHandle
        Dim aiFertigungsAuftragBeleghandle As Integer
        Dim aoFertigungsauftragsbeleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg = Nothing
        Dim asTransaktionsKennung As Short
        Dim aoRueckmeldung As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung = Nothing
        Dim iLagerplatzID As Integer
        Dim iFaBelPosHandle As Integer
        Dim aoLagerPositionWithArtikel As LagerPositionWithArtikel = Nothing
        Dim bAnyError As Boolean = False
        ' Captured before anything is pushed; the reference, material and catch paths all push it
        ' again, so later steps run with it.
        Dim psBehaviorConfig As BehaviorConfiguration = Me.PalettenManager.BehaviorConfig '(zu restaurierende) Original-BehaviorConfig merken
        Dim psBehaviorConfigSubPositionenMerker As BehaviorConfiguration = Nothing 'BehaviorConfig für evtl. Stueckliste Merker
        Dim psBehaviorConfigMaterial As BehaviorConfiguration = Nothing 'BehaviorConfig für evtl. Stueckliste Material-Transaktion
        Dim bBehaviorConfigPushed As Boolean = False

        ' Thrown before the Try, so a missing position reaches the caller instead of being logged.
        If (mdePos Is Nothing) Then Throw New ArgumentNullException("mdePos")

        Try

            If Not (mdePos.StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypPpsRessourcenliste) Then
                Debug.Print(String.Format("{0} keine PPS-Ressoucenliste (Stuecklistentyp {1})", mdePos.Errors.ParentErrorPrefix, mdePos.StuecklistenTyp))
                Return False
            End If

            'Lager- u. Palettenwirkung bereitstellen
            If (psBehaviorConfigSubPositionenMerker Is Nothing) Then
                ' The "FM" config drives the pallet effects of the produced article's feedbacks,
                ' the "MA" config those of the material feedbacks; both are built for
                ' TrackingEventType.Rueckmeldung.
                psBehaviorConfigSubPositionenMerker = PalettenIntegrationFactory.CreateBehaviourConfig(_man, TrackingEventType.Rueckmeldung, "FM", Errors, "")
            End If

            If (psBehaviorConfigMaterial Is Nothing) Then
                psBehaviorConfigMaterial = PalettenIntegrationFactory.CreateBehaviourConfig(_man, TrackingEventType.Rueckmeldung, "MA", Errors, "")
            End If
            '------------------------------

            Me.PalettenManager.PushBehaviorConfig(psBehaviorConfigSubPositionenMerker)
            ' Tells the Catch whether a config was pushed, so it only replaces the stack top once
            ' this point was reached.
            bBehaviorConfigPushed = True

            'Productive Rueckmeldungen auf dem Fertigungsauftrag durchführen
            'Lagerplatz merken
            asTransaktionsKennung = 6
            iLagerplatzID = 0
            ' HerkunftsLPKennung wins when nonzero, otherwise LagerplatzID is used; e.g. 0 and 17
            ' give 17, while 12 and 17 give 12. This place only fills stock positions whose own
            ' PlatzHandle is 0 or less.
            If mdePos.HerkunftsLPKennung <> 0 Then iLagerplatzID = mdePos.HerkunftsLPKennung
            If iLagerplatzID = 0 Then iLagerplatzID = mdePos.LagerplatzID

            ' The reference branch runs when the document type requires references or the position
            ' has some; with MitPositionsReferenzen set but no references, the loop runs zero
            ' times and no feedback is created for the article.
            If MdeBelegArtHelper.BelegArt.MitPositionsReferenzen Or (mdePos.MdePosReferenzen.Count > 0) Then    'Positionsreferenzen (PPS-Auftragsnummer) ist Pflicht
                For Each aoMdePosReferenz As MdePositionReferenz In mdePos.MdePosReferenzen
                    ' After a failed GetRueckmeldung the remaining references are skipped and the
                    ' result becomes False.
                    If (bAnyError) Then Exit For
                    ' References with a zero base quantity get no feedback and no cache entry.
                    If (aoMdePosReferenz.MengeBasis = 0) Then Continue For '20151027

                    Dim lChargenHandle As Integer = 0
                    Dim sChargenAuspraegungName As String = String.Empty
                    Dim dChargenVerfallsdatum As DateTime = DateTime.MinValue

                    ' Resolves the daily order's batch name, expiry date and handle for the
                    ' reference; failure aborts with error 25020 through the Catch, so it is
                    ' logged and gives False.
                    If Not InitTagesauftragChargeVerfallsdatum(aoMdePosReferenz, sChargenAuspraegungName, dChargenVerfallsdatum, lChargenHandle) Then
                        bAnyError = True
                        Throw New OfficeLineException(25020, String.Format(My.Resources.Resources.ErrTagesauftragNoFound, mdePos.PosIndex))
                    End If

                    ' Stores lChargenHandle as it stands after the call above; the same value goes
                    ' to GetRueckmeldung and serves as the FA document handle for BOM references
                    ' pointing at this ReferenzBelPosId.
                    lPpsBelegCache.Add(aoMdePosReferenz.ReferenzBelPosId, lChargenHandle)

                    aoLagerPositionWithArtikel = aoMdePosReferenz.ToLagerPositionWithArtikelnummer

                    If aoLagerPositionWithArtikel.PlatzHandle <= 0 Then aoLagerPositionWithArtikel.PlatzHandle = iLagerplatzID

                    'Online-Produktion: PPS-Rückmeldungen verbuchen (aber noch keine Ziel-LagerplatzBuchung)

                    aoRueckmeldung = PPSIntegration.GetRueckmeldung(_man, lChargenHandle, asTransaktionsKennung, aoLagerPositionWithArtikel, Errors)
                    If aoRueckmeldung Is Nothing Then
                        'Prepare Fehler
                        bAnyError = True

                    Else
                        ' Start and end times come from the reference parent's capture times when
                        ' they are valid; otherwise each falls back to Belegdatum two parents up.
                        If Renlarex.Core.Tools.DateTimeHelper.IsValidDateTime(aoMdePosReferenz.Parent.MdeErfassungBeginn) Then
                            aoRueckmeldung.DatumZeitStart = aoMdePosReferenz.Parent.MdeErfassungBeginn
                        Else
                            aoRueckmeldung.DatumZeitStart = aoMdePosReferenz.Parent.Parent.Belegdatum
                        End If

                        If Renlarex.Core.Tools.DateTimeHelper.IsValidDateTime(aoMdePosReferenz.Parent.MdeErfassungEnde) Then
                            aoRueckmeldung.DatumZeitEnde = aoMdePosReferenz.Parent.MdeErfassungEnde
                        Else
                            aoRueckmeldung.DatumZeitEnde = aoMdePosReferenz.Parent.Parent.Belegdatum
                        End If

                        ' The produced article's feedback gets no FA position handle; only
                        ' material feedbacks set one through GetFaPosition.
                        aoRueckmeldung.BelegPositionsHandle = 0

                        'Palettenauswertung
                        Dim iOE As Long = 0
                        ' Only the first pallet of the reference is looked at. Its Versandeinheit
                        ' must parse as a positive Long: "42" gives 42 and enables the pallet
                        ' handling below, while an empty or non-numeric value gives 0 and skips
                        ' it.
                        If aoMdePosReferenz.MdePosRefPaletten.Count > 0 Then
                            If Not Long.TryParse(aoMdePosReferenz.MdePosRefPaletten(0).PalettePosition.Versandeinheit, iOE) Then
                                iOE = 0
                            End If
                        End If
                        '-------------------------------

                        'Sonderfall: umkodierte Palette = unechte Palette als Herkunftspalette, die nur durch diese MDE-Prozesse erstellt wurde
                        'Dann Quellpalette in Onlineproduktion in der Palletten-Verwaltung ausbuchen!
                        If aoMdePosReferenz.MdePosRefPaletten.Count > 0 _
                                AndAlso iOE > 0 Then
                            Debug.Print(String.Format("prepareOnlineProduktionSub: MDE-Pos.{0}, Stücklistentyp '{1}' kann keine Quellpalette sein, da erst durch OnlineProduktion erstellt", mdePos.PosIndex, mdePos.StuecklistenTyp))

                            ' Pops the current top and pushes the "FM" config, so AddPalette runs
                            ' with the main-feedback pallet effects whatever an earlier pallet
                            ' case left on top.
                            Me.PalettenManager.PopBehaviorConfig()  'Restaurieren vor dem temporaeren Aenderungen, siehe auch Ende der Methode
                            Me.PalettenManager.PushBehaviorConfig(psBehaviorConfigSubPositionenMerker)

                            Dim aoQuellPalette As IPalettePosition = Nothing

                            ' Without a target pallet, Nothing is passed as the target; otherwise
                            ' the pallet of mdePosRefPalZielPalette is used. Both calls add the
                            ' first pallet's position and collis against the reference's stock
                            ' position and attach the feedback.
                            If mdePosRefPalZielPalette Is Nothing Then  'hier mdePosRefPal der Verbrauchs-Transaktion
                                aoQuellPalette = PalettenManager.AddPalette(aoMdePosReferenz.MdePosRefPaletten.Item(0).PalettePosition, aoMdePosReferenz.ToLagerPos, aoMdePosReferenz.MdePosRefPaletten.Item(0).MdePosRefPalCollis.ToColliCollection, Nothing, aoRueckmeldung)
                            Else
                                aoQuellPalette = PalettenManager.AddPalette(aoMdePosReferenz.MdePosRefPaletten.Item(0).PalettePosition, aoMdePosReferenz.ToLagerPos, aoMdePosReferenz.MdePosRefPaletten.Item(0).MdePosRefPalCollis.ToColliCollection, mdePosRefPalZielPalette.Palette, aoRueckmeldung)
                            End If

                            aoQuellPalette = Nothing


                            ' Hands the pallet manager over together with this feedback, after its
                            ' pallet was added.
                            PalettenIntegrationFactory.SetPalettenManager(Me.PalettenManager, aoRueckmeldung)

                            ' Replaces the top with the original config; the remaining references
                            ' of this loop then run with it instead of "FM", and the pop after the
                            ' loop removes it.
                            Me.PalettenManager.PopBehaviorConfig()  'Sichern der Quellpaletten...
                            Me.PalettenManager.PushBehaviorConfig(psBehaviorConfig)
                        End If
                    End If

                    ' Queues the feedback with the parent position; clearing the local keeps a
                    ' later Nothing result from being mistaken for this one.
                    If aoRueckmeldung IsNot Nothing Then
                        MdeOnlineProduktionCollection.Add(New MdeOnlineProduktionItem(mdePos, aoRueckmeldung))
                        aoRueckmeldung = Nothing
                    End If

                Next

            Else

                ' Without references, a zero base quantity creates no feedback and no cache entry,
                ' and the method still goes on to the BOM lines.
                If (Not mdePos.MengeBasis = 0) Then

                    ' die Position enthält keine Referenzen
                    aiFertigungsAuftragBeleghandle = 0
                    ' Looks up the FA document by the document date alone, with no batch name or
                    ' expiry; a handle of 0 or less aborts with 25020.
                    aiFertigungsAuftragBeleghandle = getFaBelegForOnlineProduktion(mdePos, mdePos.Parent.Belegdatum.Date, "", DateTime.MinValue)

                    If aiFertigungsAuftragBeleghandle <= 0 Then
                        bAnyError = True
                        Throw New OfficeLineException(25020, String.Format(My.Resources.Resources.ErrTagesauftragNoFound, mdePos.PosIndex))

                    End If
                    ' Because mdePos has no references here, the lookups through
                    ' mdePos.MdePosReferenzen below find nothing, and only a BOM reference with
                    ' ReferenzBelPosId 0 can hit this entry.
                    lPpsBelegCache.Add(0, aiFertigungsAuftragBeleghandle)    '0 ist hier dummy Referenzbelegpositionshandle, nur ein Fa-Beleghandle!
                    aoLagerPositionWithArtikel = mdePos.ToLagerPositionWithArtikelnummer

                    If aoLagerPositionWithArtikel.PlatzHandle <= 0 Then aoLagerPositionWithArtikel.PlatzHandle = iLagerplatzID

                    'Online-Produktion: PPS-Rückmeldungen verbuchen (aber noch keine Ziel-LagerplatzBuchung)

                    aoRueckmeldung = PPSIntegration.GetRueckmeldung(_man, aiFertigungsAuftragBeleghandle, asTransaktionsKennung, aoLagerPositionWithArtikel, Errors)
                    If aoRueckmeldung Is Nothing Then
                        'Prepare Fehler
                        bAnyError = True

                    Else
                        ' Same time rule as for references, taken from the position itself and
                        ' falling back to its document's date.
                        If Renlarex.Core.Tools.DateTimeHelper.IsValidDateTime(mdePos.MdeErfassungBeginn) Then
                            aoRueckmeldung.DatumZeitStart = mdePos.MdeErfassungBeginn
                        Else
                            aoRueckmeldung.DatumZeitStart = mdePos.Parent.Belegdatum
                        End If

                        If Renlarex.Core.Tools.DateTimeHelper.IsValidDateTime(mdePos.MdeErfassungEnde) Then
                            aoRueckmeldung.DatumZeitEnde = mdePos.MdeErfassungEnde
                        Else
                            aoRueckmeldung.DatumZeitEnde = mdePos.Parent.Belegdatum
                        End If

                        aoRueckmeldung.BelegPositionsHandle = 0

                        MdeOnlineProduktionCollection.Add(New MdeOnlineProduktionItem(mdePos, aoRueckmeldung))
                        aoRueckmeldung = Nothing
                    End If

                End If
            End If


            ' Rueckmeldungen im Fertigungsauftrag für die Subpositionen, die KEINE Material-Stücklisten sind

            Me.PalettenManager.PopBehaviorConfig() 'BehaviorConfig wieder auf Original

            ' für die gemerkte BehaviorConfig "MA"
            Me.PalettenManager.PushBehaviorConfig(psBehaviorConfigMaterial)

            ' Walks the BOM from last to first because handled lines are removed by index; with 3
            ' lines the order is 2, 1, 0, and removing index 2 leaves 0 and 1 where they were.
            For indiceStueckliste As Integer = mdePos.Stueckliste.Count - 1 To 0 Step -1
                ' Once a feedback has failed, no further lines are processed or removed.
                If bAnyError Then Exit For
                Dim aoMdeStuecklistePosition As MdeBelegPosition = mdePos.Stueckliste.Item(indiceStueckliste)
                ' Only plain article lines without their own BOM get a material feedback; other
                ' lines are not booked but are still removed below while no error has occurred.
                If aoMdeStuecklistePosition.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel And aoMdeStuecklistePosition.StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypKeineStueckliste Then
                    'Sonderfall Sub-Artikel gegen FA-Beleg durchführen im Rückmeldungsbeleg für Positionsverknuepfung FA-Auftrag, reine Artikelpositionen
                    asTransaktionsKennung = 2

                    'Lagerplatz merken
                    iLagerplatzID = 0
                    ' For material lines the place comes from the parent position mdePos, not from
                    ' the BOM line.
                    If mdePos.HerkunftsLPKennung <> 0 Then iLagerplatzID = mdePos.HerkunftsLPKennung
                    If iLagerplatzID = 0 Then iLagerplatzID = mdePos.LagerplatzID

                    ' Same branch rule as above, tested on the BOM line's own references.
                    If MdeBelegArtHelper.BelegArt.MitPositionsReferenzen Or (aoMdeStuecklistePosition.MdePosReferenzen.Count > 0) Then
                        'Position hat Positionsreferenzen
                        For Each aoMdeStuecklistePosReferenz As MdePositionReferenz In aoMdeStuecklistePosition.MdePosReferenzen
                            If aoMdeStuecklistePosReferenz.MengeBasis = 0 Then Continue For

                            ' The handle is looked up in this order: the cache entry for this
                            ' reference's ReferenzBelPosId, then the first positive cache entry of
                            ' any parent reference, then a fresh lookup by document date. For
                            ' example, a BOM reference pointing at parent reference 501 uses the
                            ' handle cached under 501.
                            iFaBelPosHandle = 0
                            If lPpsBelegCache.ContainsKey(aoMdeStuecklistePosReferenz.ReferenzBelPosId) Then
                                iFaBelPosHandle = lPpsBelegCache.Item(aoMdeStuecklistePosReferenz.ReferenzBelPosId)  'Fa-Beleg aus Cache
                            End If
                            If iFaBelPosHandle <= 0 Then
                                For Each aoMdeStuecklistenReferenz As MdePositionReferenz In mdePos.MdePosReferenzen
                                    If lPpsBelegCache.ContainsKey(aoMdeStuecklistenReferenz.ReferenzBelPosId) Then

                                        iFaBelPosHandle = lPpsBelegCache.Item(aoMdeStuecklistenReferenz.ReferenzBelPosId)
                                        If iFaBelPosHandle > 0 Then Exit For
                                    End If
                                Next
                            End If
                            If iFaBelPosHandle <= 0 Then
                                iFaBelPosHandle = getFaBelegForOnlineProduktion(mdePos, mdePos.Parent.Belegdatum.Date, "", DateTime.MinValue)
                                If iFaBelPosHandle <= 0 Then
                                    bAnyError = True
                                    Throw New OfficeLineException(25020, String.Format(My.Resources.Resources.ErrTagesauftragNoFound, mdePos.PosIndex))
                                End If
                            End If


                            aoLagerPositionWithArtikel = aoMdeStuecklistePosReferenz.ToLagerPositionWithArtikelnummer


                            If aoLagerPositionWithArtikel.PlatzHandle <= 0 Then aoLagerPositionWithArtikel.PlatzHandle = iLagerplatzID
                            ' The material feedback uses transaction code 2 and the FA handle
                            ' found above.
                            aoRueckmeldung = PPSIntegration.GetRueckmeldung(_man, iFaBelPosHandle, asTransaktionsKennung, aoLagerPositionWithArtikel, Errors)
                            If aoRueckmeldung Is Nothing Then
                                'Prepare Fehler
                                bAnyError = True
                            Else
                                If Renlarex.Core.Tools.DateTimeHelper.IsValidDateTime(aoMdeStuecklistePosReferenz.Parent.MdeErfassungBeginn) Then
                                    aoRueckmeldung.DatumZeitStart = aoMdeStuecklistePosReferenz.Parent.MdeErfassungBeginn
                                Else
                                    aoRueckmeldung.DatumZeitStart = aoMdeStuecklistePosReferenz.Parent.Parent.Belegdatum
                                End If

                                If Renlarex.Core.Tools.DateTimeHelper.IsValidDateTime(aoMdeStuecklistePosReferenz.Parent.MdeErfassungEnde) Then
                                    aoRueckmeldung.DatumZeitEnde = aoMdeStuecklistePosReferenz.Parent.MdeErfassungEnde
                                Else
                                    aoRueckmeldung.DatumZeitEnde = aoMdeStuecklistePosReferenz.Parent.Parent.Belegdatum
                                End If

                                ' Links the feedback to the FA position of this article and
                                ' characteristic, searched with "MA".
                                aoRueckmeldung.BelegPositionsHandle = PPSIntegration.GetFaPosition(_man, iFaBelPosHandle, aoMdeStuecklistePosReferenz.Parent.Artikelnummer, aoMdeStuecklistePosReferenz.Parent.AuspraegungID, "MA")

                                'Sonderfall: umkodierte Herkunftspalette, die es nur durch MDE gibt => umlagern auf Ziel-LP !!
                                If aoMdeStuecklistePosReferenz.MdePosRefPaletten.Count > 0 Then
                                    PalettenManager.PopBehaviorConfig() 'BehaviorConfig wieder auf Original
                                    PalettenManager.PushBehaviorConfig(psBehaviorConfigMaterial)
                                    PalettenManager.AddPalette(aoMdeStuecklistePosReferenz.MdePosRefPaletten.Item(0).PalettePosition, aoMdeStuecklistePosReferenz.ToLagerPos, aoMdeStuecklistePosReferenz.MdePosRefPaletten.Item(0).MdePosRefPalCollis.ToColliCollection, Nothing, aoRueckmeldung)


                                    PalettenIntegrationFactory.SetPalettenManager(Me.PalettenManager, aoRueckmeldung)

                                    ' Leaves the original config on top for the rest of the BOM
                                    ' loop; the pop after the loop removes it.
                                    Me.PalettenManager.PopBehaviorConfig()  'Sichern der Quellpaletten...
                                    Me.PalettenManager.PushBehaviorConfig(psBehaviorConfig)
                                End If

                                MdeOnlineProduktionCollection.Add(New MdeOnlineProduktionItem(mdePos, aoRueckmeldung))
                                aoRueckmeldung = Nothing
                            End If
                        Next
                    Else
                        ' A BOM line without references and with zero base quantity skips the
                        ' removal below through Continue For, so it stays in Stueckliste.
                        If aoMdeStuecklistePosition.MengeBasis = 0 Then Continue For

                        iFaBelPosHandle = 0

                        ' Without own references, only the cache entries of the parent's
                        ' references are tried before the date lookup.
                        For Each aoMdeStuecklistenReferenz As MdePositionReferenz In mdePos.MdePosReferenzen
                            If lPpsBelegCache.ContainsKey(aoMdeStuecklistenReferenz.ReferenzBelPosId) Then

                                iFaBelPosHandle = lPpsBelegCache.Item(aoMdeStuecklistenReferenz.ReferenzBelPosId)
                                If iFaBelPosHandle > 0 Then Exit For
                            End If
                        Next
                        If iFaBelPosHandle <= 0 Then
                            iFaBelPosHandle = getFaBelegForOnlineProduktion(mdePos, mdePos.Parent.Belegdatum.Date, "", DateTime.MinValue)
                            If iFaBelPosHandle <= 0 Then
                                bAnyError = True
                                Throw New OfficeLineException(25020, String.Format(My.Resources.Resources.ErrTagesauftragNoFound, mdePos.PosIndex))
                            End If
                        End If
                        ' The stock position comes from the BOM line; only an unset PlatzHandle
                        ' takes the parent's place.
                        aoLagerPositionWithArtikel = aoMdeStuecklistePosition.ToLagerPositionWithArtikelnummer

                        If aoLagerPositionWithArtikel.PlatzHandle <= 0 Then aoLagerPositionWithArtikel.PlatzHandle = iLagerplatzID
                        aoRueckmeldung = PPSIntegration.GetRueckmeldung(_man, iFaBelPosHandle, asTransaktionsKennung, aoLagerPositionWithArtikel, Errors)
                        If aoRueckmeldung Is Nothing Then
                            'Prepare Fehler
                            bAnyError = True
                        Else
                            If Renlarex.Core.Tools.DateTimeHelper.IsValidDateTime(aoMdeStuecklistePosition.MdeErfassungBeginn) Then
                                aoRueckmeldung.DatumZeitStart = aoMdeStuecklistePosition.MdeErfassungBeginn
                            Else
                                aoRueckmeldung.DatumZeitStart = aoMdeStuecklistePosition.Parent.Belegdatum
                            End If

                            If Renlarex.Core.Tools.DateTimeHelper.IsValidDateTime(aoMdeStuecklistePosition.MdeErfassungEnde) Then
                                aoRueckmeldung.DatumZeitEnde = aoMdeStuecklistePosition.MdeErfassungEnde
                            Else
                                aoRueckmeldung.DatumZeitEnde = aoMdeStuecklistePosition.Parent.Belegdatum
                            End If

                            aoRueckmeldung.BelegPositionsHandle = PPSIntegration.GetFaPosition(_man, iFaBelPosHandle, aoMdeStuecklistePosition.Artikelnummer, aoMdeStuecklistePosition.AuspraegungID, "MA")

                            MdeOnlineProduktionCollection.Add(New MdeOnlineProduktionItem(mdePos, aoRueckmeldung))
                            aoRueckmeldung = Nothing
                        End If

                    End If
                End If

                ' Removes the line by index once it has been handled and remembers it for
                ' deletion; a line whose feedback failed stays in the list.
                If Not bAnyError Then
                    'Stueckliste aufraeumen: fuer die gebuchten Positionen Eintrag aus MDE-Stuecklisten-Tabelle löschen
                    mdePos.Stueckliste.RemoveAt(indiceStueckliste)

                    'Löschen der mdePosition für nachfolgende StücklistenPositionen merken
                    _mdePositionenToRemove.Add(aoMdeStuecklistePosition)
                End If
            Next

            ' Pops whatever is on top, which is "MA" or the original config left by a pallet case,
            ' before the original config is pushed for the position's own transaction.
            Me.PalettenManager.PopBehaviorConfig() 'BehaviorConfig wieder auf Original

            'BehaviorConfig für die eigene Transaktion
            Me.PalettenManager.PushBehaviorConfig(psBehaviorConfig)

            If Not bAnyError Then
                ' After success the position becomes a plain article position: remaining BOM lines
                ' are dropped, so later processing books only the produced article.
                If mdePos.StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypPpsRessourcenliste Then
                    Debug.Print(String.Format("{0} StuecklistenTyp '{1}' mit noch {2} Stücklistenelementen wird zur Artikelposition.", mdePos.Errors.ParentErrorPrefix, mdePos.StuecklistenTyp, mdePos.Stueckliste.Count))
                    mdePos.Stueckliste.Clear()
                    mdePos.StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypKeineStueckliste 'Um "prepareStandard" auszulösen
                ElseIf mdePos.StuecklistenTyp <> MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypKeineStueckliste Then
                    Debug.Print(String.Format("{0} falscher StuecklistenTyp '{1}' !", mdePos.Errors.ParentErrorPrefix, mdePos.StuecklistenTyp))
                End If
            End If

            ' True only when every requested feedback was created.
            Return Not bAnyError

        Catch exError As Exception
            ' Replaces the top with the original config, so later positions do not run with "FM"
            ' or "MA" after an exception.
            If bBehaviorConfigPushed Then
                Me.PalettenManager.PopBehaviorConfig() 'BehaviorConfig wieder auf Original
                Me.PalettenManager.PushBehaviorConfig(psBehaviorConfig)
            End If
            ' The exception is logged into Errors; the caller sees only False.
            belnetor.OfficeLine.Integration.Tools.LogError(exError, Errors)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Creates stock bookings for an internal production BOM: one "EF" booking per referenced or
    ''' plain article BOM line, then "ZF" bookings for the produced article, whose Einstandspreis is
    ''' the summed average purchase value of the consumed lines. Bookings are only collected in
    ''' Me.Lagerbuchungen here. Returns False for another BOM type, when a booking could not be
    ''' created, or on any exception.
    ''' </summary>
    Private Function prepareOnlineProduktionSubInternerFA(mdePos As MdeBelegPosition, mdePosRefPalZielPalette As MdePositionRefPal) As Boolean

        Dim iLagerplatzID As Integer
        Dim sBelegTyp As String = String.Empty
        Dim aoLagerJob As LagerJob = Nothing
        Dim aoLagerPlatzBuchung As belnetorLagerplatzBuchung = Nothing
        Dim aoLagerPositionWithArtikel As LagerPositionWithArtikel = Nothing
        Dim asPalLagerWirkung As PalettenEnum.PalLagerWirkung
        Dim dSumEkPreis As Decimal
        Dim bAnyError As Boolean = False

        If (mdePos Is Nothing) Then Throw New ArgumentNullException("mdePos")

        Try


            If Not (mdePos.StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypProduktion) Then
                Debug.Print(String.Format("MDE-Pos.{0}: keine Produktionsstueckliste (Stuecklistentyp {1})", mdePos.PosIndex, mdePos.StuecklistenTyp))
                Return False

            ElseIf mdePos.MengeBasis = 0 Then
                ' A position with zero base quantity books nothing, leaves its BOM lines untouched
                ' and returns True.
                Return Not bAnyError
            End If

            If True Then

                ' Saved once and restored after each pallet added below.
                asPalLagerWirkung = Me.PalettenManager.BehaviorConfig.LagerWirkung
                dSumEkPreis = 0

                ' Walks backwards for the same reason as the PPS path: removal by index keeps the
                ' unvisited lower indices valid.
                For indiceStueckliste As Integer = mdePos.Stueckliste.Count - 1 To 0 Step -1
                    'Alle Verbrauchstransaktionen der Parent- und Child-MDE-Pos. kaskadieren

                    Dim aoMdeIntBelegStueckliste As MdeBelegPosition = mdePos.Stueckliste.Item(indiceStueckliste)

                    ' Only plain article lines are booked; any other line is still removed while
                    ' no error has occurred.
                    If aoMdeIntBelegStueckliste.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel And aoMdeIntBelegStueckliste.StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypKeineStueckliste Then
                        sBelegTyp = "EF"
                        iLagerplatzID = 0
                        ' Here the place comes from the BOM line itself, unlike the material lines
                        ' of the PPS path.
                        If aoMdeIntBelegStueckliste.HerkunftsLPKennung <> 0 Then iLagerplatzID = aoMdeIntBelegStueckliste.HerkunftsLPKennung
                        If iLagerplatzID = 0 Then iLagerplatzID = aoMdeIntBelegStueckliste.LagerplatzID

                        If Me.MdeBelegArtHelper.BelegArt.MitPositionsReferenzen Or (aoMdeIntBelegStueckliste.MdePosReferenzen.Count > 0) Then
                            'Position hat Positionsreferenzen
                            For Each aoReferenzbeleg As MdePositionReferenz In aoMdeIntBelegStueckliste.MdePosReferenzen
                                If aoReferenzbeleg.MengeBasis = 0 Then Continue For

                                Try
                                    ' Referenced lines pass iLagerplatzID as the first and 0 as
                                    ' the second place argument; lines without references pass
                                    ' iLagerplatzID for both.
                                    aoLagerPlatzBuchung = BasicFunctions.CreateLagerPlatzBuchung(_man, aoMdeIntBelegStueckliste.Artikelnummer, aoMdeIntBelegStueckliste.AuspraegungID, aoReferenzbeleg.ToLagerPos, sBelegTyp, "", iLagerplatzID, 0)
                                Catch exOE As Exception
                                    ' Any exception while creating the booking is rethrown as 5400
                                    ' with the position's error prefix and reaches the outer
                                    ' Catch, so the whole preparation returns False.
                                    Throw New OfficeLineException(5400, mdePos.Errors.ParentErrorPrefix & exOE.Message)
                                End Try
                                If aoLagerPlatzBuchung Is Nothing Then
                                    bAnyError = True
                                Else
                                    aoLagerPlatzBuchung.Zugangskennung = ""
                                    ' Accumulates the value used as the receipt price; e.g. 5
                                    ' units at 1.20 and 3 at 4.00 add 6.00 + 12.00 = 18.00.
                                    dSumEkPreis += aoLagerPlatzBuchung.MengeBasis * aoLagerPlatzBuchung.MittlererEKPreis 'Imp2018-01

                                    ' Palettenauswertung
                                    If aoReferenzbeleg.MdePosRefPaletten.Count > 0 Then

                                        ' Stores the first pallet's position on the booking for
                                        ' later pallet evaluation.
                                        aoLagerPlatzBuchung.Bag.ObjectValues("PalettePosition") = aoReferenzbeleg.MdePosRefPaletten.Item(0).PalettePosition  'auch wenn resourcenliste

                                        ' The stock effect is UnknownWirkung only for AddPalette
                                        ' and the hand-over call, then restored from
                                        ' asPalLagerWirkung.
                                        Me.PalettenManager.BehaviorConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.UnknownWirkung
                                        Me.PalettenManager.AddPalette(aoReferenzbeleg.MdePosRefPaletten.Item(0).PalettePosition, aoReferenzbeleg.ToLagerPos, aoReferenzbeleg.MdePosRefPaletten.Item(0).MdePosRefPalCollis.ToColliCollection, Nothing, aoLagerPlatzBuchung, iLagerplatzID)
                                        PalettenIntegrationFactory.SetPalettenManager(Me.PalettenManager, aoLagerPlatzBuchung)
                                        Me.PalettenManager.BehaviorConfig.LagerWirkung = asPalLagerWirkung
                                    End If

                                    Me.Lagerbuchungen.Add(aoLagerPlatzBuchung)
                                    aoLagerPlatzBuchung = Nothing
                                End If

                            Next

                        Else
                            'Position hat keine Referenzen
                            If aoMdeIntBelegStueckliste.MengeBasis = 0 Then Continue For

                            Try
                                aoLagerPlatzBuchung = BasicFunctions.CreateLagerPlatzBuchung(_man, aoMdeIntBelegStueckliste.Artikelnummer, aoMdeIntBelegStueckliste.AuspraegungID, aoMdeIntBelegStueckliste.ToLagerPos, sBelegTyp, "", iLagerplatzID, iLagerplatzID)
                            Catch exOE As Exception
                                Throw New OfficeLineException(5400, mdePos.Errors.ParentErrorPrefix & exOE.Message)
                            End Try
                            If aoLagerPlatzBuchung Is Nothing Then
                                bAnyError = True
                            Else
                                aoLagerPlatzBuchung.Zugangskennung = ""
                                dSumEkPreis += aoLagerPlatzBuchung.MengeBasis * aoLagerPlatzBuchung.MittlererEKPreis 'Imp2018-01

                                ' Bookings without references carry an explicit Nothing pallet
                                ' entry.
                                aoLagerPlatzBuchung.Bag.ObjectValues("PalettePosition") = Nothing
                                Me.Lagerbuchungen.Add(aoLagerPlatzBuchung)
                                aoLagerPlatzBuchung = Nothing
                            End If
                        End If
                    End If

                    ' After an error the loop keeps going and still collects bookings, but no line
                    ' from the failing one onward is removed; lines removed earlier stay removed.
                    If Not bAnyError Then
                        'Stueckliste aufraeumen: fuer die gebuchten Positionen Eintrag aus MDE-Stuecklisten-Tabelle löschen
                        mdePos.Stueckliste.RemoveAt(indiceStueckliste)

                        'Löschen der mdePosition für nachfolgende StücklistenPositionen merken
                        _mdePositionenToRemove.Add(aoMdeIntBelegStueckliste)
                    End If

                Next

                sBelegTyp = "ZF" 'Zubuchungstransaktion ist Fertigungszubuchung
                ' The place of the produced article comes from the parent position, using the same
                ' fallback rule.
                iLagerplatzID = 0
                If mdePos.HerkunftsLPKennung <> 0 Then iLagerplatzID = mdePos.HerkunftsLPKennung
                If iLagerplatzID = 0 Then iLagerplatzID = mdePos.LagerplatzID

                If Me.MdeBelegArtHelper.BelegArt.MitPositionsReferenzen Or (mdePos.MdePosReferenzen.Count > 0) Then
                    'Position hat Positionsreferenzen
                    For Each aoReferenzbeleg As MdePositionReferenz In mdePos.MdePosReferenzen
                        ' Unlike the BOM loop, the receipt loop stops at the first error.
                        If bAnyError Then Exit For
                        If aoReferenzbeleg.MengeBasis = 0 Then Continue For
                        Try
                            ' Receipt bookings for references pass 0 as the first and
                            ' iLagerplatzID as the second place argument, the reverse of the
                            ' referenced "EF" bookings.
                            aoLagerPlatzBuchung = BasicFunctions.CreateLagerPlatzBuchung(_man, mdePos.Artikelnummer, mdePos.AuspraegungID, aoReferenzbeleg.ToLagerPos, sBelegTyp, "", 0, iLagerplatzID)
                        Catch exOE As Exception
                            Throw New OfficeLineException(5400, mdePos.Errors.ParentErrorPrefix & exOE.Message)
                        End Try
                        If aoLagerPlatzBuchung Is Nothing Then
                            bAnyError = True
                        Else
                            aoLagerPlatzBuchung.Zugangskennung = ""
                            ' Every receipt booking gets the full sum; with two references, both
                            ' carry the 18.00 from the example above.
                            aoLagerPlatzBuchung.Einstandspreis = dSumEkPreis

                            If aoReferenzbeleg.MdePosRefPaletten.Count > 0 Then
                                ' The pallet is only recorded on the booking; AddPalette is not
                                ' called for the receipt.
                                Debug.Print(String.Format("prepareOnlineProduktionSub: MDE-Pos.{0}, Stücklistentyp '{1}' kann keine Quellpalette sein, da erst durch OnlineProduktion erstellt", mdePos.PosIndex, mdePos.StuecklistenTyp))

                                aoLagerPlatzBuchung.Bag.ObjectValues("PalettePosition") = aoReferenzbeleg.MdePosRefPaletten.Item(0).PalettePosition  'auch wenn resourcenliste
                            End If

                            Me.Lagerbuchungen.Add(aoLagerPlatzBuchung)
                            aoLagerPlatzBuchung = Nothing
                        End If
                    Next

                Else
                    'Position hat keine Referenzen
                    If Not mdePos.MengeBasis = 0 Then

                        Try
                            aoLagerPlatzBuchung = BasicFunctions.CreateLagerPlatzBuchung(_man, mdePos.Artikelnummer, mdePos.AuspraegungID, mdePos.ToLagerPos, sBelegTyp, "", iLagerplatzID, iLagerplatzID)
                        Catch exOE As Exception
                            Throw New OfficeLineException(5400, mdePos.Errors.ParentErrorPrefix & exOE.Message)
                        End Try
                        If aoLagerPlatzBuchung Is Nothing Then
                            bAnyError = True
                        Else
                            aoLagerPlatzBuchung.Zugangskennung = ""
                            aoLagerPlatzBuchung.Einstandspreis = dSumEkPreis

                            aoLagerPlatzBuchung.Bag.ObjectValues("PalettePosition") = Nothing
                            Me.Lagerbuchungen.Add(aoLagerPlatzBuchung)
                            aoLagerPlatzBuchung = Nothing
                        End If
                    End If
                End If
            End If


            ' Only diagnostics follow; the BOM type stays Produktion, so unlike the PPS path the
            ' position is not turned into an article position.
            If Not bAnyError Then
                If mdePos.StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypProduktion Then
                    Debug.Print(String.Format("MDE-Position {0}, StuecklistenTyp '{1}' mit noch {2} Stücklistenelementen wird NICHT zur Artikelposition.", mdePos.PosIndex, mdePos.StuecklistenTyp, mdePos.Stueckliste.Count))
                Else
                    Debug.Print(String.Format("MDE-Position {0}, StuecklistenTyp '{1}' !", mdePos.PosIndex, mdePos.StuecklistenTyp))
                End If
            End If

            Return Not bAnyError
        Catch exError As Exception
            belnetor.OfficeLine.Integration.Tools.LogError(exError, Errors)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Prepares the commissioning document for a mixed pallet and keeps the pallet's place and
    ''' release status as they were before. Nothing counts as success; otherwise the result of
    ''' InitMischpalette is returned, and exceptions are logged and give False.
    ''' </summary>
    Private Function prepareMischpaletteData(mischpalette As IPalette) As Boolean
        Try
            Dim bFreigabeStatus As belnetor.OfficeLine.Integration.abaEnum.abaFREIGABE_STATUS
            Dim lLagerplatzID As Integer
            Dim sKommBelegText As String

            If mischpalette Is Nothing Then
                Return True
            End If

            ' Read before InitMischpalette so the values can be put back afterwards.
            lLagerplatzID = mischpalette.LagerplatzID
            bFreigabeStatus = mischpalette.FreigabeStatus
            ' The text for the commissioning document is the property manager value with this ID,
            ' converted to a string.
            sKommBelegText = Renlarex.Core.Tools.ConversionHelper.ToString(_man.PropertyManager.GetValue(250203930))

            ' Uses the date, recipient, order number and FA document ID of the prepared MDE
            ' document.
            If (Me.PalettenManager.KommBelegManager.InitMischpalette(VorbereiteterMdeBeleg.Belegdatum, VorbereiteterMdeBeleg.Empfaenger, VorbereiteterMdeBeleg.Bestellnummer, sKommBelegText, VorbereiteterMdeBeleg.FaBelID)) Then

                'LagerplatzID und Freigabestatus von Ausgangspalette übernehmen
                If mischpalette.LagerplatzID <> lLagerplatzID Then mischpalette.LagerplatzID = lLagerplatzID
                ' Assigns only when the value differs, restoring what was read before the call.
                If mischpalette.FreigabeStatus <> bFreigabeStatus Then mischpalette.FreigabeStatus = bFreigabeStatus

                Return True

            Else
                Return False

            End If

        Catch exError As Exception
            belnetor.OfficeLine.Integration.Tools.LogError(exError, Errors)
            Return False
        End Try
    End Function

End Class
