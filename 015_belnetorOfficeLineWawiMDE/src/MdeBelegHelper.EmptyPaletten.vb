Imports belnetor.OfficeLine.Integration.Paletten
Imports Renlarex.OfficeLine.Shared

Partial Public Class MdeBelegHelper

    ''' <summary>
    ''' For every article position whose references carry pallets with neither StID nor ReferenzStID
    ''' set, this finds pallet stock positions and links them. Errors are collected per position,
    ''' and one summary exception is thrown at the end.
    ''' </summary>
    Private Sub PrepareEmptyPalettenPositionen()
        Dim errInfos As New Renlarex.OfficeLine.Shared.ApplicationStateInfo
        Dim lagerWirkung As Int16 = 0
        Dim palLagerpositionen As New PalettenLagerpositionen()

        Try
            ' Without RVB nothing is prepared, and the document stays as scanned.
            If Not MdeBasicFunctions.HatRVB Then Exit Sub

            Dim hinzufuegeb1 = (From p In Me.VorbereiteterMdeBeleg.MdePositionen _
             Where p.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel AndAlso _
             p.MdePosReferenzen.Any() AndAlso _
             p.MdePosReferenzen.Where(Function(q) q.MdePosRefPaletten.Any()).Any())

            Dim positionenListe As IList(Of MdeBelegPosition) = hinzufuegeb1.ToList()

            If positionenListe.Any() Then

                If (_mdeBelegartHelper Is Nothing) Then
                    _mdeBelegartHelper = New MdeBelegArtHelper
                    _mdeBelegartHelper.Initialize(_man, _realMdeBeleg)
                End If

                ' The configured stock effect wins: UseCONFIGATABACUS gives -1 and CREATEDEFAULT
                ' gives 1. Any other setting leaves 0, and the sign of the document type's stock
                ' booking is used instead. If that is also 0, then 0 is passed on to
                ' GetPalettePos.
                Select Case (Me.PalettenManager.BehaviorConfig.LagerWirkung)
                    Case Palettenenum.PalLagerWirkung.UseCONFIGATABACUS
                        lagerWirkung = -1
                    Case Palettenenum.PalLagerWirkung.CREATEDEFAULT
                        lagerWirkung = 1
                End Select

                If (lagerWirkung = 0) Then
                    If _mdeBelegartHelper IsNot Nothing Then
                        Select Case (_mdeBelegartHelper.LagerbuchungWirkung)
                            Case Is < 0
                                lagerWirkung = -1
                            Case Is > 0
                                lagerWirkung = 1
                        End Select
                    End If
                End If

                For Each mdePosSammel As MdeBelegPosition In positionenListe

                    ' The count is taken once and the loop runs backwards. This keeps the indices
                    ' of the entries not yet visited valid while splits remove pallets and add
                    ' references.
                    Dim count As Integer = mdePosSammel.MdePosReferenzen.Count - 1

                    For i As Integer = count To 0 Step -1
                        Dim mdePosRef As MdePositionReferenz = mdePosSammel.MdePosReferenzen.Item(i)
                        If Not mdePosRef.MdePosRefPaletten.Any() Then Continue For

                        Dim mdePosPaletteAny = (From refp In mdePosRef.MdePosRefPaletten _
                        Where (refp.StID = 0 And refp.ReferenzStID = 0))

                        If Not mdePosPaletteAny.Any() Then Continue For

                        Dim palcount As Integer = mdePosRef.MdePosRefPaletten.Count - 1
                        ' Going backwards matters here: a split removes the current pallet from
                        ' this list, which shifts only the entries already handled.
                        For k As Integer = palcount To 0 Step -1
                            Dim mdePosPalette As MdePositionRefPal = mdePosRef.MdePosRefPaletten.Item(k)
                            ' Only pallets not yet linked to a stock position are resolved.
                            If (mdePosPalette.StID > 0 OrElse mdePosPalette.ReferenzStID > 0) Then Continue For

                            Dim versandeinheitnr As Int64 = CInt(0)
                            Dim belegjahr As Int16 = 0

                            Try
                                If Not Int64.TryParse(mdePosPalette.Versandeinheit, versandeinheitnr) Then Continue For
                                If Not versandeinheitnr > 0 Then Continue For
                                belegjahr = mdePosPalette.Belegjahr
                                If (belegjahr < 0) Then Continue For
                            Catch ex As Exception
                                ' Skipp...
                            End Try

                            ' A Belegjahr of 0 means unknown, so the highest Belegjahr stored for
                            ' this shipping-unit number is used.
                            If belegjahr = 0 Then
                                belegjahr = MdeBelegHelperDataProvider.GetMaxNveBelegjahr(_man, versandeinheitnr)
                            End If

                            Dim paletteArtikel As belnetor.OfficeLine.Integration.LagerPositionWithArtikel = mdePosPalette.Parent.ToLagerPositionWithArtikelnummer
                            Dim palLagerpositionenGeliefert As IDictionary(Of String, belnetor.OfficeLine.Integration.LagerPositionWithArtikel) = New Dictionary(Of String, belnetor.OfficeLine.Integration.LagerPositionWithArtikel)

                            Try
                                If (paletteArtikel IsNot Nothing) Then
                                    ' Bis zu 100 Begehen...
                                    Dim zehn As Int32 = 0
                                    ' Stock positions are consumed until their summed base
                                    ' quantity reaches the pallet article's quantity. The loop is
                                    ' capped at 100 rounds, and a round that consumes nothing
                                    ' counts twice. For example, with nothing found each time, the
                                    ' loop stops after about 50 rounds.
                                    Do While palLagerpositionenGeliefert.Sum(Function(p) p.Value.MengeBasis) < paletteArtikel.MengeBasis
                                        zehn += 1
                                        If zehn > 100 Then Exit Do

                                        Dim palLagerpositionAufzehrung As New belnetor.OfficeLine.Integration.LagerPositionWithArtikel With {
                                            .Artikelnummer = paletteArtikel.Artikelnummer,
                                            .AuspraegungId = paletteArtikel.AuspraegungId
                                        }

                                        ' This becomes the quantity still open: the pallet article
                                        ' minus everything already collected in
                                        ' palLagerpositionenGeliefert.
                                        Dim palLagerpositionTemp As belnetor.OfficeLine.Integration.LagerPositionWithArtikel = paletteArtikel.Clone

                                        For Each palLagPosGeliefert As belnetor.OfficeLine.Integration.LagerPositionWithArtikel In palLagerpositionenGeliefert.Values
                                            ' schauen wiviel schon geliefert...
                                            palLagerpositionTemp = palLagerpositionTemp.Substruct(palLagPosGeliefert, False, False)
                                        Next

                                        ' palLagerpositionAufzehrung is read afterwards as the
                                        ' quantity taken from the returned pallet position.
                                        Dim palettePosition As IPalettePosition = GetPalettePos(versandeinheitnr, belegjahr, palLagerpositionTemp, paletteArtikel.Artikelnummer, paletteArtikel.AuspraegungId, lagerWirkung, palLagerpositionAufzehrung, palLagerpositionen)
                                        ' If no position is found, the exception is caught below.
                                        ' It ends the work on this pallet and records error 25020
                                        ' against the position.
                                        If palettePosition Is Nothing Then
                                            Dim errm As String = String.Format(My.Resources.Resources.errVersandeinheitenPosKonnteNichtErmitteltWerden_VE_X0, versandeinheitnr.ToString())
                                            Throw New OfficeLineException(errm)
                                        End If

                                        If palLagerpositionAufzehrung.MengeBasis = 0 Then
                                            zehn += 1
                                        End If

                                        ' The key is the stock position's text, so repeated hits
                                        ' on the same stock position are merged into one entry.
                                        If palLagerpositionenGeliefert.ContainsKey(palettePosition.ToString()) Then
                                            palLagerpositionenGeliefert(palettePosition.ToString()) = palLagerpositionAufzehrung.Merge(palLagerpositionenGeliefert(palettePosition.ToString()))
                                        Else
                                            palLagerpositionenGeliefert.Add(palettePosition.ToString(), palLagerpositionAufzehrung)
                                        End If

                                        ' The first round links the scanned pallet directly. Later
                                        ' rounds find it already linked, so the quantity of that
                                        ' round is split off into a new reference. From then on,
                                        ' the new pallet entry stands in for the scanned one.
                                        If mdePosPalette.StID > 0 OrElse mdePosPalette.ReferenzStID > 0 Then
                                            ' Wenn bereits eine Referenz existiert, wird ein Split nötig, bei dem eine neue Referenz entsteht,
                                            ' die zunächst für uns einen Loseartikel darstellt, da außer der Anz Paletten (wird später gefiltert), AkWert etc (wird durch Coretransform.Strip... bereinigt) keine weiteren Informationen benötigt werden.
                                            Dim mdeRefNeu As MdePositionReferenz = SplitMdePosition4Palette(mdePosPalette, palLagerpositionAufzehrung)

                                            If (mdeRefNeu IsNot Nothing) Then
                                                ' Neue Palettenposition für die Palette im neue MdeBelegRef anlegen
                                                Dim mdePosPaletteNeu As MdePositionRefPal = mdeRefNeu.AddMdePositionPalette(versandeinheitnr.ToString, belegjahr)
                                                mdePosPaletteNeu.StID = palettePosition.StID
                                                mdePosPaletteNeu.ReferenzStID = palettePosition.ReferenzStID
                                                ' Wichtig ist, dass das mdePosPalette für weitere Iterationen (Rest aufzehren) durch das ausgetauscht wird.
                                                mdePosPalette = mdePosPaletteNeu
                                            End If
                                        Else
                                            ' ohne Referenz immer Paletteninfos übertragen
                                            mdePosPalette.StID = palettePosition.StID
                                            mdePosPalette.ReferenzStID = palettePosition.ReferenzStID
                                        End If
                                    Loop
                                End If

                            Catch ex As Exception
                                ' The error is stored on the position and in the summary, and the
                                ' next pallet is still processed.
                                Dim msg As String = String.Format(My.Resources.Resources.errPosMeldung, mdePosSammel.PosIndex, ex.Message)
                                mdePosSammel.Errors.AppendError(25020, ex.Message)
                                errInfos.AppendError(25020, msg)
                            End Try

                            ' Umschießen
                            mdePosPalette = Nothing
                        Next

                        ' Umschießen
                        mdePosRef = Nothing

                    Next

                Next

            End If

            ' Any error aborts with the summary. Warnings are only copied to this object's Errors.
            If errInfos.NumberOfErrors > 0 Then
                Throw New OfficeLineException(errInfos.GetDescriptionSummary)
            ElseIf errInfos.NumberOfWarnings > 0 Then
                errInfos.CopyTo(Me.Errors)
            End If

        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Moves the quantity, batches, serial numbers and the pallet entry described by lagerPosPal
    ''' from the pallet's reference to a new reference. The new reference is returned.
    ''' </summary>
    Private Function SplitMdePosition4Palette(mdePosRefPal As MdePositionRefPal, lagerPosPal As belnetor.OfficeLine.Integration.LagerPositionWithArtikel) As MdePositionReferenz
        Try

            Dim mdePosNeu As MdeBelegPosition = Nothing
            Dim mdeRefNeu As MdePositionReferenz = Nothing
            Dim mdePositionAlt As MdeBelegPosition = Nothing
            Dim mdeRefAlt As MdePositionReferenz = Nothing

            ' A new position is created when the reference has a ReferenzTyp, a ReferenzBelPosId
            ' above 0, or a ReferenzBelPosStId above 0. Otherwise the new reference is added to
            ' the same position.
            If Not (String.IsNullOrEmpty(mdePosRefPal.Parent.ReferenzTyp) AndAlso mdePosRefPal.Parent.ReferenzBelPosId <= 0) OrElse mdePosRefPal.Parent.ReferenzBelPosStId > 0 Then
                ' existiert keine Referenz auf eine Bestellposition, so soll eine neue (verprobungsposition erstellt)
                ' werden; diese wird ausschließlich für den Korrekturbeleg benötigt
                ' existiert eine Referenz auf einen Bestellposition unserer Datenbank, so kann eventuell auch eine
                ' zweite Verprobungsposition benötigt werden, welche auch den fehlbestand trägt (obere Verprobungsposition
                ' wurde per rvb angeklickt)
                ' texte werden standardmässig auch übertragen!
                mdePosNeu = mdePosRefPal.Parent.Parent.Parent.addPosition()
                ' Quantities are copied and then zeroed, so that the new position carries only the
                ' quantity added further down.
                mdePosNeu.CopyValues(mdePosRefPal.Parent.Parent, False, True)
                mdePosNeu.ClearFehler(False)
                mdePosNeu.MengeBasis = 0
                mdePosNeu.Menge = 0
            Else

                ' eine neue verprobungsposition wird nur benötigt, wenn Referenzen auf die DB des Belegers
                ' existieren (cBelegartEinstellung.gcREFERENZTYP_PRIV) oder Referenzen auf die DB des Lieferanten
                ' existieren (VB 240.80 vom 12.04.2013: aber das Kennzeichen, ob der externe Partner eine Bestellung
                ' sehen kann oder nicht dient nur dazu, den MdeBelegHelper zu initialisieren. Zu dem Zeitpunkt ist
                ' allerdings nicht sichergestellt, ob eine Referenz existiert, auf die auch zugegriffen werden kann).
                ' In allen anderen Fällen (Angebote, Lieferscheine) wird keine Verprobungsposition benötigt, da eine Referenz
                ' steht immer auf die nächst höhere Ebene existieren dann muss keine neue Verprobungsposition eröffnet
                ' werden, weil die Referenzen können selbst niemals an die nächst höhere Ebene gehen)
                ' wenn Versandeinheiten abgeraut werden sollen, dann muss die RVB-Funktion gerufen werden, so dass 
                ' eine MdePositionabgeraut im PosStatus existiert
                ' hinweis: selbst wenn die NVE-Positionen nicht abgeraut wurden, so konnte die zu übertragende
                ' Menge keinesfalls kleiner sein als die RVB-Menge, welche jetzt neu verprobt werden soll; es muss
                ' deshalb eine neue Position generiert werden
            End If

            If mdePosNeu Is Nothing Then
                ' versandeinheit übertragen => es muss keine neue Position angelegt werden
                ' referenz selbst anlegen; vorhandene Referenz dient als basis für neue Referenz auf die nächst
                ' höhere Ebene
                mdeRefNeu = mdePosRefPal.Parent.Parent.addMdePositionReferenz()
            Else
                mdeRefNeu = mdePosNeu.addMdePositionReferenz()
            End If

            mdeRefNeu.CopyValues(mdePosRefPal.Parent, False, True)
            ' The new reference keeps the copied values but is not linked to a source document
            ' position.
            mdeRefNeu.ReferenzBelPosId = 0
            mdeRefNeu.ReferenzBelPosStId = 0
            mdeRefNeu.ClearFehler(False)
            mdeRefNeu.MengeBasis = 0
            mdeRefNeu.Menge = 0
            mdeRefNeu.MengeVerarbeitet = 0

            ' position/referenz wurde bereits abgebrochen
            ' menge ggf. überprüfen (sollte übereinstimmen)
            ' verprobungsreferenz aktualisieren

            If mdePosNeu Is Nothing Then
                ' alter Satzaufbau existiert
                ' Menge des cutback-Satzes nachstellen
            Else
                ' Bei Referenzen, die auf die nächst "Höhere" Position gehen
                ' wird in die neue Position die gesamtmenge Raus eingetragen
                ' bei Referenzen die auf die gleiche Position gehen kann
                ' nur die Verprobungsmenge uebertragen werden
                mdePositionAlt = mdePosRefPal.Parent.Parent
                ' The position's total is reduced only when the quantity moves to another
                ' position. When it stays on the same position, only the references change.
                mdePositionAlt.MengeBasis -= lagerPosPal.MengeBasis
                mdePositionAlt.Menge = mdePositionAlt.ConvertBasisMenge(mdePositionAlt.MengeBasis, mdePositionAlt.MengeArt)

            End If
            mdeRefAlt = mdePosRefPal.Parent

            ' Example: a reference with base quantity 100 and a moved quantity of 30 keeps 70, and
            ' the new reference gets 30. Menge is recomputed from the base quantity in the
            ' position's unit.
            mdeRefAlt.MengeBasis -= lagerPosPal.MengeBasis
            mdeRefAlt.Menge = mdeRefAlt.Parent.ConvertBasisMenge(mdeRefAlt.MengeBasis, mdeRefAlt.Parent.MengeArt)

            ' chargen übergeben?
            If lagerPosPal.ChargenCollection IsNot Nothing Then
                If lagerPosPal.ChargenCollection.Any Then
                    For Each chEintrag In lagerPosPal.ChargenCollection
                        If mdeRefAlt.MdePosRefChargen IsNot Nothing Then
                            ' col is a separate list, so entries can be removed from
                            ' MdePosRefChargen while it is being walked.
                            Dim col = mdeRefAlt.MdePosRefChargen.Where(Function(p) p.Charge = chEintrag.Charge).ToList
                            For Each mdeRefCharge In col
                                mdeRefCharge.Menge -= chEintrag.Menge
                            Next
                            ' Only batches that end at exactly 0 are removed. A batch left with a
                            ' negative quantity stays.
                            For Each mdeRefCharge In col.Where(Function(p) p.Menge = 0)
                                mdeRefAlt.MdePosRefChargen.Remove(mdeRefCharge)
                            Next
                        End If
                    Next
                End If
            End If

            ' seriennummern übergeben?
            If lagerPosPal.SeriennummernEintraege IsNot Nothing Then
                If lagerPosPal.SeriennummernEintraege.Any Then
                    For Each snEintrag In lagerPosPal.SeriennummernEintraege
                        If mdeRefAlt.MdePosRefSeriennummern IsNot Nothing Then
                            ' Matching serial numbers are removed completely, because they move
                            ' with the pallet.
                            Dim col = mdeRefAlt.MdePosRefSeriennummern.Where(Function(p) p.Seriennummer = snEintrag.Seriennummer).ToList
                            For Each mdeRefSn In col
                                mdeRefAlt.MdePosRefSeriennummern.Remove(mdeRefSn)
                            Next
                        End If
                    Next
                End If
            End If


            ' aufzehren der Palette von der Ursprungsreferenz
            If mdeRefAlt.MdePosRefPaletten IsNot Nothing Then
                ' The pallet entry leaves the old reference. This is why the caller walks the
                ' pallet list backwards.
                If mdeRefAlt.MdePosRefPaletten.Contains(mdePosRefPal) Then
                    mdeRefAlt.MdePosRefPaletten.Remove(mdePosRefPal)
                End If
            End If


            If mdePosNeu Is Nothing Then
                ' alter Satzaufbau existiert
                ' Menge des cutback-Satzes nachstellen
            Else
                ' The receiving position gains exactly the quantity the old position lost.
                mdePosNeu.MengeBasis += lagerPosPal.MengeBasis
                mdePosNeu.Menge = mdePosNeu.ConvertBasisMenge(mdePosNeu.MengeBasis, mdePosNeu.MengeArt)
            End If
            mdeRefNeu.MengeBasis += lagerPosPal.MengeBasis
            mdeRefNeu.Menge = mdeRefNeu.Parent.ConvertBasisMenge(mdeRefNeu.MengeBasis, mdeRefNeu.Parent.MengeArt)

            ' chargen übergeben?
            If lagerPosPal.ChargenCollection IsNot Nothing Then
                If lagerPosPal.ChargenCollection.Any Then
                    For Each chEintrag In lagerPosPal.ChargenCollection
                        ' If the new reference has no batch collection, no batches are
                        ' transferred.
                        If mdeRefNeu.MdePosRefChargen IsNot Nothing Then
                            Dim col = mdeRefNeu.MdePosRefChargen.Where(Function(p) p.Charge = chEintrag.Charge).ToList
                            ' An existing batch with the same name is increased. Otherwise a new
                            ' batch entry is added.
                            If col.Any Then
                                Dim mdeRefCharge = col.First
                                mdeRefCharge.Menge += chEintrag.Menge
                            Else
                                Dim mdeNvePosCharge = mdeRefNeu.AddMdePositionCharge(chEintrag.Charge)
                                mdeNvePosCharge.Menge += chEintrag.Menge
                            End If
                        End If
                    Next
                End If
            End If


            ' seriennummern übergeben?
            If lagerPosPal.SeriennummernEintraege IsNot Nothing Then
                If lagerPosPal.SeriennummernEintraege.Any Then
                    For Each snEintrag In lagerPosPal.SeriennummernEintraege
                        If mdeRefNeu.MdePosRefSeriennummern IsNot Nothing Then
                            Dim col = mdeRefNeu.MdePosRefSeriennummern.Where(Function(p) p.Seriennummer = snEintrag.Seriennummer).ToList
                            ' A serial number is added only once, even if it appears several times
                            ' in lagerPosPal.
                            If Not col.Any Then
                                Dim mdeNveposSn = mdeRefNeu.AddMdePositionSeriennummer(snEintrag.Seriennummer)
                            End If
                        End If
                    Next
                End If
            End If

            Return mdeRefNeu

        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
