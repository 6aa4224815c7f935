' Reads and writes stock reservations that tie pallets to production orders, handing storage to
' the ReservierungData class of the reservation library. GetReservierungFA reads a pallet's
' reservations and returns the document ID of the first free, positive one.
' ReservierePalettenForProdAuftrag creates such free reservations with the production order ID
' from a pallet's stock position, which is what a later GetReservierungFA picks up when the
' quantity is positive. Save and GetVersandeinheitReservierungenForFertigung pass straight through
' to the library.
Imports belnetor.Sage100.Integration.Reservierung.Items
Imports belnetor.Sage100.Integration.Reservierung.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.Sage100.Integration.Telrirel.General
Imports belnetor.OfficeLine.Wawi.MDE.DataAccess
Imports belnetor.Sage100.Integration.Reservierung.Helper


Namespace DataAccess

    Public Class ReservierungData

        ''' <summary>
        ''' Long.Parse requires the pallet's Versandeinheit text to be a whole number; anything else
        ''' raises a FormatException before any lookup.
        ''' </summary>
        Public Shared Function GetReservierungFA(ByVal man As Mandant, ByVal palPos As belnetor.OfficeLine.Integration.Paletten.IPalettePosition) As Integer
            Return ReservierungData.GetReservierungFA(man, Long.Parse(palPos.Versandeinheit), palPos.Belegjahr, palPos.StID)
        End Function

        Public Shared Function GetReservierungFA(ByVal man As Mandant, ByVal versandeinheit As Long, ByVal belegjahr As Short, ByVal stId As Integer?) As Integer
            Dim reservierungen As ReservierungenList = Global.belnetor.Sage100.Integration.Reservierung.Data.ReservierungData.GetVersandeinheitReservierungenForFertigung(man, versandeinheit, belegjahr, stId)

            ' Nothing converts to 0 for an Integer result, so an empty list and a list without a
            ' match both give 0.
            If (reservierungen.Count <= 0) Then
                Return Nothing
            End If

            ' GetValueOrDefault turns missing values into 0, so a reservation without a document
            ' ID or quantity fails the greater-than tests. Given two free reservations of 5, one
            ' with BelId 0 and one with BelId 812, only the second matches and 812 is returned.
            Dim treffer As Reservierung = reservierungen.Where(Function(r) r.BelId.GetValueOrDefault() > 0 AndAlso r.MengeBasis.GetValueOrDefault() > 0 AndAlso r.ReservierungWirkung.GetValueOrDefault() = Global.belnetor.Sage100.Integration.Reservierung.[Const].Enums.ReservierungWirkung.Frei).FirstOrDefault()
            If treffer Is Nothing Then
                Return 0
            End If

            Return treffer.BelId.GetValueOrDefault()
        End Function

        ''' <summary>
        ''' Records a reservation that is not marked as deleted.
        ''' </summary>
        Public Shared Sub ReservierePalettenForProdAuftrag(ByVal man As Mandant, ByVal palettePos As belnetor.OfficeLine.Integration.Paletten.IPalettePosition, ByVal faBelId As Integer, ByVal mdePos As MdeBelegPosition)
            ReservierungData.ReservierePalettenForProdAuftrag(man, palettePos, faBelId, mdePos, False)
        End Sub

        ''' <summary>
        ''' Reserves the pallet's stock for production order faBelId, optionally as a deletion
        ''' record. The stock position starts as the pallet's own and is replaced by one taken from
        ''' the MDE reference or MDE position when the pallet holds more than that side covers.
        ''' </summary>
        Public Shared Sub ReservierePalettenForProdAuftrag(ByVal man As Mandant, ByVal palettePos As belnetor.OfficeLine.Integration.Paletten.IPalettePosition, ByVal faBelId As Integer, ByVal mdePos As MdeBelegPosition, ByVal istGeloescht As Boolean)

            Try

                ' Prüfen, ob die Position eine Gesamtreservierung für mehrere Sollbelegpositionen ist.
                ' Ermittlung der richtigen Lagerposition zur Reservierung erfolgt hier in dieser Methode, da PPS-Teile keine (VersEinheit enthalten)
                Dim lagerPos As LagerPosition = palettePos.ToLagerPosition()
                Dim lagerPos1 As LagerPosition = palettePos.ToLagerPosition()
                ' Both lookups match the pallet by Versandeinheit and land on the same first
                ' reference holding it: palReferenz is that pallet entry, and posReferenz is the
                ' reference itself.
                Dim palReferenz = mdePos.MdePosReferenzen.Select(Function(r) r.MdePosRefPaletten.FirstOrDefault(Function(pal) pal.Versandeinheit = palettePos.Versandeinheit)).FirstOrDefault(Function(p) p IsNot Nothing)
                Dim posReferenz = mdePos.MdePosReferenzen.FirstOrDefault(Function(r) r.MdePosRefPaletten.Any(Function(pal) pal.Versandeinheit = palettePos.Versandeinheit))
                If palReferenz IsNot Nothing Then
                    ' A zero reference quantity or zero pallet quantity keeps the pallet's own
                    ' position. A pallet of 100 with a pallet reference of 40 switches to the
                    ' position of that reference's Parent, while a pallet of 30 stays.
                    If palReferenz.MengeBasis > 0 AndAlso lagerPos.MengeBasis <> 0 AndAlso lagerPos.MengeBasis > palReferenz.MengeBasis Then
                        lagerPos1 = posReferenz.Parent.ToLagerPos()
                    End If
                ElseIf posReferenz IsNot Nothing Then
                    If posReferenz.MengeBasis > 0 AndAlso lagerPos.MengeBasis <> 0 AndAlso lagerPos.MengeBasis > posReferenz.MengeBasis Then
                        lagerPos1 = posReferenz.ToLagerPos()
                    End If
                Else
                    ' When no reference holds this pallet, the MDE position's own quantity is the
                    ' bound.
                    If mdePos.MengeBasis > 0 AndAlso lagerPos.MengeBasis <> 0 AndAlso lagerPos.MengeBasis > mdePos.MengeBasis Then
                        lagerPos1 = mdePos.ToLagerPos()
                    End If
                End If

                ' Falls back to the pallet's position when a ToLagerPos call returned Nothing.
                If lagerPos1 Is Nothing Then lagerPos1 = palettePos.ToLagerPosition()

                ' Positions with zero or negative Menge produce no reservation, and nothing is
                ' saved.
                If (lagerPos1 IsNot Nothing AndAlso lagerPos1.Menge > 0) Then

                    ' Gives the conversion an empty batch collection instead of Nothing.
                    If lagerPos1.ChargenCollection Is Nothing Then
                        lagerPos1.ChargenCollection = New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection()
                    End If

                    Dim reservierungen As ReservierungenList = ReservierungsFunctions.LagerpositionToReservierungen(man, lagerPos1, palettePos.Artikelnummer)
                    ' Stamps each generated reservation as a free production-order reservation for
                    ' faBelId. It carries the pallet's article, variant, shipping unit, year and
                    ' StID plus the MDE document and position keys, overriding whatever the
                    ' conversion filled in.
                    reservierungen.ForEach(Sub(r)
                                               r.Type = Renlarex.OfficeLine.Wawi.Tools.DispositionsTyp.ProdAuftrag
                                               r.BelId = faBelId
                                               r.ReservierungWirkung = Global.belnetor.Sage100.Integration.Reservierung.[Const].Enums.ReservierungWirkung.Frei
                                               r.IstGeloescht = istGeloescht
                                               r.Artikelnummer = palettePos.Artikelnummer
                                               r.AuspraegungId = palettePos.AuspraegungID
                                               r.Versandeinheit = Long.Parse(palettePos.Versandeinheit)
                                               r.Belegjahr = palettePos.Belegjahr
                                               r.StId = palettePos.StID
                                               r.MdeBelId = mdePos.MdeBelID
                                               r.MdeBelPosId = mdePos.MdeBelPosId
                                           End Sub)
                    ' All reservations of the pallet go to the library in one Save call.
                    Global.belnetor.Sage100.Integration.Reservierung.Data.ReservierungData.Save(man, reservierungen)
                End If
            Catch
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' Wraps a single reservation in a list for the list-based library Save.
        ''' </summary>
        Public Shared Sub Save(man As Mandant, reservierung As Reservierung)
            Dim reservierungen As New ReservierungenList
            reservierungen.Add(reservierung)
            Global.belnetor.Sage100.Integration.Reservierung.Data.ReservierungData.Save(man, reservierungen)
        End Sub

        ''' <summary>
        ''' Liest alle Reservierungs-Datensätze einer Palette ein, über die Beleg bzw. MDE-Belegposition ggf. auszunehmen.
        ''' </summary>
        ''' <param name="man">Der Mandantendatenbereich.</param>
        ''' <param name="versandeinheit">Die Versandeinheit der Palette.</param>
        ''' <param name="excludeMdeBelId">Die ID des MDE-Belegs.</param>
        ''' <param name="excludeMdeBelPosId">Die Positions-ID der MDE-Belegposition.</param>
        ''' <returns>Die Liste mit den gefundenen Reservierungs-Datensätzen.</returns>
        ''' <remarks></remarks>
        Public Shared Function GetVersandeinheitReservierungenForFertigung(ByVal [man] As Mandant, ByVal [versandeinheit] As Long, ByVal [belegjahr] As Short, ByVal [stId] As Integer?, ByVal [excludeMdeBelId] As Long?, ByVal [excludeMdeBelPosId] As Integer?) As ReservierungenList
            Try
                Return Global.belnetor.Sage100.Integration.Reservierung.Data.ReservierungData.GetVersandeinheitReservierungenForFertigung(man, [versandeinheit], [belegjahr], [stId], [excludeMdeBelId], [excludeMdeBelPosId])
            Catch ex As Exception
                Throw
            End Try
        End Function

    End Class

End Namespace
