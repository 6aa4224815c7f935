' Expands PPS resource lists into a tree of MDE document positions and converts a document
' position's quantities and prices between unit types. ConvertPpsRessourcenKopf2MdeBelegPos uses
' the document type's Stückliste mode to decide whether to resolve at all, loads a resource head,
' and passes each "MA" position to ConvertPpsRessourcenPos2MdeBelegPos. When that call yields a
' position that is itself a sub-assembly resource list, the head method calls itself with that
' position as the new parent and the level raised by one. The position method merges into an
' existing MDE position or creates one, links it under its parent, and records a reference to the
' source BelegPosition with the charge. MengenCalc works on its own, switching a BelegPosition's
' quantity type and optionally its prices.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine

Partial Public MustInherit Class MdeBelegConverterBaseAbf
    Inherits MdeBelegConverterBase


    ''' <summary>
    ''' Resolves one resource-list level below mdePosParent, from ressPos when it is given and
    ''' otherwise from the article of stueck or pos. It returns True when nothing is to be resolved,
    ''' and returns False only when a child call returns False. mdePosResult is never assigned here,
    ''' so recursive calls can pass Nothing for it. mdePosParent must not be Nothing, because its
    ''' ArtikelHelper is read for every quantity.
    ''' </summary>
    Private Function ConvertPpsRessourcenKopf2MdeBelegPos(ByVal pos As BelegPosition,
                                                    ByVal stueck As BelegStueckliste,
                                                    ByVal ressPos As Renlarex.OfficeLine.Pps.Ressourcenliste.RessourcenPosition,
                                                    ByVal ebene As Integer,
                                                    ByVal mengeBasis As Decimal,
                                                    ByVal platzId As Integer,
                                                    ByVal charge As String,
                                                    ByVal mdePosParent As MdeBelegPosition,
                                                    ByRef mdePosResult As MdeBelegPosition) As Boolean
        Try
            '--------------------------------------------------------------------------------------------------------------
            '--- DEBUG: Komponentenauflösung steuern -----------------------------------------------------------------------

            Dim doResolve As Boolean
            ' Only three modes are handled. Any other mode value leaves doResolve unused and
            ' always resolves.
            Select Case MdeBelegart.StuecklistenModusRL
                Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModeKeineStueckliste
                    '--- Stücklistenauflösung nicht vorgesehen!
                    Return True
                ' Packstück mode resolves only packing lists. If neither stueck nor ressPos is
                ' given, doResolve keeps its default False and the method returns True.
                Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModePackstueck
                    If stueck IsNot Nothing Then
                        doResolve = MdeBasicFunctions.ArtikelIstPackstueck(Man, stueck.Artikelnummer)
                    ElseIf ressPos IsNot Nothing Then
                        ' Without a Stückliste row, the packing-list flag comes from the resource
                        ' position's user field and is converted to Boolean.
                        doResolve = Renlarex.Core.Tools.ConversionHelper.ToBoolean(ressPos.UserDefinedProperty("USER_IstPackstueck"))
                    End If

                    If doResolve Then
                        '--- Artikel ist eine Packstückliste (als Stücklistentyp nicht bekannt)!!
                    Else
                        Return True
                    End If
                Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModeOhneUnterbaugruppen
                    ' Level 0 is the top article. Any call from a recursion arrives with ebene at
                    ' least 1, so this mode stops after the first level.
                    If ebene >= 1 Then
                        '--- bereits eine Unterbaugruppe!
                        Return True
                    End If
            End Select

            '--------------------------------------------------------------------------------------------------------------
            If ressPos IsNot Nothing Then
                Dim kopf As Renlarex.OfficeLine.Pps.Ressourcenliste.RessourcenKopf
                kopf = New Renlarex.OfficeLine.Pps.Ressourcenliste.RessourcenKopf
                Dim ok As Boolean
                ' The head is loaded with the number, variant and characteristic of the resource
                ' position, so a sub-assembly's own variant is used.
                ok = kopf.Init(Man, ressPos.RessourceNummer, ressPos.PositionVariante, ressPos.AuspraegungsHandle)
                If ok Then
                    '---
                    For Each respItem As Renlarex.OfficeLine.Pps.Ressourcenliste.RessourcenPosition In kopf.Positionen
                        ' Only positions of type "MA" become MDE positions. All other resource
                        ' types are skipped.
                        If respItem.RessourceTyp = "MA" Then

                            Dim mdePosChild As MdeBelegPosition = Nothing

                            ' The component quantity is mengeBasis divided by the parent's
                            ' stock-unit factor, times the item quantity, divided by the item's
                            ' conversion factor. For example, 10 / 2 = 5, then 5 * 3 = 15, then 15
                            ' / 1 = 15. A zero factor raises DivideByZeroException.
                            Dim mengeLocal As Decimal = mengeBasis / mdePosParent.ArtikelHelper.UmrechnungsfaktorLME
                            mengeLocal = mengeLocal * respItem.Menge
                            mengeLocal = mengeLocal / respItem.Umrechnungsfaktor

                            ' The child position comes back through the last ByRef argument. It
                            ' stays Nothing when the article has no MDE release.
                            If Not ConvertPpsRessourcenPos2MdeBelegPos(pos, stueck, respItem,
                                                                ebene + 1,
                                                                mengeLocal,
                                                                platzId, charge, mdePosParent, mdePosChild) Then
                                ' A False from the child aborts the whole resolution and is passed
                                ' up through every recursion level.
                                Return False
                            End If

                            ' Because And evaluates both operands, IstUnterbaugruppe is queried
                            ' even when the item is not a resource list. The sub-assembly is
                            ' resolved with the new child position as parent, so its components
                            ' hang beneath it. Without a child position the sub-assembly is not
                            ' resolved.
                            If mdePosChild IsNot Nothing AndAlso respItem.IstRessourcenliste And
                                MdeBasicFunctions.IstUnterbaugruppe(Man, respItem.RessourceNummer) Then
                                '--- Ressourcenliste auflösen ---
                                Dim mengeBasisUBG As Decimal = mengeBasis / mdePosParent.ArtikelHelper.UmrechnungsfaktorLME
                                mengeBasisUBG = mengeBasisUBG * respItem.Menge
                                mengeBasisUBG = mengeBasisUBG / respItem.Umrechnungsfaktor

                                ' Recursion uses the same quantity formula and makes the new child
                                ' the parent. Nothing is passed as a literal for the ByRef result,
                                ' so the sub-assembly call's result is dropped.
                                If Not ConvertPpsRessourcenKopf2MdeBelegPos(pos, stueck, respItem, ebene + 1,
                                                                          mengeBasisUBG, platzId, charge, mdePosChild, Nothing) Then
                                    Return False
                                End If
                            End If

                            mdePosChild = Nothing
                        End If
                    Next
                Else
                    ' If the head cannot be loaded, warning 5405 is added and no positions are
                    ' created for this level. The method still returns True.
                    Errors.AppendWarning(5405, String.Format(My.Resources.errInitRessourcenlisteArtikelX0Failed,
                                                            ressPos.RessourceNummer))
                End If
            Else
                Dim kopf As Renlarex.OfficeLine.Pps.Ressourcenliste.RessourcenKopf
                kopf = New Renlarex.OfficeLine.Pps.Ressourcenliste.RessourcenKopf
                ' With no Stückliste row, the document position's own article is the head.
                ' Otherwise the Stückliste component is used. In both cases the variant is
                ' determined with the last argument 0.
                If stueck Is Nothing Then
                    Dim var As String = belnetor.OfficeLine.Integration.PPSIntegration.GetPpsRessourcenKopfVariante(Man, pos.Artikelnummer, pos.AuspraegungsHandle, 0)
                    ' A failed Init only adds warning 5405. Processing goes on to the loop over
                    ' kopf.Positionen.
                    If Not kopf.Init(Man, pos.Artikelnummer, var, pos.AuspraegungsHandle) Then
                        Errors.AppendWarning(5405, String.Format(My.Resources.errInitRessourcenlisteArtikelX0Failed, pos.Artikelnummer))
                    End If
                Else
                    Dim var As String = belnetor.OfficeLine.Integration.PPSIntegration.GetPpsRessourcenKopfVariante(Man, stueck.Artikelnummer, stueck.AuspraegungsHandle, 0)
                    If Not kopf.Init(Man, stueck.Artikelnummer, var, stueck.AuspraegungsHandle) Then
                        Errors.AppendWarning(5405, String.Format(My.Resources.errInitRessourcenlisteArtikelX0Failed, stueck.Artikelnummer))
                    End If
                End If
                '---- Rekursiver Funktionsaufruf bei Unterbaugruppen ---

                For Each ressItem As Renlarex.OfficeLine.Pps.Ressourcenliste.RessourcenPosition In kopf.Positionen.Where(Function(p) p.RessourceTyp = "MA")
                    Dim mdePos As MdeBelegPosition = Nothing

                    ' Same conversion as in the ressPos branch: mengeBasis / parent LME factor *
                    ' item quantity / item conversion factor.
                    Dim mengeRes As Decimal = mengeBasis / mdePosParent.ArtikelHelper.UmrechnungsfaktorLME
                    mengeRes = mengeRes * ressItem.Menge
                    mengeRes = mengeRes / ressItem.Umrechnungsfaktor

                    If Not ConvertPpsRessourcenPos2MdeBelegPos(pos, stueck, ressItem,
                                                        ebene + 1,
                                                        mengeRes,
                                                        platzId, charge, mdePosParent, mdePos) Then
                        Return False
                    End If

                    ' A sub-assembly is resolved only when a child position was created, the item
                    ' is a resource list, and IstUnterbaugruppe confirms it for the resource
                    ' number.
                    If mdePos IsNot Nothing AndAlso ressItem.IstRessourcenliste And
                        MdeBasicFunctions.IstUnterbaugruppe(Man, ressItem.RessourceNummer) Then
                        '--- Ressourcenliste auflösen ---
                        Dim mengeBasisUBG As Decimal = mengeBasis / mdePosParent.ArtikelHelper.UmrechnungsfaktorLME
                        mengeBasisUBG = mengeBasisUBG * ressItem.Menge
                        mengeBasisUBG = mengeBasisUBG / ressItem.Umrechnungsfaktor

                        ' Descends one level with mdePos as parent, so the sub-assembly's
                        ' components are attached beneath its own MDE position.
                        If Not ConvertPpsRessourcenKopf2MdeBelegPos(pos, stueck, ressItem, ebene + 1,
                                                                  mengeBasisUBG, platzId, charge, mdePos, Nothing) Then
                            Return False
                        End If
                    End If

                    mdePos = Nothing
                Next
            End If

            Return True
        Catch
            ' The bare Throw rethrows the exception unchanged, so exceptions from any recursion
            ' level reach the outermost caller.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Turns one resource position into an MDE position, either by adding to a matching existing
    ''' position or by creating a new one. It links the position under mdePosParent, adds a source
    ''' reference, and copies user fields. The position is handed back through mdePosResult.
    ''' </summary>
    Private Function ConvertPpsRessourcenPos2MdeBelegPos(ByVal pos As BelegPosition,
                                                     ByVal stueck As BelegStueckliste,
                                                     ByVal ressPos As Renlarex.OfficeLine.Pps.Ressourcenliste.RessourcenPosition,
                                                     ByVal ebene As Integer,
                                                     ByVal mengeBasis As Decimal,
                                                     ByVal platzId As Integer,
                                                     ByVal charge As String,
                                                     ByVal mdePosParent As MdeBelegPosition,
                                                     ByRef mdePosResult As MdeBelegPosition) As Boolean
        Try
            Dim errtext As String
            Dim mdePosChild As MdeBelegPosition

            ' The only path that returns False. Callers treat False as a failure of the entire
            ' resolution.
            If ressPos Is Nothing Then
                Return False
            End If

            ' Articles without MDE release for this document type are skipped with True.
            ' mdePosResult is left untouched, so the caller creates no sub-assembly beneath them.
            If Not MdeBasicFunctions.ArtikelMitMdeFreigabe(Man, ressPos.RessourceNummer, ressPos.AuspraegungsHandle, MdeBeleg.MdeBelegKennzeichen) Then
                Return True
            End If

            '--- Koponentenmenge anpassen! ---
            mdePosChild = Nothing

            ' Merging is done only when the document type asks for it. GetExistingMdePos searches
            ' by resource position, parent and storage location.
            If MdeBelegart.IstSollPositionenZusammenfassen Then
                '---- Bereits vorhandene Posten mit gesuchter ID suchen
                mdePosChild = GetExistingMdePos(ressPos, mdePosParent, platzId)
            End If

            If mdePosChild IsNot Nothing Then
                '----- Ja! Position bereits vorhanden!
                mdePosResult = mdePosChild

                Dim umrechnung As Decimal

                With mdePosChild
                    ' The new base quantity is added in the unit the existing position already
                    ' uses. mengeBasis is converted first when that unit is not the base unit.
                    Select Case CType(.MengeArt, ArtikelMengenart)
                        Case ArtikelMengenart.ArtikelMengenartBasismengenEinheit
                            .Menge += mengeBasis
                        Case ArtikelMengenart.ArtikelMengenartLagermengenEinheit
                            umrechnung = mdePosChild.ArtikelHelper.UmrechnungsfaktorLME
                            ' A zero factor is replaced by 1, so Transform never receives zero.
                            If umrechnung = 0 Then umrechnung = 1

                            .Menge += ArtikelMengen.Transform(mengeBasis, umrechnung, False, ressPos.MengeNks, 0)
                        Case ArtikelMengenart.ArtikelMengenartHandelMengeneinheit
                            Dim check As Boolean = False
                            If check Then

                            Else
                                umrechnung = mdePosChild.ArtikelHelper.UmrechnungsfaktorVK
                                If umrechnung = 0 Then umrechnung = 1

                                .Menge += ArtikelMengen.Transform(mengeBasis, umrechnung, False, mdePosChild.ArtikelHelper.DezimalstellenVK, 0)
                            End If
                        Case ArtikelMengenart.ArtikelMengenartVerkaufsverpackungsEinheit
                            Dim check As Boolean = False
                            If check Then

                            Else
                                ' The packaging factor is the sales factor times the
                                ' packaging-per-sales factor. If either factor is 0, the product
                                ' is 0 and falls back to 1.
                                umrechnung = mdePosChild.ArtikelHelper.UmrechnungsfaktorVK * mdePosChild.ArtikelHelper.UmrechnungsfaktorVPVK
                                If umrechnung = 0 Then umrechnung = 1

                                .Menge += ArtikelMengen.Transform(mengeBasis, umrechnung, False, mdePosChild.ArtikelHelper.DezimalstellenVK, 0)
                            End If
                    End Select

                    ' The factor always follows the latest merged resource position. For example,
                    ' Menge 3 with Umrechnungsfaktor 2 gives 1.5.
                    If .MengeFaktor <> ressPos.Menge / ressPos.Umrechnungsfaktor Then
                        .MengeFaktor = ressPos.Menge / ressPos.Umrechnungsfaktor
                    End If

                    If mdePosParent IsNot Nothing Then
                        Dim stlParent As MdeBelegPosition
                        ' A merged position may sit in only one Stückliste. If it is not yet in
                        ' one, it is attached to mdePosParent. If it already sits under
                        ' mdePosParent, nothing changes.
                        stlParent = mdePosParent.Parent.GetStuecklistenParentForItem(mdePosChild)
                        If stlParent Is Nothing Then
                            If Not mdePosParent.addMdePositionStuecklistenItem(mdePosChild) Then
                                Throw New OfficeLineException(5405, "Stücklistenelement einfügen fehlgeschlagen.")
                            End If
                        Else
                            If stlParent Is mdePosParent Then
                                '--- nichts tun, da Stückliste ist bereits enthalten!
                            Else
                                ' Merging across different parents is refused, because one MDE
                                ' position cannot belong to two Stücklisten.
                                Throw New ApplicationException("MDE-Position ist bereits in Stückliste enthalten!")
                            End If
                        End If
                    End If
                End With

            Else
                '----- Position noch nicht vorhanden!
                mdePosChild = MdeBeleg.addPosition

                ' The result is assigned before InitArtikel. If initialisation throws, the caller
                ' never sees it, because the exception propagates.
                mdePosResult = mdePosChild

                ' If the article cannot be initialised, OfficeLineException 5405 is raised with
                ' the resource number in the text.
                If Not mdePosChild.InitArtikel(ressPos.RessourceNummer, ressPos.AuspraegungsHandle, True) Then
                    errtext = String.Format(My.Resources.errX0InitFailed, "Artikel '" & ressPos.RessourceNummer & "'")
                    Throw New OfficeLineException(5405, errtext)
                End If

                '------- Zusatzdaten mappen --------------------------
                With mdePosChild
                    ' Purchase and sales documents take the location as the target storage place.
                    ' Stock movement, picking and PPS documents take it as the origin location.
                    ' Every other type falls back to the target place.
                    If MdeBelegarten.MdeBelegartIstEK(Man, MdeBeleg.MdeBelegKennzeichen) Or
                        MdeBelegarten.MdeBelegartIstVK(Man, MdeBeleg.MdeBelegKennzeichen) Then
                        .LagerplatzID = platzId
                    ElseIf MdeBelegarten.MdeBelegartIstLagerbewegung(Man, MdeBeleg.MdeBelegKennzeichen) Or
                        MdeBelegarten.MdeBelegartIstKommissionierung(Man, MdeBeleg.MdeBelegKennzeichen) Or
                        MdeBelegarten.MdeBelegartIstPPS(Man, MdeBeleg.MdeBelegKennzeichen) Then
                        .HerkunftsLPKennung = platzId
                    Else
                        .LagerplatzID = platzId
                    End If
                End With
                Dim isFirstTime As Boolean = True
                ' The separate ArtikelHelperOL for the resource article is used only to set the
                ' position's description.
                Dim ArtikelHelper As New belnetor.OfficeLine.Integration.ArtikelHelperOL(Man, ressPos.RessourceNummer, ressPos.AuspraegungsHandle, Nothing)
                SetArtikelBezeichnung(Man, mdePosChild, ArtikelHelper, ressPos)
                Dim umrechnung As Decimal
                With mdePosChild
                    ' New positions always start in the stock unit, so the stock-unit case below
                    ' is the one taken. MengeBasis keeps the unconverted value.
                    .MengeArt = ArtikelMengenart.ArtikelMengenartLagermengenEinheit
                    .MengeBasis = mengeBasis
                    Select Case CType(.MengeArt, ArtikelMengenart)
                        Case ArtikelMengenart.ArtikelMengenartBasismengenEinheit
                            .Menge = mengeBasis
                            .Umrechnungsfaktor = 1
                            .Dezimalstellen = mdePosChild.ArtikelHelper.DezimalstellenBasis
                        Case ArtikelMengenart.ArtikelMengenartLagermengenEinheit
                            umrechnung = mdePosChild.ArtikelHelper.UmrechnungsfaktorLME
                            If umrechnung = 0 Then umrechnung = 1
                            ' Menge is mengeBasis converted by the stock-unit factor, with the
                            ' resource position's decimal places, which are also stored on the
                            ' position.
                            .Menge = ArtikelMengen.Transform(mengeBasis, umrechnung, False, ressPos.MengeNks, 0)
                            .Umrechnungsfaktor = umrechnung
                            .Dezimalstellen = ressPos.MengeNks
                        Case ArtikelMengenart.ArtikelMengenartHandelMengeneinheit
                            Dim check As Boolean = False
                            If check Then

                            Else
                                umrechnung = mdePosChild.ArtikelHelper.UmrechnungsfaktorVK
                                If umrechnung = 0 Then umrechnung = 1
                                .Menge += ArtikelMengen.Transform(mengeBasis, umrechnung, False, mdePosChild.ArtikelHelper.DezimalstellenVK, 0)
                                .Umrechnungsfaktor = umrechnung
                                .Dezimalstellen = mdePosChild.ArtikelHelper.DezimalstellenVK
                            End If
                        Case ArtikelMengenart.ArtikelMengenartVerkaufsverpackungsEinheit
                            Dim check As Boolean = False
                            If check Then

                            Else
                                umrechnung = mdePosChild.ArtikelHelper.UmrechnungsfaktorVK * mdePosChild.ArtikelHelper.UmrechnungsfaktorVPVK
                                If umrechnung = 0 Then umrechnung = 1
                                .Menge += ArtikelMengen.Transform(mengeBasis, umrechnung, False, mdePosChild.ArtikelHelper.DezimalstellenVK, 0)
                                .Umrechnungsfaktor = umrechnung
                                .Dezimalstellen = mdePosChild.ArtikelHelper.DezimalstellenVK
                            End If
                    End Select

                    ' The target unit price comes from the resource position, and no discount is
                    ' applied.
                    .Einzelpreis = ressPos.SollEinzelpreis

                    .Rabatt = 0

                    .Mengeneinheit = ressPos.Lagermengeneinheit

                    ' Marking the position as a PPS resource list identifies it as a Stückliste
                    ' head on the MDE side.
                    If ressPos.IstRessourcenliste Then
                        .StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypPpsRessourcenliste
                    Else
                        .StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypKeineStueckliste
                    End If
                    ' MengeFaktor holds the component quantity per parent unit, for example 3 / 2
                    ' = 1.5.
                    .MengeFaktor = ressPos.Menge / ressPos.Umrechnungsfaktor
                    ' Top-level positions without a parent are not attached to any Stückliste. A
                    ' failed attach raises OfficeLineException 5405.
                    If mdePosParent IsNot Nothing Then
                        If Not mdePosParent.addMdePositionStuecklistenItem(mdePosChild) Then
                            Throw New OfficeLineException(5405, "Stücklistenelement einfügen fehlgeschlagen.")
                        End If
                    End If
                    ' Colour values already set by article initialisation are kept. Only an ID of
                    ' 0 or less, or a blank hex value, takes the class-wide position colour.
                    If Not (.FarbeID > 0) Then
                        .FarbeID = PosFarbeId
                    End If
                    If String.IsNullOrWhiteSpace(.FarbeIDHex) Then
                        .FarbeIDHex = PosFarbeIdHex
                    End If
                End With

            End If

            Dim ref As MdePositionReferenz
            ' Runs for both merged and new positions, so each source contribution keeps its own
            ' reference with its base quantity and charge.
            ref = AddMdePosReferenz(mdePosChild, mengeBasis, New belnetor.OfficeLine.Integration.AbfBelegPositionsBaseElement(pos), Nothing, charge)
            Dim srqp As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection = ressPos.UserProperties
            Dim tgtp As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection = mdePosChild.UserProperties
            ' User fields are copied by name from the resource position to the MDE position.
            ' Fields the target lacks are skipped.
            For Each qp As Renlarex.OfficeLine.Engine.UserDefinedField In srqp
                Try
                    Dim p As Renlarex.OfficeLine.Engine.UserDefinedField = tgtp(qp.Name)
                    ' Each field is copied inside its own Try, so one failing field does not stop
                    ' the rest.
                    If p IsNot Nothing Then p.Value = qp.Value
                Catch ex As Exception
                End Try
            Next

            Return True
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Switches pos to mengeart. It recomputes Menge and every stock-place quantity from their base
    ''' quantities. When recalcPreis is set, it also converts the unit price and the average
    ''' purchase price from the old unit into the new one.
    ''' </summary>
    Private Sub MengenCalc(ByVal pos As BelegPosition,
                           ByVal mengeart As ArtikelMengenart,
                           ByVal recalcPreis As Boolean)
        ' The old quantity type is captured before the switch, because the price conversion starts
        ' from it.
        Dim mengealt As ArtikelMengenart = pos.Mengenart

        Dim p0 As Decimal
        Dim p1 As Decimal
        Dim p2 As Decimal
        Dim p3 As Decimal
        Dim pn As Short
        Dim ekPreis As Decimal

        Dim lme As New System.Text.StringBuilder
        lme.AppendFormat("Mandant = {0} AND Artikelnummer = {1}",
                         Man.Id,
                         SqlStrings.ToSqlString(pos.Artikelnummer))
        ' The stock unit name is read from ELBELORArtikel for this client, with the article number
        ' escaped as an SQL string. An empty string is used when no row is found.
        Dim im As String = Man.MainDevice.GenericConnection.Lookup.GetString("Lagermengeneinheit", "ELBELORArtikel", lme.ToString, String.Empty)

        ' Each case sets the unit name and derives Menge from MengeBasis with that unit's factor
        ' and decimals. Stock places are converted the same way from their own base quantities.
        Select Case mengeart
            Case ArtikelMengenart.ArtikelMengenartBasismengenEinheit
                pos.Mengeneinheit = pos.BasisMengeneinheit
                pos.Menge = pos.MengeBasis
                If pos.Lagerplatz IsNot Nothing Then
                    For Each lp As LagerPosition In pos.Lagerplatz
                        lp.Menge = lp.MengeBasis
                    Next
                End If
            Case ArtikelMengenart.ArtikelMengenartHandelMengeneinheit
                pos.Mengeneinheit = pos.HandelMengeneinheit
                pos.Menge = ArtikelMengen.Transform(pos.MengeBasis, pos.UmrechnungsfaktorHandelME, False, pos.MengeHandelNks, 0)
                If pos.Lagerplatz IsNot Nothing Then
                    For Each lp As LagerPosition In pos.Lagerplatz
                        lp.Menge = ArtikelMengen.Transform(lp.MengeBasis, pos.UmrechnungsfaktorHandelME, False, pos.MengeHandelNks, 0)
                    Next
                End If
            Case ArtikelMengenart.ArtikelMengenartVerkaufsverpackungsEinheit
                pos.Mengeneinheit = pos.VKVerpackungsMengeneinheit
                ' The packaging factor is relative to the trade unit, so the conversion uses the
                ' trade factor times the packaging factor.
                pos.Menge = ArtikelMengen.Transform(pos.MengeBasis, pos.UmrechnungsfaktorHandelME * pos.VKUmrechnungsfaktorVerpackungsME, False, pos.MengeHandelNks, 0)
                If pos.Lagerplatz IsNot Nothing Then
                    For Each lp As LagerPosition In pos.Lagerplatz
                        lp.Menge = ArtikelMengen.Transform(lp.MengeBasis, pos.UmrechnungsfaktorHandelME * pos.VKUmrechnungsfaktorVerpackungsME, False, pos.MengeHandelNks, 0)
                    Next
                End If
            Case ArtikelMengenart.ArtikelMengenartLagermengenEinheit
                ' The unit name comes from the database lookup above. It is empty when no article
                ' row matched.
                pos.Mengeneinheit = im
                pos.Menge = ArtikelMengen.Transform(pos.MengeBasis, pos.UmrechnungsfaktorLagerME, False, pos.MengeLagerNks, 0)
                If pos.Lagerplatz IsNot Nothing Then
                    For Each lp As LagerPosition In pos.Lagerplatz
                        lp.Menge = ArtikelMengen.Transform(lp.MengeBasis, pos.UmrechnungsfaktorLagerME, False, pos.MengeLagerNks, 0)
                    Next
                End If
        End Select

        pos.Mengenart = mengeart

        ' Prices are converted only on request. Without recalcPreis, Einzelpreis keeps its value
        ' even though its unit has changed.
        If recalcPreis Then
            '--- Neuberechnung des Einzelpreises! ---------

            pn = pos.EinzelpreisNks
            ' From the price in the old unit, the prices for all four units are derived: p0 base,
            ' p1 trade, p2 packaging (via p1), and p3 stock. The last Transform argument is True
            ' for steps away from the base unit and False for steps toward it.
            Select Case mengealt
                Case ArtikelMengenart.ArtikelMengenartBasismengenEinheit
                    p0 = pos.Einzelpreis
                    ' An old type outside these four cases leaves p0 to p3 at 0, so the new price
                    ' becomes 0.
                    p1 = ArtikelMengen.Transform(p0, pos.UmrechnungsfaktorHandelME, True, pn, 0)
                    p2 = ArtikelMengen.Transform(p1, pos.VKUmrechnungsfaktorVerpackungsME, True, pn, 0)
                    p3 = ArtikelMengen.Transform(p0, pos.UmrechnungsfaktorLagerME, True, pn, 0)
                Case ArtikelMengenart.ArtikelMengenartHandelMengeneinheit
                    p1 = pos.Einzelpreis
                    p0 = ArtikelMengen.Transform(p1, pos.UmrechnungsfaktorHandelME, False, pn, 0)
                    p2 = ArtikelMengen.Transform(p1, pos.VKUmrechnungsfaktorVerpackungsME, True, pn, 0)
                    p3 = ArtikelMengen.Transform(p0, pos.UmrechnungsfaktorLagerME, True, pn, 0)
                Case ArtikelMengenart.ArtikelMengenartVerkaufsverpackungsEinheit
                    p2 = pos.Einzelpreis
                    p1 = ArtikelMengen.Transform(p2, pos.VKUmrechnungsfaktorVerpackungsME, False, pn, 0)
                    p0 = ArtikelMengen.Transform(p1, pos.UmrechnungsfaktorHandelME, False, pn, 0)
                    p3 = ArtikelMengen.Transform(p0, pos.UmrechnungsfaktorLagerME, True, pn, 0)
                Case ArtikelMengenart.ArtikelMengenartLagermengenEinheit
                    p3 = pos.Einzelpreis
                    p0 = ArtikelMengen.Transform(p3, pos.UmrechnungsfaktorLagerME, False, pn, 0)
                    p1 = ArtikelMengen.Transform(p0, pos.UmrechnungsfaktorHandelME, True, pn, 0)
                    p2 = ArtikelMengen.Transform(p1, pos.VKUmrechnungsfaktorVerpackungsME, True, pn, 0)
            End Select

            ' Picks the price that matches the new type. When the old and new types are equal, the
            ' original value is taken directly.
            Select Case pos.Mengenart
                Case ArtikelMengenart.ArtikelMengenartBasismengenEinheit
                    pos.Einzelpreis = p0
                Case ArtikelMengenart.ArtikelMengenartHandelMengeneinheit
                    pos.Einzelpreis = p1
                Case ArtikelMengenart.ArtikelMengenartVerkaufsverpackungsEinheit
                    pos.Einzelpreis = p2
                Case ArtikelMengenart.ArtikelMengenartLagermengenEinheit
                    pos.Einzelpreis = p3
            End Select

            '--- Neuberechnung des EK-Preises wg. Lagerverwaltung! ----

            pn = 4
            ' The average purchase price goes through the same chain with four decimal places
            ' instead of the position's price decimals.
            Select Case mengealt
                Case ArtikelMengenart.ArtikelMengenartBasismengenEinheit
                    p0 = pos.VKMittlererEKPreis
                    p1 = ArtikelMengen.Transform(p0, pos.UmrechnungsfaktorHandelME, True, pn, 0)
                    p2 = ArtikelMengen.Transform(p1, pos.VKUmrechnungsfaktorVerpackungsME, True, pn, 0)
                    p3 = ArtikelMengen.Transform(p0, pos.UmrechnungsfaktorLagerME, True, pn, 0)
                Case ArtikelMengenart.ArtikelMengenartHandelMengeneinheit
                    p1 = pos.VKMittlererEKPreis
                    p0 = ArtikelMengen.Transform(p1, pos.UmrechnungsfaktorHandelME, False, pn, 0)
                    p2 = ArtikelMengen.Transform(p1, pos.VKUmrechnungsfaktorVerpackungsME, True, pn, 0)
                    p3 = ArtikelMengen.Transform(p0, pos.UmrechnungsfaktorLagerME, True, pn, 0)
                Case ArtikelMengenart.ArtikelMengenartVerkaufsverpackungsEinheit
                    p2 = pos.VKMittlererEKPreis
                    p1 = ArtikelMengen.Transform(p2, pos.VKUmrechnungsfaktorVerpackungsME, False, pn, 0)
                    p0 = ArtikelMengen.Transform(p1, pos.UmrechnungsfaktorHandelME, False, pn, 0)
                    p3 = ArtikelMengen.Transform(p0, pos.UmrechnungsfaktorLagerME, True, pn, 0)
                Case ArtikelMengenart.ArtikelMengenartLagermengenEinheit
                    p3 = pos.VKMittlererEKPreis
                    p0 = ArtikelMengen.Transform(p3, pos.UmrechnungsfaktorLagerME, False, pn, 0)
                    p1 = ArtikelMengen.Transform(p0, pos.UmrechnungsfaktorHandelME, True, pn, 0)
                    p2 = ArtikelMengen.Transform(p1, pos.VKUmrechnungsfaktorVerpackungsME, True, pn, 0)
            End Select

            Select Case pos.Mengenart
                Case ArtikelMengenart.ArtikelMengenartBasismengenEinheit
                    ekPreis = p0
                Case ArtikelMengenart.ArtikelMengenartHandelMengeneinheit
                    ekPreis = p1
                Case ArtikelMengenart.ArtikelMengenartVerkaufsverpackungsEinheit
                    ekPreis = p2
                Case ArtikelMengenart.ArtikelMengenartLagermengenEinheit
                    ekPreis = p3
            End Select
            ' The purchase price is stored in the new unit so that it matches Einzelpreis for
            ' stock valuation.
            pos.VKMittlererEKPreis = ekPreis
        End If

    End Sub

End Class
