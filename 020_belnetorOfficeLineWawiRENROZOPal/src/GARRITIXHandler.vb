' Handles GARRITIX callbacks from the OfficeLine host for documents, positions, stock bookings and
' inventory takeover, and keeps pallet and load-carrier data in step with them. Entry casts the
' context according to its list id and hands it to one private handler; an exception is logged
' into the context's error collection where one exists and rethrown otherwise. Around a document
' save, BelegBeforeSave recalculates weights and shipping units and synchronises each position's
' pallets through a PalettenManager. BelegSave then runs the manager's after-save step, saves and
' exports the pallets, and saves the load carriers. Pallet state lives in the context objects and
' the data providers rather than in this class, and the position, element and nested-element
' overloads recurse through bills of materials.
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.RENROZO.Paletten
Imports belnetor.Sage100.Integration.Data
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Shared.Customizing
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic

''' <summary>
''' Holds no fields, so every handler works only on what the context, the PalettenManager and the
''' data providers give it for the current call.
''' </summary>
Public Class GARRITIXHandler
    Implements IGarritixCallback

    ''' <summary>
    ''' Routes GARRITIX callbacks by list id. Each Case groups the ids that share one handler, and
    ''' ids not listed return True so the host continues.
    ''' </summary>
    Public Function Entry(context As IGarritixContext) As Boolean Implements IGarritixCallback.Entry
        ' Typed views of the context for the copy, booking and load-for-transform cases. Each is
        ' assigned by a CType cast, which throws InvalidCastException for a different context
        ' type; the Catch below then handles that exception.
        Dim garritixContextBelegPosCopy As GarritixContextBelegPositionCopy, garritixContextLagerbuchung As GarritixContextLagerbuchung, garritixContextBelegPos As GarritixContextBelegPosition
        ' Stays False and is returned only when the Catch logs an exception instead of rethrowing
        ' it, so the host sees a failed callback.
        Dim Erfolg As Boolean = False
        Try
            Select Case context.ListId
                ' Inventory takeover builds the manager from the count list id with tracking type
                ' Inventur. A failed Execute becomes an OfficeLineException carrying the manager's
                ' error summary, so it reaches the Catch below; on success control falls through
                ' to Return True.
                Case CType(140, GarritixDefinitionManager.GarritixListId)
                    With CType(context, GarritixContextBeforeInventurUebernahme)
                        Dim createPaletten As PalettenManagerInventur = New PalettenManagerInventur(.Mandant, .ZaehlisteId, belnetor.OfficeLine.Integration.TrackingEventType.Inventur, "", 0, "", False)
                        If createPaletten IsNot Nothing Then
                            If Not createPaletten.Execute() Then
                                Throw New OfficeLineException($"'{createPaletten.GetType().Name}.{NameOf(createPaletten.Execute)}' fehlgeschlagen. {createPaletten.Errors.GetDescriptionSummary()}")
                            End If
                        End If
                    End With
                Case CType(9, GarritixDefinitionManager.GarritixListId), CType(57, GarritixDefinitionManager.GarritixListId)
                    Return BelegLoad(CType(context, GarritixContextBeleg))
                ' Recalculates with belegBeforeSave False, so only the Finalize modes of the
                ' document type can apply here.
                Case CType(17, GarritixDefinitionManager.GarritixListId), CType(65, GarritixDefinitionManager.GarritixListId)
                    With CType(context, GarritixContextBeleg)
                        BelegCalculateVeInformationen(.Mandant, .Beleg, False)
                    End With
                    Return True
                ' A False result comes from BelegBeforeSave when pallet errors were copied to the
                ' document or an exception was logged there.
                Case CType(15, GarritixDefinitionManager.GarritixListId), CType(63, GarritixDefinitionManager.GarritixListId)
                    Return BelegBeforeSave(CType(context, GarritixContextBelegBeforeSave))
                Case CType(16, GarritixDefinitionManager.GarritixListId), CType(64, GarritixDefinitionManager.GarritixListId)
                    Return BelegSave(CType(context, GarritixContextBeleg))
                Case CType(13, GarritixDefinitionManager.GarritixListId), CType(61, GarritixDefinitionManager.GarritixListId)
                    Return BelegDelete(CType(context, GarritixContextBeleg))
                Case CType(11, GarritixDefinitionManager.GarritixListId), CType(59, GarritixDefinitionManager.GarritixListId)
                    Return BelegTransform(CType(context, GarritixContextBelegTransform))
                Case CType(42, GarritixDefinitionManager.GarritixListId), CType(90, GarritixDefinitionManager.GarritixListId)
                    'Nichts zu tun
                Case CType(41, GarritixDefinitionManager.GarritixListId), CType(89, GarritixDefinitionManager.GarritixListId)
                    Return PositionSave(CType(context, GarritixContextBelegPosition))
                ' On a position copy, pallets are copied only when the source position carries
                ' belnetorPalettenCopyValues and that value converts to True; a missing or false
                ' parameter returns True at once.
                Case CType(43, GarritixDefinitionManager.GarritixListId), CType(44, GarritixDefinitionManager.GarritixListId), CType(91, GarritixDefinitionManager.GarritixListId), CType(92, GarritixDefinitionManager.GarritixListId)
                    garritixContextBelegPosCopy = CType(context, GarritixContextBelegPositionCopy)
                    '' belnetorPalettenCopyValues hier prüfen und bei nicht kopierten Paletten die Referenz auf Neuposition preparen

                    If garritixContextBelegPosCopy.PositionFrom.GARRITIXProperties.ExistParameter("belnetorPalettenCopyValues") Then
                        If Not ConversionHelper.ToBoolean(garritixContextBelegPosCopy.PositionFrom.GARRITIXProperties.ShortValues("belnetorPalettenCopyValues")) Then
                            Return True
                        End If
                    Else
                        Return True
                    End If
                    With garritixContextBelegPosCopy
                        ' Pallets are matched by CollectionKey, and clones made with Clone(True)
                        ' are appended only for source pallets the target lacks, so a repeated
                        ' callback adds no duplicates. Control then falls through to Return True.
                        Dim palsPosTo As PalettenCollection = PalettenDataProvider.GetPaletten(.Mandant, .PositionTo)
                        Dim palletten As PalettenCollection = PalettenDataProvider.GetPaletten(.Mandant, .PositionFrom)
                        For Each palFrom As Palette In palletten
                            If Not palsPosTo.Contains(palFrom.CollectionKey) Then
                                palsPosTo.Add(palFrom.Clone(True))
                            End If
                        Next

                    End With
                ' The Beleg and the Mandant are taken from the position context; LoadForTransform
                ' rebuilds the position's pallets from its incoming references.
                Case CType(105, GarritixDefinitionManager.GarritixListId), CType(106, GarritixDefinitionManager.GarritixListId)
                    garritixContextBelegPos = CType(context, GarritixContextBelegPosition)
                    Dim beleg As Beleg = garritixContextBelegPos.Beleg
                    Dim man As Mandant = garritixContextBelegPos.Mandant
                    LoadForTransform(man, beleg, garritixContextBelegPos.BelegPosition)
                Case CType(28, GarritixDefinitionManager.GarritixListId), CType(76, GarritixDefinitionManager.GarritixListId)
                    Return PositionSetArtikel(CType(context, GarritixContextBelegPosition))
                Case CType(109, GarritixDefinitionManager.GarritixListId)
                    ' LagerbuchungSave handles its own exceptions and rethrows only when the
                    ' booking has no error collection.
                    garritixContextLagerbuchung = CType(context, GarritixContextLagerbuchung)
                    LagerbuchungSave(garritixContextLagerbuchung.Mandant, garritixContextLagerbuchung.LagerplatzBuchung)
                ' These ids are acknowledged without any work, which is the same result the
                ' default path gives.
                Case CType(226, GarritixDefinitionManager.GarritixListId), CType(227, GarritixDefinitionManager.GarritixListId)
                    Return True
                Case CType(224, GarritixDefinitionManager.GarritixListId), CType(225, GarritixDefinitionManager.GarritixListId)
                    Return True
                Case CType(249, GarritixDefinitionManager.GarritixListId), CType(250, GarritixDefinitionManager.GarritixListId)
                    Return True
                Case CType(247, GarritixDefinitionManager.GarritixListId), CType(248, GarritixDefinitionManager.GarritixListId)
                    Return True
            End Select
            ' Any id without its own Case, and every Case that does not return by itself, ends
            ' here with True.
            Return True
        Catch ex As Exception
            TraceLog.LogException(ex)
            ' Only an engine context can carry an error collection, which is kept in ParameterBag
            ' under the key Errors.
            Dim GarritixEngineContext = TryCast(context, GarritixContextEngine)
            If GarritixEngineContext IsNot Nothing Then
                ' When the Errors parameter is missing, nothing is rethrown and the function
                ' returns False.
                If GarritixEngineContext.ParameterBag.ExistParameter("Errors") Then
                    Dim errors = CType(GarritixEngineContext.ParameterBag.ObjectValues("Errors"), ApplicationStateInfo)
                    If errors IsNot Nothing Then
                        ' The exception goes into the host's error collection instead of
                        ' propagating, and the callback then returns False.
                        Integration.Tools.LogError(ex, errors)
                    Else
                        Throw
                    End If
                End If
            Else
                ' Other contexts have no place for the error, so the bare Throw passes the
                ' original exception to the host with its stack trace intact.
                Throw
            End If
        End Try
        Return Erfolg
    End Function

#Region "BelegCalculateVeInformationen"
    ''' <summary>
    ''' belnetorIgnoreRecalc set to true skips all recalculation. Before save only the Immer
    ''' modes apply; at the other call site only the Finalize modes apply. The setting holds one
    ''' value, so at most one of the two calculations runs.
    ''' </summary>
    Private Sub BelegCalculateVeInformationen(man As Mandant, beleg As Beleg, belegBeforeSave As Boolean)
        ' Opt-out flag: any value that ConversionHelper converts to True ends the method before
        ' any weight or unit field is touched.
        If beleg.GarritixProperties.ExistParameter("belnetorIgnoreRecalc") AndAlso ConversionHelper.ToBoolean(beleg.GarritixProperties.ShortValues("belnetorIgnoreRecalc")) = True Then
            Exit Sub
        End If
        Dim mitStammdaten As Boolean = False
        Dim mitPaletten As Boolean = False
        If (belegBeforeSave) Then
            mitStammdaten = (BelegartMitKalkulationGewichte(man, beleg) = abaEnumPal.KalkulationGewichte.ImmerStammdaten)
            mitPaletten = (BelegartMitKalkulationGewichte(man, beleg) = abaEnumPal.KalkulationGewichte.ImmerPaletten)
        Else
            mitStammdaten = (BelegartMitKalkulationGewichte(man, beleg) = abaEnumPal.KalkulationGewichte.FinalizeAufStammdaten)
            mitPaletten = (BelegartMitKalkulationGewichte(man, beleg) = abaEnumPal.KalkulationGewichte.FinalizeAufPaletten)
        End If

        If (mitStammdaten) Then
            BelegCalculateVeInformationenUeberStammdaten(man, beleg)
        End If
        If (mitPaletten) Then
            BelegCalculateVeInformationenUeberPaletten(man, beleg)
        End If
    End Sub

    ''' <summary>
    ''' Master-data variant. Each position's weight comes from the article variant's weight fields
    ''' chosen by the article's trading quantity type and is scaled by the basis quantity; shipping
    ''' units come from USER_VPVKUmrechnung. Position fields are written rounded to four places,
    ''' while the document totals add the unrounded values and are rounded once at the end.
    ''' </summary>
    Private Sub BelegCalculateVeInformationenUeberStammdaten(man As Mandant, beleg As Beleg)
        Dim anzahlVeGesamt As Integer = 0
        Dim bruttoGewichtGesamt As Decimal = 0.0
        Dim nettoGewichtGesamt As Decimal = 0.0
        Dim AnzahlVEDecimal As Decimal = 0.0
        ' Only positions of Positionstyp 1 take part; positions of other types add neither weight
        ' nor shipping units.
        For Each pos In beleg.Positionen.Where(Function(x) x.Positionstyp = CType(1, Positionstyp))
            ' The flag defaults to 0 so that the ShortValues read below always finds a value to
            ' convert.
            If pos.GARRITIXProperties.ExistParameter("belnetorBelegPosPalRecalced") = False Then
                pos.GARRITIXProperties.ShortValues("belnetorBelegPosPalRecalced") = 0
            End If
            ' wurde der Pallette neu berechnet?
            If ConversionHelper.ToBoolean(pos.GARRITIXProperties.ShortValues("belnetorBelegPosPalRecalced")) = True Then
                ' When the flag is set, the position's stored fields are summed unchanged and no
                ' master data is read for it.
                bruttoGewichtGesamt += ConversionHelper.ToDecimal(pos.UserProperties("USER_Bruttogewicht").Value)
                nettoGewichtGesamt += ConversionHelper.ToDecimal(pos.UserProperties("USER_Nettogewicht").Value)
                anzahlVeGesamt += ConversionHelper.ToInt32(pos.UserProperties("USER_AnzahlVersandeinheiten").Value)
                AnzahlVEDecimal += ConversionHelper.ToDecimal(pos.UserProperties("USER_AnzahlVersandeinheitenDezimal").Value)
            Else
                Dim bruttoGewichtPosition As Decimal = 0.0
                Dim nettoGewichtPosition As Decimal = 0.0
                Dim VpVkUmrechnung As Decimal = 0.0
                Dim anzahlVEPosition As Short = 0
                Dim anzahlVEDecimalPosition As Decimal = 0
                ' Divisor for the basis quantity. It stays 1 for quantity type 0, and a conversion
                ' factor of 0 is replaced by 1, so the divisions below never divide by zero.
                Dim UmrechnungsfaktorIntern As Decimal = 1.0
                ' A missing article or variant skips the position entirely: its fields keep their
                ' old values and it adds nothing to the totals.
                Dim artikel = man.MainDevice.Entities.Artikel.GetItem(pos.Artikelnummer, man.Id, (pos.AuspraegungsHandle <> 0))
                If artikel Is Nothing Then
                    Continue For
                End If
                Dim artikelVariante = man.MainDevice.Entities.ArtikelVarianten.GetItem(pos.Artikelnummer, man.Id, pos.AuspraegungsHandle)
                If artikelVariante Is Nothing Then
                    Continue For
                End If
                ' Quantity per shipping unit in the converted unit; a value of 0 or less makes the
                ' position count as exactly one unit below.
                VpVkUmrechnung = ConversionHelper.ToDecimal(artikel.UserDefinedFields("USER_VPVKUmrechnung").Value)
                ' The article's USER_MengeartHandelseinheit chooses the pair of variant weight
                ' fields and the factor that divides the basis quantity. A value outside 0 to 3
                ' leaves both weights at 0 and the divisor at 1.
                Select Case CType(ConversionHelper.ToInt16(artikel.UserDefinedFields("USER_MengeartHandelseinheit").Value), MengenArt)
                    Case CType(0, MengenArt)
                        bruttoGewichtPosition = ConversionHelper.ToDecimal(artikelVariante.UserDefinedFields("USER_GewichtBasisBrutto").Value)
                        nettoGewichtPosition = ConversionHelper.ToDecimal(artikelVariante.UserDefinedFields("USER_GewichtBasisNetto").Value)
                    Case CType(3, MengenArt)
                        bruttoGewichtPosition = ConversionHelper.ToDecimal(artikelVariante.UserDefinedFields("USER_GewichtLMEBrutto").Value)
                        nettoGewichtPosition = ConversionHelper.ToDecimal(artikelVariante.UserDefinedFields("USER_GewichtLMENetto").Value)
                        UmrechnungsfaktorIntern = pos.UmrechnungsfaktorLagerME
                        If UmrechnungsfaktorIntern = 0 Then
                            UmrechnungsfaktorIntern = 1
                        End If
                    Case CType(1, MengenArt)
                        bruttoGewichtPosition = ConversionHelper.ToDecimal(artikelVariante.UserDefinedFields("USER_GewichtVKBrutto").Value)
                        nettoGewichtPosition = ConversionHelper.ToDecimal(artikelVariante.UserDefinedFields("USER_GewichtVKNetto").Value)
                        UmrechnungsfaktorIntern = pos.UmrechnungsfaktorHandelME
                        If UmrechnungsfaktorIntern = 0 Then
                            UmrechnungsfaktorIntern = 1
                        End If
                    Case CType(2, MengenArt)
                        bruttoGewichtPosition = ConversionHelper.ToDecimal(artikelVariante.UserDefinedFields("USER_GewichtVPBrutto").Value)
                        nettoGewichtPosition = ConversionHelper.ToDecimal(artikelVariante.UserDefinedFields("USER_GewichtVPNetto").Value)
                        UmrechnungsfaktorIntern = pos.UmrechnungsfaktorHandelME
                        If UmrechnungsfaktorIntern = 0 Then
                            UmrechnungsfaktorIntern = 1
                        End If
                        ' For type 2 the trading factor is multiplied by the packaging factor when
                        ' that factor is positive. Example: UmrechnungsfaktorHandelME 12 and
                        ' VKUmrechnungsfaktorVerpackungsME 2 give a divisor of 24.
                        If pos.VKUmrechnungsfaktorVerpackungsME > 0 Then
                            UmrechnungsfaktorIntern *= pos.VKUmrechnungsfaktorVerpackungsME
                        End If
                End Select

                ' Example: USER_GewichtVKBrutto 2.5, MengeBasis 120 and divisor 12 give 2.5 * (120
                ' / 12) = 25 as the position's gross weight.
                bruttoGewichtPosition = bruttoGewichtPosition * (pos.MengeBasis / UmrechnungsfaktorIntern)
                nettoGewichtPosition = nettoGewichtPosition * (pos.MengeBasis / UmrechnungsfaktorIntern)
                If VpVkUmrechnung > 0 Then
                    ' Example: 120 / 12 = 10 in the converted unit and VpVkUmrechnung 4 give 2.5
                    ' shipping units, rounded up to 3 for the whole count. CShort throws
                    ' OverflowException for counts above 32767.
                    anzahlVEDecimalPosition = ((pos.MengeBasis / UmrechnungsfaktorIntern) / VpVkUmrechnung)
                    anzahlVEPosition = CShort(Math.Ceiling(anzahlVEDecimalPosition))
                    ' The mode is read only when the article has a field of that name, compared
                    ' case-insensitively. With mode 0 the decimal count takes the rounded-up whole
                    ' value, so 2.5 becomes 3 in the example.
                    If artikel.UserDefinedFields.Any(Function(x) x.Name.ToLower() = "USER_MischPaletteErlaubtModus".ToLower()) Then
                        If ConversionHelper.ToInt16(artikel.UserDefinedFields("USER_MischPaletteErlaubtModus").Value) = 0 Then
                            anzahlVEDecimalPosition = anzahlVEPosition
                        End If
                    End If

                Else
                    ' Without a positive VpVkUmrechnung, every position counts as one shipping
                    ' unit in both the whole and the decimal count.
                    anzahlVEDecimalPosition = 1
                    anzahlVEPosition = 1
                End If


                pos.UserProperties("USER_Bruttogewicht").Value = Mathematic.Round(bruttoGewichtPosition, 4)
                pos.UserProperties("USER_Nettogewicht").Value = Mathematic.Round(nettoGewichtPosition, 4)
                pos.UserProperties("USER_AnzahlVersandeinheiten").Value = anzahlVEPosition
                pos.UserProperties("USER_AnzahlVersandeinheitenDezimal").Value = Mathematic.Round(anzahlVEDecimalPosition, 4)


                ' Load carriers are looked up for the exact variant first and, when none are
                ' found, for AuspraegungsHandle 0 as the article-level fallback.
                Dim lad = PaletteLadungstraegerData.GetStamm4Artikel(man.MainDevice.RealConnection, man.MainDevice.RealTransaction, man.Id, pos.Artikelnummer, pos.AuspraegungsHandle)
                If Not lad.Any Then
                    lad = PaletteLadungstraegerData.GetStamm4Artikel(man.MainDevice.RealConnection, man.MainDevice.RealTransaction, man.Id, pos.Artikelnummer, 0)
                End If
                '' das hier ist weit weg davon perfomant zu sein....

                bruttoGewichtGesamt += bruttoGewichtPosition + (lad.Where(Function(x) x.Typ = Ladungstraegertyp.Palette).Sum(Function(x) x.Gewicht.GetValueOrDefault()) * anzahlVEDecimalPosition)
                nettoGewichtGesamt += nettoGewichtPosition
                anzahlVeGesamt += anzahlVEPosition
                AnzahlVEDecimal += (anzahlVEDecimalPosition)
            End If

        Next 'For Each pos In beleg.Positionen...
        ' The totals overwrite the document fields; with no qualifying positions they all become
        ' 0.
        beleg.UserProperties("USER_Bruttogewicht").Value = Mathematic.Round(bruttoGewichtGesamt, 4)
        beleg.UserProperties("USER_Nettogewicht").Value = Mathematic.Round(nettoGewichtGesamt, 4)
        beleg.UserProperties("USER_AnzahlVersandeinheiten").Value = anzahlVeGesamt
        beleg.UserProperties("USER_AnzahlVersandeinheitenDezimal").Value = Mathematic.Round(AnzahlVEDecimal, 4)

    End Sub

    ''' <summary>
    ''' Pallet variant. Position weights are the summed weights of the matching pallet positions,
    ''' and shipping units are counted as pallets. Load-carrier weight is counted once per distinct
    ''' pallet across the whole document, using a dictionary keyed by the pallet's ToString text.
    ''' </summary>
    Private Sub BelegCalculateVeInformationenUeberPaletten(man As Mandant, beleg As Beleg)
        Dim bruttoGewichtGesamt As Decimal = 0.0
        Dim nettoGewichtGesamt As Decimal = 0.0
        ' Pallets whose ToString texts are equal are treated as one pallet, both for carrier
        ' weight and for the unit count.
        Dim ladungsträger As New Dictionary(Of String, Decimal)
        Dim malle As PalettenCollection = Nothing
        For Each pos In beleg.Positionen.Where(Function(x) x.Positionstyp = CType(1, Positionstyp))
            Dim bruttoGewichtPosition As Decimal = 0.0
            Dim nettoGewichtPosition As Decimal = 0.0
            ' Resetting the flag to 0 makes the master-data variant recompute this position on its
            ' next run instead of reusing these pallet-based values.
            pos.GARRITIXProperties.ShortValues("belnetorBelegPosPalRecalced") = 0 'Direkt auf Erneut noch nicht berechnet
            malle = PalettenDataProvider.GetPaletten(man, pos)
            Dim anzahlPaletten As Integer = malle.Count
            For Each paletteAllePos As Palette In malle
                ' Only pallet positions with the same article number and variant as the document
                ' position add weight, so a mixed pallet contributes just this article's share.
                For Each paletteAusDerDiePositionStammt As PalettePosition In paletteAllePos.Positionen.Where(Function(x) x.Artikelnummer = pos.Artikelnummer And x.AuspraegungID = pos.AuspraegungsHandle)
                    bruttoGewichtPosition += paletteAusDerDiePositionStammt.Bruttogewicht
                    nettoGewichtPosition += paletteAusDerDiePositionStammt.Nettogewicht
                Next
                ' The first occurrence wins, so a pallet shared by several positions keeps the
                ' carrier weight recorded when it was first seen. A pallet without a
                ' Ladungstraeger is counted with weight 0.
                If ladungsträger.ContainsKey(paletteAllePos.ToString) Then
                    ' der Wert ist im Dictionary bereits vorhanden
                Else
                    Dim gewicht As Decimal = 0.0
                    If paletteAllePos.Ladungstraeger IsNot Nothing Then
                        gewicht = paletteAllePos.Ladungstraeger.Gewicht
                    End If
                    ladungsträger.Add(paletteAllePos.ToString, gewicht)
                End If
            Next
            Dim UmrechnungsfaktorIntern As Decimal = 0.0
            Select Case pos.Mengenart
                Case CType(0, MengenArt)
                    UmrechnungsfaktorIntern = 1
                Case CType(3, MengenArt)
                    UmrechnungsfaktorIntern = pos.UmrechnungsfaktorLagerME
                    If UmrechnungsfaktorIntern = 0 Then
                        UmrechnungsfaktorIntern = 1
                    End If
                Case CType(1, MengenArt)
                    UmrechnungsfaktorIntern = pos.UmrechnungsfaktorHandelME
                    If UmrechnungsfaktorIntern = 0 Then
                        UmrechnungsfaktorIntern = 1
                    End If
                Case CType(2, MengenArt)
                    UmrechnungsfaktorIntern = pos.UmrechnungsfaktorHandelME
                    If UmrechnungsfaktorIntern = 0 Then
                        UmrechnungsfaktorIntern = 1
                    End If
                    If pos.VKUmrechnungsfaktorVerpackungsME > 0 Then
                        UmrechnungsfaktorIntern *= pos.VKUmrechnungsfaktorVerpackungsME
                    End If
            End Select
            If UmrechnungsfaktorIntern = 0 Then
                UmrechnungsfaktorIntern = 1
            End If
            pos.UserProperties("USER_Bruttogewicht").Value = Mathematic.Round(bruttoGewichtPosition, 4)
            pos.UserProperties("USER_Nettogewicht").Value = Mathematic.Round(nettoGewichtPosition, 4)
            ' Each position reports its own pallet count, so a pallet shared by two positions
            ' counts once for each position but only once in the document count.
            pos.UserProperties("USER_AnzahlVersandeinheiten").Value = anzahlPaletten
            pos.UserProperties("USER_AnzahlVersandeinheitenDezimal").Value = Mathematic.Round(ConversionHelper.ToDecimal(anzahlPaletten), 4)
            bruttoGewichtGesamt += bruttoGewichtPosition
            nettoGewichtGesamt += nettoGewichtPosition
        Next

        ' The document's own pallet collection is merged into the same dictionary; pallets already
        ' seen through a position are not counted twice.
        malle = PalettenDataProvider.GetPaletten(man, beleg, False)

        For Each pal As Palette In malle
            If ladungsträger.ContainsKey(pal.ToString) Then
                ' der Wert ist im Dictionary bereits vorhanden
            Else
                Dim gewicht As Decimal = 0.0
                If pal.Ladungstraeger IsNot Nothing Then
                    gewicht = pal.Ladungstraeger.Gewicht
                End If
                ladungsträger.Add(pal.ToString, gewicht)
            End If
        Next

        ' Example: pallets A (carrier 25) and B (carrier 20) holding 300 of goods give a gross
        ' weight of 345 and a unit count of 2; the net weight never includes carriers.
        beleg.UserProperties("USER_Bruttogewicht").Value = Mathematic.Round(bruttoGewichtGesamt + ladungsträger.Values.Sum, 4)
        beleg.UserProperties("USER_Nettogewicht").Value = Mathematic.Round(nettoGewichtGesamt, 4)
        beleg.UserProperties("USER_AnzahlVersandeinheiten").Value = ladungsträger.Count
        beleg.UserProperties("USER_AnzahlVersandeinheitenDezimal").Value = Mathematic.Round(ConversionHelper.ToDecimal(ladungsträger.Count), 4)

    End Sub
#End Region

    ''' <summary>
    ''' Fetches the document's load-carrier container and lets it load for the Mandant. It always
    ''' reports success, so a failure shows only as an exception handled by Entry.
    ''' </summary>
    Private Function BelegLoad(garritixContextBeleg As GarritixContextBeleg) As Boolean
        Dim container As LadungstraegerContainer
        container = GetLadungstraegerContainer(garritixContextBeleg.Beleg)
        container.Load(garritixContextBeleg.Mandant, garritixContextBeleg.Beleg)
        Return True
    End Function

    ''' <summary>
    ''' Copies pallets and load-carrier values from the source document into the transformed one.
    ''' For document types with pallets, a QuellbelegHandle of zero returns before anything is
    ''' copied, load carriers included.
    ''' </summary>
    Private Function BelegTransform(garritixContext As GarritixContextBelegTransform) As Boolean
        Dim man As Mandant = garritixContext.Mandant
        ' Der transformierte neue Beleg
        Dim belegNew As Beleg = garritixContext.Beleg
        ' Der Vorgängerbeleg, von dem wir transformieren
        Dim belegOld As Beleg = New Beleg(garritixContext.Mandant, garritixContext.Beleg.Erfassungsart)
        If BelegartMitPaletten(man, belegNew.Kennzeichen, belegNew.Erfassungsart) = True Then
            If garritixContext.QuellbelegHandle = 0 Then
                Return True
            End If
            belegOld.Load(garritixContext.QuellbelegHandle)
            ' The source's document-level pallets are copied into the new document's collection.
            PalettenDataProvider.GetPaletten(man, belegOld, False).CopyTo(PalettenDataProvider.GetPaletten(man, belegNew, False))
        End If

        Dim conTrans As LadungstraegerContainer = GetLadungstraegerContainer(garritixContext.Beleg)
        Dim conTransVorgang As LadungstraegerContainer = GetLadungstraegerContainer(belegOld)
        ' The container first takes over the predecessor's values, then is initialised for the new
        ' document and added to it.
        conTrans.CopyValues(garritixContext.Mandant, conTransVorgang)
        conTrans.Init(garritixContext.Beleg)
        conTrans.Add2Beleg(garritixContext.Beleg)
        Return True
    End Function

    ''' <summary>
    ''' Rebuilds a position's pallets from its reserved pallet references, but only when the
    ''' reference collection is marked manual; otherwise the pallets and the bill-of-material
    ''' elements are left as they are.
    ''' </summary>
    Private Sub SynchPalPosRefs(man As Mandant, palManager As PalettenManager, belPos As BelegPosition)

        Dim palPosRefs As PalettePosReferenceCollection
        ' Palletten der (neuen) Belegposition aus den als "Reserviert" markierten Palettenrefenzen berechnen

        palPosRefs = PalPosReferenceDataProvider.GetPalPosReferencen(man, belPos)
        If palPosRefs.IstManuell Then
            Dim paletten As PalettenCollection = PalettenDataProvider.GetPaletten(man, belPos)
            ' The collection is emptied and refilled solely from the references, so pallets
            ' without a reference disappear from the position.
            paletten.Clear()

            For Each palPosRef As PalettePosReference In palPosRefs
                ' Each reference is resolved through the manager, and its quantity is set to the
                ' reserved stock position before it is copied.
                Dim palPos = palManager.GetPalettePos(palPosRef.Versandeinheit, palPosRef.BelegJahr, palPosRef.StId)
                palPos.SetMenge(palPosRef.ReservedLagerPos, Nothing)

                ' The referenced position is added to a clone of its parent pallet made with
                ' Clone(False), and its values are copied onto the new entry.
                Dim p = palPos.ParentPalette.Clone(False)

                Dim r = p.AddPosition(palPos.StID)
                palPos.CopyTo(r)

                ' Several references on the same pallet merge into one entry keyed by
                ' CollectionKey instead of producing duplicates.
                If (paletten.Contains(r.ParentPalette.CollectionKey)) Then
                    paletten(r.ParentPalette.CollectionKey).Merge(p)
                Else
                    paletten.Add(r.ParentPalette)
                End If
            Next

            ' Für Stücklistenköpfe die Teilelemente durchlaufen
            If belPos.Stuecklistentyp = CType(2, Stuecklistentyp) Then
                ' Bill-of-material elements are synchronised only when the head's own references
                ' are manual, because this loop sits inside that branch.
                For Each stuecklistenElement As BelegStueckliste In belPos.Stueckliste
                    SynchPalPosRefs(man, palManager, stuecklistenElement)
                Next
            End If
        End If


    End Sub

    ''' <summary>
    ''' Element overload: nested elements are processed first, whatever the manual flag says, and
    ''' then the element's own references follow the same rebuild as in the position overload.
    ''' </summary>
    Private Sub SynchPalPosRefs(man As Mandant, palManager As PalettenManager, stueckliste As BelegStueckliste)

        Dim palPosRefs As PalettePosReferenceCollection
        ' Palletten der (neuen) Belegposition aus den als "Reserviert" markierten Palettenrefenzen berechnen
        If stueckliste.Stuecklistentyp = CType(2, Stuecklistentyp) Then
            For Each untereStueckliste As BelegStueckliste In stueckliste.Stuecklisten
                SynchPalPosRefs(man, palManager, untereStueckliste)
            Next
        End If

        palPosRefs = PalPosReferenceDataProvider.GetPalPosReferencen(man, stueckliste)
        If palPosRefs.IstManuell Then
            Dim paletten As PalettenCollection = PalettenDataProvider.GetPaletten(man, stueckliste)
            paletten.Clear()

            For Each palPosRef As PalettePosReference In palPosRefs
                Dim palPos = palManager.GetPalettePos(palPosRef.Versandeinheit, palPosRef.BelegJahr, palPosRef.StId)
                palPos.SetMenge(palPosRef.ReservedLagerPos, Nothing)

                Dim p = palPos.ParentPalette.Clone(False)

                Dim r = p.AddPosition(palPos.StID)
                palPos.CopyTo(r)

                If (paletten.Contains(r.ParentPalette.CollectionKey)) Then
                    paletten(r.ParentPalette.CollectionKey).Merge(p)
                Else
                    paletten.Add(r.ParentPalette)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Weights and units are recalculated for every document type. Pallet types then run the
    ''' manager, synchronise each position's pallets, prepare deletions and run the manager again.
    ''' Any exception inside the Try is logged into the document's errors and sets DoNotSave, and
    ''' the function then returns False.
    ''' </summary>
    Private Function BelegBeforeSave(garritixContextBeleg As GarritixContextBelegBeforeSave) As Boolean
        Dim man As Mandant = garritixContextBeleg.Mandant
        ' The manager is obtained before the pallet check, so it is fetched for every document
        ' type.
        Dim palManager As PalettenManager = GetPalettenManager(garritixContextBeleg.Mandant, garritixContextBeleg.Beleg)

        ' This runs outside the Try, so an exception here reaches Entry's handler instead of
        ' setting DoNotSave.
        BelegCalculateVeInformationen(garritixContextBeleg.Mandant, garritixContextBeleg.Beleg, True)

        Try
            If BelegartMitPaletten(man, garritixContextBeleg.Beleg.Kennzeichen, garritixContextBeleg.Beleg.Erfassungsart) = False Then
                Return True
            End If

            ' A failed first run becomes OfficeLineException 25020 with the manager's error
            ' summary, which the Catch below logs.
            If palManager.ExecuteBeforeOL() = False Then
                Throw New OfficeLineException(25020, palManager.Errors.GetDescriptionSummary())
            End If
            palManager.RestoreParentReferences(garritixContextBeleg.Beleg)

            For Each pos As BelegPosition In garritixContextBeleg.Beleg.Positionen
                Dim addPosPaletten As Boolean = False
                ' Bei SyncPaletten werden ggf. Teilpaletten in Reserve übernommen
                ' (Rückmeldung nicht vollständig abgeschlossen, verschiedene
                ' Liefertermine)
                ' Diese müssen sowohl als normale Palette, wie als PalPosition
                ' aufgenommen, bzw. aktualisiert werden.
                SyncPaletten(man, pos, palManager)
            Next

            ' Deleted positions are registered only after every live position has been
            ' synchronised, so the second run sees additions and removals together.
            For Each posDeleted As BelegPosition In garritixContextBeleg.Beleg.PositionenDeleted
                palManager.PrepareDelete(posDeleted)
            Next

            ' Success of this second run is judged by the error count rather than its return
            ' value. Errors are copied to the document and make the callback return False without
            ' setting DoNotSave.
            palManager.ExecuteBeforeOL()
            If palManager.Errors.NumberOfErrors > 0 Then
                palManager.Errors.CopyTo(garritixContextBeleg.Beleg.Errors)
                Return False
            End If

            Dim mengenKorrekturenOptimieren As Boolean = True
            ' Transport-unit export data is prepared only after pallet synchronisation has
            ' finished without errors.
            ExportHelper.PrepareBelegForTransporteinheitExport(man, garritixContextBeleg.Beleg)
            Return True
        Catch ex As Exception
            Integration.Tools.LogError(ex, garritixContextBeleg.Beleg.Errors)
            garritixContextBeleg.DoNotSave = True
        End Try


    End Function

    ''' <summary>
    ''' Confirms pallet assignments as manual for positions taken over from a reference document.
    ''' References must exist and not be manual yet, and the position must carry a belnetorPaletten
    ''' parameter that is Nothing or empty. Bill-of-material heads hand the check to their elements
    ''' instead of checking themselves.
    ''' </summary>
    Private Sub PrepareBelegTransformPaletten(man As Mandant, belPos As BelegPosition)
        If belPos.Stuecklistentyp = CType(2, Stuecklistentyp) Then
            For Each stueckliste As BelegStueckliste In belPos.Stueckliste
                PrepareBelegTransformPaletten(man, stueckliste)
            Next
        Else
            Dim palRefs As PalettePosReferenceCollection
            ' Both conditions are required: a positive reference-document handle and a transfer
            ' marked as Beleguebernahme.
            If belPos.Parent.HandleReferenzbeleg > 0 Then
                If belPos.Parent.DataServiceTransfer.IstBeleguebernahme Then
                    palRefs = PalPosReferenceDataProvider.GetPalPosReferencen(man, belPos)
                    If palRefs.IstManuell = False Then
                        If palRefs.Any Then
                            ' Paletten-Zuordnung "manuell" bestätigen
                            If belPos.GARRITIXProperties.ExistParameter("belnetorPaletten") Then
                                Dim pals As PalettenCollection = CType(belPos.GARRITIXProperties.ObjectValues("belnetorPaletten"), PalettenCollection)
                                If pals Is Nothing OrElse pals.Count = 0 Then
                                    palRefs.IstManuell = True
                                End If
                            End If
                        End If
                    End If
                End If
            End If


        End If
    End Sub

    ''' <summary>
    ''' Element overload: children are handled first, and the element itself is checked without the
    ''' reference-document and transfer conditions of the position overload.
    ''' </summary>
    Private Sub PrepareBelegTransformPaletten(man As Mandant, stueckliste As BelegStueckliste)
        If stueckliste.Stuecklistentyp = CType(2, Stuecklistentyp) Then
            For Each untereStueckliste As BelegStueckliste In stueckliste.Stuecklisten
                PrepareBelegTransformPaletten(man, untereStueckliste)
            Next
        End If

        Dim palRefs As PalettePosReferenceCollection = PalPosReferenceDataProvider.GetPalPosReferencen(man, stueckliste)
        If palRefs.IstManuell = False Then
            If palRefs.Any Then
                ' Paletten-Zuordnung "manuell" bestätigen
                If stueckliste.GARRITIXProperties.ExistParameter("belnetorPaletten") Then
                    Dim pals As PalettenCollection = CType(stueckliste.GARRITIXProperties.ObjectValues("belnetorPaletten"), PalettenCollection)
                    If pals Is Nothing OrElse pals.Count = 0 Then
                        palRefs.IstManuell = True
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' For pallet types, the manager's after-save step and the pallet save run unless
    ''' belnetorRENROZOIgnoreGARRITIX is non-zero, and the pallet and transport-unit exports run in
    ''' either case. Load carriers are saved for any document type that has them, as long as
    ''' property 40038 is False.
    ''' </summary>
    Private Function BelegSave(garritixContext As GarritixContextBeleg) As Boolean
        Dim man As Mandant = garritixContext.Mandant
        If BelegartMitPaletten(man, garritixContext.Beleg.Kennzeichen, garritixContext.Beleg.Erfassungsart) Then

            ' Paletten speichern
            If garritixContext.Beleg.GarritixProperties.ExistParameter("belnetorRENROZOIgnoreGARRITIX") = False Then
                ' Defaults the flag to 0 so that the read below finds a value.
                garritixContext.Beleg.GarritixProperties.ShortValues("belnetorRENROZOIgnoreGARRITIX") = 0
            End If

            Dim palManager As PalettenManager
            If garritixContext.Beleg.GarritixProperties.ShortValues("belnetorRENROZOIgnoreGARRITIX") = 0 Then
                palManager = GetPalettenManager(garritixContext.Mandant, garritixContext.Beleg)
                ' A failed run throws OfficeLineException 25020 and the pallets are not saved;
                ' Entry's handler then decides whether the exception is logged or rethrown.
                If palManager.ExecuteAfterOL() = False Then
                    Throw New OfficeLineException(25020, palManager.Errors.GetDescriptionSummary())
                End If
                PalettenDataProvider.Save(man, garritixContext.Beleg)
            End If

            ' The exports run even when the ignore flag skipped the manager and the save.
            ExportHelper.ExportBelegPaletten(man, garritixContext.Beleg)

            ExportHelper.ExportBelegTransporteinheiten(man, garritixContext.Beleg, True)

        End If
        ' Read with default False; when the property is True, the load-carrier container is
        ' neither saved nor booked.
        Dim paletteAsTransportCarrier As Boolean = man.PropertyManager.PropertiesAllUsers.GetBoolean(40038, False)

        If paletteAsTransportCarrier = False Then 'Paleten Als EinheitenVerarbeiten = nein

            If BelegartMitLadungstraeger(garritixContext.Mandant, garritixContext.Beleg.Kennzeichen, garritixContext.Beleg.Erfassungsart) Then
                Dim cont As LadungstraegerContainer = GetLadungstraegerContainer(garritixContext.Beleg)
                cont.Init(garritixContext.Beleg)
                '' Hier laufen wir bei Courier oder ausgelagerten Transporteinheiten falsch.. zunächst Schnellschuss
                If Not cont.Save(garritixContext.Mandant, garritixContext.Beleg.Errors) Then
                    Return False
                Else
                    ' Jetzt funkt das Palettenprojekt  dazwischen...
                    cont.ProcessBuchung(garritixContext.Mandant, garritixContext.Beleg)
                End If
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' For pallet types, the manager prepares and runs the deletion before the document's pallets
    ''' are deleted. The load-carrier container is then deleted for every document type, with its
    ''' errors going to the document's Errors, and the result is always True.
    ''' </summary>
    Private Function BelegDelete(garritixContextBeleg As GarritixContextBeleg) As Boolean
        Dim man As Mandant = garritixContextBeleg.Mandant
        If BelegartMitPaletten(man, garritixContextBeleg.Beleg.Kennzeichen, garritixContextBeleg.Beleg.Erfassungsart) Then


            ' Paletten speichern
            Dim palManager As PalettenManager = GetPalettenManager(garritixContextBeleg.Mandant, garritixContextBeleg.Beleg)
            palManager.PrepareDelete(garritixContextBeleg.Beleg)
            ' The result of the after-save run is not checked here; the pallets are deleted either
            ' way.
            palManager.ExecuteAfterOL()

            PalettenDataProvider.Delete(man, garritixContextBeleg.Beleg)

        End If

        Dim conTrans As LadungstraegerContainer = GetLadungstraegerContainer(garritixContextBeleg.Beleg)
        conTrans.Delete(garritixContextBeleg.Mandant, garritixContextBeleg.Beleg.Errors)
        Return True
    End Function

    ''' <summary>
    ''' Removes one position's pallet data: the manager prepares and runs the deletion first, and
    ''' then the provider deletes the position's pallets with -1 as its last argument.
    ''' </summary>
    Private Function PositionDelete(garritixContext As GarritixContextBelegPosition) As Boolean
        Dim man As Mandant = garritixContext.Mandant
        If BelegartMitPaletten(man, garritixContext.Beleg.Kennzeichen, garritixContext.Beleg.Erfassungsart) = False Then
            Return True
        End If

        Dim palManager As PalettenManager = GetPalettenManager(garritixContext.Mandant, garritixContext.Beleg)
        palManager.PrepareDelete(garritixContext.BelegPosition)
        palManager.ExecuteAfterOL()
        PalettenDataProvider.Delete(man, garritixContext.BelegPosition, -1)

    End Function

    ''' <summary>
    ''' Writes pallet summary fields onto the position for pallet document types; a position without
    ''' pallets is left untouched.
    ''' </summary>
    Private Function PositionSave(garritixContext As GarritixContextBelegPosition) As Boolean
        If BelegartMitPaletten(garritixContext.Mandant, garritixContext.Beleg.Kennzeichen, garritixContext.Beleg.Erfassungsart) = False Then
            Return True
        End If

        Dim paletten As PalettenCollection = PalettenDataProvider.GetPaletten(garritixContext.Mandant, garritixContext.BelegPosition)
        If paletten.Any Then
            If garritixContext.BelegPosition.UserProperties.Contains("USER_PalettenLadungstraeger") Then
                ' The carrier text comes from the pallet collection; when it ends up empty, the
                ' length field is not written.
                garritixContext.BelegPosition.UserDefinedProperty("USER_PalettenLadungstraeger") = paletten.Ladungstraeger
                If String.IsNullOrEmpty(ConversionHelper.ToString(garritixContext.BelegPosition.UserDefinedProperty("USER_PalettenLadungstraeger"))) Then
                    Return True
                End If
            End If

            If garritixContext.BelegPosition.UserProperties.Contains("USER_PalettenLadungstraegerLange") Then
                ' A length of 0 writes the text from My.Resources.Diverse instead of a number.
                If 0 = paletten.LadungstraegerLaenge Then
                    garritixContext.BelegPosition.UserDefinedProperty("USER_PalettenLadungstraegerLange") = My.Resources.Diverse
                Else
                    garritixContext.BelegPosition.UserDefinedProperty("USER_PalettenLadungstraegerLange") = paletten.LadungstraegerLaenge
                End If
            End If


        End If

        Return True
    End Function

    ''' <summary>
    ''' When an article is set on a position, the carrier length is filled first and the unit weight
    ''' from master data second.
    ''' </summary>
    Private Function PositionSetArtikel(garritixContext As GarritixContextBelegPosition) As Boolean
        ' Ladungsträger aus Position bestimmen
        With garritixContext
            ' Ladungsträger füllen
            InitLadungstraeger(.Mandant, .BelegPosition)
            ' Gewicht aus Stammdaten initialisieren
            SetGewicht(.Mandant, .BelegPosition)
        End With
        Return True
    End Function

    ''' <summary>
    ''' Copies the variant's USER_GewichtBasisBrutto into VKEinzelgewicht, but only for documents of
    ''' Erfassungsart 4000 and positions of Positionstyp 1.
    ''' </summary>
    Private Sub SetGewicht(man As Mandant, belegPosition As BelegPosition)

        If belegPosition.Parent.Erfassungsart <> 4000 Then
            Return
        End If

        If belegPosition.Positionstyp <> CType(1, Positionstyp) Then
            Return
        End If

        ' The article number is quoted through SqlStrings.ToSqlString, while Mandant and
        ' AuspraegungId are numeric and formatted directly.
        Dim where As String = $"Mandant = {man.Id} AND Artikelnummer = {SqlStrings.ToSqlString(belegPosition.Artikelnummer)} AND AuspraegungId = {belegPosition.AuspraegungsHandle}"
        ' Read with READUNCOMMITTED, so changes not yet committed by other transactions are
        ' visible.
        Dim gewicht As Decimal = man.MainDevice.GenericConnection.Lookup.GetDecimal("USER_GewichtBasisBrutto", "ELBELORArtikelVarianten with (readunCommitted)", where)
        ' A weight of zero or less keeps the position's existing unit weight.
        If gewicht <= 0 Then
            Return
        End If


        ' Position-Einzelgewicht = Gewicht in Artikelvariante
        belegPosition.VKEinzelgewicht = gewicht
    End Sub

    ''' <summary>
    ''' Reads the length of the position's load carrier from abaLadungstraeger and stores it in
    ''' USER_PalettenLadungstraegerLange; the carrier name is quoted through SqlStrings.ToSqlString.
    ''' </summary>
    Private Sub InitLadungstraeger(man As Mandant, belegposition As BelegPosition)
        Dim ladungstraeger As String = ConversionHelper.ToString(belegposition.UserDefinedProperty("USER_PalettenLadungstraeger"))
        Dim sb As New System.Text.StringBuilder
        sb.AppendFormat("Mandant = {0}", man.Id)
        sb.AppendFormat(" AND Ladungstraeger = {0}", SqlStrings.ToSqlString(ladungstraeger))
        Dim laenge As Decimal = ConversionHelper.ToDecimal(man.MainDevice.Lookup.GetValue("Laenge", "abaLadungstraeger", sb.ToString()))
        belegposition.UserDefinedProperty("USER_PalettenLadungstraegerLange") = laenge
    End Sub

    ''' <summary>
    ''' Switches a position to the quantity type configured in property 250203711, only for
    ''' Erfassungsart 4000 and Positionstyp 1 or 4. Example: a configured 1 on a position of type 0
    ''' moves it to the trading unit; a configured 3 reaches the other overload, which has no Case
    ''' for 3 and returns unchanged.
    ''' </summary>
    Private Sub MengenCalc(man As Mandant, belegposition As BelegPosition)
        If belegposition.Parent.Erfassungsart <> 4000 Then
            Return
        End If
        If belegposition.Positionstyp <> CType(1, Positionstyp) And belegposition.Positionstyp <> CType(4, Positionstyp) Then
            Return
        End If

        Dim alteMengenart As ArtikelMengenart = belegposition.Mengenart

        Dim mengenart As Integer = ConversionHelper.ToInt32(man.PropertyManager.GetValue(250203711, -1))

        ' Nothing changes when no type is configured (-1), when the position already has that
        ' type, or when type 2 is configured.
        If mengenart = -1 Then Return 'Keine PMeart gefunden
        If belegposition.Mengenart = mengenart Then Return 'PM = PostionsMenge
        If mengenart = 2 Then Return

        MengenCalc(belegposition, CType(mengenart, ArtikelMengenart), alteMengenart, True)

    End Sub

    ''' <summary>
    ''' Sets unit and quantity type, then refreshes the basis quantity, prices and position fields
    ''' in that order. An unknown type, or an empty unit for the chosen type, returns with the
    ''' position unchanged.
    ''' </summary>
    Private Sub MengenCalc(pos As BelegPosition, mengeart As ArtikelMengenart, mengeartOld As ArtikelMengenart, Optional recalcPreis As Boolean = False)
        Dim newMe As String = ""    'Mengeneinheit

        Select Case mengeart
            Case CType(0, ArtikelMengenart)
                newMe = pos.BasisMengeneinheit
            Case CType(1, ArtikelMengenart)
                newMe = pos.HandelMengeneinheit
            Case CType(2, ArtikelMengenart)
                newMe = pos.VKVerpackungsMengeneinheit
        End Select

        If String.IsNullOrWhiteSpace(newMe) Then
            Return
        End If

        ' neue Mengeneinheit und Mengenart einstellen
        pos.Mengeneinheit = newMe
        ' Unit and type are both in place before the refresh calls below run, and Calculate comes
        ' last after quantity and prices.
        pos.Mengenart = mengeart
        ' Menge übertragen
        pos.RefreshBasismenge(True, 0)
        ' Vorgangsrelevante Daten berechnen
        pos.RefreshArtikelpreis()
        pos.RefreshMittlererEKPreis()
        ' Maskenfelder neu berechnen
        pos.Calculate()

    End Sub

    ''' <summary>
    ''' Keeps pallets in step with a stock booking. Bookings already present in
    ''' ELBELORPpsRueckmeldungenLager, and bookings tied to a document position, are skipped.
    ''' Otherwise the pallets are saved, referenced pallets are moved to the booking's target place
    ''' through the manager, both manager steps run, and the pallets are saved again.
    ''' </summary>
    Private Sub LagerbuchungSave(man As Mandant, lagerbuchung As LagerplatzBuchung)
        Try
            Dim filter As String = String.Empty
            ' The numeric handle is concatenated straight into the filter text.
            filter = "Mandant = " & man.Id & " AND LagerbuchungID = " & lagerbuchung.BuchungsHandleNew

            ' Bookings already recorded in ELBELORPpsRueckmeldungenLager are skipped.
            If man.MainDevice.GenericConnection.Lookup.RowExists("LagerbuchungID", "ELBELORPpsRueckmeldungenLager WITH (READUNCOMMITTED)", filter) = True Then
                Exit Sub
            End If

            ' Bookings with a positive EKBelegPositionsHandle or VKBelegPositionsHandle end here.
            If lagerbuchung.EKBelegPositionsHandle > 0 Then Exit Sub
            If lagerbuchung.VKBelegPositionsHandle > 0 Then Exit Sub

            ' Paletten speichern
            PalettenDataProvider.Save(man, PalettenDataProvider.GetPaletten(man, lagerbuchung), lagerbuchung)

            ' The first save runs before the IgnoreGARRITIX check, so the booking's pallets are
            ' stored even when the manager is told to ignore the callback.
            Dim palManager As PalettenManager = GetPalettenManager(man, lagerbuchung)
            If palManager.IgnoreGARRITIX Then Exit Sub

            ' Paletten aus Referenz ermitteln
            ' Falls Lagerplatzbuchung (Lagerverschiebung) für Referenzen
            ' ausgeführt wurde, müssen die entsprechenden Paletten aktualisiert werden
            Dim palPosRefs As PalettePosReferenceCollection = PalPosReferenceDataProvider.GetPalPosReferencen(man, lagerbuchung)

            If palPosRefs.Count > 0 Then
                For Each palPosRef As PalettePosReference In palPosRefs
                    ' References with no positive reserved basis quantity are skipped.
                    If palPosRef.ReservedLagerPos.MengeBasis <= 0 Then
                        Continue For
                    End If

                    ' The target location is read by BuchungsHandle from
                    ' ELBELORLagerplatzbuchungen; the existence check above used
                    ' BuchungsHandleNew.
                    Dim lagerPlatzHandleNew As Integer = man.MainDevice.GenericConnection.Lookup.GetInt32("ZielLPKennung", "ELBELORLagerplatzbuchungen", String.Format("Mandant = {0} AND BuchungsID = {1}", man.Id, lagerbuchung.BuchungsHandle))
                    Dim palPos = palManager.GetPalettePos(palPosRef.Versandeinheit, palPosRef.BelegJahr, palPosRef.StId)
                    ' The reserved position takes the pallet's current place, while AddPalette
                    ' receives lagerPlatzHandleNew as the place after the booking.
                    palPosRef.ReservedLagerPos.PlatzHandle = palPos.ParentPalette.LagerplatzID

                    palManager.AddPalette(palManager.GetPalettePos(palPosRef.Versandeinheit, palPosRef.BelegJahr, palPosRef.StId),
                                          palPosRef.ReservedLagerPos,
                                          Nothing,
                                          Nothing,
                                          lagerbuchung,
                                          lagerPlatzHandleNew)

                Next
            End If

            ' Both manager steps run back to back with their return values ignored, and the
            ' booking's pallets are then saved a second time.
            palManager.ExecuteBeforeOL()
            palManager.ExecuteAfterOL()
            PalettenDataProvider.Save(man, PalettenDataProvider.GetPaletten(man, lagerbuchung), lagerbuchung)


        Catch ex As Exception
            TraceLog.LogException(ex)
            Dim errors = lagerbuchung.Errors
            ' Without an error collection the exception is rethrown, where Entry's handler picks
            ' it up.
            If errors IsNot Nothing Then
                Integration.Tools.LogError(ex, errors)
            Else
                Throw
            End If
        End Try
    End Sub

#Region "Palettensynchonisation"
    ''' <summary>
    ''' Brings the manager in line with a position's current pallets by comparing them with the last
    ''' synchronised state. Removed pallets are extracted, kept or new ones are re-added at the
    ''' position's place, and the current state is stored as the new old state. Bill-of-material
    ''' heads then synchronise each of their elements.
    ''' </summary>
    Private Sub SyncPaletten(man As Mandant, belPos As BelegPosition, palettenManager As PalettenManager)
        ' Palettencollection neu aus Disposition berechnen
        PalettenDataProvider.RequeryPalettenOldIfRequired(man, belPos)
        ' Palettenreferenzen abgleichen (bei Bedarf Rückmeldungen in Palette übertragen)
        SynchPalPosRefs(man, palettenManager, belPos)

        ' A clone is taken because the live collection is cleared below; the clone is what gets
        ' re-added and stored as the old state.
        Dim palString As PalettenCollection = PalettenDataProvider.GetPaletten(man, belPos).Clone
        Dim paletteOld As PalettenCollection = PalettenDataProvider.GetPalettenOld(man, belPos)
        ' Wenn Count > 0 , dann ist bereits Rückmeldunsdaten ermittelt worden
        If paletteOld.Count > 0 Then
            ' Paletten liegen sortiert in der entsprechenden Collection
            If palString.Equals(paletteOld) = False Then
                ' Any difference, even in a single pallet, clears the live collection and runs
                ' every current pallet through the manager again.
                PalettenDataProvider.GetPaletten(man, belPos).Clear()

                ' Palletten entfernen
                For Each paletteAusDB As Palette In paletteOld
                    If palString.Contains(paletteAusDB.CollectionKey) = False Then
                        palettenManager.ExtractPalette(paletteAusDB.Versandeinheit, paletteAusDB.Belegjahr, paletteAusDB.Positionen(0).StID, belPos)
                    End If
                Next

                ' Palletten hinzufügen
                For Each pal As Palette In palString
                    ' Pallets present in both states are extracted first and then re-added, so
                    ' their current quantities replace the old entries. Example: old {A, B} and
                    ' current {B, C} extract A, extract and re-add B, and add C.
                    If paletteOld.Contains(pal.CollectionKey) Then
                        palettenManager.ExtractPalette(pal.Versandeinheit, pal.Belegjahr, pal.Positionen(0).StID, belPos)
                    End If
                    ' This branch uses only the first position of each pallet, while the
                    ' first-load branch below adds every position.
                    Dim lagerPos = ToLagerPosition(pal.Positionen(0))
                    ' The place handle comes from the position only when it has exactly one
                    ' storage place and is not a bill-of-material head; otherwise the handle from
                    ' ToLagerPosition stays.
                    If belPos.Lagerplatz.Count = 1 Then
                        If belPos.Stuecklistentyp = CType(2, Stuecklistentyp) Then
                            Debug.Print($"GARRITIXHandler::BelegBeforeSave: lagerPos.PlatzHandle: {lagerPos.PlatzHandle} -> Lagerplatz aus Stuecklistenelement?")
                        Else
                            lagerPos.PlatzHandle = belPos.Lagerplatz(0).PlatzHandle
                        End If
                    End If
                    palettenManager.AddPalette(pal.Positionen(0), lagerPos, pal.Positionen(0).Collis, Nothing, belPos)
                Next
            Else
                ' Identische Pals, es kann aber dennoch Änderungen im Ladungsträger geben
            End If
        Else
            ' With no old state yet, every position of every current pallet is added, and a
            ' position without a Lagerplatz collection adds nothing.
            PalettenDataProvider.GetPaletten(man, belPos).Clear()


            For Each palAusPosnDisp As Palette In palString
                For Each posInDisp As PalettePosition In palAusPosnDisp.Clone(True).Positionen
                    If belPos.Lagerplatz Is Nothing Then
                        Continue For
                    End If
                    Dim lagerPos = ToLagerPosition(posInDisp)
                    If belPos.Lagerplatz.Count = 1 Then
                        If belPos.Stuecklistentyp = CType(2, Stuecklistentyp) Then
                            Debug.Print($"GARRITIXHandler::BelegBeforeSave: lagerPos.PlatzHandle: {lagerPos.PlatzHandle} -> Lagerplatz aus Stuecklistenelement?")
                        Else
                            lagerPos.PlatzHandle = belPos.Lagerplatz(0).PlatzHandle
                        End If
                    End If
                    palettenManager.AddPalette(posInDisp, lagerPos, posInDisp.Collis, Nothing, belPos)
                Next
            Next
        End If

        ' Stored after the additions, and also in the unchanged branch, so the next save compares
        ' against this state.
        PalettenDataProvider.SetPalettenOld(belPos, palString)

        ' Für Stücklistenköpfe die "Elemente" synchronisieren
        If (belPos.Stuecklistentyp = CType(2, Stuecklistentyp)) Then
            For Each stuecklistenElement As BelegStueckliste In belPos.Stueckliste
                SyncPaletten(man, stuecklistenElement, palettenManager)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Element overload: nested elements are synchronised first, then the element itself goes
    ''' through the same steps as in the position overload.
    ''' </summary>
    Private Sub SyncPaletten(man As Mandant, stueckliste As BelegStueckliste, palettenManager As PalettenManager)
        ' Für Stücklistenköpfe die Teilelemente durchlaufen
        If stueckliste.Stuecklistentyp = CType(2, Stuecklistentyp) Then
            For Each untereStueckliste As BelegStueckliste In stueckliste.Stuecklisten
                SyncPaletten(man, untereStueckliste, palettenManager)
            Next
        End If

        ' Palettencollection neu aus Disposition berechnen
        PalettenDataProvider.RequeryPalettenOldIfRequired(man, stueckliste)
        ' Palettenreferenzen abgleichen (bei Bedarf Rückmeldungen in Palette übertragen)
        SynchPalPosRefs(man, palettenManager, stueckliste)

        Dim palString As PalettenCollection = PalettenDataProvider.GetPaletten(man, stueckliste).Clone
        Dim paletteOld As PalettenCollection = PalettenDataProvider.GetPalettenOld(man, stueckliste)
        ' Wenn Count > 0 , dann ist bereits Rückmeldunsdaten ermittelt worden
        If paletteOld.Count > 0 Then
            ' Paletten liegen sortiert in der entsprechenden Collection
            If palString.Equals(paletteOld) = False Then
                PalettenDataProvider.GetPaletten(man, stueckliste).Clear()

                ' Palletten entfernen
                For Each paletteAusDB As Palette In paletteOld
                    If palString.Contains(paletteAusDB.CollectionKey) = False Then
                        palettenManager.ExtractPalette(paletteAusDB.Versandeinheit, paletteAusDB.Belegjahr, paletteAusDB.Positionen(0).StID, stueckliste)
                    End If
                Next

                ' Palletten hinzufügen
                For Each pal As Palette In palString
                    If paletteOld.Contains(pal.CollectionKey) Then
                        palettenManager.ExtractPalette(pal.Versandeinheit, pal.Belegjahr, pal.Positionen(0).StID, stueckliste)
                    End If
                    Dim lagerPos = ToLagerPosition(pal.Positionen(0))
                    If stueckliste.Lagerplatz.Count = 1 Then
                        If stueckliste.Stuecklistentyp = CType(2, Stuecklistentyp) Then
                            Debug.Print($"GARRITIXHandler::BelegBeforeSave: lagerPos.PlatzHandle: {lagerPos.PlatzHandle} -> Lagerplatz aus Stuecklistenelement?")
                        Else
                            lagerPos.PlatzHandle = stueckliste.Lagerplatz(0).PlatzHandle
                        End If
                    End If
                    palettenManager.AddPalette(pal.Positionen(0), lagerPos, pal.Positionen(0).Collis, Nothing, stueckliste)
                Next
            Else
                ' Identische Pals, es kann aber dennoch Änderungen im Ladungsträger geben
            End If
        Else
            PalettenDataProvider.GetPaletten(man, stueckliste).Clear()

            For Each palAusPosnDisp As Palette In palString
                For Each posInDisp As PalettePosition In palAusPosnDisp.Clone(True).Positionen
                    If stueckliste.Lagerplatz Is Nothing Then
                        Continue For
                    End If
                    Dim lagerPos = ToLagerPosition(posInDisp)
                    If stueckliste.Lagerplatz.Count = 1 Then
                        If stueckliste.Stuecklistentyp = CType(2, Stuecklistentyp) Then
                            Debug.Print($"GARRITIXHandler::BelegBeforeSave: lagerPos.PlatzHandle: {lagerPos.PlatzHandle} -> Lagerplatz aus Stuecklistenelement?")
                        Else
                            lagerPos.PlatzHandle = stueckliste.Lagerplatz(0).PlatzHandle
                        End If
                    End If
                    palettenManager.AddPalette(posInDisp, lagerPos, posInDisp.Collis, Nothing, stueckliste)
                Next
            Next
        End If

        PalettenDataProvider.SetPalettenOld(stueckliste, palString)

    End Sub

#End Region


    ''' <summary>
    ''' Prepares a position of a transformed document. Both stored pallet states are reset to empty
    ''' collections. For pallet types without VorkommisionierungVorhanden, the position's pallets
    ''' and quantity-correction plan are then rebuilt from the incoming references and its pallet
    ''' references renewed, and bill-of-material heads repeat this for each element.
    ''' </summary>
    Private Sub LoadForTransform(man As Mandant, beleg As Beleg, belegPosition As BelegPosition)
        Dim palManager As PalettenManager = GetPalettenManager(man, beleg)
        ' OfflineMode is switched on before any pallet is resolved through the manager below.
        palManager.OfflineMode = True

        ' The incoming pallet references are cloned, and this clone drives the rebuild below.
        Dim paletteDataBase As PalettenCollection = PalettenDataProvider.GetPalettenReferenzIn(man, belegPosition).Clone
        ' Zustand des Ausgangbeleges "laden"
        belegPosition.GARRITIXProperties.ObjectValues("belnetorPalettenOld") = New PalettenCollection(man, Nothing, beleg.Errors)
        ' Both states are reset before the VorkommisionierungVorhanden exit, so they are empty
        ' even when nothing else is done.
        belegPosition.GARRITIXProperties.ObjectValues("belnetorPalettenDataBaseState") = New PalettenCollection(man, Nothing, beleg.Errors)

        Dim palettenLagerplatzHandling As abaEnumPal.PalettenLagerplatzHandlingEnum = GetPalettenLagerplatzHandling(beleg)
        ' With VorkommisionierungVorhanden the method ends here, which also skips the
        ' bill-of-material elements of this position.
        If palettenLagerplatzHandling = abaEnumPal.PalettenLagerplatzHandlingEnum.VorkommisionierungVorhanden Then
            Exit Sub
        End If
        ' Referenzen in belnetorPalettenPositionenOld übertragen
        If BelegartMitPaletten(man, beleg.Kennzeichen, beleg.Erfassungsart) Then
            Dim BelegTransformPalettenRestore As New BelegTransformVorkommisionierungHandler(man)

            Dim pos As BelegPosition = belegPosition
            If paletteDataBase.Any Then
                ' Alte Paletten löschen
                PalettenDataProvider.GetPaletten(man, belegPosition).Clear()
                ' Mengenkorrektur-Liste aus Belegposition löschen
                BelegTransformPalettenRestore.ResetMenge(pos)

                For Each palAusPalPosnDB As Palette In paletteDataBase
                    ' Für jede Palettenposition
                    For Each palPosi As PalettePosition In palAusPalPosnDB.Positionen


                        ' Each pallet position's parent takes the place of the same pallet as the
                        ' manager knows it, looked up by Versandeinheit and Belegjahr.
                        palPosi.ParentPalette.LagerplatzID = palManager.GetPalette(palPosi.Versandeinheit, palPosi.Belegjahr).LagerplatzID

                        ' Mengenkorrekturplan aktualisieren
                        BelegTransformPalettenRestore.AddPalPos2BelegPosWithMenge(pos, palPosi, palManager)

                    Next
                Next
            End If
            ' The relation is kept only for documents that have a reference document and
            ' BelegHerkunft 3.
            Dim keepReleaseRelation As Boolean = False
            ' ttp. 4647 Relation wg. Freigabe beibehalten
            If beleg.HandleReferenzbeleg > 0 Then
                If beleg.BelegHerkunft = CType(3, Belegherkunft) Then
                    keepReleaseRelation = True
                End If
            End If

            ' Palettenreferenzen aufbereiten
            PalPosReferenceDataProvider.RenewPalPosReferencen(man, pos, keepReleaseRelation)
        End If

        If belegPosition.Stuecklistentyp = CType(2, Stuecklistentyp) Then
            For Each stueckliste As BelegStueckliste In belegPosition.Stueckliste
                LoadForTransform(man, beleg, stueckliste)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Element overload: nested elements are handled first, so they are prepared even when this
    ''' element ends early at the VorkommisionierungVorhanden check.
    ''' </summary>
    Private Sub LoadForTransform(man As Mandant, beleg As Beleg, stueckliste As BelegStueckliste)
        If stueckliste.Stuecklistentyp = CType(2, Stuecklistentyp) Then
            For Each untereStueckliste As BelegStueckliste In stueckliste.Stuecklisten
                LoadForTransform(man, beleg, untereStueckliste)
            Next
        End If

        Dim palManager As PalettenManager = GetPalettenManager(man, beleg)
        palManager.OfflineMode = True

        Dim paletteDataBase As PalettenCollection = PalettenDataProvider.GetPalettenReferenzIn(man, stueckliste).Clone
        ' Zustand des Ausgangbeleges "laden"
        stueckliste.GARRITIXProperties.ObjectValues("belnetorPalettenOld") = New PalettenCollection(man, Nothing, beleg.Errors)
        stueckliste.GARRITIXProperties.ObjectValues("belnetorPalettenDataBaseState") = New PalettenCollection(man, Nothing, beleg.Errors)

        Dim palettenLagerplatzHandling As abaEnumPal.PalettenLagerplatzHandlingEnum = GetPalettenLagerplatzHandling(beleg)
        If palettenLagerplatzHandling = abaEnumPal.PalettenLagerplatzHandlingEnum.VorkommisionierungVorhanden Then
            Exit Sub
        End If
        ' Referenzen in belnetorPalettenPositionenOld übertragen
        If BelegartMitPaletten(man, beleg.Kennzeichen, beleg.Erfassungsart) Then
            Dim BelegTransformPalettenRestore As New BelegTransformVorkommisionierungHandler(man)

            Dim pos As BelegStueckliste = stueckliste
            If paletteDataBase.Any Then
                ' Alte Paletten löschen
                PalettenDataProvider.GetPaletten(man, stueckliste).Clear()
                ' Mengenkorrektur-Liste aus Belegposition löschen
                BelegTransformPalettenRestore.ResetMenge(pos)

                For Each palAusPalPosnDB As Palette In paletteDataBase
                    ' Für jede Palettenposition
                    For Each palPosi As PalettePosition In palAusPalPosnDB.Positionen

                        palPosi.ParentPalette.LagerplatzID = palManager.GetPalette(palPosi.Versandeinheit, palPosi.Belegjahr).LagerplatzID

                        ' Mengenkorrekturplan aktualisieren
                        BelegTransformPalettenRestore.AddPalPos2BelegPosWithMenge(pos, palPosi, palManager)

                    Next
                Next
            End If
            Dim keepReleaseRelation As Boolean = False
            ' ttp. 4647 Relation wg. Freigabe beibehalten
            If beleg.HandleReferenzbeleg > 0 Then
                If beleg.BelegHerkunft = CType(3, Belegherkunft) Then
                    keepReleaseRelation = True
                End If
            End If

            ' Palettenreferenzen aufbereiten
            PalPosReferenceDataProvider.RenewPalPosReferencen(man, pos, keepReleaseRelation)
        End If

    End Sub


End Class
