Option Strict On
Option Explicit On
Option Infer Off

Imports Renlarex.Core
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine
Imports Renlarex.OfficeLine.Utilities
Imports System.Collections.Generic
Imports System.Text
Imports System.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi
Imports Renlarex.OfficeLine.Wawi.Tools
Imports belnetor.OfficeLine
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Wawi.Extension
Imports belnetor.Sage100.Integration.Lager

Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.Basic

Imports belnetor.OfficeLine.Wawi.MDE.MDEEnum

Partial Public MustInherit Class MdeBelegConverterBaseAbf
    Inherits MdeBelegConverterBase

#Region "General Properties and methods"

#End Region

#Region "Code for ABF Conversion"

    ''' <summary>
    ''' Prüft ob die Chargen einer vorhandenen MDE Position zu den Chargen des Positionselements passen.
    ''' </summary>
    Private Function GetExistingMdePosSubChargenValid(ByVal posElement As AbfBelegPositionsBaseElement, ByVal mdePosTmp As MdeBelegPosition, Optional ByVal sollcharge As String = Nothing) As Boolean
        ' The obligation flags must agree first, so a position created with batch duty is
        ' never reused for an element without it, or the other way round.
        If Not Equals(posElement.ChargenPflicht, mdePosTmp.Chargenpflicht) Then
            Return False
        End If

        Dim chargen As ChargenEintragCollection = Nothing
        If posElement.Lagerplatz IsNot Nothing Then
            chargen = posElement.Lagerplatz?.ChargenFlat()
        End If

        ' Returns True when the element carries no batches or no reference of this position
        ' holds a batch, because there is then nothing to compare.
        If Not chargen?.Any() OrElse Not mdePosTmp.MdePosReferenzen.Any(Function(r As MdePositionReferenz) r.MdePosRefChargen.Any()) Then
            Return True
        End If

        ' A requested batch that already sits on any reference accepts the position, even if
        ' its other batches differ from the element's.
        If Not String.IsNullOrEmpty(sollcharge) AndAlso mdePosTmp.MdePosReferenzen.Any(Function(r As MdePositionReferenz) r.MdePosRefChargen.Any(Function(ch As MdePositionRefCh) ch.Charge = sollcharge)) Then
            Return True
        End If

        ' One shared batch between the element and any batch-holding reference is enough; the
        ' outer loop stops as soon as a match is found.
        If chargen?.Any() AndAlso mdePosTmp.MdePosReferenzen.Any(Function(r As MdePositionReferenz) r.MdePosRefChargen.Any()) Then
            Dim gefunden As Boolean = False
            For Each referenz As MdePositionReferenz In mdePosTmp.MdePosReferenzen.Where(Function(r As MdePositionReferenz) r.MdePosRefChargen.Any())
                If gefunden Then
                    Exit For
                End If
                For Each refCharge As ChargenEintrag In referenz.Chargen
                    If chargen.Any(Function(c As ChargenEintrag) c.Charge = refCharge.Charge) Then
                        gefunden = True
                        Exit For
                    End If
                Next
            Next
            If Not gefunden Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Prüft ob die Seriennummern einer vorhandenen MDE Position zu den Seriennummern des Positionselements passen.
    ''' </summary>
    Private Function GetExistingMdePosSubSerienNrValid(ByVal posElement As AbfBelegPositionsBaseElement, ByVal mdePosTmp As MdeBelegPosition) As Boolean
        ' The serial number duty must agree first; otherwise the position is not reused.
        If Not Equals(posElement.SeriennummernPflicht, mdePosTmp.Nachweispflicht) Then
            Return False
        End If

        Dim seriennummern As SeriennummernEintragCollection = Nothing
        If posElement.Lagerplatz IsNot Nothing Then
            ' Serial numbers are gathered from every storage place of the element, and
            ' Distinct drops repeated entries. If none are found the collection stays Nothing.
            Dim liste As List(Of SeriennummernEintrag) = posElement.Lagerplatz?.SelectMany(Function(l As LagerPosition) l.SeriennummernEintraege).ToList().Distinct().ToList()
            liste?.ForEach(Sub(s As SeriennummernEintrag)
                               If seriennummern Is Nothing Then
                                   seriennummern = New SeriennummernEintragCollection()
                               End If
                               seriennummern.Add(s)
                           End Sub)
        End If

        If Not seriennummern?.Any() OrElse Not mdePosTmp.MdePosReferenzen.Any(Function(r As MdePositionReferenz) r.MdePosRefSeriennummern.Any()) Then
            Return True
        End If

        ' One shared serial number with any reference is enough to accept the position.
        If seriennummern?.Any() AndAlso mdePosTmp.MdePosReferenzen.Any(Function(r As MdePositionReferenz) r.MdePosRefSeriennummern.Any()) Then
            Dim gefunden As Boolean = False
            For Each referenz As MdePositionReferenz In mdePosTmp.MdePosReferenzen.Where(Function(r As MdePositionReferenz) r.MdePosRefSeriennummern.Any())
                If gefunden Then
                    Exit For
                End If
                For Each refSn As SeriennummernEintrag In referenz.Seriennummern
                    If seriennummern.Any(Function(s As SeriennummernEintrag) s.Seriennummer = refSn.Seriennummer) Then
                        gefunden = True
                        Exit For
                    End If
                Next
            Next
            If Not gefunden Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Legt eine Positionsreferenz an einer MDE Position an bzw. erhöht deren Menge.
    ''' </summary>
    Friend Function AddMdePosReferenz(ByVal mdePos As MdeBelegPosition, ByVal mengeBasis As Decimal, ByVal posElement As AbfBelegPositionsBaseElement, ByVal stueck As BelegStueckliste, ByVal charge As String) As MdePositionReferenz
        ' The element is either a document line or a BOM part; for a part, the parent line
        ' supplies handles, dates and address data.
        Dim belegPos As BelegPosition
        If posElement.istBelegPosition Then
            belegPos = posElement.BelegPosition
        Else
            belegPos = posElement.BelegStueckliste.Parent
        End If

        ' Purchase lines are referenced as "EK" and all others as "VK". Together with the line
        ' handle this is the key for reusing a reference.
        Dim referenzTyp As String = "VK"
        If belegPos.Erfassungsart = Erfassungsart.Einkauf Then
            referenzTyp = "EK"
        End If

        Dim referenz As MdePositionReferenz
        ' Without a BOM part argument the lookup matches ReferenzBelPosStId against the
        ' element's own part handle, or 0 for a plain document line.
        If stueck Is Nothing Then
            referenz = mdePos.MdePosReferenzen.FirstOrDefault(Function(r As MdePositionReferenz) r.ReferenzTyp = referenzTyp AndAlso r.ReferenzBelPosId = belegPos.Handle AndAlso r.ReferenzBelPosStId = If(posElement.istBelegPosition, 0, posElement.Handle))
        Else
            referenz = mdePos.MdePosReferenzen.FirstOrDefault(Function(r As MdePositionReferenz) r.ReferenzTyp = referenzTyp AndAlso r.ReferenzBelPosId = belegPos.Handle AndAlso r.ReferenzBelPosStId = stueck.Handle)
        End If

        If referenz Is Nothing Then
            referenz = mdePos.addMdePositionReferenz()
            With referenz
                .ReferenzTyp = referenzTyp
                .ReferenzBelId = belegPos.BelegHandle
                .Referenznummer = CreateMdeReferenznummerAbf(belegPos.Parent)
                .ReferenzA0Empfaenger = belegPos.Parent.A0Konto
                .ReferenzA1AdressNr = belegPos.Parent.A1AdressNummer
                .ReferenzBelPosId = belegPos.Handle
                ' The part handle from stueck takes precedence over the element's own handle;
                ' a plain document line keeps 0.
                .ReferenzBelPosStId = 0
                If Not posElement.istBelegPosition Then
                    .ReferenzBelPosStId = posElement.Handle
                End If
                If stueck IsNot Nothing Then
                    .ReferenzBelPosStId = stueck.Handle
                End If
                .MengeBasis = mengeBasis
                ' Menge is held in the MDE position's quantity type, derived from the base
                ' quantity.
                .Menge = referenz.Parent.ConvertBasisMenge(mengeBasis, CType(referenz.Parent.MengeArt, ArtikelMengenart))
                .VorPosId = belegPos.VorgangspositionsHandle
                ' For purchases a valid confirmed date takes precedence over the requested
                ' delivery date.
                If belegPos.Parent.Erfassungsart = Erfassungsart.Einkauf AndAlso DateTimeHelper.IsValidDate(belegPos.EKBestaetigterTermin) Then
                    .Liefertermin = belegPos.EKBestaetigterTermin
                Else
                    .Liefertermin = belegPos.Liefertermin
                End If
            End With
        Else
            ' An existing reference accumulates, so capturing 3 base units twice on the same
            ' line gives MengeBasis 6, and Menge grows by each converted share.
            referenz.MengeBasis += mengeBasis
            referenz.Menge += referenz.Parent.ConvertBasisMenge(mengeBasis, CType(referenz.Parent.MengeArt, ArtikelMengenart))
        End If

        ' The batch quantity is kept in base units, without conversion.
        If Not Info.IsNullOrEmpty(charge) Then
            Dim refCharge As MdePositionRefCh = referenz.MdePosRefChargen.FirstOrDefault(Function(ch As MdePositionRefCh) ch.Charge = charge)
            If refCharge Is Nothing Then
                refCharge = referenz.AddMdePositionCharge(charge)
                refCharge.Menge = mengeBasis
            Else
                refCharge.Menge += mengeBasis
            End If
        End If

        If mdePos IsNot Nothing Then
            ' The position takes the earliest delivery date of all its references and is
            ' recomputed after every addition.
            mdePos.Liefertermin = mdePos.MdePosReferenzen.Min(Function(x As MdePositionReferenz) x.Liefertermin)
        End If

        Return referenz
    End Function

    ''' <summary>
    ''' Sagt aus ob beim Erzeugen bzw. Buchen einer MDE Position eine Stückliste vorhanden sein muss.
    ''' </summary>
    ''' <param name="pos"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsStuecklistenFreigabeRequired(ByVal pos As BelegPosition) As Boolean


        'wieviel bei einer PSL erzeugt werden kann, hängt von der expliziten Konfiguration 'PSLModus bei der MDE Belegart ab.
        'Diesen Modus kann man verwenden um die Anzahl von zu erzeugenden Positionsreferenzen steuerbar zu machen.
        'bei dem Modus "OhneUnterbaugruppen" soll für eine Unterbaugruppe keine MDE Position erzeugt werden.
        'bei dem Modus "Packstueck" wird die Stückliste nur als eine MDE Position gesehen.
        'bei dem Modus "KeineStueckliste" wird die Stückliste genauso behandelt wie eine Handelspositionen.
        'bei der Einstellung KeineStückliste sind freie Artikel (ohne Nummer) nicht zulässig.
        'Die Verpackungskomponente wird hier nicht berücksichtigt.
        Dim zulaessig As Boolean = True
        ' Trade BOMs and unknown types never get their own part positions. PSL and HSL depend
        ' on the mode of the MDE document type. This overload has no level, so
        ' OhneUnterbaugruppen keeps True.
        Select Case pos.Stuecklistentyp
            Case Stuecklistentyp.Handel
                zulaessig = False
            Case Stuecklistentyp.PSL
                Select Case Me.MdeBelegart.StuecklistenModusPSL
                    Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModeKeineStueckliste
                        zulaessig = False
                    Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModePackstueck
                        ' In package mode an article that is itself a package counts as a
                        ' single position, without parts.
                        If MdeBasicFunctions.ArtikelIstPackstueck(Man, pos.Artikelnummer) Then
                            zulaessig = False
                        End If
                    Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModeOhneUnterbaugruppen

                End Select
            Case Stuecklistentyp.HSL
                Select Case Me.MdeBelegart.StuecklistenModusHSL
                    Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModeKeineStueckliste
                        zulaessig = False
                    Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModePackstueck
                        If MdeBasicFunctions.ArtikelIstPackstueck(Man, pos.Artikelnummer) Then
                            zulaessig = False
                        End If
                    Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModeOhneUnterbaugruppen

                End Select
            Case Else
                zulaessig = False
        End Select
        Return zulaessig

    End Function

    Private Function IsStuecklistenFreigabeRequired(artikel As String, istPackstueck As Boolean, ebene As Integer) As Boolean


        'wieviel bei einer PSL erzeugt werden kann, hängt von der expliziten Konfiguration 'PSLModus bei der MDE Belegart ab.
        'Diesen Modus kann man verwenden um die Anzahl von zu erzeugenden Positionsreferenzen steuerbar zu machen.
        'bei dem Modus "OhneUnterbaugruppen" soll für eine Unterbaugruppe keine MDE Position erzeugt werden.
        'bei dem Modus "Packstueck" wird die Stückliste nur als eine MDE Position gesehen.
        'bei dem Modus "KeineStueckliste" wird die Stückliste genauso behandelt wie eine Handelspositionen.
        'bei der Einstellung KeineStückliste sind freie Artikel (ohne Nummer) nicht zulässig.
        'Die Verpackungskomponente wird hier nicht berücksichtigt.
        Dim zulaessig As Boolean = True
        Dim ArtStueckListentyp As Stuecklistentyp
        Dim istFertigungsArtikel As Boolean

        Dim sFilter As New StringBuilder()

        ' The article number is quoted with SqlStrings.ToSqlString before it goes into the
        ' filter.
        sFilter.AppendFormat("Mandant = {0} AND Artikelnummer = {1}", Man.Id, SqlStrings.ToSqlString(artikel))

        ' An article not found in ELBELORArtikel defaults to a trade BOM and to not being a
        ' production article, which yields False.
        ArtStueckListentyp = CType(Man.MainDevice.GenericConnection.Lookup.GetInt16("Stuecklistentyp", "ELBELORArtikel", sFilter.ToString(), CShort(Stuecklistentyp.Handel)), Stuecklistentyp)
        istFertigungsArtikel = Man.MainDevice.GenericConnection.Lookup.GetBoolean("IstFertigungsartikel", "ELBELORArtikel", sFilter.ToString(), False)

        ' Production articles follow StuecklistenModusRL whatever their BOM type and return
        ' before the type check below.
        If istFertigungsArtikel Then

            Select Case Me.MdeBelegart.StuecklistenModusRL
                Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModeKeineStueckliste
                    zulaessig = False
                Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModePackstueck
                    If istPackstueck Then
                        zulaessig = False
                    End If
                Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModeOhneUnterbaugruppen
                    ' Level 1 is the top assembly; only deeper levels count as subassemblies
                    ' and are left out.
                    If ebene > 1 Then
                        zulaessig = False
                    End If
            End Select
            Return zulaessig
        End If

        Select Case ArtStueckListentyp
            Case Stuecklistentyp.Handel
                zulaessig = False
            Case Stuecklistentyp.PSL
                Select Case Me.MdeBelegart.StuecklistenModusPSL
                    Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModeKeineStueckliste
                        zulaessig = False
                    Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModePackstueck
                        If istPackstueck Then
                            zulaessig = False
                        End If
                    Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModeOhneUnterbaugruppen
                        If ebene > 1 Then
                            zulaessig = False
                        End If
                End Select
            Case Stuecklistentyp.HSL
                Select Case Me.MdeBelegart.StuecklistenModusHSL
                    Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModeKeineStueckliste
                        zulaessig = False
                    Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModePackstueck
                        ' For HSL the package check is looked up for the article itself rather
                        ' than taken from istPackstueck.
                        If MdeBasicFunctions.ArtikelIstPackstueck(Man, artikel) Then
                            zulaessig = False
                        End If
                    Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModeOhneUnterbaugruppen
                        If ebene > 1 Then
                            zulaessig = False
                        End If
                End Select
            Case Else
                zulaessig = False
        End Select
        Return zulaessig

    End Function

    ''' <summary>
    ''' Bereitet bei einem Beleg die Positionen für das automatische Ausfüllen einer MDE Position vor.
    ''' </summary>
    ''' <param name="pos"></param>
    ''' <remarks></remarks>
    Private Sub prepareBelegPosition4AutoMenge(ByVal pos As BelegPosition, ByVal menge As Decimal)
        Dim umrechnungsFaktor As Decimal = 0
        Dim nachkommaStellen As Short = 0

        ' Purchase lines only know base and trade units. Any other quantity type leaves the
        ' factor at 0.
        If pos.Erfassungsart = Erfassungsart.Einkauf Then
            If pos.Mengenart = ArtikelMengenart.Basismenge Then
                'nachgeben der Basismenge vorgeben
                umrechnungsFaktor = 1
                nachkommaStellen = pos.MengeBasisNks
            ElseIf pos.Mengenart = ArtikelMengenart.Handelsmenge Then
                'nachgeben der Handelsmenge vorgeben
                umrechnungsFaktor = pos.UmrechnungsfaktorHandelME
                nachkommaStellen = pos.MengeHandelNks
            End If
        Else
            If pos.Mengenart = ArtikelMengenart.Basismenge Then
                'nachgeben der Basismenge vorgeben
                umrechnungsFaktor = 1
                nachkommaStellen = pos.MengeBasisNks
            ElseIf pos.Mengenart = ArtikelMengenart.Handelsmenge Then
                'nachgeben der Handelsmenge vorgeben
                umrechnungsFaktor = pos.UmrechnungsfaktorHandelME
                nachkommaStellen = pos.MengeHandelNks
            ElseIf pos.Mengenart = ArtikelMengenart.Verpackungsmenge Then
                'nachgeben der Verpackungsmenge vorgeben
                umrechnungsFaktor = pos.UmrechnungsfaktorHandelME * pos.VKUmrechnungsfaktorVerpackungsME
                nachkommaStellen = pos.VKMengeVerpackungNks
            ElseIf pos.Mengenart = ArtikelMengenart.Lagermenge Then
                'nachgeben der Lagermenge vorgeben
                umrechnungsFaktor = pos.UmrechnungsfaktorLagerME
            End If
        End If

        ' A factor of 0, from an unhandled quantity type or an unset conversion factor, is
        ' treated as 1, so the quantity is taken unchanged instead of being transformed by
        ' zero.
        If umrechnungsFaktor = 0 Then
            umrechnungsFaktor = 1
        End If

        'prüfung ob menge noch umgerechnet werden muss
        If umrechnungsFaktor <> 1 Then

            ' The quantity is converted with the unit's factor and that unit's decimal places;
            ' with factor 1 it is applied as given.
            menge = ArtikelMengen.Transform(menge, umrechnungsFaktor, False, nachkommaStellen, 0)

        End If

        'ergebnis auf die Position anwenden
        pos.Menge = menge
        ' The base quantity is derived again from the new Menge before calculating, so both
        ' stay consistent.
        pos.RefreshBasismenge(True, 0)
        'Berechnung aufrufen um aktuelle konsistenten Zustand sicherzustellen.
        pos.Calculate()

    End Sub

#End Region

#Region "general methods and properties"

#End Region

End Class
