' Prepares palette assignments on the prepared MDE document (VorbereiteterMdeBeleg) through the
' PalettenManager and its KommBelegManager. ProduceColliPaletten creates a palette position for
' each article reference palette that has collis but no positive numeric shipping unit, then
' writes the resulting shipping unit, document year and StID back inside one database transaction.
' The two picking methods walk the positions from last to first, so each end marker is met before
' the article positions it closes and fixes their destination palette, while a start marker closes
' that block again. Afterwards they remove the marker positions and add each KomBeleg's result
' palette to ZielPaletten once; the online variant also merges article positions sharing article,
' variant, origin and storage location.
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten

Partial Public Class MdeBelegHelper

    ''' <summary>
    ''' Palette für Collis erzeugen
    ''' </summary>
    Private Sub ProduceColliPaletten()
        ' Without the RVB feature nothing is created and no transaction is opened.
        If MdeBasicFunctions.HatRVB() = False Then Exit Sub

        ' Set once any colli palette was initialised in the first pass; if it stays False the
        ' second pass and the transaction are skipped.
        Dim lAbBeleg As Boolean = False
        ' Tracks whether a transaction is open, so that Catch and Finally roll back only when one
        ' exists and a committed transaction is never rolled back.
        Dim lTransactionRunning As Boolean = False
        Try
            For Each lPos As MdeBelegPosition In VorbereiteterMdeBeleg.MdePositionenAll
                If lPos.lPosType <> MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then Continue For
                For Each lPosRef As MdePositionReferenz In lPos.MdePosReferenzen
                    For Each lPosRefPal As MdePositionRefPal In lPosRef.MdePosRefPaletten
                        Try
                            Dim lVe As Long = 0
                            ' A failed parse leaves lVe at 0, so an empty, "0" or non-numeric
                            ' shipping unit is treated as not yet assigned; for example "12" gives
                            ' 12 and the entry is skipped as already palletised.
                            Long.TryParse(lPosRefPal.Versandeinheit, lVe)
                            If lVe > 0 Then Continue For
                            ' Only reference palettes that still carry collis need a new palette.
                            If lPosRefPal.MdePosRefPalCollis.Count = 0 Then Continue For

                            Debug.Print("Palette für Collis erzeugen...")
                            Dim lLP As New Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition
                            If lPos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then
                                ' For production and PPS resource-list positions only the storage
                                ' place handle is carried over into a fresh LagerPosition; every
                                ' other type takes the full storage position of the reference.
                                Select Case lPos.StuecklistenTyp
                                    Case MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypProduktion, MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypPpsRessourcenliste
                                        lLP.PlatzHandle = lPosRef.ToLagerPos().PlatzHandle
                                    Case Else
                                        lLP = lPosRef.ToLagerPos()
                                End Select
                            Else
                                lLP.PlatzHandle = lPosRef.ToLagerPos().PlatzHandle
                            End If

                            ' The created palette position is kept on the reference palette, where
                            ' the second pass reads its shipping unit, year and StID.
                            lPosRefPal.PalettePosition = PalettenManager.KommBelegManager.InitColliPalette(lPos.Artikelnummer, lPos.AuspraegungID, lPos.Mengeneinheit, CType(lPos.MengeArt, Renlarex.OfficeLine.Engine.ArtikelMengenart), lLP, Nothing)
                            lLP = Nothing

                            If lPosRefPal.PalettePosition IsNot Nothing Then
                                Debug.Print(String.Format("PalettePosition '{0}' wurde für Collis erzeugt", DirectCast(lPosRefPal.PalettePosition, Object).ToString))
                            End If
                            ' Raised only after InitColliPalette returned without an exception.
                            lAbBeleg = True
                        Catch ex As Exception
                            Dim s As String
                            ' The error prefix comes from the reference palette when it already
                            ' has a shipping unit text, otherwise from the position, so the
                            ' message points at the most specific known object; any failure aborts
                            ' the whole method.
                            If Not String.IsNullOrEmpty(lPosRefPal.Versandeinheit) Then
                                s = String.Format("{0} Palette initialisieren fehlgeschlagen. Grund: {1}", lPosRefPal.Errors.ParentErrorPrefix, ex.Message)
                            Else
                                s = String.Format("{0} Palette initialisieren fehlgeschlagen. Grund: {1}", lPos.Errors.ParentErrorPrefix, ex.Message)
                            End If
                            Debug.Print(s)
                            Throw New Renlarex.OfficeLine.Shared.OfficeLineException(s)
                        End Try
                    Next
                Next
            Next

            ' No colli palette was created, so no transaction is started and nothing is written
            ' back.
            If Not lAbBeleg Then Exit Sub

            ' The transaction spans ExecuteBeforeOL and the write-back loop; a failure anywhere up
            ' to the commit rolls it back.
            DirectCast(Me._man.MainDevice, Renlarex.OfficeLine.Data.GenericDevice).GenericConnection.BeginTransaction()
            lTransactionRunning = True
            ' ExecuteBeforeOL runs before both target and source palette collections are cleared.
            PalettenManager.ExecuteBeforeOL()
            Me.PalettenManager.PalettenZiel.Clear()
            Me.PalettenManager.PalettenQuell.Clear()
            For Each lPos As MdeBelegPosition In VorbereiteterMdeBeleg.MdePositionenAll
                If lPos.lPosType <> MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then Continue For
                For Each lPosRef As MdePositionReferenz In lPos.MdePosReferenzen
                    For Each lPosRefPal As MdePositionRefPal In lPosRef.MdePosRefPaletten
                        Try
                            Dim lVe As Long = 0
                            Long.TryParse(lPosRefPal.Versandeinheit, lVe)
                            If lVe > 0 Then Continue For
                            If lPosRefPal.MdePosRefPalCollis.Count = 0 Then Continue For
                            ' The second pass applies the same two filters and selects the same
                            ' entries, because the first pass did not change Versandeinheit; here
                            ' the real shipping unit, year and StID from the palette position are
                            ' copied back.
                            lPosRefPal.Versandeinheit = lPosRefPal.PalettePosition.Versandeinheit
                            lPosRefPal.Belegjahr = lPosRefPal.PalettePosition.Belegjahr
                            lPosRefPal.StID = lPosRefPal.PalettePosition.StID
                            Debug.Print(String.Format(String.Concat(lPos.Errors.ParentErrorPrefix, lPosRefPal.Errors.ParentErrorPrefix, "PalettePosition '{0}' wurde für Collis erzeugt/gespeichert"), CType(lPosRefPal.PalettePosition, Object).ToString))
                        Catch ex As Exception
                            Dim s As String
                            If Not String.IsNullOrEmpty(lPosRefPal.Versandeinheit) Then
                                s = String.Format("{0} Palette initialisieren fehlgeschlagen. Grund: {1}", lPosRefPal.Errors.ParentErrorPrefix, ex.Message)
                            Else
                                s = String.Format("{0} Palette initialisieren fehlgeschlagen. Grund: {1}", lPos.Errors.ParentErrorPrefix, ex.Message)
                            End If
                            Debug.Print(s)
                            Throw New Renlarex.OfficeLine.Shared.OfficeLineException(s)
                        End Try
                    Next
                Next
            Next
            ' Commit happens only after every entry was written back; the flag is reset so Finally
            ' does not roll back afterwards.
            If lTransactionRunning Then
                DirectCast(Me._man.MainDevice, Renlarex.OfficeLine.Data.GenericDevice).GenericConnection.CommitTransaction()
                lTransactionRunning = False
            End If
        Catch ex As Exception
            ' Any exception, including one from the commit, rolls back while the flag is still
            ' set, and is then rethrown unchanged.
            If lTransactionRunning Then
                DirectCast(Me._man.MainDevice, Renlarex.OfficeLine.Data.GenericDevice).GenericConnection.RollbackTransaction()
                lTransactionRunning = False
            End If
            Throw
        Finally
            ' Second guard that rolls back an open transaction on any exit path that skipped both
            ' the commit and the Catch.
            If lTransactionRunning Then
                DirectCast(Me._man.MainDevice, Renlarex.OfficeLine.Data.GenericDevice).GenericConnection.RollbackTransaction()
                lTransactionRunning = False
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Assigns article positions between start and end markers to intermediate picking target
    ''' palettes. Walking backwards, an end marker sets the current destination palette from its
    ''' first reference palette and the KommBelegManager's result palette; the article positions met
    ''' next are added to that KomBeleg as picked from their source palette; a start marker resets
    ''' the destination to Nothing. Article positions met with no current destination palette are
    ''' still added with a Nothing destination.
    ''' </summary>
    Private Sub prepareZwischenKommissionierung()

        ' KomBeleg
        Dim lCurrKomBelegPal As IPalette = Nothing
        ' End markers are collected here and removed only after the loop, so the indexed backward
        ' walk is not disturbed.
        Dim lZwischenKommissionierungEndPositions As New List(Of MdeBelegPosition)
        Dim lPositionen As MdePositionen = VorbereiteterMdeBeleg.MdePositionen

        ' Without any end marker there is no intermediate picking and the document is left
        ' unchanged.
        If Not lPositionen.Any(Function(x) x.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypKommissionierungEnde) Then Exit Sub

        ' Reverse order means an end marker is handled before the article positions it closes in
        ' document order.
        For lIndex As Integer = lPositionen.Count - 1 To 0 Step -1

            Dim lPos As MdeBelegPosition = lPositionen(lIndex)

            If lPos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypKommissionierungStart Then
                lCurrKomBelegPal = Nothing
            ElseIf lPos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypKommissionierungEnde Then
                ' An end marker at index 0 closes no positions; it is neither processed nor
                ' removed.
                If lIndex = 0 Then Continue For
                lZwischenKommissionierungEndPositions.Add(lPos)
                ' Guarantees a first reference palette exists, so the lookup on the next line
                ' cannot fail on an empty list.
                If lPos.MdePosReferenzen(0).MdePosRefPaletten.Count = 0 Then lPos.MdePosReferenzen(0).AddMdePositionPalette(String.Empty)
                Dim lPosRefPal As MdePositionRefPal = lPos.MdePosReferenzen(0).MdePosRefPaletten(0)
                ' A palette is looked up by shipping unit and year only when the end marker names
                ' one; otherwise Nothing is passed as destination.
                If Not String.IsNullOrEmpty(lPosRefPal.Versandeinheit) Then
                    lCurrKomBelegPal = PalettenManager.GetPalette(lPosRefPal.Versandeinheit, lPosRefPal.Belegjahr)
                Else
                    lCurrKomBelegPal = Nothing
                End If
                PalettenManager.KommBelegManager.SetDestinationPalette(lCurrKomBelegPal)

                ' The current palette is replaced by the KomBeleg's result palette, which is what
                ' the following article positions are added to.
                lCurrKomBelegPal = PalettenManager.KommBelegManager.CurrentKomBeleg.ResultPalette

                ' A result palette without a storage place takes the one recorded on the end
                ' marker.
                If lCurrKomBelegPal.LagerplatzID = 0 Then lCurrKomBelegPal.LagerplatzID = lPos.LagerplatzID
                ' The load carrier from the end marker is stored on the current KomBeleg's result
                ' palette only when one was entered.
                If lCurrKomBelegPal IsNot Nothing And Not String.IsNullOrEmpty(lPos.Ladungstraeger) Then
                    Dim rPalDP As IPalettenDataProvider = PalettenIntegrationFactory.CreatePalettenDataProvider
                    rPalDP.SetLadungstraeger(_man, PalettenManager.KommBelegManager.CurrentKomBeleg.ResultPalette, lPos.Ladungstraeger)
                End If

            ElseIf lPos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then
                ' Zuordnung auch bei Artikelnummer=""
                For Each lPR As MdePositionReferenz In lPos.MdePosReferenzen
                    ' References with a base quantity of 0 are not picked and get no target
                    ' palette.
                    If CDec(lPR.MengeBasis) = 0 Then Continue For
                    ' Reset for every reference, since the destination palette is the one in force
                    ' for the block in which the walk currently is.
                    PalettenManager.KommBelegManager.SetDestinationPalette(lCurrKomBelegPal)
                    Try
                        ' The parsed shipping unit below is not used further in this method.
                        Dim lChargen As New ChargenCollection(lPR.MdePosRefChargen.ToChargenEintragCollection)
                        Dim lVE As Long = 0
                        If lPR.MdePosRefPaletten.Count > 0 Then
                            If Long.TryParse(lPR.MdePosRefPaletten(0).PalettePosition.Versandeinheit, lVE) = False Then lVE = 0
                        End If
                        If lPR.MdePosRefPaletten.Count > 0 Then

                            ' When the source palette is in stock, its storage place becomes the
                            ' position's origin before AddPosition reads HerkunftsLPKennung.
                            If lPR.MdePosRefPaletten(0).PalettePosition.ParentPalette.IstInBestand Then lPos.HerkunftsLPKennung = lPR.MdePosRefPaletten(0).PalettePosition.ParentPalette.LagerplatzID
                            ' Adds the quantity, batches, serial numbers and collis to the current
                            ' KomBeleg, moving from the source palette position to the result
                            ' palette's storage place, and keeps the new target palette position.
                            Dim lPP As IPalettePosition = PalettenManager.KommBelegManager.AddPosition(lPos.Artikelnummer, lPos.AuspraegungID, lPR.Menge, lPos.Mengeneinheit, CType(lPos.MengeArt, Renlarex.OfficeLine.Engine.ArtikelMengenart), lPR.MengeBasis, lChargen, lPR.Seriennummern, lPR.MdePosRefPaletten(0).MdePosRefPalCollis.ToColliCollection, lPos.HerkunftsLPKennung, PalettenManager.KommBelegManager.CurrentKomBeleg.ResultPalette.LagerplatzID, lPR.MdePosRefPaletten(0).PalettePosition).ZielPalettePosition
                            ' Each source palette is collected once, identified by its
                            ' CollectionKey.
                            If Not Me.QuellPaletten.Contains(lPR.MdePosRefPaletten(0).Palette.CollectionKey) Then Me.QuellPaletten.Add(lPR.MdePosRefPaletten(0).Palette)
                            ' From here the reference palette points at the target position, no
                            ' longer at the source position.
                            lPR.MdePosRefPaletten(0).PalettePosition = lPP
                        Else
                            ' With no source palette the quantity is added without collis and
                            ' source position.
                            Dim lPP As IPalettePosition = PalettenManager.KommBelegManager.AddPosition(lPos.Artikelnummer, lPos.AuspraegungID, lPR.Menge, lPos.Mengeneinheit, CType(lPos.MengeArt, Renlarex.OfficeLine.Engine.ArtikelMengenart), lPR.MengeBasis, lChargen, lPR.Seriennummern, Nothing, lPos.HerkunftsLPKennung, PalettenManager.KommBelegManager.CurrentKomBeleg.ResultPalette.LagerplatzID, Nothing).ZielPalettePosition
                            ' A new reference palette entry with the target's shipping unit and
                            ' year is created to hold the target position.
                            Dim rPRP As MdePositionRefPal = lPR.AddMdePositionPalette(lPP.Versandeinheit, lPP.Belegjahr)
                            rPRP.PalettePosition = lPP
                        End If

                    Catch ex As Exception
                        Dim s As String = String.Format("MDE-Position {0}: Zielpalette initialisieren fehlgeschlagen. Grund: {1}", lPos.PosIndex, ex.Message)
                        Debug.Print(s)
                        Throw New Renlarex.OfficeLine.Shared.OfficeLineException(s)
                    End Try
                Next

                ' Positions with a destination palette take its storage place; for stock transfers
                ' (IstLagerumbuchung) it also becomes their origin place.
                If lCurrKomBelegPal IsNot Nothing Then
                    If _mdeBelegartHelper.BelegArt.IstLagerumbuchung Then lPos.HerkunftsLPKennung = lCurrKomBelegPal.LagerplatzID
                    lPos.LagerplatzID = lCurrKomBelegPal.LagerplatzID
                End If
            End If
        Next

        ' End markers leave the document only now; start markers and end markers at index 0 stay
        ' in it.
        For Each lPos As MdeBelegPosition In lZwischenKommissionierungEndPositions
            VorbereiteterMdeBeleg.MdePositionenAll.Remove(lPos)
        Next

        ' ZielPalettenSammlung neu bilden
        If PalettenManager Is Nothing Then Exit Sub

        ' ZielPaletten gets every KomBeleg's result palette, skipping keys it already holds.
        For Each rKomBeleg As IKomBeleg In PalettenManager.KommBelegManager.KomBelege
            If Not Me.ZielPaletten.Contains(rKomBeleg.ResultPalette.CollectionKey) Then
                Me.ZielPaletten.Add(rKomBeleg.ResultPalette)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs online picking and returns True on success or when the mode does not apply (no RVB or
    ''' mode Keine). Walking backwards, each end marker fixes the destination palette with its
    ''' weights, dimensions, layers and storage place, and prepares mixed-palette data whenever that
    ''' palette changes; article positions inside a Start/End block are then booked onto it by
    ''' prepareOnlineKommissionierungSub. On success the markers are removed, positions are merged
    ''' and target palettes are collected; a failure of either helper returns False, and exceptions
    ''' are logged to Errors and also return False.
    ''' </summary>
    Private Function prepareOnlineKommissionierung() As Boolean
        ' erstmal nur die ganzen Start/Endpositionen rauswerfen
        ' und falls nicht schon in Kommissionskopf vorher eine Pal zugeordnet wurde
        ' jetzt in Kommpositionen festlegen

        Dim vError As Boolean = False
        Try

            ' Entry trace; the Finally block prints the matching exit trace with result and error
            ' counts, also after the early returns.
            Debug.Print(String.Format("{0} Methode '{1}' aufgerufen.", Me._realMdeBeleg.Errors.ParentErrorPrefix, TypeName(Me) & "::prepareOnlineKommissionierung"))


            If Not MdeBasicFunctions.HatRVB Then Return True
            If _mdeBelegartHelper.BelegArt.OnlineKommissionierungModus = OnlineKommissionierungModus.Keine Then Return True


            Dim vPosition As MdeBelegPosition

            Dim vCurrPal As IPalette = Nothing
            Dim vOldKomBelegPal As IPalette = Nothing
            Dim vCurCharge As String = ""
            Dim vZiellagerplatz As Integer = 0

            Dim vInKommKopf As Boolean = False
            Dim vPositionen As MdePositionen = VorbereiteterMdeBeleg.MdePositionen
            ' Backward walk: an end marker opens a block for the article positions before it, and
            ' the start marker sets vInKommKopf, which skips positions up to the next end marker.
            For i As Integer = vPositionen.Count - 1 To 0 Step -1
                If vError Then Exit For
                vPosition = vPositionen(i)

                ' Start marker: clears the destination palette, load carrier and target storage
                ' place so they do not leak to positions outside the block.
                If vPosition.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypKommissionierungStart Then ' Start

                    vCurrPal = Nothing
                    vCurCharge = ""
                    vZiellagerplatz = 0
                    vInKommKopf = True

                ElseIf vPosition.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypKommissionierungEnde Then ' Ende

                    ' From here until the matching start marker, article positions belong to this
                    ' block.
                    vInKommKopf = False
                    Dim vPosRef As MdePositionReferenz = Nothing
                    Dim vPosRefPal As MdePositionRefPal = Nothing


                    ' A reference and a first reference palette are created when missing, so an
                    ' empty end marker still yields a destination; any failure here is reported
                    ' with the position index.
                    If vPosition.MdePosReferenzen.Count = 0 Then
                        vPosition.addMdePositionReferenz()
                    End If

                    Try
                        vPosRef = vPosition.MdePosReferenzen(0)
                        If vPosRef.MdePosRefPaletten.Count = 0 Then
                            vPosRef.AddMdePositionPalette(String.Empty)
                        End If
                        vPosRefPal = vPosRef.MdePosRefPaletten(0)
                    Catch ex As Exception
                        Dim s As String = String.Format("MDE-Position {0} enthält keine Palette. Fehler: {1}", vPosition.PosIndex, ex.Message)
                        Debug.Print(s)
                        Throw New Renlarex.OfficeLine.Shared.OfficeLineException(s)
                    End Try

                    ' "0" is treated like an empty shipping unit, meaning no preassigned palette.
                    If Not String.IsNullOrEmpty(vPosRefPal.Versandeinheit) AndAlso vPosRefPal.Versandeinheit <> "0" Then
                        vPosRef.ZielKomPalette = PalettenManager.GetPalette(vPosRefPal.Versandeinheit, vPosRefPal.Belegjahr)

                        vCurrPal = vPosRef.ZielKomPalette
                    Else
                        ' Without a preassigned palette the end marker's load carrier is kept for
                        ' the block and the target storage place comes from the document type
                        ' default, falling back to the marker's own place.
                        vCurrPal = Nothing
                        vCurCharge = vPosition.Ladungstraeger
                        vZiellagerplatz = MdeBelegarten.MdeBelegartDefaultZiellagerplatz(Me._man, vPosition.Parent.MdeBelegKennzeichen)
                        ' Example: default 0 and marker place 17 give 17; default 5 keeps 5
                        ' whatever the marker holds.
                        If vPosition.LagerplatzID > 0 And vZiellagerplatz <= 0 Then vZiellagerplatz = vPosition.LagerplatzID
                    End If
                    ' Nothing is passed when no palette was preassigned; the code then works with
                    ' CurrentKomBeleg.ResultPalette.
                    Me.PalettenManager.KommBelegManager.SetDestinationPalette(vCurrPal)
                    vCurrPal = Me.PalettenManager.KommBelegManager.CurrentKomBeleg.ResultPalette
                    ' Weights, dimensions and layer data from the end marker's reference palette
                    ' are applied to the result palette.
                    If vCurrPal IsNot Nothing Then
                        If vZiellagerplatz > 0 Then
                            vCurrPal.LagerplatzID = vZiellagerplatz
                        End If
                        vCurrPal.SetGewichte(vPosRefPal.Bruttogewicht, abaEnum.Gewichtsangaben.Bruttogewicht)
                        vCurrPal.SetGewichte(vPosRefPal.Nettogewicht, abaEnum.Gewichtsangaben.Nettogewicht)
                        vCurrPal.SetGewichte(vPosRefPal.Taragewicht, CType(abaEnum.Gewichtsangaben.Tara, abaEnum.Gewichtsangaben))
                        vCurrPal.SetLaengenmasse(vPosRefPal.Laenge, abaEnum.Massangaben.Laenge)
                        vCurrPal.SetLaengenmasse(vPosRefPal.Breite, abaEnum.Massangaben.Breite)
                        vCurrPal.SetLaengenmasse(vPosRefPal.Hoehe, CType(abaEnum.Massangaben.Hoehe, abaEnum.Massangaben))
                        vCurrPal.SetLagen(vPosRefPal.AnzahlLagen, CType(abaEnum.Lagenangaben.AnzahlLagen, abaEnum.Lagenangaben))
                        vCurrPal.SetLagen(vPosRefPal.AnzahlIEKartonProLage, CType(abaEnum.Lagenangaben.AnzahlIEKartonProLage, abaEnum.Lagenangaben))
                    End If
                    ' Compared by reference, so mixed-palette data is prepared once per change of
                    ' destination palette, not once per end marker.
                    If vCurrPal IsNot vOldKomBelegPal Then
                        vOldKomBelegPal = vCurrPal
                        If Not Me.prepareMischpaletteData(vCurrPal) Then
                            vError = True
                            Exit For
                        End If
                    End If

                Else ' Kommissionierungsposition

                    ' Positions outside a Start/End block in document order are skipped here.
                    If vInKommKopf Then Continue For ' Simulierte Komm, nur weitermachen wenn nicht in Kommkopf

                    ' With no destination palette the position is left as it is.
                    If vCurrPal Is Nothing Then Continue For ' Falls kein Ziel-Komm festgelegt wurde, keine besonderen aktionen
                    '--> Artikel aufbuchen
                    If Not Me.prepareOnlineKommissionierungSub(vPosition, vCurrPal) Then
                        vError = True
                        Exit For
                    End If
                    '--> Paletten
                    If vCurrPal IsNot Nothing And Not String.IsNullOrEmpty(vCurCharge) Then
                        ' The load carrier is set again for each article position in a block
                        ' without a preassigned palette.
                        Dim rLThelper As IPalettenDataProvider = PalettenIntegrationFactory.CreatePalettenDataProvider
                        rLThelper.SetLadungstraeger(Me._man, Me.PalettenManager.KommBelegManager.CurrentKomBeleg.ResultPalette, vCurCharge)
                    End If

                End If
            Next

            ' Markers are removed only on success; iterating backwards keeps the remaining indices
            ' valid during RemoveAt.
            If Not vError Then
                For i As Integer = VorbereiteterMdeBeleg.MdePositionenAll.Count - 1 To 0 Step -1
                    vPosition = VorbereiteterMdeBeleg.MdePositionenAll(i)
                    If vPosition.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypKommissionierungEnde Then
                        VorbereiteterMdeBeleg.MdePositionenAll.RemoveAt(i)
                    End If
                    If vPosition.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypKommissionierungStart Then
                        VorbereiteterMdeBeleg.MdePositionenAll.RemoveAt(i)
                    End If
                Next
            End If

            ' Kommissionierte Artikelposition jetzt anhand Lagerplatz gruppieren (Kann auch nachher erst passieren, weil diese 4 Felder eh Artkelposkennunendieden sind)
            If Not vError Then
                ' Article positions are merged by article, variant, origin place and target place.
                Dim vDic As New Dictionary(Of String, MdeBelegPosition)
                Dim vKEY As String
                Dim vAP As MdeBelegPosition
                For Each vPosition In VorbereiteterMdeBeleg.MdePositionen
                    ' Example: article 4711, variant 0, origin 3, place 9 gives "4711::0::3::9"; a
                    ' second position with the same key has its references added to the first one
                    ' seen.
                    vKEY = String.Format("{0}::{1}::{2}::{3}", vPosition.Artikelnummer, vPosition.AuspraegungID, vPosition.HerkunftsLPKennung, vPosition.LagerplatzID)
                    vAP = vPosition
                    If vDic.ContainsKey(vKEY) Then
                        vAP = vDic(vKEY)
                        For Each rMdePosRef As MdePositionReferenz In vPosition.MdePosReferenzen
                            AddMdePosRef(vAP, rMdePosRef, True)
                        Next
                    Else
                        vDic.Add(vKEY, vAP)
                    End If
                Next
                ' MdePositionenAll is rebuilt only from the merged positions kept in the
                ' dictionary.
                VorbereiteterMdeBeleg.MdePositionenAll.Clear()
                For Each vPosition In vDic.Values
                    VorbereiteterMdeBeleg.MdePositionenAll.Add(vPosition)
                Next
            End If

            ' Zielpaletten neu kopieren
            ' Neue Zielpal waren die Result der KommBelege
            If Not vError Then
                ' Each KomBeleg's result palette is a new target palette and is added to
                ' ZielPaletten once by CollectionKey.
                For Each rKomBeleg As IKomBeleg In PalettenManager.KommBelegManager.KomBelege
                    vOldKomBelegPal = rKomBeleg.ResultPalette
                    If Not Me.ZielPaletten.Contains(vOldKomBelegPal.CollectionKey) Then
                        Me.ZielPaletten.Add(vOldKomBelegPal)
                    End If
                Next
            End If

            ' False when either prepareMischpaletteData or prepareOnlineKommissionierungSub
            ' reported a failure.
            Return Not vError
        Catch ex As Exception
            ' Set so that the exit trace in Finally reports failure for logged exceptions as well.
            vError = True
            Integration.Tools.LogError(ex, Errors)
            Return False
        Finally
            ' Printed on every exit, including the early True returns, with the current error and
            ' warning counts.
            Debug.Print(String.Format("{0} Methode '{1}' mit '{2}' beendet. ({3} Fehler, {4} Warnungen)", Me._realMdeBeleg.Errors.ParentErrorPrefix, TypeName(Me) & "::prepareOnlineKommissionierung", Not vError, Me.Errors.NumberOfErrors, Me.Errors.NumberOfWarnings))
        End Try
    End Function

End Class
