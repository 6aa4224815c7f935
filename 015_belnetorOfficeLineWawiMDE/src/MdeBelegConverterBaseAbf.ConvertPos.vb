' Converts one article BelegPosition, or one BelegStueckliste component of it, into
' MdeBelegPosition entries. It creates one entry per Lagerplatz row, or one per non-zero Charge of
' such a row when mitSollChargen is set, or a single entry without a place when no place
' assignment applies. Each entry is built by ConvertAbfBelegPos2MdeBelegPosLagerpos, or for
' Fertigungsartikel children by ConvertPpsRessourcenKopf2MdeBelegPos, which receives the level
' ebene and a parent MDE position. For a component, the Stückliste modes of MdeBelegart decide
' first whether the component itself is converted and then whether its direct Stuecklisten are
' converted one level deeper. Start and end timestamps frame the work, and any failure is rethrown
' as OfficeLineException 5405 with the position number.
#Region "Imports"

Imports belnetor.OfficeLine.Integration.Chargen


Imports belnetor.OfficeLine.Shared
Imports belnetor.Shared
Imports belnetor.Sage100.Wawi.Mde
Imports belnetor.Sage100.Integration.Telrirel
Imports belnetor.Sage100.Integration.Reservierung
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Wawi.BelegBasic

#End Region

Partial Public MustInherit Class MdeBelegConverterBaseAbf
    Inherits MdeBelegConverterBase

    ''' <summary>
    ''' Returns True when the position was converted or deliberately skipped, and False as soon as
    ''' any conversion call reports failure. Passing Nothing for stueck converts the position
    ''' itself; otherwise stueck is converted as a component, and mdePosParent is used only in that
    ''' case. The method itself goes only one level below stueck, through stueck.Stuecklisten.
    ''' </summary>
    Public Overridable Function ConvertAbfBelegPos2MdeBelegPos(ByVal pos As BelegPosition, ByVal stueck As BelegStueckliste, ByVal ebene As Integer, ByVal mitSollChargen As Boolean, ByVal mdePosParent As MdeBelegPosition, ByRef mdePosResult As MdeBelegPosition) As Boolean
        ' Both guards sit before the Try, so no timestamps are set for them; Nothing returned from
        ' a Boolean function becomes False.
        If MdeBeleg Is Nothing Then Return Nothing
        ' Non-article positions count as handled and produce no MDE entry.
        If pos.Positionstyp <> Positionstyp.Artikel Then Return True

        'Imports Pos in MdeBelegpos
        Try
            LoggerNLog.Info(String.Format("Freigabe Abf (ConvertAbfBelegPos2MdeBelegPos): BelPosID: {0}", pos.Handle))
            ' Cleared first so the caller's variable holds no entry from an earlier call when this
            ' one creates none, for example when the article has no MDE release.
            mdePosResult = Nothing
            ' The timestamp goes on whichever object is being converted; the Finally block sets
            ' the matching end mark on the same object, even after early returns or exceptions.
            If stueck Is Nothing Then
                SetTimestamp(pos, MdeEnum.MDE_TIMESTAMP.MDE_TIMESTAMP_START)
            Else
                SetTimestamp(stueck, MdeEnum.MDE_TIMESTAMP.MDE_TIMESTAMP_START)
            End If

            ' istFert is computed in both branches because the Unterstückliste part below uses it
            ' to route children and to raise the Phantom warning.
            Dim istFert As Boolean
            If stueck Is Nothing Then
                'Keine Stücklist   
                If MdeBasicFunctions.ArtikelMitMdeFreigabe(Man, pos.Artikelnummer, pos.AuspraegungsHandle, MdeBeleg.MdeBelegKennzeichen) = False Then
                    ' Only the plain position is filtered by ArtikelMitMdeFreigabe; components are
                    ' filtered by the Stückliste modes further down instead.
                    Return True
                End If
                istFert = MdeBasicFunctions.IstFertigungsartikel(Man, pos.Artikelnummer)
            Else
                'Stücklist
                istFert = MdeBasicFunctions.IstFertigungsartikel(Man, stueck.Artikelnummer)
            End If

            If stueck Is Nothing Then
                'Posotion kein Stücklisten-Artikel =================================================================================
                LoggerNLog.Info(String.Format("Freigabe Abf (ConvertAbfBelegPos2MdeBelegPos): BelPosID: {0} (kein Stücklisten-Artikel ({1}))", pos.Handle, pos.Artikelnummer))

                'Sollpositionen enstehen schon in der Leistungserfassung vor dem MDE-Freigabe
                'However: Stimmt die Lagerplatzaufteilung (Mengen) ?

                'Lagerpositionen laden
                If pos.Lagerplatz Is Nothing Then
                    ' An empty collection is attached so the scan and the Count-based loop below
                    ' run without null checks; such a position then has no place assignment.
                    pos.Lagerplatz = New LagerPositionCollection()
                End If

                ' Becomes True if at least one entry has a positive MengeBasis and a positive
                ' PlatzHandle; e.g. entries (4, place 0) and (0, place 7) leave it False, while
                ' (4, place 7) sets it.
                Dim hatLagerplatzzuordnung As Boolean = False
                For Each lagerpos As LagerPosition In pos.Lagerplatz
                    If lagerpos.MengeBasis > 0D And lagerpos.PlatzHandle > 0 Then
                        hatLagerplatzzuordnung = True
                        Exit For
                    End If
                Next

                ' The quantity check runs after the scan above, so hatLagerplatzzuordnung reflects
                ' the entries before any repair; HauptStueckliste positions are never repaired
                ' here.
                If pos.Positionstyp = Positionstyp.Artikel AndAlso
                        pos.Stuecklistentyp <> Stuecklistentyp.HauptStueckliste Then
                    If Not ValidateLagerplatzaufteilung(pos) Then
                        'Lagerplatzaufteilung reparieren
                        RepairLagerplatzaufteilungMengen(Man, pos)
                    End If
                End If

                'Mde-Belegpositionen erzeugen
                If hatLagerplatzzuordnung = False Or pos.Stuecklistentyp = Stuecklistentyp.HauptStueckliste _
                    Or pos.HatLagerplatzzuordnung = True Then   'Parameter mit Version 917 auf True gesetzt (wegen geplanter Fertigung nicht freigegebener Artikel)
                    'Hauptpo. wird immer Knotweise (ohne Lagerplatz) übertragen (i.A.: Kopf-Hauptpo. gehört zu allen Unterpos.)
                    'Ppsauftragspositionen haben i.A. keine Lager- oder Chargenplatzzuordnung 
                    LoggerNLog.Info(String.Format("Freigabe Abf (ConvertAbfBelegPos2MdeBelegPos): BelPosID: {0} (ohne Lagerplatz-Freigabe)", pos.Handle))
                    ' This branch runs when no entry qualified, when the position is a
                    ' HauptStueckliste, or when pos.HatLagerplatzzuordnung is True, so the
                    ' per-place branch needs all three to be false. A single MDE entry then
                    ' carries the whole MengeBasis.
                    Dim lagerplatzhandle As Integer
                    If pos.Stuecklistentyp = Stuecklistentyp.HauptStueckliste Then
                        ' For a HauptStueckliste the place handle comes from its Stueckliste,
                        ' together with a flag telling whether Erfassungsart is 4000; all other
                        ' positions get place handle 0.
                        lagerplatzhandle = GetLagerplatzFromStueckliste(pos.Stueckliste, CInt(pos.Erfassungsart) = 4000)
                    Else
                        lagerplatzhandle = 0
                    End If
                    ' Plain positions pass no parent; a False result aborts the whole conversion.
                    If Not ConvertAbfBelegPos2MdeBelegPosLagerpos(pos, stueck, ebene, pos.MengeBasis, lagerplatzhandle, "", Nothing, mdePosResult) Then
                        Return False
                    End If
                Else
                    'Mde-Belegpositionen-Lager--------------------------------------------------------------------------------------
                    LoggerNLog.Info(String.Format("Freigabe Abf (ConvertAbfBelegPos2MdeBelegPos): BelPosID: {0} (mit Lagerplatz-Freigabe ({1}))", pos.Handle, pos.Lagerplatz.Count))
                    Dim i As Integer
                    ' Every Lagerplatz entry is visited in collection order, whatever its own
                    ' quantity or handle.
                    For i = 0 To pos.Lagerplatz.Count - 1
                        Dim chargePlatz As Boolean = False
                        Dim lagerpos As LagerPosition = pos.Lagerplatz(i)
                        ' Without mitSollChargen, any Chargen data is ignored and the entry is
                        ' converted as one quantity.
                        If mitSollChargen Then
                            'verhindern, dass ein Chargenobject angelegt wird.
                            If lagerpos.ChargenCollection Is Nothing Then
                                ' An empty collection is attached so the Any test can run; an
                                ' entry without Chargen then takes the non-Charge path.
                                lagerpos.ChargenCollection = New ChargenEintragCollection()
                            End If
                            ' Any non-zero Menge counts, negative amounts included.
                            chargePlatz = lagerpos.ChargenCollection.Any(Function(c) c.Menge <> 0)
                        End If

                        If chargePlatz Then
                            LoggerNLog.Info(String.Format("Freigabe Abf (ConvertAbfBelegPos2MdeBelegPos): BelPosID: {0} (mit Lagerplatz-Freigabe (Charge))", pos.Handle))
                            'Mde-Belegpositionen-Chargen--------------------------------------------------------------------------------------
                            '## Nicht für die Chargeverwaltung verwendete pos.ChargenCollection "löschen"	
                            For Each charge As ChargenEintrag In lagerpos.ChargenCollection.Where(Function(c) c.Menge <> 0)
                                ' One MDE entry per Charge with a non-zero Menge, using the Charge
                                ' amount instead of the place quantity; e.g. amounts 3, 0 and 2 on
                                ' place 7 give two calls, one with 3 and one with 2, both for
                                ' place 7.
                                If Not ConvertAbfBelegPos2MdeBelegPosLagerpos(pos, stueck, ebene, charge.Menge, lagerpos.PlatzHandle, charge.Charge, Nothing, mdePosResult) Then
                                    Return False
                                End If
                            Next
                        Else
                            'LkomplatteMengen laden
                            'Lagerplatzmengen können aufgrund des Alters der Artikel nicht bekannt sein
                            'Mdebelegposition kann zu abhängigen Komponenten (SLKo) geladen werden und zwingen Werte in den Abhängigkeiten zu regelm. zu verändern.
                            'Darum freigabe  zunächst ohne Zielmengen machen
                            LoggerNLog.Info(String.Format("Freigabe Abf (ConvertAbfBelegPos2MdeBelegPos): BelPosID: {0} (mit Lagerplatz-Freigabe (ohne Charge))", pos.Handle))
                            ' The place's full MengeBasis goes into one entry with an empty
                            ' Charge.
                            If Not ConvertAbfBelegPos2MdeBelegPosLagerpos(pos, stueck, ebene, lagerpos.MengeBasis, lagerpos.PlatzHandle, "", Nothing, mdePosResult) Then
                                Return False
                            End If
                        End If
                    Next
                End If
            Else
                'Stücklist----------- ==============================================================================================
                LoggerNLog.Info(String.Format("Freigabe Abf (ConvertAbfBelegPos2MdeBelegPos): BelPosID: {0}; BelPosStID: {1} (Stücklisten-Artikel ({2}))", pos.Handle, stueck.Handle, stueck.Artikelnummer))

                'Abhängigkeiten / Kontrollen  ----------------s------------------------------------------------------------------------------------------------------------
                Dim stueckMitMdeFreigabe As Boolean = True

                ' Whether the component itself is converted depends on the Stuecklistentyp of its
                ' Parent, not its own type, and on the mode that MdeBelegart sets for Phantom or
                ' Haupt Stücklisten; any other parent type excludes it.
                Select Case stueck.Parent.Stuecklistentyp
                    Case Stuecklistentyp.Unbekannt
                        stueckMitMdeFreigabe = False
                    Case Stuecklistentyp.PhantomStueckliste
                        Select Case Me.MdeBelegart.StuecklistenModusPSL
                            Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModeKeineStueckliste
                                stueckMitMdeFreigabe = False
                            Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModePackstueck
                                If MdeBasicFunctions.ArtikelIstPackstueck(Man, stueck.Artikelnummer) Then
                                End If
                            Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModeOhneUnterbaugruppen
                                ' Excludes components deeper than level 1; at ebene 0 or 1 the
                                ' component is still converted.
                                If ebene > 1 Then stueckMitMdeFreigabe = False
                        End Select
                    Case Stuecklistentyp.HauptStueckliste
                        Select Case Me.MdeBelegart.StuecklistenModusHSL
                            Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModeKeineStueckliste
                                stueckMitMdeFreigabe = False
                            Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModePackstueck
                                If MdeBasicFunctions.ArtikelIstPackstueck(Man, stueck.Artikelnummer) Then
                                End If
                            Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModeOhneUnterbaugruppen
                                If ebene > 1 Then stueckMitMdeFreigabe = False
                        End Select
                    Case Else
                        stueckMitMdeFreigabe = False
                End Select

                ' An excluded component counts as handled: it gets no entry, its Stuecklisten are
                ' not visited, and True is returned.
                If stueckMitMdeFreigabe = False Then Return True

                'Lagerpositionen laden
                If stueck.Lagerplatz Is Nothing Then
                    ' Same null guard and place scan as for plain positions, now on the
                    ' component's own Lagerplatz entries; no quantity repair is done for
                    ' components.
                    stueck.Lagerplatz = New LagerPositionCollection()
                End If

                Dim hatLagerplatzzuordnung As Boolean = False
                For Each lagerpos As LagerPosition In stueck.Lagerplatz
                    If lagerpos.MengeBasis > 0D And lagerpos.PlatzHandle > 0 Then
                        hatLagerplatzzuordnung = True
                        Exit For
                    End If
                Next

                If hatLagerplatzzuordnung = False Or stueck.Stuecklistentyp = Stuecklistentyp.HauptStueckliste _
                    Or stueck.HatLagerplatzzuordnung = True Then   'Parameter mit Version 917 auf True gesetzt (wegen geplanter Fertigung nicht freigegebener Artikel)
                    'Ohne Lagerplatzzuordnung
                    'Z.:B: Hauptstückliste, PSL in Rechnungserf. (Stücklisten erst bei der Auftragsbest. oder Lieferscheinerf. freigeben 
                    '      PSL die ohne Beachtung der integrierten Lager freigegeben werden (ParText 210, Kz. Fert.auflösen)
                    '      PSL ohne verfügbaren Bestand)
                    LoggerNLog.Info(String.Format("Freigabe Abf (ConvertAbfBelegPos2MdeBelegPos): BelPosID: {0}; BelPosStID: {1} (ohne Lagerplatz-Freigabe)", pos.Handle, stueck.Handle))
                    ' Same three-way condition as above, using stueck's own Stuecklistentyp and
                    ' HatLagerplatzzuordnung; the component's whole MengeBasis goes into one entry
                    ' below mdePosParent, with Nothing as place handle.
                    If Not ConvertAbfBelegPos2MdeBelegPosLagerpos(pos, stueck, ebene, stueck.MengeBasis, Nothing, "", mdePosParent, mdePosResult) Then
                        Return False
                    End If
                Else
                    'Mit Lagerplatzzuordnung
                    'Mde-Belegpositionen-Lager--------------------------------------------------------------------------------------
                    LoggerNLog.Info(String.Format("Freigabe Abf (ConvertAbfBelegPos2MdeBelegPos): BelPosID: {0}; BelPosStID: {1} (mit Lagerplatz-Freigabe ({2}))", pos.Handle, stueck.Handle, stueck.Lagerplatz.Count))
                    Dim i As Integer
                    ' Per-place and per-Charge handling mirror the plain-position branch, except
                    ' that every entry is created below mdePosParent.
                    For i = 0 To stueck.Lagerplatz.Count - 1
                        Dim chargePlatz As Boolean = False
                        Dim lagerpos As LagerPosition = stueck.Lagerplatz(i)
                        If mitSollChargen Then
                            'verhindern, dass ein Chargenobject angelegt wird.
                            If lagerpos.ChargenCollection Is Nothing Then
                                lagerpos.ChargenCollection = New ChargenEintragCollection()
                            End If
                            chargePlatz = lagerpos.ChargenCollection.Any(Function(c) c.Menge <> 0)
                        End If

                        If chargePlatz Then
                            'Mde-BelegChargenpositionen--------------------------------------------------------------------------------------
                            LoggerNLog.Info(String.Format("Freigabe Abf (ConvertAbfBelegPos2MdeBelegPos): BelPosID: {0}; BelPosStID: {1} (mit Lagerplatz-Freigabe (Charge))", pos.Handle, stueck.Handle))

                            For Each charge As ChargenEintrag In lagerpos.ChargenCollection.Where(Function(c) c.Menge <> 0)
                                If Not ConvertAbfBelegPos2MdeBelegPosLagerpos(pos, stueck, ebene, charge.Menge, lagerpos.PlatzHandle, charge.Charge, mdePosParent, mdePosResult) Then
                                    Return False
                                End If
                            Next
                        Else
                            'LkomplatteMengen laden
                            'Lagerplatzmengen können aufgrund des Alters der Artikel nicht bekannt sein
                            'Mdebelegposition kann zu abhängigen Komponenten (SLKo) geladen werden und zwingen Werte in den Abhängigkeiten zu regelm. zu verändern.
                            'Darum freigabe  zunächst ohne Zielmengen machen
                            LoggerNLog.Info(String.Format("Freigabe Abf (ConvertAbfBelegPos2MdeBelegPos): BelPosID: {0}; BelPosStID: {1} (mit Lagerplatz-Freigabe (ohne Charge))", pos.Handle, stueck.Handle))
                            If Not ConvertAbfBelegPos2MdeBelegPosLagerpos(pos, stueck, ebene, lagerpos.MengeBasis, lagerpos.PlatzHandle, "", mdePosParent, mdePosResult) Then
                                Return False
                            End If
                        End If
                    Next
                End If
            End If

            ' Plain positions are finished here; only components go on to their Unterstücklisten.
            If stueck Is Nothing Then Return True

            'Unterstückliste(n)behandeln
            Dim stueckMitMdeFreigabePrim As Boolean = True
            ' This second check uses the component's own Stuecklistentyp and decides whether its
            ' direct Stuecklisten are converted. With OhneUnterbaugruppen it is stricter than the
            ' first check: a component at ebene 1 is converted itself but its children are not,
            ' while at ebene 0 both happen.
            Select Case stueck.Stuecklistentyp
                Case Stuecklistentyp.Unbekannt
                    stueckMitMdeFreigabePrim = False
                Case Stuecklistentyp.PhantomStueckliste
                    Select Case Me.MdeBelegart.StuecklistenModusPSL
                        Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModeKeineStueckliste
                            stueckMitMdeFreigabePrim = False
                        Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModePackstueck
                            ' In this mode, an article that ArtikelIstPackstueck reports is not
                            ' expanded into its Stuecklisten.
                            If MdeBasicFunctions.ArtikelIstPackstueck(Man, stueck.Artikelnummer) Then stueckMitMdeFreigabePrim = False
                        Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModeOhneUnterbaugruppen
                            If ebene >= 1 Then stueckMitMdeFreigabePrim = False
                    End Select
                Case Stuecklistentyp.HauptStueckliste
                    Select Case Me.MdeBelegart.StuecklistenModusHSL
                        Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModeKeineStueckliste
                            stueckMitMdeFreigabePrim = False
                        Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModePackstueck
                            If MdeBasicFunctions.ArtikelIstPackstueck(Man, stueck.Artikelnummer) Then stueckMitMdeFreigabePrim = False
                        Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModeOhneUnterbaugruppen
                            If ebene >= 1 Then stueckMitMdeFreigabePrim = False
                    End Select
                Case Else
                    stueckMitMdeFreigabePrim = False
            End Select
            ' Returning here keeps the entries already created for the component itself.
            If stueckMitMdeFreigabePrim = False Then Return True

            ' A Fertigungsartikel component of Phantom type raises message 5405 before its
            ' children are converted.
            If istFert And stueck.Stuecklistentyp = Stuecklistentyp.PhantomStueckliste Then
                'Hinweis aus der Ppsintegration
                'Fehler:    Ppsaufträge können doch mit Stückliste freigegeben werden?
                Dim ResMeldung As String = My.Resources.errPpsRessAndProdStuecklisteVorbidden
                ResMeldung = String.Format(My.Resources.strPosMeldung, pos.Positionsnummer, ResMeldung)

                ' With SuppressMessages set, the warning is only recorded and the conversion goes
                ' on.
                If SuppressMessages = True Then
                    Errors.AppendWarning(5405, ResMeldung)
                    'Kein Programmabbruch
                Else
                    Dim Message As String = String.Format(My.Resources.msgX0NTrotzdemFortsetzen, ResMeldung)
                    ' VB string literals have no escape sequences, so the two characters backslash
                    ' and n in the resource text are replaced with real line breaks here.
                    Message = Message.Replace("\n", Environment.NewLine)
                    ' Any answer other than Yes stops the conversion; the exception thrown here is
                    ' caught by the Catch below and rethrown with the generic failure text around
                    ' its message.
                    If _message.DoMessageBox(7, Message) <> MsgBoxResult.Yes Then
                        Throw New OfficeLineException(5405, Message)
                    End If
                End If
            End If

            '======================================================================================================================

            'PPS-Ressourcenliste und Ablieferfertigung
            'PPS-Ressourcenliste 01.2016, Konzeption/Spezifikation PPS-Ressourcenliste, Version 1.0 SAM-202

            Dim mdePos As MdeBelegPosition = mdePosResult
            'Unterstücklisten zeilenweise einlesen
            For Each stueckPrim As BelegStueckliste In stueck.Stuecklisten
                'Artikel
                'Mde-Belegpositionen
                If stueckPrim.Lagerplatz Is Nothing Then
                    ' Each direct Stuecklisten entry is converted at ebene + 1 below mdePos, which
                    ' is whatever mdePosResult held after the component's own entries were
                    ' created. Nothing is passed as the result argument. The null guard lets the
                    ' Count test below run.
                    stueckPrim.Lagerplatz = New LagerPositionCollection()
                End If
                ' Without place entries, the child gets one entry with its whole MengeBasis.
                ' Fertigungsartikel go to ConvertPpsRessourcenKopf2MdeBelegPos, which takes an
                ' extra argument passed as Nothing; other articles go to
                ' ConvertAbfBelegPos2MdeBelegPosLagerpos.
                If stueckPrim.Lagerplatz.Count = 0 Then 'kein Lagerplatzliste vorhanden
                    'Prüfen, ob es PPS-Ressourcen sind
                    If istFert = True Then
                        'Mde-Ppsrepotionsposition
                        'Wird beim Stornieren automatisch gelöscht
                        If Not ConvertPpsRessourcenKopf2MdeBelegPos(pos, stueckPrim, Nothing, ebene + 1, stueckPrim.MengeBasis, Nothing, "", mdePos, Nothing) Then
                            Return False
                        End If
                    Else
                        If Not ConvertAbfBelegPos2MdeBelegPosLagerpos(pos, stueckPrim, ebene + 1, stueckPrim.MengeBasis, Nothing, "", mdePos, Nothing) Then
                            Return False
                        End If
                    End If
                Else    'Lagerplatzliste vorhanden anhand der Lagerplatzliste Kopfpos.- und Unterkopfposition erstellen 
                    'Z.B: Artikel ohne Bestand wird zum 2.mal in der Stückliste vorkommen
                    'Mde-Belegpositionen-Lager--------------------------------------------------------------------------------------
                    'Für jede Lagerposition ist das Chargenfeld Sollstandard-"Ja" durch Artikel bestimmt oder nicht (LagerArtikelRes)

                    Dim i As Integer
                    ' Children with place entries are always split per entry; there is no check
                    ' for positive quantity, HauptStueckliste type or HatLagerplatzzuordnung as
                    ' there is for the component itself.
                    For i = 0 To stueckPrim.Lagerplatz.Count - 1
                        Dim chargePlatz As Boolean = False
                        Dim lagerpos As LagerPosition = stueckPrim.Lagerplatz(i)
                        If mitSollChargen Then
                            'verhindern, dass ein Chargenobject angelegt wird.
                            If lagerpos.ChargenCollection Is Nothing Then
                                lagerpos.ChargenCollection = New ChargenEintragCollection()
                            End If
                            chargePlatz = lagerpos.ChargenCollection.Any(Function(c) c.Menge <> 0)
                        End If

                        If chargePlatz Then
                            'Mde-Belegchargenpositionen--------------------------------------------------------------------------------------
                            For Each charge As ChargenEintrag In lagerpos.ChargenCollection.Where(Function(c) c.Menge <> 0)
                                ' For each Charge, the same istFert routing decides which
                                ' converter builds the child entry.
                                If istFert Then
                                    If Not ConvertPpsRessourcenKopf2MdeBelegPos(pos, stueckPrim, Nothing, ebene + 1, charge.Menge, lagerpos.PlatzHandle, charge.Charge, mdePos, Nothing) Then
                                        Return False
                                    End If
                                Else
                                    If Not ConvertAbfBelegPos2MdeBelegPosLagerpos(pos, stueckPrim, ebene + 1, charge.Menge, lagerpos.PlatzHandle, charge.Charge, mdePos, Nothing) Then
                                        Return False
                                    End If
                                End If
                            Next
                        Else
                            ' Without a Charge split, the place's MengeBasis goes into one child
                            ' entry with an empty Charge.
                            If istFert = True Then
                                If Not ConvertPpsRessourcenKopf2MdeBelegPos(pos, stueckPrim, Nothing, ebene + 1, lagerpos.MengeBasis, lagerpos.PlatzHandle, "", mdePos, Nothing) Then
                                    Return False
                                End If
                            Else
                                If Not ConvertAbfBelegPos2MdeBelegPosLagerpos(pos, stueckPrim, ebene + 1, lagerpos.MengeBasis, lagerpos.PlatzHandle, "", mdePos, Nothing) Then
                                    Return False
                                End If
                            End If
                        End If
                    Next
                End If
            Next
            ' Reached only when every conversion call succeeded.
            Return True

        Catch ex As Exception
            ' Every exception from the Try ends up here, including the 5405 thrown after a
            ' declined message. It is rethrown as 5405 with the failure text, the original message
            ' and the position number.
            Dim ResMeldung As String = String.Format("{0} ({1})", My.Resources.errBelegpositionFreigebenFailed, ex.Message)
            ResMeldung = String.Format(My.Resources.strPosMeldung, pos.Positionsnummer, ResMeldung)
            Throw New OfficeLineException(5405, ResMeldung)
        Finally
            ' Runs after every return inside the Try and after the rethrow, pairing the start
            ' timestamp set at the beginning.
            If stueck Is Nothing Then
                SetTimestamp(pos, MdeEnum.MDE_TIMESTAMP.MDE_TIMESTAMP_END)
            Else
                SetTimestamp(stueck, MdeEnum.MDE_TIMESTAMP.MDE_TIMESTAMP_END)
            End If
        End Try
    End Function
End Class
