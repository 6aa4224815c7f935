' Static helpers that adjust a document (Beleg) and its positions: they fill storage-location
' entries, copy the shipper from the shipping method into a user field, rebuild a follow-up
' document from the open remainder of its order, merge positions with their batch and serial
' entries, and find or check merchandise periods. Most reads go straight to the mandant's
' GenericConnection with ReadUnCommitted table hints. SetRestMengeInPositionen drives the main
' chain: GetAuftragsbeleg finds the order, AddPositionen2Beleg and AddPos2Beleg fill an empty
' document, and then each quantity is cut to ordered minus delivered. The "belnetorRefreshForm"
' short value on the document is shared state between that method and its caller. Periods are
' encoded as year * 1000 + period, built by GetWawiPeriode and split again by
' IstGesperrtWawiPeriode.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports System.Text
Imports belnetor.OfficeLine.Integration
Imports belnetor.Sage100.Integration.Telrirel
Imports System.Linq
Imports belnetor.Sage100.Integration.Telrirel.OfficeLine



''' <summary>
''' Holds only Shared members and no fields, so every call passes the Mandant that supplies the
''' database connection and the options.
''' </summary>
Public Class BasicFunctions


    ''' <summary>
    ''' Berechnet die Mengen der Lagerpositionen
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="beleg"></param>

    Public Shared Sub RefreshLagerPosInBeleg(ByVal man As Mandant, ByVal beleg As Beleg)
        Try

            ' Each article position with stock management gets exactly one of three outcomes: it
            ' keeps its valid entries, it is refreshed from a single real location, or it gets one
            ' new entry on the article's main location.
            For Each bp As BelegPosition In beleg.Positionen
                If bp.Positionstyp <> Positionstyp.Artikel Then
                    Continue For
                End If
                If Not bp.HatLagerfuehrung Then
                    Continue For
                End If
                ' The helper is only needed when a new entry is built below, to turn the base
                ' quantity into the stock-unit quantity.
                Dim ah As ArtikelHelperOL = New ArtikelHelperOL(man, bp.Artikelnummer, bp.AuspraegungsHandle, New ApplicationStateInfo())

                ' A Nothing collection is replaced so the Count checks below can run.
                If bp.Lagerplatz Is Nothing Then bp.Lagerplatz = New LagerPositionCollection()

                ' Entries with a base quantity of zero or less are dropped only when there are
                ' several; a single entry is kept whatever its quantity. The loop runs backwards
                ' so RemoveAt does not shift indices that are still to be visited. Example:
                ' quantities [5, 0, 3] lose index 1 and leave [5, 3].
                If bp.Lagerplatz.Count > 1 Then
                    For i As Integer = bp.Lagerplatz.Count - 1 To 0 Step -1
                        If bp.Lagerplatz(i).MengeBasis <= 0 Then
                            bp.Lagerplatz.RemoveAt(i)
                        End If
                    Next
                End If

                If bp.Lagerplatz.Count = 1 Then
                    ' A lone entry with PlatzHandle 0 has no real location and is removed, so a
                    ' default entry replaces it. Otherwise the position's quantities are refreshed
                    ' from that entry and the position is finished.
                    If bp.Lagerplatz(0).PlatzHandle = 0 Then
                        bp.Lagerplatz.RemoveAt(0)
                    Else
                        bp.RefreshMenge(True, 0)
                        Continue For
                    End If
                End If
                ' Several remaining valid entries are kept unchanged; only an empty collection
                ' reaches the code that builds a default entry.
                If bp.Lagerplatz.Count > 0 Then Continue For

                ' The new entry takes the position's whole base quantity and the location that
                ' hauptlagerPlatz returns; a handle of 0 is handled as "no location" below.
                Dim neueLagerPosition As New LagerPosition With {.MengeBasis = bp.MengeBasis, .PlatzHandle = hauptlagerPlatz(man, bp.Artikelnummer)}
                neueLagerPosition.Menge = ah.GetMenge(neueLagerPosition.MengeBasis, ArtikelMengenart.Lagerbestandsmenge)
                If neueLagerPosition.PlatzHandle = 0 Then
                    ' "*" is the short label used when no location handle was found.
                    neueLagerPosition.Kurzbezeichnung = "*"
                Else
                    neueLagerPosition.Kurzbezeichnung = Renlarex.OfficeLine.Wawi.Tools.LagerHelper.GetLagerkennung(man, neueLagerPosition.PlatzHandle)
                End If
                ' The entry is added under its short label as the key.
                bp.Lagerplatz.Add(neueLagerPosition, neueLagerPosition.Kurzbezeichnung)
            Next
        Catch ex As Exception
            ' A bare Throw rethrows with the original stack trace; this Try adds no handling of
            ' its own.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Berechnet die Menge in ME aus der VP
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="belegPosition"></param>
    Public Shared Sub RecalcMengeByMengeVP(ByVal man As Mandant, ByVal belegPosition As BelegPosition)
        ' The Boolean alone picks the direction of the conversion: False here, True in
        ' RecalcMengeVpByMenge.
        belegPosition.RecalcMenge(man, False)
    End Sub

    ''' <summary>
    ''' Berechnet die Menge in VP aus der ME
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="belegPosition"></param>
    Public Shared Sub RecalcMengeVpByMenge(ByVal man As Mandant, ByVal belegPosition As BelegPosition)
        belegPosition.RecalcMenge(man, True)
    End Sub


    ''' <summary>
    ''' Copies the shipper (Versender) of the document's shipping method into the Spedition user
    ''' property.
    ''' </summary>
    Public Shared Sub RefreshSpeditionAusVersandartInBeleg(ByVal man As Mandant, ByVal beleg As Beleg)
        Try
            Dim versand As abaVersandart = Nothing

            If Not String.IsNullOrWhiteSpace(beleg.Versand) Then
                ' Load errors are swallowed. A shipping method that can't be loaded leaves versand
                ' as Nothing, and the method then returns without changing anything.
                Try
                    versand = VersandartenDataProvider.LoadVersandart(man, beleg.Versand)
                Catch ex As Exception

                End Try
            End If
            If versand Is Nothing Then Return

            ' The property is only updated if the document already has it; it is never added.
            If beleg.UserProperties.Contains(My.Resources.USER_Spedition) Then
                ' The comparison ignores case, so a stored "Abc" is left as it is when the shipper
                ' reads "ABC".
                If Not String.Equals(ConversionHelper.ToString(beleg.UserProperty(My.Resources.USER_Spedition)),
                               versand.Versender, StringComparison.InvariantCultureIgnoreCase) Then
                    beleg.UserProperty(My.Resources.USER_Spedition) = versand.Versender
                End If
            End If
            versand = Nothing
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Private Shared Function hauptlagerPlatz(ByVal man As Mandant, ByVal artikelnummer As String) As Integer
        ' The article number is quoted through SqlStrings.ToSqlString, and the mandant id is
        ' inserted as a number.
        Dim whereClause As String = String.Format("Mandant = {0} AND Artikelnummer = {1}", man.Id, SqlStrings.ToSqlString(artikelnummer))
        ' Returns the PlatzID stored for the article; RefreshLagerPosInBeleg treats a result of 0
        ' as "no location".
        Return man.MainDevice.GenericConnection.Lookup.GetInt32("PlatzID", "ELBELORArtikel WITH (ReadUnCommitted)", whereClause)
    End Function


    Public Shared Sub SetRestMengeInPositionen(ByVal man As Mandant, ByVal beleg As Beleg)
        Dim VKEK As String = "VK"
        ' Only incoming (Eink) documents use the "EK" tables; every other kind of document uses
        ' "VK". The prefix becomes part of table names such as ELBELORVKBelege.
        If beleg.Erfassungsart = Erfassungsart.Eink Then VKEK = "EK"


        'Das Event aus der EventSource wird nach infos.ResetBelegpositionenItemsRessource
        'ausgelöst, solange diese Eigenschaft nicht Null ist. Danach hat sie immer "-1" (= True) und
        'wird es nach dem Aufruf des Events aus der EventSource auch bleiben.
        'Deshalb enthält infos.ResetBelegpositionenItemsRessource immer falsche Werte, sodass man versucht
        'hat durch den Auftragsbeleg auf der VP-Position zu iterieren und damit einen Laufzeitfehler
        'erzeugt hat. Deshalb Flag selbst zurücksetzen
        beleg.GarritixProperties.ShortValues("belnetorRefreshForm") = 0

        ' With no reference document there is nothing to work out; the flag has already been reset
        ' to 0.
        If beleg.HandleReferenzbeleg = 0 Then Exit Sub

        ' Walks the reference chain up to the order document. The result is 0 if no document in
        ' the chain has a qualifying type.
        Dim auftragBelId As Integer = GetAuftragsbeleg(man, beleg.HandleReferenzbeleg, VKEK)
        Try

            'Belegkennzeichen Auftragsbeleg selektieren
            Dim whereClause As String = String.Format("Mandant = {0} AND BelID = {1}", man.Id.ToString, auftragBelId)
            ' Reads the order document's type code, which the first option check below needs.
            Dim belegKennzeichen As String = man.MainDevice.GenericConnection.Lookup.GetString("Belegkennzeichen", String.Format("ELBELOR{0}Belege WITH (ReadUnCommitted)", VKEK), whereClause)

            'prüfen ob VP aufrufbar
            Dim zulAuftragsVorgaenger As String = String.Empty
            ' Two mandant option values decide whether the rest can be taken over. The first must
            ' contain the order's type code, and the second must contain this document's own code.
            ' Both are case-insensitive substring tests, so code "A" also matches inside a list
            ' such as "XA;B". If either test fails, the method exits and the positions are left
            ' unchanged.
            If beleg.Erfassungsart = Erfassungsart.Ausg Then
                zulAuftragsVorgaenger = ConversionHelper.ToString(man.PropertyManager.GetValue(250204301))
            ElseIf beleg.Erfassungsart = Erfassungsart.Eink Then
                zulAuftragsVorgaenger = ConversionHelper.ToString(man.PropertyManager.GetValue(250204303))
            End If
            If Not zulAuftragsVorgaenger.ToUpper.Contains(belegKennzeichen.ToUpper) Then Exit Sub

            If beleg.Erfassungsart = Erfassungsart.Ausg Then
                zulAuftragsVorgaenger = ConversionHelper.ToString(man.PropertyManager.GetValue(250204302))
            ElseIf beleg.Erfassungsart = Erfassungsart.Eink Then
                zulAuftragsVorgaenger = ConversionHelper.ToString(man.PropertyManager.GetValue(250204304))
            End If
            If Not zulAuftragsVorgaenger.ToUpper.Contains(beleg.Kennzeichen.ToUpper) Then Exit Sub

        Catch ex As Exception
            Throw ex
        End Try


        ' An empty document first receives copies of every position of the order, so that the loop
        ' below has positions to trim.
        If beleg.Positionen.Count <= 0 Then
            AddPositionen2Beleg(man, beleg, auftragBelId)
        End If

        Try

            ' The loop runs backwards because Remove(i) takes positions out of the collection
            ' while it is being walked.
            For i As Integer = beleg.Positionen.Count - 1 To 0 Step -1
                Dim bp As BelegPosition = beleg.Positionen(i)

                ' A position is matched to its process row by VorgangspositionsHandleNew. For
                ' cloned positions, AddPos2Beleg sets this handle to the order position's handle.
                Dim whereClause As String = String.Format("Mandant = {0} AND VorPosID = {1}", man.Id.ToString, bp.VorgangspositionsHandleNew)
                Dim menge As Decimal = man.MainDevice.GenericConnection.Lookup.GetDecimal("GGBestellt", String.Format("ELBELOR{0}VorgaengePositionen WITH (ReadUnCommitted)", VKEK), whereClause)
                Dim gelMenge As Decimal = man.MainDevice.GenericConnection.Lookup.GetDecimal("GGGeliefert", String.Format("ELBELOR{0}VorgaengePositionen WITH (ReadUnCommitted)", VKEK), whereClause)

                ' The open rest is ordered minus delivered. Example: ordered 10 and delivered 4
                ' gives a base quantity of 6, and the unit quantities are refreshed; ordered 5 and
                ' delivered 5 removes the position.
                If menge - gelMenge <= 0 Then
                    beleg.Positionen.Remove(i)
                Else
                    bp.MengeBasis = menge - gelMenge
                    bp.RefreshMenge(True, 0)
                End If

            Next

            ' Once the quantities have changed, the process references of the article positions
            ' are updated to match.
            For Each bp As BelegPosition In beleg.Positionen.Where(Function(x) x.Positionstyp = Positionstyp.Artikel)
                bp.UpdateVorgangsReferenzen()
            Next

            ' Recalculates the document totals from the trimmed positions before the refresh flag
            ' is set again.
            beleg.Calculate(False)

            'Refresh-Flag für entsprechende Aktion in Masterform
            beleg.GarritixProperties.ShortValues("belnetorRefreshForm") = CShort(-1)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Shared Sub AddPositionen2Beleg(ByVal man As Mandant, ByVal beleg As Beleg, ByVal belIdAuftrag As Integer)
        ' An id of 0 or less, for example when GetAuftragsbeleg found nothing, leaves the document
        ' unchanged.
        If belIdAuftrag <= 0 Then Exit Sub
        ' A temporary document with the same Erfassungsart is loaded only to read the order's
        ' positions.
        Dim tmpBeleg As New Beleg(man, beleg.Erfassungsart)

        If Not tmpBeleg.Load(belIdAuftrag) Then Exit Sub

        Try

            For Each bp As BelegPosition In tmpBeleg.Positionen
                ' Each position is cloned (clone = True), so the copies carry the order's process
                ' position handle that SetRestMengeInPositionen looks up later.
                AddPos2Beleg(man, beleg, bp, True)
            Next

            beleg.Calculate(False)

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    Public Shared Sub AddPos2Beleg(ByVal man As Mandant, ByVal beleg As Beleg, ByVal posZiel As BelegPosition, ByVal posQuelle As BelegPosition)
        ' This overload merges the source into an existing target position instead of adding a new
        ' one.
        AddPos2BelegIntern(man, beleg, posZiel, posQuelle)
    End Sub

    Public Shared Sub AddPos2Beleg(ByVal man As Mandant, ByVal beleg As Beleg, ByVal posSource As BelegPosition, ByVal clone As Boolean)
        Dim newPos As BelegPosition = Nothing

        ' Clone path: the data is copied and both the old and the new process handle are set to
        ' the source's handle. Otherwise the new position is built by getNewAbfBelegPosition,
        ' which records the source only as a process reference.
        If clone Then
            newPos = New BelegPosition(beleg)
            newPos.CopyData(posSource)
            newPos.SetVorgangPositionHandle(posSource.VorgangspositionsHandle)
            newPos.SetVorgangPositionHandleNew(posSource.VorgangspositionsHandle)
            beleg.Positionen.Add(newPos)
        Else
            newPos = beleg.Positionen.Add(getNewAbfBelegPosition(beleg, posSource))
        End If

    End Sub

    ''' <summary>
    ''' A recursive CTE starts at the referenced document and follows ReferenzBelID upwards,
    ''' counting the depth in NestedLevel. It keeps only document types with GGBestellt = -1 and
    ''' GGBestelltWirkung = 1, sorted deepest first. Example: 300 refers to 200, which refers to
    ''' 100. If both 200 (level 1) and 100 (level 2) qualify, the result is 100.
    ''' </summary>
    Private Shared Function GetAuftragsbeleg(ByVal man As Mandant, ByVal referenzBelId As Integer, ByVal vkek As String) As Integer
        Dim sb As New StringBuilder
        sb.Append("WITH Auftraege (Belegkennzeichen, Belegart, Belegjahr, Belegnummer, BelID, ReferenzBelID, Mandant, GGBestellt, GGBestelltWirkung, NestedLevel) AS " _
                & "( " _
                & "    SELECT b.Belegkennzeichen, b.Belegart, b.Belegjahr, b.Belegnummer, b.BelID, b.ReferenzBelID " _
                & "    , b.Mandant, ba.GGBestellt, ba.GGBestelltWirkung, 0 AS NestedLevel " _
                & "    FROM KHK" & vkek & "Belege AS b  " _
                & "    INNER JOIN KHK" & vkek & "Belegarten AS ba " _
                & "      ON ba.Kennzeichen = b.Belegkennzeichen")

        ' The start id and the mandant id are inserted as numbers; vkek chooses between the KHKVK
        ' and KHKEK tables.
        sb.AppendFormat("     WHERE b.BelID = {0} " _
                & "     AND b.Mandant = {1}", referenzBelId, man.Id)

        ' The recursion stops where ReferenzBelID is 0 or the referenced BelID has no row in
        ' the document table.
        sb.Append("     UNION ALL " _
                & "    SELECT b.Belegkennzeichen, b.Belegart, b.Belegjahr, b.Belegnummer, b.BelID, b.ReferenzBelID " _
                & "    , b.Mandant, ba.GGBestellt, ba.GGBestelltWirkung, NestedLevel + 1 " _
                & "    FROM KHK" & vkek & "Belege AS b  " _
                & "    INNER JOIN KHK" & vkek & "Belegarten AS ba " _
                & "      ON ba.Kennzeichen = b.Belegkennzeichen " _
                & "    INNER JOIN Auftraege " _
                & "        ON Auftraege.Mandant = b.Mandant " _
                & "        AND Auftraege.ReferenzBelID = b.BelID " _
                & "    WHERE b.BelID > 0 " _
                & "     AND Auftraege.ReferenzBelID > 0 " _
                & ") " _
                & "SELECT Belegkennzeichen, Belegart, Belegjahr, Belegnummer, BelID, ReferenzBelID, Mandant, GGBestellt, GGBestelltWirkung, NestedLevel FROM Auftraege " _
                & "WHERE GGBestellt = -1 " _
                & "AND GGBestelltWirkung = 1 " _
                & "ORDER BY NestedLevel DESC")
        Try
            Using reader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sb.ToString)
                While reader.Read
                    ' Returns inside the loop, so only the first and deepest row is ever read.
                    Return reader.GetInt32("BelID")
                End While
            End Using
        Catch ex As Exception
            Throw
        End Try
        ' Returned when no document in the chain qualifies.
        Return 0
    End Function

#Region "Private Funktionen"

    Private Shared Sub AddPos2BelegIntern(ByVal man As Mandant, ByVal beleg As Beleg, ByVal posDestination As BelegPosition, ByVal posSource As BelegPosition)
        ' The source's base quantity is added to the destination, and the destination's unit
        ' quantities are refreshed from the new total.
        posDestination.MengeBasis += posSource.MengeBasis
        posDestination.RefreshMenge(False, 0)

        For Each sourceLP As LagerPosition In posSource.Lagerplatz

            Dim isLPJoined As Boolean = False
            ' Storage entries are matched by PlatzHandle. A matching entry adds up its base
            ' quantity, is converted back to the stock unit with the destination's factor and
            ' decimals, and merges batches and serial numbers.
            For Each LP As LagerPosition In posDestination.Lagerplatz
                If sourceLP.PlatzHandle = LP.PlatzHandle Then
                    LP.MengeBasis += sourceLP.MengeBasis
                    LP.Menge = Renlarex.OfficeLine.Shared.ArtikelMengen.Transform(LP.MengeBasis, posDestination.UmrechnungsfaktorLagerME, True, posDestination.MengeLagerNks, 0S)
                    mergeChargen(LP, sourceLP)
                    mergeSeriennummern(LP, sourceLP)
                    isLPJoined = True
                    Exit For
                End If
            Next

            ' A source entry with no matching location is added to the destination under its short
            ' label.
            If Not isLPJoined Then posDestination.Lagerplatz.Add(sourceLP, sourceLP.Kurzbezeichnung)
        Next

        ' The references are rebuilt before Calculate, so the recalculation sees the filtered set.
        refreshVorPosReferenzen(posDestination, posSource)
        posDestination.Calculate()
    End Sub

    Private Shared Sub mergeChargen(ByVal lagerPosDestination As LagerPosition, ByVal lagerPosSource As LagerPosition)

        ' The destination collection is created even when the source has no batches, so callers
        ' can rely on it not being Nothing.
        If lagerPosDestination.ChargenCollection Is Nothing Then
            lagerPosDestination.ChargenCollection = New ChargenEintragCollection()
        End If

        If lagerPosSource.ChargenCollection Is Nothing Then
            Exit Sub
        End If

        ' Batches are matched by their Charge value, and their quantities are added. An unmatched
        ' batch is added as a new entry carrying its Charge, BestandsHandle and Menge.
        For Each ch In lagerPosSource.ChargenCollection
            Dim b As Boolean = False

            For Each chDes In lagerPosDestination.ChargenCollection
                If ch.Charge = chDes.Charge Then
                    chDes.Menge += ch.Menge
                    b = True
                    Exit For
                End If
            Next

            If Not b Then
                Dim neueChargenEntrag As New ChargenEintrag()
                neueChargenEntrag.Charge = ch.Charge
                neueChargenEntrag.BestandsHandle = ch.BestandsHandle
                neueChargenEntrag.Menge = ch.Menge
                lagerPosDestination.ChargenCollection.Add(neueChargenEntrag)
            End If

        Next
    End Sub


    Private Shared Sub mergeSeriennummern(ByVal lagerPosDestination As LagerPosition, ByVal lagerPosSource As LagerPosition)

        If lagerPosDestination.SeriennummernEintraege Is Nothing Then
            lagerPosDestination.SeriennummernEintraege = New SeriennummernEintragCollection()
        End If

        If lagerPosSource.SeriennummernEintraege Is Nothing Then
            Exit Sub
        End If

        ' Serial numbers are merged as a set: one already in the destination is skipped, and the
        ' others are added as they are. No quantities are involved.
        For Each sno In lagerPosSource.SeriennummernEintraege
            Dim b As Boolean = False

            For Each snoDes In lagerPosDestination.SeriennummernEintraege
                If sno.Seriennummer = snoDes.Seriennummer Then
                    b = True
                    Exit For
                End If
            Next

            If Not b Then
                lagerPosDestination.SeriennummernEintraege.Add(sno)
            End If

        Next
    End Sub


    ''' <summary>
    ''' Keeps only references with a positive Menge. Example: references with Menge 3, 0 and -1
    ''' leave just the one with 3. The kept values are copied into a list first, because the
    ''' collection is replaced before they are added back.
    ''' </summary>
    Private Shared Sub refreshVorPosReferenzen(ByVal posDestination As BelegPosition, ByVal posSource As BelegPosition)
        Dim refList As New List(Of BelegVorgangspositionsReferenz)

        For Each ref As BelegVorgangspositionsReferenz In posDestination.VorgangspositionsReferenzen
            If ref.Menge <= 0 Then Continue For

            Dim newRef As New BelegVorgangspositionsReferenz()
            newRef.Menge = ref.Menge
            newRef.MengeBasis = ref.MengeBasis
            newRef.ReferenzEbene1 = ref.ReferenzEbene1
            newRef.ReferenzEbene2 = ref.ReferenzEbene2
            newRef.ReferenzEbene3 = ref.ReferenzEbene3
            newRef.ReferenzEbene4 = ref.ReferenzEbene4
            newRef.ReferenzEbene5 = ref.ReferenzEbene5
            newRef.GleichgewichtsStatistikReferenz = ref.GleichgewichtsStatistikReferenz

            refList.Add(newRef)
        Next

        ' A fresh collection replaces the old one, so the dropped references disappear from the
        ' position.
        posDestination.VorgangspositionsReferenzen = New BelegVorgangspositionsReferenzCollection
        For Each ref As BelegVorgangspositionsReferenz In refList
            Dim newRef As New BelegVorgangspositionsReferenz()
            newRef.Menge = ref.Menge
            newRef.MengeBasis = ref.MengeBasis
            newRef.ReferenzEbene1 = ref.ReferenzEbene1
            newRef.ReferenzEbene2 = ref.ReferenzEbene2
            newRef.ReferenzEbene3 = ref.ReferenzEbene3
            newRef.ReferenzEbene4 = ref.ReferenzEbene4
            newRef.ReferenzEbene5 = ref.ReferenzEbene5
            newRef.GleichgewichtsStatistikReferenz = ref.GleichgewichtsStatistikReferenz

            posDestination.VorgangspositionsReferenzen.Add(newRef)
        Next
    End Sub

    Private Shared Function getNewAbfBelegPosition(ByVal beleg As Beleg, ByVal belegPosition As BelegPosition) As BelegPosition
        Dim result As New BelegPosition(beleg)

        ' The position starts with an empty reference collection and then a reference to the
        ' source's process handle, before the data is copied.
        result.VorgangspositionsReferenzen = New BelegVorgangspositionsReferenzCollection()
        result.SetVorgangspositionsReferenz(belegPosition.VorgangspositionsHandle)

        result.CopyData(belegPosition)

        ' Only article and parts-list positions get their tax data reset and are recalculated;
        ' other types are returned right after the copy.
        If Not (result.Positionstyp = Positionstyp.Artikel OrElse result.Positionstyp = Positionstyp.Stueckliste) Then
            Return result
        End If

        result.SetSteuerperiode()
        ' The tax code is taken from the original rather than the copied value, with a parts-list
        ' override, and SteuercodeKennzeichen is then set to 1.
        result.Steuercode = result.GetOriginalSteuercode
        If result.Stuecklistentyp > Stuecklistentyp.Keine Then result.SetOriginalSteuercodeStueckliste(result.Stueckliste)
        result.SteuercodeKennzeichen = CShort(1)

        result.Calculate()

        Return result
    End Function

#End Region


    ''' <summary>
    ''' Prüft ob die Wawi-Periode gesperrt ist
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="periode"></param>
    ''' <returns></returns>
    Public Shared Function IstGesperrtWawiPeriode(ByVal man As Mandant, ByVal periode As Integer, ByVal bereich As Short) As Boolean
        ' This overload passes Erfassungsart.Keine and an empty code, so it suits method 1 and
        ' area 3, which read neither value.
        Return IstGesperrtWawiPeriode(man, periode, bereich, Erfassungsart.Keine, "")
    End Function
    Public Shared Function IstGesperrtWawiPeriode(ByVal man As Mandant, ByVal periode As Integer, ByVal bereich As Short, ByVal erfassungsartEkVk As Erfassungsart, ByVal kennzeichen As String) As Boolean
        Dim sb As New StringBuilder()
        Dim tabelleZeile As String = ""
        Dim spaltedName As String = ""
        Try

            'Periode prüfen
            Dim per As Short = CShort(periode Mod 1000)
            ' Splits the encoded period. Example: 12345 gives period 345 and year 12.
            Dim jahr As Short = CShort((periode - per) / 1000)

            ' A mandant option chooses how the check works: 1 uses only the period rows, and 2
            ' uses the per-type and per-user locks. Any other value falls through to False.
            Select Case Convert.ToInt16(man.PropertyManager.GetValue(250204305)) 'Option: Methode zur Überprüfung der Perioden
                '1-Methode der alleinigen Datenbasis
                Case 1
                    Dim par As New QueryParameterList()
                    par.AddClauseParameter("Mandant", man.Id)
                    par.AddClauseParameter("Jahr", jahr)
                    par.AddClauseParameter("Periode", per)

                    Dim customizingPeriods As MandantenPeriodenSet = MandantenPeriodenSet.Fetch(man.MainDevice.Entities.Adapter, par)

                    If customizingPeriods.Any() Then
                        ' Returns the USER_IstGesperrtWaWi user field of the first matching period
                        ' row, converted to Boolean. If there is no row, the period counts as not
                        ' locked.
                        Return customizingPeriods.Select(Function(item) ConversionHelper.ToBoolean(item.UserDefinedFields("USER_IstGesperrtWaWi").Value)).FirstOrDefault()
                    End If

                    Return False

                    '2-Verwendung der Periodensperre aus den Stammdaten
                Case 2
                    ' The area decides which type table and which lock column are used: 1 is sales
                    ' or purchasing, depending on the direction; 2 is the stock movement type; 3
                    ' is production.
                    Select Case bereich
                        Case 1  'Verkauf
                            If erfassungsartEkVk = Erfassungsart.Ausg Then 'ausgehend = 4000
                                tabelleZeile = "KHKVKBelegarten WITH (ReadUnCommitted)"
                                spaltedName = "GesperrtVerkauf"
                                sb.AppendFormat("Kennzeichen = {0}", SqlStrings.ToSqlString(kennzeichen))
                            ElseIf erfassungsartEkVk = Erfassungsart.Eink Then 'eingehend = 4100
                                tabelleZeile = "KHKEKBelegarten WITH (ReadUnCommitted)"
                                spaltedName = "GesperrtEinkauf"
                                sb.AppendFormat("Kennzeichen = {0}", SqlStrings.ToSqlString(kennzeichen))
                            End If
                        Case 2  'Bewegungsart
                            tabelleZeile = "ELBELORLagerbewegungsarten WITH (ReadUnCommitted)"
                            spaltedName = "GesperrtLager"
                            sb.AppendFormat("Bewegungsart = {0}", SqlStrings.ToSqlString(kennzeichen))
                        Case 3  'Produktion
                            spaltedName = "GesperrtProduktion"
                    End Select

                    ' For areas 1 and 2, the type's USER_PeriodenSperren flag must be set;
                    ' otherwise the period counts as open. Area 3 skips this and goes straight to
                    ' the user check.
                    If bereich <> 3 Then
                        If Not man.MainDevice.GenericConnection.Lookup.GetBoolean("USER_PeriodenSperren", tabelleZeile, sb.ToString) Then
                            Return False
                        End If
                    End If

                    ' The builder is cleared and reused for the period row of the current user.
                    ' Its lock column for the chosen area is the result.
                    sb.Clear()
                    sb.AppendFormat("Mandant = {0}", man.Id.ToString)
                    sb.AppendFormat(" AND Jahr = {0}", jahr)
                    sb.AppendFormat(" AND Periode = {0}", per)
                    sb.AppendFormat(" AND Benutzer = {0}", SqlStrings.ToSqlString(man.Benutzer.Name.ToString))
                    Return man.MainDevice.GenericConnection.Lookup.GetBoolean(spaltedName, "abaMandantenPeriodenBenutzer WITH (ReadUnCommitted)", sb.ToString)
            End Select

        Catch ex As Exception
            Throw
        End Try

        'Für den Fall alles andere kann nicht eintreten
        Return False
    End Function


    ''' <summary>
    ''' Ermittelt die zum Datum passende Wawi-Periode
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="datum"></param>
    ''' <returns></returns>
    Public Shared Function GetWawiPeriode(ByVal man As Mandant, ByVal datum As Date) As Integer
        ' Finds the period whose Beginn ≤ date ≤ Ende, comparing dates without the time of day.
        Dim par As New QueryParameterList()
        par.AddClauseParameter("Mandant", man.Id)
        par.AddClauseParameter("Beginn", datum.Date, ClauseParameterComparisonType.LesserOrEqualTo)
        par.AddClauseParameter("Ende", datum.Date, ClauseParameterComparisonType.GreaterOrEqualTo)

        Dim customizingPeriods As MandantenPeriodenSet = MandantenPeriodenSet.Fetch(man.MainDevice.Entities.Adapter, par)

        If customizingPeriods.Any() Then
            Return customizingPeriods.Select(Function(item)
                                                 ' Encodes the period as Jahr * 1000 + Periode.
                                                 ' Example: year 12 and period 3 give 12003.
                                                 Return item.Periode + (item.Jahr * 1000)
                                             End Function).FirstOrDefault()
        End If

        ' In an Integer function, Nothing returns 0, so a date outside every period yields 0.
        Return Nothing
    End Function

End Class
