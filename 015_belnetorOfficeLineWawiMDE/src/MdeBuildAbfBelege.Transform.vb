' Builds a document from a reference document. BelegTransform loads the reference as a purchase or
' sales document and takes over its positions with quantities reset to zero. It then rebuilds
' surcharges, volume discounts, taxes, user fields, payment terms and the value date, and
' recalculates. Failures inside its Try are logged to the MDE document's error list and reported
' as False. resetMengenForTransform clears each taken-over position and, recursively, its
' bill-of-material children, while getVorgangZuschlaege derives surcharges from the open balances
' of the process's PosType -1 rows. All methods work on the shared Beleg and Man members.
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Tools
Imports belnetor.Sage100.Integration
Imports belnetor.Sage100.Integration.Lager
Imports belnetor.Sage100.Integration.Reservierung
Imports belnetor.Shared
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools

Partial Public Class MdeBuildAbfBelege
    Inherits MdeBuildBase

    ''' <summary>
    ''' Returns True only when every step succeeds; positions are taken over only when mitPositionen
    ''' is set, while surcharges, discounts, taxes, user fields and payment terms are always
    ''' rebuilt.
    ''' </summary>
    Public Function BelegTransform(referenzBelId As Integer, mitPositionen As Boolean, mdeBeleg As MdeBeleg) As Boolean
        ' Beleg and beleg are the same member because VB names are case-insensitive; these two
        ' checks sit outside the Try, so they reach the caller instead of being logged.
        If Beleg Is Nothing Then Throw New ArgumentNullException("beleg")
        If mdeBeleg Is Nothing Then Throw New ArgumentNullException("mdeBeleg")

        Dim mdeZuschlagMode As MdeEnum.MDE_ZUSCHLAG_MODE = MdeEnum.MDE_ZUSCHLAG_MODE.MDE_ZUSCHLAG_MODE_STANDARD
        Dim belegRef As Beleg

        Try
            ' A zero reference returns False without logging anything to mdeBeleg.Errors.
            If referenzBelId = 0 Then Return False

            beleg.HandleReferenzbeleg = referenzBelId
            Dim erf As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart
            ' The purchase/sales choice decides which kind of document the reference is loaded as,
            ' which error text is used, and whether the surcharge mode is read from settings.
            If (MdeBelegarten.MdeBelegartIstEK(Man, mdeBeleg.MdeBelegKennzeichen)) Then
                erf = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf
            Else
                erf = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Verkauf
            End If
            belegRef = New Beleg(Man, erf)
            ' A failed load throws code 5200, which the outer Catch turns into a logged error and
            ' a False result.
            If Not belegRef.Load(referenzBelId) Then
                If erf = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf Then
                    Throw New OfficeLineException(5200, My.Resources.ErrLoadEkBeleg)
                Else
                    Throw New OfficeLineException(5200, My.Resources.ErrLoadVkBeleg)
                End If
            End If

            If mitPositionen Then
                ' After the reference positions are added, the loop pairs each reference position
                ' with its added copy through HandleReferenz so the copy can be adjusted.
                beleg.AddBelegPositionen(referenzBelId, True)

                Dim p As BelegPosition = Nothing
                Dim bpos As BelegPosition

                For i As Integer = 0 To belegRef.Positionen.Count - 1
                    p = Nothing
                    bpos = Nothing
                    bpos = belegRef.Positionen.ItemByIndex(i)

                    Dim foundParent As Boolean = False

                    ' Linear search with the first match winning; reference positions without a
                    ' copy are skipped, and p is only used when foundParent is set.
                    For Each p In beleg.Positionen
                        If p.HandleReferenz = bpos.Handle Then
                            foundParent = True
                            Exit For
                        End If
                    Next

                    If foundParent Then
                        With p
                            ' Only article positions are adjusted; other position types keep what
                            ' AddBelegPositionen gave them.
                            If .Positionstyp = Renlarex.OfficeLine.Wawi.Tools.Positionstyp.Artikel Then
                                If .VorgangspositionsHandle <> bpos.VorgangspositionsHandle Then _
                                    .SetVorgangspositionsReferenz(bpos.VorgangspositionsHandle)

                                ' Quantities and stock assignments start at zero, so
                                ' RefreshBasismenge and Calculate recompute derived values from
                                ' the cleared quantities.
                                resetMengenForTransform(p)
                                .RefreshBasismenge()

                                Try
                                    ' The reference position handle is written to a user field;
                                    ' any failure is ignored, so a document without that field
                                    ' still transforms.
                                    .UserDefinedProperty("USER_ReferenzBelPosID") = bpos.Handle
                                Catch ex As Exception
                                End Try

                                .Calculate()
                            End If
                        End With
                    End If
                Next
            End If

            'zuschläge übernehmen
            beleg.Zuschlaege.Clear()

            ' Only sales documents read the mode from settings; purchase documents always use the
            ' standard mode.
            If erf = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Verkauf Then
                mdeZuschlagMode = CType(CInt(Man.PropertyManager.GetValue(250200459)), MdeEnum.MDE_ZUSCHLAG_MODE)
            End If

            Dim bz As BelegZuschlag
            Select Case mdeZuschlagMode
                Case MdeEnum.MDE_ZUSCHLAG_MODE.MDE_ZUSCHLAG_MODE_STANDARD
                    ' Standard mode takes the reference's surcharges but sets every amount to 0
                    ' and refreshes it; if the reference had none, the mandatory surcharges are
                    ' read instead.
                    If Not BelegManager.FillZuschlagsCollection(Man, beleg, belegRef.Handle, False, 0, beleg.Zuschlaege) Then Throw New OfficeLineException(5200, "Zuschläge übernehmen fehlgeschlagen.")
                    For Each bz In beleg.Zuschlaege
                        bz.Zuschlagsbetrag = 0
                        bz.Refresh(True)
                    Next

                    If beleg.Zuschlaege.Count = 0 Then beleg.ReadObligatorischeZuschlaege()

                ' Process mode builds surcharges from open process balances, falling back to
                ' mandatory surcharges when none result.
                Case MdeEnum.MDE_ZUSCHLAG_MODE.MDE_ZUSCHLAG_MODE_VORGANG
                    getVorgangZuschlaege()

                    If beleg.Zuschlaege.Count = 0 Then beleg.ReadObligatorischeZuschlaege()

                ' Same as process mode but without the mandatory fallback, so the collection may
                ' stay empty.
                Case MdeEnum.MDE_ZUSCHLAG_MODE.MDE_ZUSCHLAG_MODE_VORGANG_MIT_OBLIG
                    getVorgangZuschlaege()

                ' Source-document modes fill surcharges only when ZuschlaegeRequired allows it;
                ' any mode not listed leaves the cleared collection empty.
                Case MdeEnum.MDE_ZUSCHLAG_MODE.MDE_ZUSCHLAG_QUELLBELEG_EINMAL_PRO_VORGANG, MdeEnum.MDE_ZUSCHLAG_MODE.MDE_ZUSCHLAG_QUELLBELEG_IMMER
                    If AbfBelegData.ZuschlaegeRequired(Man, beleg, mdeZuschlagMode) Then
                        AbfBelegData.FillZuschlaegeVonQuellbeleg(Man, beleg, referenzBelId)
                    End If

            End Select

            'staffelrabatte
            If Not BelegManager.FillStaffelrabattCollection(Man, beleg, belegRef.Handle, False, 0, beleg.Staffelrabatte) Then _
                Throw New OfficeLineException(5200, "Staffelrabatte übernehmen fehlgeschlagen.")

            ' Taxes and the partial/final invoice print blocks are assigned from the reference
            ' document.
            beleg.Steuern = belegRef.Steuern
            beleg.VKTeilrechnungsdruckInfoBlocks = belegRef.VKTeilrechnungsdruckInfoBlocks
            beleg.VKSchlussrechnungsdruckInfoBlocks = belegRef.VKSchlussrechnungsdruckInfoBlocks

            'user property
            For Each udf As UserDefinedField In mdeBeleg.UserProperties
                ' Values are matched by field name, the first match wins, names missing on the
                ' target are ignored and assignment errors are swallowed.
                For Each udf2 As UserDefinedField In beleg.UserProperties
                    If udf2.Name = udf.Name Then
                        Try
                            udf2.Value = udf.Value
                        Catch ex As Exception
                        End Try
                        Exit For
                    End If
                Next
            Next

            ' VB's And evaluates both operands here; when no article position carries a tax code,
            ' the tax code and VAT are derived from the document's taxation type and EU country.
            Dim pos As BelegPosition = beleg.Positionen.FirstOrDefault(Function(x) x.SteuercodeKennzeichen > 0 And x.Positionstyp = Positionstyp.Artikel)
            If pos Is Nothing Then
                beleg.RefreshSteuercode(beleg.Besteuerung, beleg.EULand)
                beleg.RefreshMehrwertsteuer()
            End If

            ' This first calculation comes before payment terms and the value date are set, so the
            ' document is calculated again afterwards.
            beleg.Calculate()

            ' Payment terms come from the reference document, not from the partner defaults.
            getZahlungskond(belegRef.Handle())

            '-----Valutadatum berechnen(Start)-------
            InitValutaDate(Beleg)
            '-----Valutadatum berechnen(End)---------

            beleg.Calculate()

            Return True

        Catch ex As Exception
            ' Every exception in the Try, including the 5200 load failures, ends up in
            ' mdeBeleg.Errors and becomes False.
            LogError(ex, mdeBeleg.Errors)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Zeroes quantities and stock data of a position, or of one bill-of-material element when
    ''' stueck is given, then recurses into bill-of-material children.
    ''' </summary>
    Private Sub resetMengenForTransform(pos As BelegPosition, Optional ByVal stueck As BelegStueckliste = Nothing)
        Dim bp As AbfBelegPositionsBaseElement = Nothing
        Dim bResetStkMenge As Boolean = True

        If stueck Is Nothing Then
            ' The wrapper gives one interface over a position and a bill-of-material element, so
            ' the same reset code serves both.
            bp = New AbfBelegPositionsBaseElement(pos)
        Else
            bp = New AbfBelegPositionsBaseElement(stueck)
        End If

        Dim stkMode As MdeEnum.MDE_FREIGABE_STUECKLISTEN_AUFLOESEN_MODES = CType(ConversionHelper.ToInt32(Man.PropertyManager.GetValue(250200460)), MdeEnum.MDE_FREIGABE_STUECKLISTEN_AUFLOESEN_MODES)

        If bp.Stuecklistentyp = Stuecklistentyp.Parent Then
            If stkMode = MdeEnum.MDE_FREIGABE_STUECKLISTEN_AUFLOESEN_MODES.MDE_FREIGABE_STUECKLISTEN_AUFLOESEN_MODE_BEI_FREIGABE Then
            End If
        End If

        If bResetStkMenge Then
            ' Quantity, base quantity and gross profit are cleared together so that no derived
            ' value outlives its quantity.
            bp.Menge = 0
            bp.MengeBasis = 0
            bp.Roherloes = 0

            ' Pallet references exist only on real positions, not on bill-of-material elements.
            If bp.istBelegPosition Then
                ' Paletten-Referenzmengen löschen
                MdeBasicFunctions.PosClearPaletten(Man, bp.BelegPosition)
            End If

            ' MengeAlt and the cause entries belong to the position itself, so they are reset only
            ' on the top-level call.
            If stueck Is Nothing Then
                pos.MengeAlt = 0

                If pos.VerursacherCollection IsNot Nothing Then
                    For Each ver As BelegPositionVerursacher In pos.VerursacherCollection
                        ver.MengeBasis = 0
                    Next
                End If
            Else
            End If

            ' Each stock location entry loses its quantities, batches, serial numbers and booking
            ' handles and is marked not to post stock, so no booking of the reference carries
            ' over.
            If bp.Lagerplatz IsNot Nothing Then
                For Each lp As LagerPosition In bp.Lagerplatz
                    lp.Menge = 0
                    lp.MengeBasis = 0
                    lp.ChargenCollection = New ChargenEintragCollection()
                    lp.SeriennummernEintraege = New SeriennummernEintragCollection
                    lp.LagerbuchungHandle = 0
                    lp.LagerHandleOld = 0
                    lp.BestandBuchen = False
                Next
            End If
        Else
            If bp.Lagerplatz IsNot Nothing Then
                For Each lp As LagerPosition In bp.Lagerplatz
                    'LagerChargen
                    lp.ChargenCollection = New ChargenEintragCollection()
                    lp.SeriennummernEintraege = New SeriennummernEintragCollection
                    lp.LagerbuchungHandle = 0
                    lp.LagerHandleOld = 0
                    lp.BestandBuchen = False
                Next
            End If
        End If

        If bp.Stuecklistentyp = Stuecklistentyp.Parent Then
        End If

        If bp.Stuecklistentyp = Stuecklistentyp.Parent Then
            ' Children are reset with the same pos and a non-null stueck, so position-level fields
            ' are not reset twice; nesting is followed to any depth.
            For Each s As BelegStueckliste In bp.Stueckliste
                resetMengenForTransform(pos, s)
            Next
        End If

        ' The wrapper is disposed on every call, including each recursive one.
        bp.Dispose()
        bp = Nothing
    End Sub

    ''' <summary>
    ''' Replaces the document's payment terms with those of the document belID; belID below 1 leaves
    ''' them unchanged.
    ''' </summary>
    Private Sub getZahlungskond(belID As Integer, Optional interessent As Boolean = False)
        If belID < 1 Then Exit Sub

        ' The collection is created on demand and cleared, so terms never accumulate over repeated
        ' calls.
        If beleg.ZKDs Is Nothing Then _
            beleg.ZKDs = New BelegZkdCollection()

        beleg.ZKDs.Clear()
        BelegManager.FillZkdCollection(Man, beleg.Erfassungsart, belID, False, 0, beleg.ZKDs)
    End Sub

    ''' <summary>
    ''' Reads the process's PosType -1 rows, derives an open quantity per row in the same way as
    ''' getVorgangZuschlaege, and looks up the matching surcharge in the document's collection.
    ''' </summary>
    Private Sub removeVorgangZuschlaege()
        Dim vorgangspos As IGenericReader = Nothing
        Dim genReader As IGenericReader = Nothing
        Dim tabellenname As String = "KHKVKVorgaengePositionen"
        Dim sql As New Text.StringBuilder

        ' Documents whose type keeps no balance statistic, or that belong to no process, are left
        ' alone.
        If beleg.Belegart.GleichgewichtsStatistik <= 0 Or beleg.VorgangsHandle = 0 Then Exit Sub

        If beleg.Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf Then
            tabellenname = "KHKEKVorgaengePositionen"
        End If

        Try
            ' ReadUncommitted reads the rows without waiting for locks held by other transactions.
            sql.AppendFormat("Select * FROM {0} With(ReadUncommitted)", tabellenname)
            sql.AppendFormat("  WHERE VorID = {0} And Mandant = {1} And PosType = -1", beleg.VorgangsHandle, Man.Id.ToString)

            vorgangspos = Man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)

            Do While vorgangspos.Read
                Dim menge As Decimal = 0.0
                Dim ggGeliefert As Decimal = 0.0

                If beleg.Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Verkauf Then
                    ggGeliefert = vorgangspos.GetDecimal("GGGeliefert")
                Else
                    ' For purchases, returns are subtracted from the delivered quantity.
                    ggGeliefert = vorgangspos.GetDecimal("GGGeliefert") - vorgangspos.GetDecimal("GGRetour")
                End If

                If beleg.Belegart.GleichgewichtsStatistik = 1 Then
                    If ggGeliefert <> 0 Then
                        menge = ggGeliefert - vorgangspos.GetDecimal("GGBestellt")
                    End If
                ElseIf beleg.Belegart.GleichgewichtsStatistik = 2 Then
                    menge = vorgangspos.GetDecimal("GGBestellt") - ggGeliefert
                ElseIf beleg.Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Verkauf And beleg.Belegart.GleichgewichtsStatistik = 4 Or
                         beleg.Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf And beleg.Belegart.GleichgewichtsStatistik = 8 Then
                    menge = ggGeliefert - vorgangspos.GetDecimal("GGBerechnet")
                ElseIf beleg.Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Verkauf And beleg.Belegart.GleichgewichtsStatistik = 6 Or
                        beleg.Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf And beleg.Belegart.GleichgewichtsStatistik = 10 Then
                    Dim aniMengeGeliefert = vorgangspos.GetDecimal("GGBestellt") - ggGeliefert
                    Dim aniMengeBerechnet = vorgangspos.GetDecimal("GGBestellt") - vorgangspos.GetDecimal("GGBerechnet")

                    If vorgangspos.GetDecimal("GGBestellt") <= 0 And (ggGeliefert < 0 Or vorgangspos.GetDecimal("GGBerechnet") < 0) Then
                        menge = Math.Max(aniMengeGeliefert, aniMengeBerechnet)
                    Else
                        menge = Math.Min(aniMengeGeliefert, aniMengeBerechnet)
                    End If
                End If

                Try
                    sql = New Text.StringBuilder
                    sql.Append("Select * FROM ELBELORZuschlagsarten With (ReadUnCommitted)")
                    ' The article number is passed through ToSqlString before being placed in the
                    ' query text.
                    sql.AppendFormat(" WHERE Zuschlagsart = {0}", SqlStrings.ToSqlString(vorgangspos.GetString("Artikelnummer")))
                    sql.AppendFormat(" And Mandant = {0}", Man.Id.ToString)

                    genReader = Man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)

                    If genReader.Read Then
                        Dim bzc As BelegZuschlagCollection = beleg.Zuschlaege
                        Dim bz As BelegZuschlag = Nothing
                        Dim maxSort As Int16 = 0

                        For i As Integer = 0 To bzc.Count - 1
                            If bzc(i).Sortierung > maxSort Then
                                maxSort = bzc(i).Sortierung
                            End If

                            If bzc(i).Handle = genReader.GetInt32("ZuschlagID") Then
                                bz = bzc(i)
                                Exit For
                            End If
                        Next
                    End If
                Catch ex As Exception
                    Throw
                Finally
                    ' The inner reader is disposed after each row, and the outer one in the outer
                    ' Finally, even when an exception is rethrown.
                    ToolsErrors.DisposeReader(genReader)
                End Try
            Loop
        Catch ex As Exception
            Throw
        Finally
            ToolsErrors.DisposeReader(vorgangspos)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one surcharge per surcharge type for each process row with a positive open quantity,
    ''' using that quantity as the surcharge amount; BelegTransform clears the collection first, so
    ''' the result is built from scratch.
    ''' </summary>
    Private Sub getVorgangZuschlaege()
        Dim vorgangspos As IGenericReader = Nothing
        Dim genReader As IGenericReader = Nothing
        Dim tabellenname As String = "KHKVKVorgaengePositionen"
        Dim sql As New Text.StringBuilder

        ' Nothing is added when the document type keeps no balance statistic or the document has
        ' no process.
        If beleg.Belegart.GleichgewichtsStatistik <= 0 Or beleg.VorgangsHandle = 0 Then Exit Sub

        If beleg.Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf Then
            tabellenname = "KHKEKVorgaengePositionen"
        End If

        Try
            ' The table for sales or purchase processes is chosen by the document's Erfassungsart;
            ' only rows of this process and client with PosType -1 are read.
            sql.AppendFormat("Select * FROM {0} With(ReadUncommitted)", tabellenname)
            sql.AppendFormat("  WHERE VorID = {0} And Mandant = {1} And PosType = -1", beleg.VorgangsHandle, Man.Id.ToString)

            vorgangspos = Man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)

            Do While vorgangspos.Read
                Dim menge As Decimal = 0.0
                Dim ggGeliefert As Decimal = 0.0

                Debug.Print(String.Format("getVorgangZuschlaege - GGGeliefert: '{0}'; GGBestellt: '{1}'; GGBerechnet '{2}'",
                                          vorgangspos.GetDecimal("GGGeliefert"),
                                          vorgangspos.GetDecimal("GGBestellt"),
                                          vorgangspos.GetDecimal("GGBerechnet")))

                If beleg.Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Verkauf Then
                    ggGeliefert = vorgangspos.GetDecimal("GGGeliefert")
                Else
                    ' For purchases, delivered minus returned counts as delivered.
                    ggGeliefert = vorgangspos.GetDecimal("GGGeliefert") - vorgangspos.GetDecimal("GGRetour")
                End If

                ' Statistic 1: delivered minus ordered, but only when something was delivered.
                ' With 0 delivered, menge stays 0 and the row is skipped.
                If beleg.Belegart.GleichgewichtsStatistik = 1 Then
                    If ggGeliefert <> 0 Then
                        menge = ggGeliefert - vorgangspos.GetDecimal("GGBestellt")
                    End If
                ElseIf beleg.Belegart.GleichgewichtsStatistik = 2 Then
                    menge = vorgangspos.GetDecimal("GGBestellt") - ggGeliefert
                ElseIf beleg.Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Verkauf And beleg.Belegart.GleichgewichtsStatistik = 4 Or
                         beleg.Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf And beleg.Belegart.GleichgewichtsStatistik = 8 Then
                    menge = ggGeliefert - vorgangspos.GetDecimal("GGBerechnet")
                ElseIf beleg.Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Verkauf And beleg.Belegart.GleichgewichtsStatistik = 6 Or
                        beleg.Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf And beleg.Belegart.GleichgewichtsStatistik = 10 Then
                    Dim aniMengeGeliefert = vorgangspos.GetDecimal("GGBestellt") - ggGeliefert
                    Dim aniMengeBerechnet = vorgangspos.GetDecimal("GGBestellt") - vorgangspos.GetDecimal("GGBerechnet")

                    If vorgangspos.GetDecimal("GGBestellt") <= 0 And (ggGeliefert < 0 Or vorgangspos.GetDecimal("GGBerechnet") < 0) Then
                        menge = Math.Max(aniMengeGeliefert, aniMengeBerechnet)
                    Else
                        menge = Math.Min(aniMengeGeliefert, aniMengeBerechnet)
                    End If
                End If

                ' Zero or negative quantities, and statistic values not handled above, add no
                ' surcharge.
                If menge <= 0 Then
                    Continue Do
                End If

                Try
                    sql = New Text.StringBuilder
                    sql.Append("SELECT * FROM ELBELORZuschlagsarten WITH (ReadUnCommitted)")
                    ' The row's article number is looked up as a surcharge type; rows without a
                    ' matching type are ignored.
                    sql.AppendFormat(" WHERE Zuschlagsart = {0}", SqlStrings.ToSqlString(vorgangspos.GetString("Artikelnummer")))
                    sql.AppendFormat(" AND Mandant = {0}", Man.Id.ToString)

                    genReader = Man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)

                    If genReader.Read Then
                        Dim bzc As BelegZuschlagCollection = beleg.Zuschlaege
                        Dim bz As BelegZuschlag = Nothing
                        Dim maxSort As Int16 = 0

                        ' maxSort tracks the highest sort order seen; when no match exists the
                        ' whole collection is scanned, so it is the true maximum.
                        For i As Integer = 0 To bzc.Count - 1
                            If bzc(i).Sortierung > maxSort Then maxSort = bzc(i).Sortierung
                            If bzc(i).Handle = genReader.GetInt32("ZuschlagID") Then
                                bz = bzc(i)
                                ' Several process rows that map to the same surcharge add up in
                                ' one entry instead of creating duplicates.
                                bz.Zuschlagsbetrag += menge
                                Exit For
                            End If
                        Next

                        ' A new surcharge is sorted after all existing ones and initialised from
                        ' the process position before its amount is set and it is added.
                        If bz Is Nothing Then
                            bz = New BelegZuschlag(beleg)
                            maxSort += 1
                            getVorgangInitZuschlagDetails(vorgangspos.GetInt32("VorPosID"), bz, maxSort)
                            bz.Zuschlagsbetrag = menge
                            bzc.Add(bz)
                        End If
                    End If

                Catch ex As Exception
                    Throw
                Finally
                    ' Disposing the lookup reader per row keeps only the outer reader open while
                    ' the loop continues.
                    ToolsErrors.DisposeReader(genReader)
                End Try
            Loop

        Catch ex As Exception
            Throw
        Finally
            ToolsErrors.DisposeReader(vorgangspos)
        End Try
    End Sub

End Class
