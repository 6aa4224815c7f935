' Turns imported stock data into MDE position references and ties each reference to the pallet it
' came from. CreateMdePosRefBase takes a stock position, or builds one from the imported
' quantities. It adds that position's quantities, charges and serial numbers to a new reference on
' the MDE position and links the reference to a pallet. If any step fails, it removes the
' reference again. GetPalettePos finds the pallet position for a line by trying several pallet
' searches in turn. For stock-reducing documents it walks pallet stock rows through GetStId0,
' which records what it takes in the PalettenLagerpositionen dictionary so that later lines draw
' on the same remaining quantity.
Imports System.Text

Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.UI.Basic.BusinessLogic
Imports belnetor.OfficeLine.Wawi.UI.Basic.Helper
Imports belnetor.OfficeLine.Wawi.UI.Belege.DataAccess

Imports belnetor.OfficeLine.Wawi.MDE

Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine

Namespace BusinessLogic

    Partial Public Class BelegImporter
        Inherits ImporterBase


#Region "Private Methods"

        ''' <summary>
        ''' Returns a reference already attached to mdePos. nve, jahr, stId and referenzStId are
        ''' used only for the pallet link, and only when palettePos is Nothing.
        ''' </summary>
        Private Function CreateMdePosRefBase(ByVal rsUi As IGenericRecordset, ByVal artHelper As ArtikelHelperOL, ByVal mdePos As MdeBelegPosition, ByVal lagerPos As LagerPositionWithArtikel, ByVal palettePos As IPalettePosition, ByVal nve As Long, ByVal jahr As Short, ByVal stId As Integer, ByVal referenzStId As Integer) As MdePositionReferenz
            Dim mdePosRef As MdePositionReferenz = Nothing

            Try
                'Artikel / Menge(n) erfassen
                mdePosRef = mdePos.addMdePositionReferenz()

                'Artikel / Menge übergeben
                If lagerPos Is Nothing Then

                    Dim mengenart As ArtikelMengenart = mdePos.MengeArt

                    'Importierte Wawi-Menge abrufen
                    Dim importierteMenge = ImportMengen(rsUi)
                    ' A Mengenart from the import overrides the position's quantity type only when
                    ' it has a value.
                    If importierteMenge IsNot Nothing AndAlso importierteMenge.Mengenart.HasValue Then
                        mengenart = importierteMenge.Mengenart.Value
                    End If

                    If importierteMenge IsNot Nothing Then
                        lagerPos = importierteMenge.ToLagerpos(Mandant, artHelper, mdePos.LagerplatzID, mengenart)
                    End If
                    If lagerPos IsNot Nothing Then
                        ' MengeArt is changed only when a stock position was built, so later
                        ' ConvertBasisMenge calls use the same quantity type that ToLagerpos used.
                        If Not mdePos.MengeArt = mengenart Then
                            mdePos.MengeArt = mengenart
                        End If
                    End If
                End If

                If lagerPos Is Nothing Then
                    ' No stock position was passed or could be built. Error 25020 is recorded on
                    ' mdePos and also thrown, so the reference is removed in the Catch block.
                    Dim errText = My.Resources.MengeZuweisenFehlgeschlagen
                    mdePos.Errors.AppendError(25020, errText)
                    Throw New OfficeLineException(errText)
                End If

                'Bei Paletten-Positionen Mengen über PalettePosition ermitteln, falls keine Lagerpositionen über Nment übermittelt wurde.
                If lagerPos.MengeBasis = 0 AndAlso palettePos IsNot Nothing Then
                    ' The base quantity comes from the pallet, and Menge is converted with
                    ' mdePos.MengeArt. Charges and serial numbers are copied only when the stock
                    ' position has none, so its own entries take precedence.
                    lagerPos.MengeBasis = palettePos.MengeBasis
                    lagerPos.Menge = artHelper.GetMenge(lagerPos.MengeBasis, mdePos.MengeArt)

                    If lagerPos.ChargenCollection.Count = 0 And palettePos.Chargen.Count > 0 Then
                        lagerPos.ChargenCollection.AddRange(palettePos.Chargen.ToChargenEintragCollection)
                    End If
                    If lagerPos.SeriennummernEintraege.Count = 0 And palettePos.Seriennummern.Count > 0 Then
                        lagerPos.SeriennummernEintraege.AddRange(palettePos.Seriennummern)
                    End If

                End If

                If lagerPos.MengeBasis > 0 AndAlso palettePos IsNot Nothing Then
                    'Setzt die Charge aus dem Palettenquerverweis in die Lagerposition, fals gar keine Chargen da sind, um nachfolgend die Mengen zu setzen.
                    If lagerPos.ChargenCollection.Count = 0 And palettePos.Chargen.Count > 0 Then
                        ' Covers a stock position with its own quantity but no charges. The first
                        ' pallet charge receives the whole base quantity. For example, MengeBasis
                        ' 12 with pallet charges A and B gives one entry, A with 12.
                        Dim ce As New Charge
                        ce.Charge = palettePos.Chargen(0).Charge
                        ce.Menge = lagerPos.MengeBasis
                        lagerPos.ChargenCollection.Add(ce)
                    End If
                End If

                ' Quantities are added, so several references on one position sum up. For example,
                ' 5 already on mdePos plus 3 gives 8. Menge is then recomputed from the total base
                ' quantity, not by adding converted values.
                mdePos.MengeBasis += lagerPos.MengeBasis
                mdePos.Menge = mdePos.ConvertBasisMenge(mdePos.MengeBasis, mdePos.MengeArt)
                mdePosRef.MengeBasis += lagerPos.MengeBasis
                mdePosRef.Menge = mdePos.ConvertBasisMenge(mdePosRef.MengeBasis, mdePos.MengeArt)

                If lagerPos.ChargenCollection.Count > 0 Then
                    For Each chg As ChargenEintrag In lagerPos.ChargenCollection
                        ' A charge already on the reference only has its quantity increased; the
                        ' expiry lookup and master-data check below are skipped.
                        If mdePosRef.MdePosRefChargen.Contains(chg.Charge) Then
                            'chargeneintrag wat da schon, also einfach summieren
                            mdePosRef.MdePosRefChargen(chg.Charge).Menge += chg.Menge
                        Else
                            Dim newRef As MdePositionRefCh = mdePosRef.AddMdePositionCharge(chg.Charge)
                            newRef.Menge = chg.Menge

                            Dim verfallsdatum As DateTime = Nothing
                            ' When no expiry date is found, the charge reference keeps its
                            ' quantity but gets no Verfallsdatum, and the charge is neither
                            ' checked nor created.
                            If Not LookupVerfallsdatum(rsUi, verfallsdatum) Then
                                Continue For
                            End If

                            newRef.Verfallsdatum = verfallsdatum

                            ' This setting decides whether the charge is checked and created per
                            ' variant (with AuspraegungID) or per article only.
                            If UiBasicFunctions.ChargeMitArtikelVarianten(Mandant) Then
                                If Not UiBasicFunctions.ChargeExist(Mandant, mdePos.Artikelnummer, mdePos.AuspraegungID, chg.Charge) Then
                                    Dim infoState As New ApplicationStateInfo
                                    If Not UiBasicFunctions.CreateCharge(Mandant, mdePos.Artikelnummer, mdePos.AuspraegungID, chg.Charge, verfallsdatum, infoState) Then
                                        ' A failed charge creation throws with the state summary.
                                        ' The Catch block then drops the whole reference,
                                        ' including charges already added.
                                        Throw New OfficeLineException(25020, String.Format(My.Resources.Resources.errCharge_X0_anlegen_fehlgeschlagen__X1, chg.Charge, infoState.GetDescriptionSummary))
                                    End If
                                End If
                            Else
                                If Not UiBasicFunctions.ChargeExist(Mandant, mdePos.Artikelnummer, chg.Charge) Then
                                    Dim infoState As New ApplicationStateInfo
                                    If Not UiBasicFunctions.CreateCharge(Mandant, mdePos.Artikelnummer, chg.Charge, verfallsdatum, infoState) Then
                                        Throw New OfficeLineException(25020, String.Format(My.Resources.Resources.errCharge_X0_anlegen_fehlgeschlagen__X1, chg.Charge, infoState.GetDescriptionSummary))
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If

                ' Serial numbers are copied only when the reference has none yet, so repeated
                ' calls do not duplicate them.
                If mdePosRef.Seriennummern.Count = 0 And lagerPos.SeriennummernEintraege.Count > 0 Then
                    For Each snEintrag As SeriennummernEintrag In lagerPos.SeriennummernEintraege
                        mdePosRef.AddMdePositionSeriennummer(snEintrag.Seriennummer)
                    Next
                End If

                ' With pallets enabled, the link comes from palettePos when one is given.
                ' Otherwise the passed nve is used, but only when it is positive and jahr is not
                ' negative.
                If _mitPaletten = True Then
                    If (palettePos IsNot Nothing) Then
                        mdePosRef.AddMdePositionPalette(palettePos.Versandeinheit.ToString, palettePos.Belegjahr, palettePos.StID, palettePos.ReferenzStID)
                    ElseIf nve > 0 AndAlso jahr >= 0 Then
                        mdePosRef.AddMdePositionPalette(nve.ToString, jahr, stId, referenzStId)
                    End If
                End If

                Return mdePosRef
            Catch ex As System.Exception
                ' The exception is logged, the reference is removed, and the original exception is
                ' rethrown to the caller.
                Helper.TraceLog.LogException(ex)
                If mdePosRef IsNot Nothing Then
                    mdePos.MdePosReferenzen.Remove(mdePosRef)
                End If
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Returns the pallet position for the shipping unit and year, or Nothing.
        ''' lagerPosImportiert is passed ByRef and receives the quantities that GetStId0 allocates.
        ''' </summary>
        Private Function GetPalettePos(ByVal rsUi As IGenericRecordset,
                                           ByVal versandeinheit0 As Long,
                                           ByVal belegjahr0 As Short,
                                           ByVal lagerPos As LagerPositionWithArtikel,
                                           ByVal artikelnummer As String,
                                           ByVal auspraegungId As Integer,
                                       ByRef lagerPosImportiert As LagerPositionWithArtikel) As IPalettePosition

            ' versandeinheitFound means a pallet record matched. chargeExists means a match was
            ' found only by the last search variant. stId0 and refStId0 are filled ByRef by the
            ' exists checks.
            Dim versandeinheitFound As Boolean = False
            Dim chargeExists As Boolean = False
            Dim stId0 As Integer = 0
            Dim refStId0 As Integer = 0

            Try
#Region "Same content pallet found?"
                'Check if regular palette with same articles exists in PalettePositionen
                If VersandeinheitSingleExists(rsUi, versandeinheit0, belegjahr0, stId0, refStId0) = True Then
                    'Paletten-Datensatz selektieren
                    versandeinheitFound = True
                Else
                    'Single Palette doesn't exist: Search for Multiartikel Pallet
                    'Detect if articles exist in Paletten
                    If Info.IsNullOrEmpty(artikelnummer) AndAlso Info.IsNullOrEmpty(auspraegungId) Then
                        ' Neither article number nor variant is set, so the mixed-pallet search
                        ' has nothing to match on and the search is aborted.
                        Dim errorText = String.Format(My.Resources.errPalPosSearchFailed)
                        Throw New OfficeLineException(errorText)
                    End If

                    If VersandeinheitMischpaletteExists(rsUi, versandeinheit0, belegjahr0, artikelnummer, auspraegungId, "", "", stId0, refStId0, False) = True Then
                        'Paletten-Datensatz selektieren
                        versandeinheitFound = True
                    Else
                        If Not (lagerPos Is Nothing) Then
                            Dim foundChargenNr As String = ""
                            Dim foundSeriennr As String = ""
                            ' In VB this parses as Not (Any = False), so it is true when entries
                            ' exist. Only the first charge and the first serial number take part
                            ' in the search.
                            If Not (lagerPos.ChargenCollection.Any) = False Then
                                foundChargenNr = lagerPos.ChargenCollection.FirstOrDefault.Charge
                            End If
                            If Not (lagerPos.SeriennummernEintraege.Any) = False Then
                                foundSeriennr = lagerPos.SeriennummernEintraege.FirstOrDefault.Seriennummer
                            End If

                            If VersandeinheitMischpaletteExists(rsUi, versandeinheit0, belegjahr0, artikelnummer, auspraegungId, foundChargenNr, foundSeriennr, stId0, refStId0, False) = True Then
                                'Paletten-Datensatz selektieren
                                versandeinheitFound = True
                            ElseIf VersandeinheitMischpaletteExists(rsUi, versandeinheit0, belegjahr0, artikelnummer, auspraegungId, foundChargenNr, foundSeriennr, stId0, refStId0, True) = True Then
                                'Paletten-Datensatz selektieren
                                chargeExists = True
                                ' The last search variant resets the ids to 0. Because
                                ' versandeinheitFound stays False, the StID filter in the reader
                                ' loop is skipped and any stock row may be used.
                                stId0 = 0
                                refStId0 = 0
                            Else
                                stId0 = 0
                                refStId0 = 0
                            End If
                        End If
                    End If
                End If
#End Region

                'Regular pallet with same content exists: get stId and refStId and re-import regular pallet content
                If versandeinheitFound OrElse chargeExists Then
                    ' Allocation runs only for a negative BestandsWirkung and when a stock
                    ' position exists. Two passes call the select with its last argument True and
                    ' then False. The first row accepted by GetStId0 ends both loops.
                    If BestandsWirkung < 0 AndAlso lagerPos IsNot Nothing Then
                        Dim chargenNr As String = ""
                        Dim serienNr As String = ""
                        If lagerPos.ChargenCollection.Any Then
                            chargenNr = lagerPos.ChargenCollection.FirstOrDefault.Charge
                        End If
                        If lagerPos.SeriennummernEintraege.Any Then
                            serienNr = lagerPos.SeriennummernEintraege.FirstOrDefault.Seriennummer
                        End If

                        Dim stIdFound As Boolean = False
                        For durchlauf As Integer = 1 To 2
                            Using reader As IGenericReader = UIBelegDataProvider.GetPalettePosBestandSelectCommand(Mandant, versandeinheit0, belegjahr0, artikelnummer, auspraegungId, chargenNr, serienNr, 0D, durchlauf = 1).ExecuteReader()
                                While reader.Read()
                                    If versandeinheitFound Then
                                        ' When a pallet was already identified, rows belonging to
                                        ' another StID or ReferenzStID are skipped.
                                        If Not (stId0 = reader.GetInt32("StID") AndAlso refStId0 = reader.GetInt32("ReferenzStID")) Then
                                            Continue While
                                        End If
                                    End If

                                    If GetStId0(versandeinheit0, belegjahr0, stId0, refStId0, lagerPos, chargenNr, serienNr, reader, lagerPosImportiert) Then
                                        versandeinheitFound = True
                                        stIdFound = True
                                        Exit While
                                    End If
                                End While
                            End Using

                            If stIdFound Then
                                Exit For
                            End If
                        Next
                    End If
                End If

                ' A match found only through chargeExists, with no row accepted by GetStId0, ends
                ' here with Nothing.
                If Not versandeinheitFound Then
                    Return Nothing
                End If

                'Paletten-Datensatz selektieren
                If versandeinheit0 > 0 AndAlso belegjahr0 > 0 Then
                    Try
                        Log.DebugFormat("[{0}] {1}: {2}", LogName, "LookupPalettePos", "Versandeinheit laden...")
                        Helper.TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, "LookupPalettePos", "Versandeinheit laden...")

                        Return PalettenManager.GetPalettePos(versandeinheit0.ToString, belegjahr0, stId0)
                    Catch ex As Exception
                        Throw
                    End Try
                Else
                    Return Nothing
                End If

            Catch ex As Exception
                ' The exception is logged here and rethrown, so inner failures are traced once at
                ' this level.
                Helper.TraceLog.LogException(ex)
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Selects the StID and ReferenzStID of a previously imported pallet and merges the available quantity into the imported stock position.
        ''' </summary>
        Private Function GetStId0(ByVal versandeinheit0 As Long, ByVal belegjahr0 As Short, ByRef stId0 As Integer, ByRef referenzStId0 As Integer, ByVal lagerPos As LagerPositionWithArtikel, ByVal chargenNr As String, ByVal serienNr As String, ByVal reader As IGenericReader, ByRef lagerPosImportiert As LagerPositionWithArtikel) As Boolean
            ' Returns True and sets the ByRef ids only when this reader row still has quantity
            ' left to allocate.
            Try
                ' Prüfung ob Komposition existiert in Abhängigkeit der Komponenten die in der Dokumentenposition angegeben vorhanden sind und die Auspraegung in der Versandeinheit vorhanden ist
                '---------------------------------------------------------------------------------------
                'Menge der vorhandenen Komposition=Gegenmenge/Menge (aufgerundete Menge)
                Dim menge As Decimal = Nothing
                Dim mengeKomposition As Decimal = Nothing

                ' The counter-quantity comes from the serial-number quantity, the charge quantity
                ' or the base quantity, depending on which identifier the row carries.
                Dim gegenmenge As Decimal
                If Not Info.IsNullOrEmpty(reader.GetString("Seriennummer")) Then
                    gegenmenge = reader.GetDecimal("SeriennummerMenge")
                ElseIf Not Info.IsNullOrEmpty(reader.GetString("Charge")) Then
                    gegenmenge = reader.GetDecimal("ChargeMenge")
                Else
                    gegenmenge = reader.GetDecimal("MengeBasis")
                End If

                Dim palLagerpositionen As PalettenLagerpositionen
                Dim key As String

                'Hier noch den StId und RefStId bearbeiten
                Dim keyPrefix As String = PalettenLagerpositionen.MakeKey(versandeinheit0, belegjahr0, 0)
                ' The key built with StID 0 has its last character dropped. The result is used as
                ' a Like prefix to select the entries for this shipping unit and year.
                keyPrefix = Left(keyPrefix, Len(keyPrefix) - 1)
                palLagerpositionen = New PalettenLagerpositionen(PalettenLagerpositionen.Where(Function(x) x.Key Like keyPrefix & "*").ToDictionary(Function(x) x.Key, Function(x) x.Value))

                ' The full key includes the row's StID and ReferenzStID, so consumption is tracked
                ' separately for each pallet row.
                key = PalettenLagerpositionen.MakeKey(versandeinheit0, belegjahr0, reader.GetInt32("StID"), reader.GetInt32("ReferenzStID"))

                'bereits kompensierte Gegenmengen der Komposition
                If palLagerpositionen.ContainsKey(key) Then
                    ' This is the base quantity already taken from this pallet row by earlier
                    ' calls. Without an entry it stays 0.
                    mengeKomposition = palLagerpositionen.Item(key).MengeBasis
                End If

                'Komposition vorhanden zum Kompensieren
                'Es sind entweder 
                '- die betragsmäßige Gegenmenge >0 und der Gegenmenge des Dokuments oder gleich die Gegenmenge der Komposition verfügbar -> Menge=gegenemnge
                'andernfalls ist die Menge der Komposition=0
                If mengeKomposition < gegenmenge Then
                    'verfügbare gegenmenge der Komposition
                    If gegenmenge - mengeKomposition >= lagerPos.MengeBasis Then 'od. größer
                        menge = lagerPos.MengeBasis
                    ElseIf gegenmenge - mengeKomposition > 0 Then
                        menge = gegenmenge - mengeKomposition
                    Else
                        'Gegenmenge wird dann verdrängt, wenn gegenmenge endgültig verwendet.
                        menge = 0
                    End If
                End If
                '---------------------------------------------------------------------------------------

                If menge > 0 Then
                    ' A clone is used so the caller's lagerPos stays unchanged. The clone carries
                    ' only the allocated base quantity, with Menge 0 and at most one charge and
                    ' one serial number.
                    Dim lagerposClone As LagerPositionWithArtikel = lagerPos.Clone

                    lagerposClone.Menge = 0 'Merged Menge der Position im Beleg immer auf Nulll
                    lagerposClone.MengeBasis = 0
                    lagerposClone.ChargenCollection.Clear()
                    lagerposClone.SeriennummernEintraege.Clear()

                    lagerposClone.Menge = 0
                    lagerposClone.MengeBasis = menge

                    If Not Info.IsNullOrEmpty(chargenNr) Then
                        lagerposClone.ChargenCollection.Add(New Charge With {.Charge = chargenNr, .Menge = menge})
                    End If

                    If Not Info.IsNullOrEmpty(serienNr) Then
                        lagerposClone.SeriennummernEintraege.Add(New Seriennummer With {.Seriennummer = serienNr})
                    End If

                    ' The allocation is merged into both lagerPosImportiert and the shared
                    ' dictionary, so the next call sees a higher mengeKomposition. For example,
                    ' two lines of 6 against gegenmenge 10 receive 6 and then 4.
                    lagerPosImportiert = lagerPosImportiert.Merge(lagerposClone)
                    Me.PalettenLagerpositionen.Merge(key, lagerposClone)

                    ' The ByRef ids take this row's values, so GetPalettePos loads the pallet the
                    ' quantity was taken from.
                    If stId0 <> reader.GetInt32("StID") Then
                        stId0 = reader.GetInt32("StID")
                    End If

                    If referenzStId0 <> reader.GetInt32("ReferenzStID") Then
                        referenzStId0 = reader.GetInt32("ReferenzStID")
                    End If

                    Return True
                Else
                    ' Nothing is left on this row, so the reader loop in GetPalettePos moves on to
                    ' the next row.
                    Return False
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function

#End Region

    End Class

End Namespace
