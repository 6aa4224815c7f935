' Builds a target document from a referenced source document for the MDE flow. belegTransform
' loads the source document and copies its addresses, delivery date, texts, positions, surcharges,
' tiered discounts, taxes, user properties and payment terms, then recalculates twice. For each
' taken-over article position, resetMengenForTransform clears quantities and storage-place data,
' recursing into sales bill-of-material components. In the process-based surcharge modes,
' getVorgangZuschlaege reads the process's surcharge positions, works out the quantity that is due
' and adds to or creates surcharges, taking the initial details from
' getVorgangInitZuschlagDetails. The helpers rethrow their errors, while belegTransform logs them
' into the MDE document and returns False.
Imports Renlarex.OfficeLine
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Wawi.abaTools
Imports belnetor.OfficeLine.Integration.Tools

Partial Public Class MdeBuildAbf
    Inherits MdeBuildBase
#Region " Variables "

#End Region

    ''' <summary>
    ''' Aufgerufen aus Transform. Kein Neuaufruf um Info.OriginalMDEBeleg welche für Proplete etc. benötigt wird.
    ''' </summary>
    Private Function belegTransform(beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg, _
                                    referenzBelId As Integer, _
                                    mitPositionen As Boolean, _
                                    mdeBeleg As MdeBeleg) As Boolean

        ' Stays False unless every step in the Try block completes; any exception caught below
        ' also leads to False.
        Dim ret As Boolean

        Dim refBeleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg
        Dim refErfassungsart As Erfassungsart

        ' Purchase-side reference documents always keep the standard surcharge mode, because the
        ' configured mode is read only for sales references.
        Dim zuschlagsmode As MdeEnum.MDE_ZUSCHLAG_MODE = MdeEnum.MDE_ZUSCHLAG_MODE.MDE_ZUSCHLAG_MODE_STANDARD

        ' These guards sit outside the Try, so they propagate to the caller instead of being
        ' logged; mdeBeleg is also needed for logging below.
        If beleg Is Nothing Then Throw New ArgumentNullException("beleg")
        If mdeBeleg Is Nothing Then Throw New ArgumentNullException("mdeBeleg")

        Try
            ' A reference id of 0 returns False without logging anything.
            If referenzBelId = 0 Then
                Return False
            Else
                beleg.HandleReferenzbeleg = referenzBelId
            End If

            ' The kind of the reference document is chosen from the MDE document flag, not from
            ' this class's _erfassungsArt, so both can differ.
            If MdeBelegarten.MdeBelegartIstEK(Man, mdeBeleg.MdeBelegKennzeichen) Then
                refErfassungsart = Erfassungsart.Einkauf
            Else
                refErfassungsart = Erfassungsart.Verkauf
            End If

            refBeleg = New Renlarex.OfficeLine.Wawi.BelegEngine.Beleg(Man, refErfassungsart)
            ' A failed load throws error 5200 with a purchase or sales message; the catch below
            ' logs it and the method returns False.
            If Not refBeleg.Load(referenzBelId) Then
                If refErfassungsart = Erfassungsart.Einkauf Then
                    Throw New Renlarex.OfficeLine.Shared.OfficeLineException(5200, My.Resources.ErrLoadEkBeleg)
                Else
                    Throw New Renlarex.OfficeLine.Shared.OfficeLineException(5200, My.Resources.ErrLoadVkBeleg)
                End If
            End If

            ' Customer number and one-time-customer flag are copied only when this class works in
            ' sales mode.
            If _erfassungsArt = Erfassungsart.Verkauf Then
                beleg.VKA0AdressNummer = refBeleg.VKA0AdressNummer
                beleg.VKIstA0Einmalkunde = refBeleg.VKIstA0Einmalkunde
            End If

            'mandantenspezifische Sachen:
            beleg.A0Name1 = refBeleg.A0Name1
            beleg.A0Name2 = refBeleg.A0Name2
            beleg.A0Ort = refBeleg.A0Ort
            beleg.A0Postleitzahl = refBeleg.A0Postleitzahl
            beleg.A0Strasse = refBeleg.A0Strasse
            beleg.A0Zusatz = refBeleg.A0Zusatz
            beleg.A0Anrede = refBeleg.A0Anrede
            beleg.A0Konto = refBeleg.A0Konto
            beleg.A0Land = refBeleg.A0Land
            beleg.A0Matchcode = refBeleg.A0Matchcode

            ' Copies the second address block (A1) field by field from the source document.
            beleg.A1Anrede = refBeleg.A1Anrede
            beleg.A1Land = refBeleg.A1Land
            beleg.A1Name1 = refBeleg.A1Name1
            beleg.A1Name2 = refBeleg.A1Name2
            beleg.A1Zusatz = refBeleg.A1Zusatz
            beleg.A1Ort = refBeleg.A1Ort
            beleg.A1Postleitzahl = refBeleg.A1Postleitzahl
            beleg.A1Strasse = refBeleg.A1Strasse
            beleg.A1Zusatz = refBeleg.A1Zusatz

            beleg.Liefertermin = refBeleg.Liefertermin
            beleg.Lieferwoche = refBeleg.Lieferwoche

            'Reiner Ablauf von MDE:
            If (Renlarex.Core.Tools.ConversionHelper.ToInt16(Man.PropertyManager.GetValue(40037)) = 1) Then
                ' When the setting read with key 40037 converts to 1, header and footer texts come
                ' from the reference; any other value reads the standard texts instead.
                beleg.Kopftext = refBeleg.Kopftext
                beleg.Fusstext = refBeleg.Fusstext
            Else
                beleg.ReadStandardTexte(True)
                'Zahlung ist unten via getZahlungskond
            End If

            If mitPositionen Then
                ' AddBelegPositionen adds the reference positions; each new position is then
                ' matched to its source through HandleReferenz equal to the source Handle.
                beleg.AddBelegPositionen(referenzBelId, True)

                For iItem As Integer = 0 To refBeleg.Positionen.Count - 1
                    Dim pos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition = Nothing
                    Dim posRef As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition = Nothing

                    posRef = refBeleg.Positionen.ItemByIndex(iItem)

                    Dim foundPos As Boolean = False

                    ' The loop reuses the outer pos variable, so after Exit For it holds the
                    ' match; if nothing matches, pos keeps the last element, which is why foundPos
                    ' is checked.
                    For Each pos In beleg.Positionen
                        If pos.HandleReferenz = posRef.Handle Then
                            foundPos = True
                            Exit For
                        End If
                    Next

                    If foundPos Then
                        ' Only article positions are reset and recalculated; other position types
                        ' keep what AddBelegPositionen gave them.
                        If pos.Positionstyp = Positionstyp.WareArtikelposition Then
                            'REFERENZIERTE POSITION MIT URSPRUNGSREFERENZ VORGANGSPOSITION BELIEBEN:
                            If Not pos.VorgangspositionsHandle = posRef.VorgangspositionsHandle Then
                                ' Keeps the source's process-position reference on the new
                                ' position when the two differ.
                                pos.SetVorgangspositionsReferenz(posRef.VorgangspositionsHandle)
                            End If

                            'mengen resetten:
                            resetMengenForTransform(pos, Nothing)

                            ' The base quantity is refreshed after the reset so it reflects the
                            ' zeroed quantity.
                            pos.RefreshBasismenge(True, 0)

                            'Referenz als Bezug für Statusumwandlung:
                            Try
                                ' Failures are swallowed, for example when this user-defined
                                ' property is not available on the position.
                                pos.UserDefinedProperty("USER_ReferenzBelPosID") = posRef.Handle
                            Catch ex As Exception
                            End Try

                            pos.Calculate()
                        End If
                    End If
                Next
            End If

            'ZUSCHLÄGE READ:
            beleg.Zuschlaege.Clear()

            'zuschlaegeRead
            If refErfassungsart = Erfassungsart.Verkauf Then
                ' The surcharge mode comes from the setting read with key 250200459, converted to
                ' the MDE surcharge mode enum.
                zuschlagsmode = CType(Renlarex.Core.Tools.ConversionHelper.ToInt32(Man.PropertyManager.GetValue(250200459)), MdeEnum.MDE_ZUSCHLAG_MODE)
            End If

            Select Case zuschlagsmode
                Case MdeEnum.MDE_ZUSCHLAG_MODE.MDE_ZUSCHLAG_MODE_STANDARD
                    'Zuschläge aus Quellbeleg mit Betrag 0, sonst obligatorische
                    If Not Renlarex.OfficeLine.Wawi.BelegEngine.BelegManager.FillZuschlagsCollection(Man, beleg, refBeleg.Handle, False, 0, beleg.Zuschlaege) Then
                        Throw New Renlarex.OfficeLine.Shared.OfficeLineException(5200, "Zuschläge übernehmen fehlgeschlagen.")
                    End If

                    ' Surcharges taken from the source are kept with amount 0 and refreshed; only
                    ' when the source had none are the obligatory surcharges read.
                    For Each zuschlag As Renlarex.OfficeLine.Wawi.BelegEngine.BelegZuschlag In beleg.Zuschlaege
                        zuschlag.Zuschlagsbetrag = 0
                        zuschlag.Refresh(True)
                    Next

                    If beleg.Zuschlaege.Count = 0 Then beleg.ReadObligatorischeZuschlaege()

                Case MdeEnum.MDE_ZUSCHLAG_MODE.MDE_ZUSCHLAG_MODE_VORGANG
                    'Zuschläge vom Quell-Vorgang, wenn keine vorhanden obligatorische
                    getVorgangZuschlaege(beleg)

                    If beleg.Zuschlaege.Count = 0 Then beleg.ReadObligatorischeZuschlaege()

                Case MdeEnum.MDE_ZUSCHLAG_MODE.MDE_ZUSCHLAG_MODE_VORGANG_MIT_OBLIG
                    'Zuschläge immer von Quell-Vorgang
                    getVorgangZuschlaege(beleg)

                Case MdeEnum.MDE_ZUSCHLAG_MODE.MDE_ZUSCHLAG_QUELLBELEG_IMMER, MdeEnum.MDE_ZUSCHLAG_MODE.MDE_ZUSCHLAG_QUELLBELEG_EINMAL_PRO_VORGANG
                    'Zuschläge immer von Quell-Beleg
                    If AbfBelegData.ZuschlaegeRequired(Man, beleg, zuschlagsmode) Then
                        AbfBelegData.FillZuschlaegeVonQuellbeleg(Man, beleg, referenzBelId)
                    End If

            End Select

            'cloneStaffelrabatte:
            If Not Renlarex.OfficeLine.Wawi.BelegEngine.BelegManager.FillStaffelrabattCollection(Man, beleg, refBeleg.Handle, False, 0, beleg.Staffelrabatte) Then
                ' Failure throws, is caught below, is logged into mdeBeleg.Errors, and the method
                ' returns False.
                Throw New Renlarex.OfficeLine.Shared.OfficeLineException(5200, "Staffelrabatte übernehmen fehlgeschlagen.")
            End If

            beleg.Steuern = refBeleg.Steuern

            beleg.VKTeilrechnungsdruckInfoBlocks = refBeleg.VKTeilrechnungsdruckInfoBlocks
            beleg.VKSchlussrechnungsdruckInfoBlocks = refBeleg.VKSchlussrechnungsdruckInfoBlocks

            ' Each MDE user property is copied to the first document property with the same name;
            ' properties without a match are ignored, and assignment errors are swallowed.
            For Each udp As UserDefinedField In mdeBeleg.UserProperties
                For Each udp1 As UserDefinedField In beleg.UserProperties
                    If udp1.Name = udp.Name Then
                        Try
                            udp1.Value = udp.Value
                        Catch ex As Exception
                        End Try
                        Exit For
                    End If
                Next
            Next

            ' If no article position carries a nonzero tax code, tax code and VAT are refreshed
            ' for the whole document from its taxation and EU country.
            If beleg.Positionen.FirstOrDefault(Function(x) x.SteuercodeKennzeichen <> 0 And x.Positionstyp = Positionstyp.WareArtikelposition) Is Nothing Then
                beleg.RefreshSteuercode(beleg.Besteuerung, beleg.EULand)
                beleg.RefreshMehrwertsteuer(True)
            End If

            ' Calculates before the payment terms are read; the second Calculate after
            ' InitValutaDate brings the totals up to date again.
            beleg.Calculate(True)

            ' Payment terms are read starting from the source document's handle, after the first
            ' calculation.
            getZahlungskond(beleg, refBeleg.Handle, False)

            'kernengine ändert in onAfterCalculated hier das Zahlungszielkonto
            'Das muss später an den Kunden - daher hier nach hinten! 031012
            'kern InitValutaDate in 2 Teile getrennt ab 2.02.001
            InitValutaDate(beleg)

            beleg.Calculate(True)

            ret = True

        Catch ex As Exception
            ' Every exception from the steps above ends here and is recorded in the MDE document's
            ' error collection.
            LogError(ex, mdeBeleg.Errors)
            ret = False
        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Called once per article position with stueck Nothing; for sales bill-of-material items it
    ''' calls itself for each component, passing the same pos along.
    ''' </summary>
    Private Sub resetMengenForTransform(pos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition, stueck As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste)
        'MDE-Context: Version ohne Tool-Kontext !
        Dim _posItem As belnetor.OfficeLine.Integration.AbfBelegPositionsBaseElement = Nothing
        ' Selects between the full reset branch and the branch that only clears batch, serial and
        ' booking data.
        Dim _launchResetLagerplatzEtc As Boolean = True

        If stueck Is Nothing Then
            _posItem = New belnetor.OfficeLine.Integration.AbfBelegPositionsBaseElement(pos)
        Else
            _posItem = New belnetor.OfficeLine.Integration.AbfBelegPositionsBaseElement(stueck)
        End If

        Dim _modeMatKomplNeuFreigabe As MdeEnum.MDE_FREIGABE_STUECKLISTEN_AUFLOESEN_MODES = CType(Renlarex.Core.Tools.ConversionHelper.ToInt32(Man.PropertyManager.GetValue(250200460)), MdeEnum.MDE_FREIGABE_STUECKLISTEN_AUFLOESEN_MODES)

        If _posItem.Stuecklistentyp = Stuecklistentyp.Verkaufsstueckliste AndAlso _modeMatKomplNeuFreigabe = MdeEnum.MDE_FREIGABE_STUECKLISTEN_AUFLOESEN_MODES.MDE_FREIGABE_STUECKLISTEN_AUFLOESEN_MODE_BEI_FREIGABE Then
        End If

        If _launchResetLagerplatzEtc Then

            ' Quantity, base quantity and gross profit of the position or component are set to 0.
            _posItem.Menge = 0
            _posItem.MengeBasis = 0
            _posItem.Roherloes = 0

            If _posItem.istBelegPosition Then
                ' Pallets are cleared only when the wrapper stands for a position rather than a
                ' component.
                MdeBasicFunctions.PosClearPaletten(Man, _posItem.BelegPosition)
            End If

            If stueck Is Nothing Then
                ' The old quantity and the originator base quantities belong to the main position,
                ' so they are cleared only on the non-recursive call.
                pos.MengeAlt = 0
                If pos.VerursacherCollection IsNot Nothing Then
                    For Each vers In pos.VerursacherCollection
                        vers.MengeBasis = 0
                    Next
                End If
            End If

            If _posItem.Lagerplatz IsNot Nothing Then
                For Each lagerPlE In _posItem.Lagerplatz
                    lagerPlE.Menge = 0
                    lagerPlE.MengeBasis = 0

                    ' New empty collections drop all batch and serial entries taken over from the
                    ' source.
                    lagerPlE.ChargenCollection = New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection
                    lagerPlE.SeriennummernEintraege = New Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection

                    'base.LagerBuchungHandle  = Nothing setzt ein Property auf ID = 0, nicht dasselbe wie UserObjRemove("LagerBuchungHandle")
                    lagerPlE.LagerbuchungHandle = 0
                    ' The old storage handle is set to 0, and the booking flag is set to False.
                    lagerPlE.LagerHandleOld = 0
                    lagerPlE.BestandBuchen = False
                Next
            End If
        Else
            'Kein Reset:
            If _posItem.Lagerplatz IsNot Nothing Then
                For Each lagerPlE In _posItem.Lagerplatz
                    'base.LagerBuchungHandle  = Nothing setzt ein Property auf ID = 0, nicht dasselbe wie UserObjRemove("LagerBuchungHandle")
                    lagerPlE.ChargenCollection = New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection
                    lagerPlE.SeriennummernEintraege = New Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection
                    lagerPlE.LagerbuchungHandle = 0
                    lagerPlE.LagerHandleOld = 0
                    lagerPlE.BestandBuchen = False
                Next
            End If
        End If

        ' Components are reset one by one by recursive calls, each with its own wrapper.
        If _posItem.Stuecklistentyp = Stuecklistentyp.Verkaufsstueckliste Then
            For Each sZ As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste In _posItem.Stueckliste
                resetMengenForTransform(pos, sZ)
            Next
        End If

        ' The wrapper is disposed before leaving the method.
        _posItem.Dispose()
        _posItem = Nothing

    End Sub

    ''' <summary>
    ''' Speziell und Private: Es muss ein Zahlungskonto bestimmt werden im Sinne von getVorgangZuschlaege,
    ''' </summary>
    ''' <param name="belID">Id des Belegs von dem aus die Suhe beginnt</param>
    Private Sub getZahlungskond(beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg, _
                                belID As Integer, _
                                interessent As Boolean)

        ' An id below 1 leaves the existing payment-term collection unchanged.
        If belID < 1 Then Exit Sub

        If beleg.ZKDs Is Nothing Then
            beleg.ZKDs = New Renlarex.OfficeLine.Wawi.BelegEngine.BelegZkdCollection
        End If

        ' The collection is cleared before filling, so payment terms from the source replace
        ' earlier entries instead of adding to them.
        beleg.ZKDs.Clear()
        Renlarex.OfficeLine.Wawi.BelegEngine.BelegManager.FillZkdCollection(Man, beleg.Erfassungsart, belID, False, 0, beleg.ZKDs)

    End Sub

    ''' <summary>
    ''' Adds surcharges derived from the balance figures of the process's surcharge positions to
    ''' beleg.Zuschlaege.
    ''' </summary>
    Private Sub getVorgangZuschlaege(beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg)

        Dim readerPos As Renlarex.OfficeLine.Data.IGenericReader = Nothing
        Dim readerZuschl As Renlarex.OfficeLine.Data.IGenericReader = Nothing
        Dim strTable As String = "KHKVKVorgaengePositionen"
        Dim sb As New System.Text.StringBuilder()

        ' Runs only when the document type has a positive balance statistic and the document
        ' belongs to a process.
        If (beleg.Belegart.GleichgewichtsStatistik <= 0) Or (beleg.VorgangsHandle = 0) Then
            Exit Sub
        End If

        If beleg.Erfassungsart = Erfassungsart.Einkauf Then strTable = "KHKEKVorgaengePositionen"

        Try
            sb.AppendFormat("SELECT * FROM {0} WITH(ReadUncommitted)", strTable)
            ' Selects only positions with PosType -1 of this process and client.
            sb.AppendFormat("  WHERE VorID = {0} AND Mandant = {1} AND PosType = -1", beleg.VorgangsHandle, Man.Id.ToString())
            readerPos = Man.MainDevice.GenericConnection.ExecuteReader(sb.ToString())

            While readerPos.Read()
                ' Nothing for a Decimal is 0, so when no statistic branch below applies the
                ' quantity stays 0 and the row is skipped.
                Dim mengeZuschlagspflichtig As Decimal = Nothing
                Dim mengeProdukt As Decimal = Nothing

                Debug.Print(String.Format("getVorgangZuschlaege - GGGeliefert: '{0}'; GGBestellt: '{1}'; GGBerechnet '{2}'", readerPos.GetDecimal("GGGeliefert"), readerPos.GetDecimal("GGBestellt"), readerPos.GetDecimal("GGBerechnet")))

                If beleg.Erfassungsart = Erfassungsart.Verkauf Then
                    mengeProdukt = readerPos.GetDecimal("GGGeliefert")

                Else
                    ' On the purchase side, returns are subtracted: delivered 10 and returned 2
                    ' give 8.
                    mengeProdukt = readerPos.GetDecimal("GGGeliefert") - readerPos.GetDecimal("GGRetour")
                End If

                'Vergleich Lieferschein:
                If beleg.Belegart.GleichgewichtsStatistik = 1 Then
                    ' Statistic 1 takes delivered minus ordered, only when something was
                    ' delivered: delivered 12 and ordered 10 give 2.
                    If mengeProdukt <> 0 Then
                        mengeZuschlagspflichtig = mengeProdukt - readerPos.GetDecimal("GGBestellt")
                    End If

                ElseIf beleg.Belegart.GleichgewichtsStatistik = 2 Then
                    'Unabhängig von mengeProdukt, dann wird 0 benötigt usw im Bestellvergleich:
                    mengeZuschlagspflichtig = readerPos.GetDecimal("GGBestellt") - mengeProdukt

                ElseIf (beleg.Erfassungsart = Erfassungsart.Verkauf And beleg.Belegart.GleichgewichtsStatistik = 4) _
                        Or (beleg.Erfassungsart = Erfassungsart.Einkauf And beleg.Belegart.GleichgewichtsStatistik = 8) Then
                    'Menge, die vor Monaten besellt wurde , die Lerferung traf heute also nach Zuschlagabrechnung ein
                    mengeZuschlagspflichtig = mengeProdukt - readerPos.GetDecimal("GGBerechnet")

                ElseIf (beleg.Erfassungsart = Erfassungsart.Verkauf And beleg.Belegart.GleichgewichtsStatistik = 6) _
                        Or (beleg.Erfassungsart = Erfassungsart.Einkauf And beleg.Belegart.GleichgewichtsStatistik = 10) Then
                    'Derzeitige Niedrigste von eingeschiffter oder bestellter Menge - abzüglich berechneter Mengen:
                    Dim mZuschlagspflichtigLS As Decimal = readerPos.GetDecimal("GGBestellt") - mengeProdukt
                    ' Statistic 6 or 10 uses the smaller of two values, ordered minus product and
                    ' ordered minus calculated; ordered 10, product 6 and calculated 3 give min(4,
                    ' 7) = 4.
                    Dim mZuschlagspflichtigEK As Decimal = readerPos.GetDecimal("GGBestellt") - readerPos.GetDecimal("GGBerechnet")
                    If (readerPos.GetDecimal("GGBestellt") <= 0 And _
                        (mengeProdukt < 0 Or readerPos.GetDecimal("GGBerechnet") < 0)) Then
                        ' When ordered is 0 or less and product or calculated is negative, the
                        ' larger value is taken instead.
                        mengeZuschlagspflichtig = Math.Max(mZuschlagspflichtigLS, mZuschlagspflichtigEK)
                    Else
                        mengeZuschlagspflichtig = Math.Min(mZuschlagspflichtigLS, mZuschlagspflichtigEK)
                    End If
                End If

                ' Rows with no positive liable quantity add no surcharge.
                If mengeZuschlagspflichtig <= 0 Then Continue While

                'Zuschlagarten zu Art des Zuschlags:
                Try
                    ' A new builder is needed because sb still holds the position query; appending
                    ' would corrupt the SQL.
                    sb = New System.Text.StringBuilder()
                    sb.Append("SELECT * FROM ELBELORZuschlagsarten WITH (ReadUnCommitted)")
                    ' The position's article number is used as the surcharge type key and quoted
                    ' with ToSqlString.
                    sb.AppendFormat(" WHERE Zuschlagsart = {0}", Renlarex.Core.Tools.SqlStrings.ToSqlString(readerPos.GetString("Artikelnummer")))
                    sb.AppendFormat(" AND Mandant = {0}", Man.Id.ToString())
                    readerZuschl = Man.MainDevice.GenericConnection.ExecuteReader(sb.ToString())

                    ' Only the first matching surcharge-type row is used.
                    If readerZuschl.Read Then
                        Dim zuschlOrginal As Renlarex.OfficeLine.Wawi.BelegEngine.BelegZuschlag = Nothing
                        ' Tracks the highest Sortierung seen; when no match is found the loop runs
                        ' to the end, so it is the maximum over all surcharges.
                        Dim sortMaxOrg As Int16 = Nothing
                        For i As Integer = 0 To beleg.Zuschlaege.Count - 1
                            If beleg.Zuschlaege(i).Sortierung > sortMaxOrg Then sortMaxOrg = beleg.Zuschlaege(i).Sortierung
                            ' An existing surcharge with the same ZuschlagID adds up the quantity:
                            ' two rows of 3 and 2 give an amount of 5.
                            If beleg.Zuschlaege(i).Handle = readerZuschl.GetInt32("ZuschlagID") Then
                                zuschlOrginal = beleg.Zuschlaege(i)
                                zuschlOrginal.Zuschlagsbetrag += mengeZuschlagspflichtig
                                Exit For
                            End If
                        Next

                        If zuschlOrginal Is Nothing Then
                            ' A new surcharge gets a Sortierung one above the current maximum,
                            ' raised further if the first source surcharge row sorts higher.
                            zuschlOrginal = New Renlarex.OfficeLine.Wawi.BelegEngine.BelegZuschlag(beleg)
                            sortMaxOrg += 1
                            getVorgangInitZuschlagDetails(beleg, readerPos.GetInt32("VorPosID"), zuschlOrginal, sortMaxOrg)
                            ' The amount is set after getVorgangInitZuschlagDetails, so it takes
                            ' precedence over anything that call writes to it.
                            zuschlOrginal.Zuschlagsbetrag = mengeZuschlagspflichtig
                            beleg.Zuschlaege.Add(zuschlOrginal)
                        End If
                    End If

                Catch ex As Exception
                    Throw
                Finally
                    ' The surcharge-type reader is disposed after each position row, including on
                    ' error.
                    ToolsErrors.DisposeReader(readerZuschl)
                End Try

            End While

        Catch ex As Exception
            Throw
        Finally
            ' The position reader is always disposed, even if an exception is rethrown.
            ToolsErrors.DisposeReader(readerPos)
        End Try

    End Sub

    ''' <summary>
    ''' Fills a new surcharge from the earliest existing document surcharge (lowest BelID) of the
    ''' given process position.
    ''' </summary>
    Private Sub getVorgangInitZuschlagDetails(beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg, _
                                              vorPosID As Integer, _
                                              zuschlag As Renlarex.OfficeLine.Wawi.BelegEngine.BelegZuschlag, _
                                              sortMax As Int16)

        Dim reader As Renlarex.OfficeLine.Data.IGenericReader = Nothing
        Dim sb As New System.Text.StringBuilder()
        Dim strTable As String = "KHKVKBelegeZuschlaege"

        If beleg.Erfassungsart = Erfassungsart.Einkauf Then strTable = "KHKEKBelegeZuschlaege"

        Try
            sb.AppendFormat("SELECT * FROM {0} WITH(ReadUncommitted)", strTable)
            sb.AppendFormat(" WHERE VorPosID = {0} AND Mandant = {1}", vorPosID.ToString, Man.Id.ToString)
            sb.Append(" ORDER BY BelID ASC")
            reader = Man.MainDevice.GenericConnection.ExecuteReader(sb.ToString())

            If reader.Read Then
                ' sortMax is passed ByVal, so raising it here affects only this call: passed 3 and
                ' row 5 give Sortierung 5.
                If reader.GetInt16("Sortierung") > sortMax Then sortMax = reader.GetInt16("Sortierung")
                setZuschlagProperties(beleg, zuschlag, reader)
                ' If no row is found, the surcharge keeps its default properties and its
                ' Sortierung is not set here.
                zuschlag.Sortierung = sortMax
            End If

        Catch ex As Exception
            Throw
        Finally
            ToolsErrors.DisposeReader(reader)
        End Try

    End Sub

End Class
