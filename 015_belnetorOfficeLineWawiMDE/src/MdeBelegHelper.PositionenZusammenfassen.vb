' Checks and merges the positions of an MDE document before it is booked. The validators walk the
' prepared document's positions and check that reference quantities add up to each position's base
' quantity, and that bill-of-material heads and children carry quantities and factors; each
' failure is logged with error code 5400. PositionenZusammenfassen groups the positions of
' _realMdeBeleg into _vorbereiteterMdeBeleg under a key built from article, texts, unit and
' storage location, and adds up quantities down through references, batches, serial numbers and
' pallets. The pallet helpers walk MdePositionenAll backwards, so a pallet or end marker is met
' before the article positions listed ahead of it. InitializePaletten loads pallet objects from
' PalettenManager and aligns the positions' storage locations with them.
Option Explicit On
Option Strict Off

Imports belnetor.OfficeLine.Integration
Imports Renlarex.OfficeLine.Engine
Imports System.Text
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports System.Linq
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports belnetor.OfficeLine.Integration.Paletten
Partial Public Class MdeBelegHelper

#Region "members"

#End Region 'member

#Region "private functions"
    ''' <summary>
    ''' Returns True only if every article position of the prepared document passes. It records all
    ''' failures instead of stopping at the first, so one run reports every faulty position. Plain
    ''' positions get the reference-sum check here, and bill-of-material heads are handed to
    ''' validateStuecklistenPos. Any exception is logged into Errors and the result is False.
    ''' </summary>
    Private Function validateStuecklisten() As Boolean
        Dim bIsValid As Boolean = True

        Try
            Debug.Print(String.Format("{0} Methode '{1}' aufgerufen. ", VorbereiteterMdeBeleg.Errors.ParentErrorPrefix, TypeName(Me) & "::validateStuecklisten"))
            For Each oMdePos As MdeBelegPosition In VorbereiteterMdeBeleg.MdePositionen
                'damit Stücklisten funktionieren, die mit Nichtartikel beginnen!!
                If Not oMdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then
                    Continue For
                End If
                If oMdePos.StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypKeineStueckliste Then
                    Debug.Print(String.Format("{0} keine Stueckliste", oMdePos.Errors.ParentErrorPrefix))
                    ' Positions without references are not checked. Example: MengeBasis 10 with
                    ' references of 4 and 6 passes; references of 4 and 5 fail with an error
                    ' naming 10 and 9.
                    If oMdePos.MdePosReferenzen.Count > 0 Then
                        'Prüfung ob auf Refenereben die Mengenaufteilung passt
                        Dim dMengeSumRef As Decimal = Decimal.Zero
                        For Each oMdePosRef As MdePositionReferenz In oMdePos.MdePosReferenzen
                            dMengeSumRef += oMdePosRef.MengeBasis
                        Next
                        ' The decimals are compared exactly, with no tolerance, so any rounding
                        ' difference in the split counts as a mismatch.
                        If dMengeSumRef <> oMdePos.MengeBasis Then
                            bIsValid = False
                            Debug.Print(String.Format("{0} Die Menge der MDE-Position ({1}) entspricht nicht der Mengenaufteilung der MDE-Positionsreferenzen ({2}).", oMdePos.Errors.ParentErrorPrefix, oMdePos.MengeBasis, dMengeSumRef))
                            Errors.AppendError(5400, String.Format("{0} Die Menge der MDE-Position ({1}) entspricht nicht der Mengenaufteilung der MDE-Positionsreferenzen ({2}).", oMdePos.Errors.ParentErrorPrefix, oMdePos.MengeBasis, dMengeSumRef))
                        End If
                    End If
                Else

                    ' The recursive check repeats the reference-sum rule for the head, so heads
                    ' are not checked twice here.
                    If validateStuecklistenPos(oMdePos) = False Then
                        bIsValid = False
                    End If
                End If
            Next
            Return bIsValid
        Catch ex As Exception
            LogError(ex, Errors)
            Return False
        Finally
            Debug.Print(String.Format("{0} Methode '{1}' mit '{2}' beendet. ({3} Fehler, {4} Warnungen)", VorbereiteterMdeBeleg.Errors.ParentErrorPrefix, TypeName(Me) & "::validateStuecklisten", bIsValid, Errors.NumberOfErrors, Errors.NumberOfWarnings))
        End Try
    End Function

    ''' <summary>
    ''' Validates one bill-of-material head and its children, recursing into every child that is
    ''' itself a list, so the depth of recursion follows the nesting of Stueckliste. The
    ''' ArgumentNullException is thrown before the Try, so it reaches the caller, where
    ''' validateStuecklisten logs it. Failures from all levels are appended to the same Errors and
    ''' turn the result to False.
    ''' </summary>
    Private Function validateStuecklistenPos(ByVal mdePos As MdeBelegPosition) As Boolean
        Dim bIsValid As Boolean = True
        If mdePos Is Nothing Then
            Throw New ArgumentNullException("mdePos")
        End If
        Try
            ' Both callers in this file pass only heads, so this branch is a guard for other
            ' callers.
            If mdePos.StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypKeineStueckliste Then
                Debug.Print(String.Format("{0} keine Stueckliste (Stuecklistentyp {1})", mdePos.Errors.ParentErrorPrefix, mdePos.StuecklistenTyp))
                Return True
            End If


            ' Children that are plain positions are only logged; nested heads get the full check
            ' through recursion.
            For Each oMdePos As MdeBelegPosition In mdePos.Stueckliste
                If oMdePos.StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypKeineStueckliste Then
                    Debug.Print(String.Format("{0} keine Stueckliste", oMdePos.Errors.ParentErrorPrefix))
                Else

                    If validateStuecklistenPos(oMdePos) = False Then
                        bIsValid = False
                    End If
                End If

                ' Only production and trade lists require a factor. A child with a positive
                ' MdeBelPosStID and MengeFaktor 0 fails; children with MdeBelPosStID 0 and
                ' children of PPS resource lists are not checked.
                If mdePos.StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypProduktion Or mdePos.StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypHandel Then
                    If oMdePos.MdeBelPosStID > 0 And oMdePos.MengeFaktor = 0 Then
                        bIsValid = False
                        Debug.Print(String.Format("{0} Der Mengenfaktor des Stücklistenelemets wurde nicht angegeben.", oMdePos.Errors.ParentErrorPrefix))
                        Errors.AppendError(5400, String.Format("{0} Der Mengenfaktor des Stücklistenelemets wurde nicht angegeben.", oMdePos.Errors.ParentErrorPrefix))
                    End If
                End If
            Next

            ' Same rule as for plain positions: the references of the head must add up exactly to
            ' its MengeBasis.
            If (mdePos.MdePosReferenzen.Count > 0) Then
                'Prüfung ob auf Refenereben die Mengenaufteilung passt
                Dim dMengeSumRef As Decimal = Decimal.Zero
                For Each oMdePosRef As MdePositionReferenz In mdePos.MdePosReferenzen
                    dMengeSumRef += oMdePosRef.MengeBasis
                Next
                If dMengeSumRef <> mdePos.MengeBasis Then
                    bIsValid = False
                    Debug.Print(String.Format("{0} Die Menge der MDE-Position ({1}) entspricht nicht der Mengenaufteilung der MDE-Positionsreferenzen ({2}).", mdePos.Errors.ParentErrorPrefix, mdePos.MengeBasis, dMengeSumRef))
                    Errors.AppendError(5400, String.Format("{0} Die Menge der MDE-Position ({1}) entspricht nicht der Mengenaufteilung der MDE-Positionsreferenzen ({2}).", mdePos.Errors.ParentErrorPrefix, mdePos.MengeBasis, dMengeSumRef))
                End If
            End If

            ' Production and trade heads must have a non-zero MengeBasis; PPS resource lists and
            ' other types only pass through.
            Select Case mdePos.StuecklistenTyp
                Case MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypKeineStueckliste
                    Debug.Print(String.Format("{0} keine Stueckliste", mdePos.Errors.ParentErrorPrefix))
                Case MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypPpsRessourcenliste
                Case MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypProduktion
                    If mdePos.MengeBasis = 0 Then
                        bIsValid = False
                        Debug.Print(String.Format("{0} Für das Hauptelement einer Produktionsstückliste ist Menge 0 nicht zulässig.", mdePos.Errors.ParentErrorPrefix))
                        Errors.AppendError(5400, String.Format("{0} Für das Hauptelement einer Produktionsstückliste ist Menge 0 nicht zulässig.", mdePos.Errors.ParentErrorPrefix))
                    End If
                Case MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypHandel
                    If mdePos.MengeBasis = 0 Then
                        bIsValid = False
                        Debug.Print(String.Format("{0} Für das Hauptelement einer Handelsstückliste ist Menge 0 nicht zulässig.", mdePos.Errors.ParentErrorPrefix))
                        Errors.AppendError(5400, String.Format("{0} Für das Hauptelement einer Handelsstückliste ist Menge 0 nicht zulässig.", mdePos.Errors.ParentErrorPrefix))
                    End If
                Case Else
                    Debug.Print(String.Format("{0} anderer Stuecklistentyp", mdePos.Errors.ParentErrorPrefix))
            End Select
            Return bIsValid
        Catch ex As Exception
            ' Errors raised by a child also end here, so one failing child makes the whole head
            ' invalid.
            LogError(ex, Errors)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Chooses one storage location for the whole document. Outgoing documents (istVk) use the
    ''' configured removal method and incoming ones the storage method. Value 10 takes the main
    ''' outgoing or incoming location from LagerFunctions, and value 20 takes the location of the
    ''' first article position. With any other value the id stays 0 and no position is changed.
    ''' </summary>
    Private Sub WarenlagerZuweisen(ByVal istVk As Boolean)
        Dim lLpId As Integer = 0

        ' Built with the document date and year; only method 10 uses it.
        Dim lFunctions As New LagerFunctions(_man, VorbereiteterMdeBeleg.Belegdatum, VorbereiteterMdeBeleg.Belegjahr)
        If istVk = True Then   ' VK in Abhängigkeit von der Konfiguration ins Lager einlagern
            If _man.PropertyManager.PropertiesAllUsers.LagerwirtschaftAuslagerungsmethode = 10 Then ' Einfache Auslagerung, es wird auf den HauptWarenausgangslagerplatz eingelagert
                lLpId = lFunctions.HauptWarenausgangsLagerplatz() 'HauptWarenausgangsLagerplatz befüllen
            ElseIf _man.PropertyManager.PropertiesAllUsers.LagerwirtschaftAuslagerungsmethode = 20 Then  'auf den Entnahmeplatz der ersten Artikelposition wird eingelagert
                Dim oErsteArtPos As MdeBelegPosition = VorbereiteterMdeBeleg.MdePositionen.FirstOrDefault(Function(x) x.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel)
                ' Without any article position the id stays 0, so nothing is reassigned.
                If oErsteArtPos IsNot Nothing Then lLpId = oErsteArtPos.LagerplatzID
            End If
        Else 'WEinlagerung
            If _man.PropertyManager.PropertiesAllUsers.LagerwirtschaftEinlagerungsmethode = 10 Then
                lLpId = lFunctions.HauptWareneingangsLagerplatz()  '' hauptwareneigangslagerplatz befüllen
            ElseIf _man.PropertyManager.PropertiesAllUsers.LagerwirtschaftEinlagerungsmethode = 20 Then
                Dim oErsteArtPos As MdeBelegPosition = VorbereiteterMdeBeleg.MdePositionen.FirstOrDefault(Function(x) x.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel)
                If oErsteArtPos IsNot Nothing Then lLpId = oErsteArtPos.LagerplatzID
            End If

        End If
        lFunctions = Nothing
        ' Only positions that already have a location are moved; positions with 0 keep 0. The
        ' chosen id is also stored as "belnetorLagerplatzBeleg" on the document.
        If lLpId > 0 Then
            VorbereiteterMdeBeleg.GarritixProperties.IntegerValues("belnetorLagerplatzBeleg") = lLpId
            For Each oPos As MdeBelegPosition In VorbereiteterMdeBeleg.MdePositionen
                If oPos.LagerplatzID > 0 And Not oPos.LagerplatzID = lLpId Then
                    oPos.LagerplatzID = lLpId
                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' Builds the grouping key for a position. Pallet positions get "Pal:" plus the shipping unit
    ''' of the first pallet of their first reference, or that pallet's MdeBelPosId when the unit is
    ''' empty. Article positions get article number, variant and StID, for example "A100:3:0", plus
    ''' ":unit:year" of the first pallet of the first reference if there is one. All other types get
    ''' the empty string. A pallet or article position must have at least one reference, and a
    ''' pallet position also at least one pallet, or the index access throws.
    ''' </summary>
    Private Function getPositionKey(ByVal mdePos As MdeBelegPosition) As String
        Dim strKey As String

        If mdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypPalette Then
            With mdePos.MdePosReferenzen(0).MdePosRefPaletten(0)
                If String.IsNullOrEmpty(.Versandeinheit) = True Then
                    strKey = String.Format("Pal:{0}", .MdeBelPosId)
                Else
                    strKey = String.Format("Pal:{0}", .Versandeinheit)
                End If
            End With
        ElseIf mdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then
            Dim sbKey As StringBuilder

            sbKey = New StringBuilder()
            With mdePos
                sbKey.AppendFormat("{0}:{1}", .Artikelnummer, .AuspraegungID)
                sbKey.AppendFormat(":{0}", .MdeBelPosStID)
                If .MdePosReferenzen(0).MdePosRefPaletten.Count > 0 Then
                    With .MdePosReferenzen(0).MdePosRefPaletten(0)
                        sbKey.AppendFormat(":{0}:{1}", .Versandeinheit, .Belegjahr)
                    End With
                End If
            End With
            strKey = sbKey.ToString
        Else
            strKey = ""
        End If
        Return strKey
    End Function

    ''' <summary>
    ''' Walks MdePositionenAll from the end and registers the first position found for each key in a
    ''' local dictionary. A pallet position sets the current pallet key, which is then put in front
    ''' of the keys of the article positions listed before it.
    ''' </summary>
    Private Sub PositionenZusammenfassen_new()
        Dim mdePosIndex As New Dictionary(Of String, MdeBelegPosition)
        Dim strPalKey As String = ""
        Dim strKey As String = ""
        Dim bResetPalChanged As Boolean

        For intPosCount As Integer = VorbereiteterMdeBeleg.MdePositionenAll.Count - 1 To 0 Step -1
            Dim oMdePos As MdeBelegPosition = VorbereiteterMdeBeleg.MdePositionenAll(intPosCount)
            If oMdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypPalette Then

                '   Ende letzter Pal (rein von hinten gesehen)
                '   Pal aufnehmen
                strPalKey = getPositionKey(oMdePos)
                If intPosCount > 0 Then
                    ' Remembers whether the position just before the pallet has no location; only
                    ' then can a later article end the pallet's range.
                    bResetPalChanged = VorbereiteterMdeBeleg.MdePositionenAll(intPosCount - 1).LagerplatzID = 0
                End If
            Else
                If oMdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then
                    '   Ende letzter Artikel (rein von hinten gesehen)
                    '   ab hier Paletten-Key in Artikel-Key übergehen
                    '   und Artikel aufnehmen
                    If bResetPalChanged And oMdePos.LagerplatzID <> 0 Then
                        strPalKey = ""
                        bResetPalChanged = False
                    End If

                    If Not String.IsNullOrEmpty(strPalKey) Then
                        strKey = String.Format("{0}:{1}", strPalKey, getPositionKey(oMdePos))
                    Else
                        strKey = getPositionKey(oMdePos)
                    End If
                End If
                ' Positions that are neither pallets nor articles do not build a new key, so they
                ' are looked up under the last key built, or the empty string before any.
                If mdePosIndex.ContainsKey(strKey) Then
                    Dim oRealMdePos As MdeBelegPosition = mdePosIndex(strKey)
                Else
                    mdePosIndex.Add(strKey, oMdePos)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Merges the positions of _realMdeBeleg into _vorbereiteterMdeBeleg. Each source position is
    ''' matched by a key of article number, variant, both texts, unit, quantity kind and storage
    ''' location. A missing match is created as a copy, and the quantities are then added. Example:
    ''' two scans of article A100 with the same texts, unit and kind at location 12, with quantities
    ''' 2 and 5, become one position with Menge 7. References, batches, serial numbers and pallets
    ''' are merged the same way below the position.
    ''' </summary>
    Private Sub PositionenZusammenfassen()


        For Each oMdePos As MdeBelegPosition In _realMdeBeleg.MdePositionen
            Dim strPreviousKey As String = ""
            Dim oNewMdePos As MdeBelegPosition
            Dim iLpId As Integer
            'Erst den KEy bilden
            strPreviousKey = oMdePos.Artikelnummer & ":" & oMdePos.AuspraegungID
            strPreviousKey = strPreviousKey & ":" & oMdePos.Bezeichnung1
            strPreviousKey = strPreviousKey & ":" & oMdePos.Bezeichnung2
            strPreviousKey = strPreviousKey & ":" & oMdePos.Mengeneinheit
            strPreviousKey = strPreviousKey & ":" & oMdePos.MengeArt
            'LagerwirtschaftAuslagerungsmethode : 10(Einfach), 20(PickListe). (s. LagerplatzProze.MdeDataDic in BelegEngine)
            'LagerwirtschaftEinlagerungsmethode: 10(Einfach), 20(PickListe). (s. BelegEngine.BestandbuchungErzeugen)
            iLpId = 0
            ' LagerbuchungWirkung -1 and 0 both count as outgoing.
            Dim bIstVk As Boolean = _mdeBelegartHelper.LagerbuchungWirkung = -1 Or _mdeBelegartHelper.LagerbuchungWirkung = 0
            Dim bIstWE As Boolean = _mdeBelegartHelper.LagerbuchungWirkung = 1

            If bIstVk = True Then   ' Vk
                ' For outgoing documents, the location comes from the pallets when they all agree;
                ' otherwise iLpId stays 0.
                If mbGetLagerplatzIDPaletten(_realMdeBeleg, oMdePos, iLpId) Then
                    '   Wenn Paletten da sind, wurde die Lagerwirtschaft bereits in mbGetLagerplatzIDPaletten durchgeführt
                Else
                    '   Sonst Lagerplatz übernehmen
                End If
            End If

            If iLpId > 0 Then
            Else
                ' Without a pallet location, stock-movement document types use the source location
                ' HerkunftsLPKennung and all others use LagerplatzID.
                If MdeBelegarten.MdeBelegartIstLagerbewegung(_man, _realMdeBeleg.MdeBelegKennzeichen) Then
                    iLpId = oMdePos.HerkunftsLPKennung
                Else
                    iLpId = oMdePos.LagerplatzID
                End If

            End If
            ' Because the location is part of the key, the same article at two locations stays two
            ' positions.
            strPreviousKey = strPreviousKey & ":" & iLpId
            'Vorbereiteten Mde-Beleg anlegen, falls er noch nicht existiert
            oNewMdePos = _vorbereiteterMdeBeleg.MdePositionen.Item(strPreviousKey)
            If oNewMdePos Is Nothing Then
                oNewMdePos = New MdeBelegPosition()
                oNewMdePos.Initialize(_man)
                oNewMdePos.CopyValues(oMdePos, False, False)
                oNewMdePos.Parent = VorbereiteterMdeBeleg
                ' The new position gets the same key that the Item lookup above uses.
                oNewMdePos.CollectionKey = strPreviousKey
                _vorbereiteterMdeBeleg.MdePositionen.AddItem(oNewMdePos)
                'Reset auf 0 sonst läuft die Mengenaddition falsch.
                oNewMdePos.Menge = Decimal.Zero
                oNewMdePos.MengeBasis = Decimal.Zero
            End If
            'Mengen und Preise addieren
            oNewMdePos.Menge = oNewMdePos.Menge + oMdePos.Menge
            oNewMdePos.MengeBasis = oNewMdePos.MengeBasis + oMdePos.MengeBasis

            'Referenzen
            For Each oMdePosRef As MdePositionReferenz In oMdePos.MdePosReferenzen
                Dim oNewMdePosRef As MdePositionReferenz
                ' References are merged by the referenced position id, plus the first pallet's
                ' text when the reference has pallets, so the same source line on different
                ' pallets stays separate.
                strPreviousKey = oMdePosRef.ReferenzBelPosId
                If oMdePosRef.MdePosRefPaletten.Count > 0 Then
                    strPreviousKey = String.Format("{0}:{1}", strPreviousKey, oMdePosRef.MdePosRefPaletten(0).ToPalettenString)
                End If
                oNewMdePosRef = oNewMdePos.MdePosReferenzen.Item(strPreviousKey)
                If oNewMdePosRef Is Nothing Then
                    oNewMdePosRef = New MdePositionReferenz()
                    oNewMdePosRef.Initialize(_man)
                    oNewMdePosRef.CopyValues(oMdePosRef, False, False)
                    oNewMdePosRef.Parent = oNewMdePos
                    oNewMdePos.MdePosReferenzen.Add(oNewMdePosRef)
                    oNewMdePosRef.Menge = Decimal.Zero
                    oNewMdePosRef.MengeBasis = Decimal.Zero
                End If
                oNewMdePosRef.Menge = oNewMdePosRef.Menge + oMdePosRef.Menge
                oNewMdePosRef.MengeBasis = oNewMdePosRef.MengeBasis + oMdePosRef.MengeBasis

                'Chargen
                Dim oMdePosRefChargeOrgin As MdePositionRefCh
                Dim oNewMdePosRef_MdePosRefChargen As MdePositionRefCh
                For Each oMdePosRefChargeOrgin In oMdePosRef.MdePosRefChargen
                    ' Batches are merged by batch number; a new batch is copied from the source
                    ' and reset to 0 before its quantity is added.
                    oNewMdePosRef_MdePosRefChargen = oNewMdePosRef.MdePosRefChargen.Item(oMdePosRefChargeOrgin.Charge)
                    If oNewMdePosRef_MdePosRefChargen Is Nothing Then
                        oNewMdePosRef_MdePosRefChargen = oNewMdePosRef.AddMdePositionCharge(oMdePosRefChargeOrgin.Charge)
                        oNewMdePosRef_MdePosRefChargen.CopyValues(oMdePosRefChargeOrgin, False)
                        oNewMdePosRef_MdePosRefChargen.Menge = Decimal.Zero
                    End If
                    oNewMdePosRef_MdePosRefChargen.Menge = oNewMdePosRef_MdePosRefChargen.Menge + oMdePosRefChargeOrgin.Menge
                Next
                'Seriennummer
                Dim oMdePosRefSnOrgin As MdePositionRefSn
                Dim oNewMdePosRef_MdePosRefSeriennummern As MdePositionRefSn
                For Each oMdePosRefSnOrgin In oMdePosRef.MdePosRefSeriennummern
                    ' Each source serial number is added to the merged reference by its number
                    ' alone; no other values are copied.
                    oNewMdePosRef_MdePosRefSeriennummern = oNewMdePosRef.AddMdePositionSeriennummer(oMdePosRefSnOrgin.Seriennummer)
                Next

                '   Paletten
                Dim oMdePosRefPalOrgin As MdePositionRefPal
                Dim oNewMdePosRef_MdePosRefPaletten As MdePositionRefPal
                For Each oMdePosRefPalOrgin In oMdePosRef.MdePosRefPaletten
                    ' Pallets are merged by shipping unit and year, for example "V1:year", and
                    ' their quantities and base quantities are added.
                    strPreviousKey = String.Format("{0}:{1}", oMdePosRefPalOrgin.Versandeinheit, oMdePosRefPalOrgin.Belegjahr)
                    oNewMdePosRef_MdePosRefPaletten = oNewMdePosRef.MdePosRefPaletten.Item(strPreviousKey)
                    If oNewMdePosRef_MdePosRefPaletten Is Nothing Then
                        oNewMdePosRef_MdePosRefPaletten = New MdePositionRefPal
                        oNewMdePosRef_MdePosRefPaletten.Initialize(_man)
                        oNewMdePosRef_MdePosRefPaletten.CopyValues(oMdePosRefPalOrgin, True, False)
                        oNewMdePosRef_MdePosRefPaletten.Parent = oNewMdePosRef
                        oNewMdePosRef.MdePosRefPaletten.Add(oNewMdePosRef_MdePosRefPaletten)
                        oNewMdePosRef_MdePosRefPaletten.Menge = Decimal.Zero
                        oNewMdePosRef_MdePosRefPaletten.MengeBasis = Decimal.Zero
                    End If
                    oNewMdePosRef_MdePosRefPaletten.Menge = oNewMdePosRef_MdePosRefPaletten.Menge + oMdePosRefPalOrgin.Menge
                    oNewMdePosRef_MdePosRefPaletten.MengeBasis = oNewMdePosRef_MdePosRefPaletten.MengeBasis + oMdePosRefPalOrgin.MengeBasis
                Next
            Next

        Next
    End Sub

    ''' <summary>
    ''' Looks up every pallet of every reference in _paletten under "unit:year" and collects their
    ''' positive storage locations. If all of these are equal, it sets lPlatzID to that location and
    ''' returns True. At the first differing location it returns False and leaves lPlatzID
    ''' unchanged. Example: pallets at 12, 0 and 12 give True and 12; pallets at 12 and 15 give
    ''' False. With no pallets, or none with a location, it returns True and sets lPlatzID to 0.
    ''' After an exception is logged, the function returns False, the Boolean default.
    ''' </summary>
    Private Function mbGetLagerplatzIDPaletten(ByVal oMdeBeleg As MdeBeleg, ByVal oMdePos As MdeBelegPosition, ByRef lPlatzID As Integer) As Boolean
        Try
            Dim bLagerwechsel As Boolean = False
            Dim lLoopPlatzID As Integer = 0
            Dim lStartLagerplatz As Integer = 0
            For Each oMdePosRef As MdePositionReferenz In oMdePos.MdePosReferenzen
                ' Exit For inside the inner loop leaves only that loop, so the flag is checked
                ' again to stop the outer loop as well.
                If bLagerwechsel Then Exit For
                For Each oMdePosRefPal As MdePositionRefPal In oMdePosRef.MdePosRefPaletten
                    If bLagerwechsel Then Exit For
                    lLoopPlatzID = 0
                    Dim obj As IPalette = _paletten(oMdePosRefPal.Versandeinheit & ":" & CInt(oMdePosRefPal.Belegjahr))
                    lLoopPlatzID = obj.LagerplatzID
                    If lLoopPlatzID > 0 Then
                        If lStartLagerplatz = 0 Then
                            lStartLagerplatz = lLoopPlatzID
                        Else
                            If Not lStartLagerplatz = lLoopPlatzID Then
                                bLagerwechsel = True
                                Exit For
                            End If
                        End If

                    End If
                Next
            Next

            If bLagerwechsel = False Then
                lPlatzID = lStartLagerplatz
            End If
            Return Not (bLagerwechsel)
        Catch ex As Exception
            LogError(ex, Errors)
        End Try
    End Function
    ''' <summary>
    ''' Walks the positions from the end and stores in each article position's ParametersBag, under
    ''' "PalettePos", the pallet reference of the nearest pallet or end-marker position that follows
    ''' it in the list. It does nothing unless HatRVB returns True. A marker at index 0 has no
    ''' articles before it and is skipped.
    ''' </summary>
    Public Shared Sub AssignPositionenTypePaletten(ByVal mdeBeleg As MdeBeleg)
        If HatRVB() = False Then
        Else
            Dim bIsPaketStart As Boolean = False
            Dim oMdePosUp As MdePositionRefPal = Nothing
            For intPosCount As Integer = mdeBeleg.MdePositionenAll.Count - 1 To 0 Step -1

                Dim oMdePos As MdeBelegPosition = mdeBeleg.MdePositionenAll(intPosCount)
                If oMdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypPalette Or oMdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypKommissionierungEnde Then

                    'Das ist also bereits die Ende-Markierung oder eine Palette
                    If intPosCount = 0 Then
                        Continue For
                    End If
                    ' Makes sure the marker has a pallet reference, adding an empty one with 0 if
                    ' needed, so the articles always get an object. Its first reference must
                    ' exist.
                    If oMdePos.MdePosReferenzen(0).MdePosRefPaletten.Count = 0 Then
                        oMdePos.MdePosReferenzen(0).AddMdePositionPalette("", 0)
                    End If
                    oMdePosUp = oMdePos.MdePosReferenzen(0).MdePosRefPaletten(0)
                    ' Example: in [article LP 5, article LP 0, pallet], the position before the
                    ' pallet has LP 0, so the LP 0 article gets the pallet, and the LP 5 article
                    ' ends the range and gets none. If the position before the marker has a
                    ' location, every earlier article up to the next marker gets the pallet.
                    bIsPaketStart = mdeBeleg.MdePositionenAll(intPosCount - 1).LagerplatzID = 0
                ElseIf oMdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then


                    If bIsPaketStart And Not (oMdePosUp Is Nothing) Then
                        bIsPaketStart = oMdePos.LagerplatzID = 0
                        If bIsPaketStart = False Then
                            oMdePosUp = Nothing
                        End If
                    End If
                    'Die Paletten zu der Artikelposition liefern
                    If Not (oMdePosUp Is Nothing) Then
                        oMdePos.ParametersBag.ObjectValues("PalettePos") = oMdePosUp
                    End If

                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Connects every pallet reference of the prepared document to its pallet data from
    ''' PalettenManager, and does nothing unless HatRVB returns True. The two preparation calls run
    ''' first, before any pallet is loaded.
    ''' </summary>
    Public Sub InitializePaletten()
        If HatRVB() = False Then
            Exit Sub
        End If
        Try
            PrepareEmptyPalettenPositionen()
            ProduceColliPaletten()

            'Loopen über alle Paletten für die Position
            For Each oMdePos As MdeBelegPosition In VorbereiteterMdeBeleg.MdePositionenAll
                For Each oMdePosRef As MdePositionReferenz In oMdePos.MdePosReferenzen

                    For Each oMdePosRefPal As MdePositionRefPal In oMdePosRef.MdePosRefPaletten
                        'Zu der Palette die Paletten Fetchen und setzen
                        Try
                            Dim lValue As Long = 0
                            ' When the unit is empty or not a number, TryParse leaves lValue at 0,
                            ' so pallet and end-marker positions without a numeric unit are
                            ' skipped.
                            Long.TryParse(oMdePosRefPal.Versandeinheit, lValue)
                            If (oMdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypKommissionierungEnde Or oMdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypPalette) Then
                                If lValue > 0 Then
                                    oMdePosRefPal.Palette = PalettenManager.GetPalette(oMdePosRefPal.Versandeinheit, oMdePosRefPal.Belegjahr)
                                Else
                                    Continue For
                                End If
                            Else
                                ' Positions of other types load their pallet position by unit,
                                ' year and StID instead of the pallet itself.
                                oMdePosRefPal.PalettePosition = PalettenManager.GetPalettePos(oMdePosRefPal.Versandeinheit, oMdePosRefPal.Belegjahr, oMdePosRefPal.StID)
                            End If

                            ' Outgoing pallets move a position's LagerplatzID to the pallet's
                            ' location; incoming ones move HerkunftsLPKennung. A location of 0 is
                            ' never overwritten.
                            If PalettenManager.BehaviorConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.Vk Then
                                If oMdePos.LagerplatzID <> 0 And Not oMdePos.LagerplatzID = oMdePosRefPal.Palette.LagerplatzID Then
                                    oMdePos.LagerplatzID = oMdePosRefPal.Palette.LagerplatzID
                                End If
                            ElseIf PalettenManager.BehaviorConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.We Then
                                If oMdePos.HerkunftsLPKennung <> 0 And Not oMdePos.HerkunftsLPKennung = oMdePosRefPal.Palette.LagerplatzID Then
                                    oMdePos.HerkunftsLPKennung = oMdePosRefPal.Palette.LagerplatzID
                                End If
                            End If
                        Catch ex As Exception
                            Dim strError As String
                            ' The error prefix names the pallet reference when it has a unit,
                            ' otherwise the position, and any failure stops the whole
                            ' initialization.
                            If Not String.IsNullOrEmpty(oMdePosRefPal.Versandeinheit) Then
                                strError = String.Format("{0} Palette initialisieren fehlgeschlagen. Grund: {1}", oMdePosRefPal.Errors.ParentErrorPrefix, ex.Message)
                            Else
                                strError = String.Format("{0} Palette initialisieren fehlgeschlagen. Grund: {1}", oMdePos.Errors.ParentErrorPrefix, ex.Message)
                            End If
                            Debug.Print(strError)
                            Throw New OfficeLineException(strError)
                        End Try
                    Next
                Next
            Next
        Catch ex As Exception
            ' Throw without an argument passes the exception on with its original stack trace.
            Throw
        End Try
    End Sub


#End Region 'private functions
End Class
