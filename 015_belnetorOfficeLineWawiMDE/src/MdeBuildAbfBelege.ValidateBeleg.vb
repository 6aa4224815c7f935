' Prepares and checks a document (Beleg) built from MDE data. Positions are linked to process
' positions in the purchase (EK) or sales (VK) tables by SQL lookups, and pallets are attached
' through PalettenManager. Storage-place entries are trimmed and quantities of Handel bills of
' materials are recalculated recursively and then checked. MDE reference quantities are completed
' and the pallet licence is checked. All methods use the shared Errors collection and the class's
' Man and Me.Beleg, and the Handel recalculation must run before the component check so nested
' base quantities are already updated when compared.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine

Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.Shared.Data

Imports Renlarex.Core.Tools

Partial Class MdeBuildAbfBelege
    Inherits MdeBuildBase

#Region " Methods "

#Region " Positions "

    'NOTE: Möglicherweise Obsolet!
    Private Function positionAddPaletten(ByVal belegMandant As Mandant,
                                         ByVal abfBeleg As Beleg,
                                         ByVal pos As BelegPosition,
                                         ByVal mdePos As MdeBelegPosition,
                                         ByVal mdePosRef As MdePositionReferenz,
                                         ByVal ignoreReferenzBelPosId As Boolean) As Boolean
        Try
            If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then Debug.Print("Paletten in Position einfügen...")

            ' Success is judged by whether PalettenManager recorded new errors during this call,
            ' so errors that were already there are ignored: for example 3 errors before and 3
            ' after returns True, 4 after returns False.
            Dim refErrNumber As Integer = PalettenManager.Errors.NumberOfErrors

            ' Handel bills of materials return True at once without adding pallets; Produktion and
            ' PpsRessourcenliste types only print a debug note and still go on to the loop below.
            If mdePos.StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypHandel Then
                ' Palettenposition nicht einfügen...
                Return True
            ElseIf (mdePos.StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypProduktion) Or
                   (mdePos.StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypPpsRessourcenliste) Then
                Debug.Print(String.Format("MDE-Pos {0} (StuecklistenTyp '{1}') sollte durch Online-Produktion bereits entfernt sein!", mdePos.PosIndex, mdePos.StuecklistenTyp))
            Else
            End If

            ' Paletten hinzufügen
            For Each mdePalRef As MdePositionRefPal In mdePosRef.MdePosRefPaletten
                ' The branch is decided by the MDE position's type, not by the reference. For a
                ' pallet-type position each referenced pallet is added to the whole Beleg. An
                ' uninitialised PalettePosition is only printed and skipped, which records no
                ' error and so does not change the return value.
                If mdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypPalette Then
                    PalettenManager.AddPalette(mdePalRef.Palette, abfBeleg)
                ElseIf mdePalRef.PalettePosition Is Nothing Then
                    Debug.Print(String.Format("MDE-Pos. {0}: Palettenposition '{1}' nicht initialisiert", mdePalRef.Parent.Parent.PosIndex, mdePalRef.ToString))
                Else
                    Dim paletteColliCollection As ColliCollection = mdePalRef.MdePosRefPalCollis.ToColliCollection
                    ' The reference's colli, its storage position and the Beleg position are
                    ' handed to AddPaletteOffline, which returns the resulting pallet position
                    ' used below.
                    Dim palPos As IPalettePosition = PalettenManager.AddPaletteOffline(mdePalRef.PalettePosition, mdePosRef.ToLagerPos, paletteColliCollection, pos)
                    Try
                        ' When the returned pallet position has an empty Versandeinheit that
                        ' differs from the reference's, the key "Versandeinheit:Belegjahr" of the
                        ' reference is dropped from PalettenZiel; if both are empty nothing is
                        ' removed. Exceptions here are swallowed so the loop goes on with the next
                        ' pallet.
                        If String.IsNullOrEmpty(palPos.Versandeinheit) AndAlso palPos.Versandeinheit <> mdePalRef.Versandeinheit Then
                            Dim key As String = $"{mdePalRef.Versandeinheit}:{mdePalRef.Belegjahr}"
                            If PalettenManager.PalettenZiel.Contains(key) Then PalettenManager.PalettenZiel.Remove(key)
                        End If
                    Catch ex As Exception
                    End Try
                    paletteColliCollection = Nothing
                    palPos = Nothing
                End If
            Next

            ' True only if the error count is unchanged since the snapshot taken on entry.
            Return (refErrNumber = PalettenManager.Errors.NumberOfErrors)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Links a purchase-side position to a process position of the Beleg's process, matching
    ''' article number, variant (AuspraegungID), process id and client, and also the VorPosId of the
    ''' MDE reference when that row still exists.
    ''' </summary>
    Private Sub ArtikelGetVorPosIDEK(ByVal belegMandant As Mandant, ByVal abfBeleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg, ByVal pos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition,
                                     ByVal mdePos As MdeBelegPosition, ByVal mdePosRef As MdePositionReferenz)

        Dim vorId As Integer = abfBeleg.VorgangsHandle
        ' Without a process handle (per Info.IsNullOrEmpty) there is nothing to link to.
        If Renlarex.Core.Tools.Info.IsNullOrEmpty(vorId) Then Return

        Dim vorPosId As Integer = mdePosRef.VorPosId
        Dim queryStr As String
        Dim artNumStr As String = pos.Artikelnummer

        ' Existiert die Vorgangsposition noch?
        If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(vorPosId) Then
            Dim keWhereStr As String

            ' Checks that the referenced process position still exists for this client and
            ' process.
            keWhereStr = "Mandant=" & CType(belegMandant, Renlarex.OfficeLine.Engine.MandantBase).Id
            keWhereStr = keWhereStr & " AND VorID = " & vorId
            keWhereStr = keWhereStr & " AND VorPosID = " & vorPosId

            Dim exists As Boolean = CType(belegMandant.MainDevice, GenericDevice).GenericConnection.Lookup.RowExists("VorPosID",
                                                                                                                    "KHKEKVorgaengePositionen",
                                                                                                                    keWhereStr)
            ' A stale VorPosId is reset to 0, so the query below falls back to matching only by
            ' article, variant and process.
            If Not exists Then vorPosId = 0
        End If

        If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(vorId) Then

            artNumStr = pos.Artikelnummer
            ' The join to KHKEKBelegePositionen lets the article number filter work on the
            ' document positions. The article number is quoted with SqlStrings.ToSqlString; the
            ' numeric values are concatenated directly. ReadUncommitted reads without waiting for
            ' locks.
            queryStr = "SELECT KHKEKVorgaengePositionen.* " &
                       " FROM KHKEKVorgaengePositionen WITH (ReadUncommitted)" &
                       " INNER JOIN        KHKEKBelegePositionen WITH (ReadUncommitted)" &
                       " ON (    KHKEKVorgaengePositionen.VorPosID=KHKEKBelegePositionen.VorPosId " &
                       "    AND KHKEKVorgaengePositionen.Mandant=KHKEKBelegePositionen.Mandant) " &
                       " WHERE KHKEKBelegePositionen.Artikelnummer=" & SqlStrings.ToSqlString(artNumStr) &
                       "   AND KHKEKVorgaengePositionen.AuspraegungID = " & pos.AuspraegungsHandle &
                       "   AND KHKEKVorgaengePositionen.VorID=" & vorId &
                       "   AND KHKEKVorgaengePositionen.Mandant=" & CType(belegMandant, Renlarex.OfficeLine.Engine.MandantBase).Id
            If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(vorPosId) Then
                queryStr &= " AND KHKEKVorgaengePositionen.VorPosID=" & vorPosId
            End If

            ' Only the current (first) row is read; with no ORDER BY, which row comes first among
            ' several matches depends on the database.
            Dim rs As Renlarex.OfficeLine.Data.IGenericRecordset = CType(belegMandant.MainDevice, Renlarex.OfficeLine.Data.GenericDevice).GenericConnection.OpenRecordset(queryStr)

            ' No matching row leaves the position unlinked and records no error.
            If Not rs.EOF Then
                '   check wether rs vorPosId already exists in belegPositionCol ...

                For Each belegPos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition In abfBeleg.Positionen
                    ' If another Vorposition of the Beleg already carries the found handle, the
                    ' method returns without linking, so one process position is not referenced
                    ' twice. "And" evaluates both sides.
                    If (belegPos.Positionstyp = Renlarex.OfficeLine.Wawi.Tools.Positionstyp.Vorposition) _
                        And belegPos.VorgangspositionsHandle = CType(Renlarex.Core.Tools.ConversionHelper.ToInt32(rs("VorPosId")), Integer) Then
                        Return
                    End If
                Next

                ' Links the position to the found process position.
                pos.SetVorgangspositionsReferenz(Renlarex.Core.Tools.ConversionHelper.ToInt32(rs("VorPosId")))

                ' abaGGVertrag is copied by reflection only when BelegPosition exposes a public
                ' instance property of that name; otherwise this step is skipped.
                Dim lcPropGGVertrag As System.Reflection.PropertyInfo = GetType(Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition).GetProperty("abaGGVertrag", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public)
                If lcPropGGVertrag IsNot Nothing Then
                    lcPropGGVertrag.SetValue(pos, CType(Renlarex.Core.Tools.ConversionHelper.ToDecimal(rs("abaGGVertrag")), Decimal), Nothing)
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Sales-side variant of the lookup above. It queries KHKVKVorgaengePositionen directly,
    ''' without a join, and does not first check that the reference's VorPosId still exists, so a
    ''' stale id leaves the position unlinked.
    ''' </summary>
    Private Sub ArtikelGetVorPosIdVK(ByVal belegMandant As Mandant, ByVal abfBeleg As Beleg, ByVal pos As BelegPosition,
                                    ByVal mdePos As MdeBelegPosition, ByVal mdePosRef As MdePositionReferenz)

        Dim vorId As Integer = abfBeleg.VorgangsHandle
        If Renlarex.Core.Tools.Info.IsNullOrEmpty(vorId) Then Return

        Dim artNumStr As String = pos.Artikelnummer
        Dim vorPosId As Integer = mdePosRef.VorPosId
        Dim queryStr As String

        If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(vorId) Then

            artNumStr = pos.Artikelnummer
            queryStr = "SELECT * FROM KHKVKVorgaengePositionen WITH (ReadUncommitted) " &
                       " WHERE Artikelnummer=" & SqlStrings.ToSqlString(artNumStr) &
                       "   AND AuspraegungID = " & pos.AuspraegungsHandle &
                       "   AND VorID=" & vorId &
                       "   AND Mandant=" & CType(belegMandant, Renlarex.OfficeLine.Engine.MandantBase).Id
            If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(vorPosId) Then
                queryStr &= " AND VorPosID=" & vorPosId
            End If

            Dim rs As Renlarex.OfficeLine.Data.IGenericRecordset = CType(belegMandant.MainDevice, Renlarex.OfficeLine.Data.GenericDevice).GenericConnection.OpenRecordset(queryStr)

            If Not rs.EOF Then

                '   check wether rs vorPosId already exists in belegPositionCol ...

                For Each BelegPos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition In abfBeleg.Positionen
                    If (BelegPos.Positionstyp = Renlarex.OfficeLine.Wawi.Tools.Positionstyp.Vorposition) _
                        And BelegPos.VorgangspositionsHandle = CType(Renlarex.Core.Tools.ConversionHelper.ToInt32(rs("VorPosId")), Integer) Then
                        Return
                    End If
                Next

                pos.SetVorgangspositionsReferenz(Renlarex.Core.Tools.ConversionHelper.ToInt32(rs("VorPosId")))
                ' Unlike the EK variant the property is not checked for Nothing; any exception,
                ' including a missing property, is swallowed, and the link set above stays in
                ' place.
                Try

                    Dim lcPropGGVertrag As System.Reflection.PropertyInfo = GetType(Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition).GetProperty("abaGGVertrag", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public)
                    lcPropGGVertrag.SetValue(pos, CType(Renlarex.Core.Tools.ConversionHelper.ToDecimal(rs("abaGGVertrag")), Decimal), Nothing)

                Catch ex As Exception

                End Try
            End If

        End If

    End Sub

    '<summary>
    'Hack: Missing functionality in Sage-Engine...
    '</summary>
    Private Sub ValidateAbfBeleg(abfBeleg As Beleg)
        Dim pos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition
        Dim referenz As Renlarex.OfficeLine.Wawi.BelegEngine.BelegVorgangspositionsReferenz
        Dim query As String
        Dim num As Integer
        Dim ret As Boolean
        Dim fieldStr As String
        Try
            Dim tableNameStr As String
            ' The table is chosen from Me.Beleg's Erfassungsart, not from abfBeleg: Wareneingang
            ' uses the EK process positions, everything else the VK ones.
            If (Me.Beleg.Erfassungsart = Renlarex.OfficeLine.Wawi.BelegBasic.BelegErfassungsart.Wareneingang) Then
                tableNameStr = "KHKEKVorgaengePositionen"
            Else
                tableNameStr = "KHKVKVorgaengePositionen"
            End If

            For Each pos In abfBeleg.Positionen

                If pos.Positionstyp = Renlarex.OfficeLine.Wawi.Tools.Positionstyp.Vorposition Then
                    ' A Vorposition with zero quantity has all its process references zeroed;
                    ' otherwise the references are handed to updateVorgangsReferenzen.
                    If pos.Menge = 0 Then
                        For Each referenz In pos.VorgangspositionsReferenzen
                            referenz.Menge = 0
                            referenz.MengeBasis = 0
                        Next
                    Else
                        updateVorgangsReferenzen(pos)
                    End If

                    ' Counts valid storage entries, meaning a positive PlatzHandle and a non-zero
                    ' quantity.
                    Dim nvalid As Integer = 0
                    For num = 0 To pos.Lagerplatz.Count - 1
                        If ((pos.Lagerplatz.Item(num).PlatzHandle > 0) And (pos.Lagerplatz.Item(num).Menge <> 0)) Then
                            nvalid = (nvalid + 1)
                        End If
                    Next

                    ' Only when valid and other entries exist side by side are entries with a
                    ' place but zero quantity removed. For entries (place 5, qty 10), (place 7,
                    ' qty 0), (place 0, qty 0) nvalid is 1, so (7, 0) goes here and (0, 0) in the
                    ' next pass. Loops run backwards so RemoveAt does not shift indices still to
                    ' be visited.
                    If ((pos.Lagerplatz.Count > nvalid) And (nvalid > 0)) Then
                        For num = (pos.Lagerplatz.Count - 1) To 0 Step -1
                            If ((pos.Lagerplatz.Item(num).PlatzHandle > 0) And (pos.Lagerplatz.Item(num).Menge = 0)) Then
                                pos.Lagerplatz.RemoveAt(num)
                            End If
                        Next

                    End If

                    ' Entries with neither place nor quantity are dropped whatever nvalid is;
                    ' entries without a place but with a quantity stay.
                    If (pos.Lagerplatz.Count > 0) Then
                        For num = (pos.Lagerplatz.Count - 1) To 0 Step -1
                            If ((pos.Lagerplatz.Item(num).PlatzHandle = 0) And (pos.Lagerplatz.Item(num).Menge = 0)) Then
                                pos.Lagerplatz.RemoveAt(num)
                            End If
                        Next

                    End If

                End If

                ' Applies to every position type with a bill of materials: any component storage
                ' entry lacking either a place or a quantity is removed, which is stricter than
                ' the position-level rule above.
                If CType(pos.Stuecklistentyp, Renlarex.OfficeLine.Wawi.Tools.Stuecklistentyp) <> Renlarex.OfficeLine.Wawi.Tools.Stuecklistentyp.Kein Then
                    For Each stk As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste In pos.Stueckliste
                        For num = (stk.Lagerplatz.Count - 1) To 0 Step -1
                            If ((stk.Lagerplatz.Item(num).PlatzHandle = 0) Or (stk.Lagerplatz.Item(num).Menge = 0)) Then
                                stk.Lagerplatz.RemoveAt(num)
                            End If
                        Next
                    Next

                End If

                ' For linked positions, a set GGErfuellt flag on the process position is read and
                ' reset to 0 with a direct UPDATE, using the class's Man for the client id.
                If pos.VorgangspositionsHandle > 0 Then

                    query = "(Mandant = " & CType(Man, Renlarex.OfficeLine.Engine.MandantBase).Id & ")"
                    query = query & " AND (VorPosID = " & pos.VorgangspositionsHandle & ")"
                    ret = CType(Renlarex.Core.Tools.ConversionHelper.ToBoolean(CType(Man.MainDevice, Renlarex.OfficeLine.Data.GenericDevice).GenericConnection.Lookup.GetBoolean("GGErfuellt", tableNameStr, query, False)), Boolean)
                    If ret Then
                        query = "(Mandant = " & CType(Man, Renlarex.OfficeLine.Engine.MandantBase).Id & ")"
                        query = query & " AND (VorPosID = " & pos.VorgangspositionsHandle & ")"
                        fieldStr = "UPDATE " & tableNameStr & " SET GGErfuellt = 0"
                        fieldStr = fieldStr & " WHERE " & query
                        CType(Man.MainDevice, Renlarex.OfficeLine.Data.GenericDevice).GenericConnection.ExecuteNonQuery(fieldStr)
                    End If

                End If

            Next

        Catch ex As System.Exception
            ' Any exception stops work on the remaining positions and is only logged, so the
            ' caller goes on.
            Tools.LogError(ex, Errors)
        End Try

    End Sub

    ''' <summary>
    ''' For Handel Vorpositions the parent base quantity is first recalculated from the components,
    ''' then each component is checked against parent quantity times factor. Stops after the first
    ''' error.
    ''' </summary>
    Private Function validateAbfBelegStuecklistenMenge(abfBeleg As Beleg) As Boolean
        Dim pos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition
        Dim hasError As Boolean = False
        Try
            For Each pos In abfBeleg.Positionen
                If hasError Then Exit For
                If pos.Positionstyp = Renlarex.OfficeLine.Wawi.Tools.Positionstyp.Vorposition Then
                    If pos.Stuecklistentyp = Renlarex.OfficeLine.Wawi.Tools.Stuecklistentyp.Handel Then

                        Try
                            Dim handelsMenge As Decimal = 0D
                            ' Inconsistent component ratios or a zero factor throw inside the
                            ' calculation; they are logged here without setting hasError, and the
                            ' component check below still runs with the old base quantity.
                            handelsMenge = Me.calculateHandelsStuecklistenMenge(pos.Stueckliste)
                            If pos.MengeBasis <> handelsMenge Then
                                pos.MengeBasis = handelsMenge
                                pos.RefreshMenge(True, 0)
                            End If
                        Catch ex As System.Exception
                            Tools.LogError(ex, Errors)

                        End Try
                        For Each stk As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste In pos.Stueckliste
                            If hasError Then Exit For
                            Dim m As String = ""
                            m = String.Format("Pos.{0}: Methode '{1}' für Stueckliste '{2}' St.-Element '{3}' (St.-Typ '{4}') aufgerufen. Menge: {5}, MengeFaktor: {6} ",
                                              pos.Positionsnummer, TypeName(Me) & "::" & System.Reflection.MethodBase.GetCurrentMethod.Name,
                                              pos.Artikelnummer, stk.Artikelnummer, stk.Stuecklistentyp, stk.MengeBasis, stk.MengeFaktor)
                            Debug.Print(m)
                            ' Any component failing the check ends both loops through hasError.
                            If Not Me.validateAbfBelegStuecklistenMengeSub(stk, pos.MengeBasis) Then hasError = True
                        Next
                    End If
                End If
            Next
            Return Not hasError

        Catch ex As System.Exception
            Tools.LogError(ex, Errors)
            Return False

        End Try


    End Function
    ''' <summary>
    ''' Expects stueck.MengeBasis to equal parentMenge times MengeFaktor. For example, parent 4 and
    ''' factor 2.5 give 10, so a component with 9 appends error 25020. Nested Handel lists are
    ''' checked against this component's own base quantity, but only if it matched.
    ''' </summary>
    Private Function validateAbfBelegStuecklistenMengeSub(stueck As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste, parentMenge As Decimal) As Boolean
        Dim hasError As Boolean = False
        Dim soll As Decimal = 0D
        Try
            soll = parentMenge * stueck.MengeFaktor
            If stueck.MengeBasis <> soll Then
                hasError = True
                Dim errMsg As String = My.Resources.Resources.errStuecklistenmengeX0IstUngueltigX1X2X3
                ' The resource message is filled with the article, expected quantity, base unit
                ' and actual quantity, then wrapped with the parent's position number.
                errMsg = String.Format(errMsg, stueck.Artikelnummer, soll, stueck.MengeneinheitBasis, stueck.MengeBasis)
                errMsg = String.Format(My.Resources.Resources.errPosMeldung, stueck.Parent.Positionsnummer, errMsg)
                Me.Errors.AppendError(25020, errMsg)
            End If
            If stueck.Stuecklistentyp = Renlarex.OfficeLine.Wawi.Tools.Stuecklistentyp.Handel Then
                For Each subStueck As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste In stueck.Stuecklisten
                    If hasError Then Exit For
                    If Not Me.validateAbfBelegStuecklistenMengeSub(subStueck, stueck.MengeBasis) Then hasError = True
                Next
            End If
            Return Not hasError

        Catch ex As System.Exception
            Tools.LogError(ex, Errors)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Returns the parent base quantity implied by the components, which must all agree. For
    ''' example, A (base 6, factor 2) gives 3 and B (base 9, factor 3) gives 3, so the result is 3;
    ''' if B had base 10 it would give 3.333…, which differs, and an exception is thrown. An empty
    ''' collection returns 0.
    ''' </summary>
    Private Function calculateHandelsStuecklistenMenge(stueckliste As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStuecklisteCollection) As Decimal
        Dim soll As Decimal = 0D
        Dim ist As Decimal = 0D
        Dim initial As Boolean = True
        Try
            For Each stk As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste In stueckliste
                If stk.Stuecklistentyp = Renlarex.OfficeLine.Wawi.Tools.Stuecklistentyp.Handel Then
                    ist = Me.calculateHandelsStuecklistenMenge(stk.Stuecklisten)
                    ' A nested Handel component gets its base quantity overwritten with the value
                    ' implied by its own children. Dividing by its factor gives the quantity
                    ' implied for this level; a zero factor leaves it undivided.
                    If ist <> stk.MengeBasis Then stk.MengeBasis = ist
                    If stk.MengeFaktor <> 0D Then ist = ist / stk.MengeFaktor
                Else
                    ' Non-Handel components are resolved by the helper, which throws on a zero
                    ' factor.
                    ist = Me.calculateHandelsStuecklistenMengeStueck(stk)
                End If
                If initial Then
                    soll = ist
                    initial = False
                Else
                    ' Decimal.Equals compares exactly, so any rounding difference from the
                    ' divisions counts as a mismatch.
                    If Not ist.Equals(soll) Then
                        Dim errMsg As String = My.Resources.Resources.errMengeFuerStuecklistenartikelX0Ungueltig
                        errMsg = String.Format(errMsg, stk.Artikelnummer)
                        errMsg = String.Format(My.Resources.Resources.errPosMeldung, stk.Parent.Positionsnummer, errMsg)
                        Throw New OfficeLineException(errMsg)
                    End If
                End If
            Next
            Return soll

        Catch ex As System.Exception
            Throw

        End Try

    End Function
    ''' <summary>
    ''' Implied parent quantity of one component: nested Handel lists are resolved recursively,
    ''' other components as base quantity divided by factor, so base 12 and factor 4 give 3.
    ''' </summary>
    Private Function calculateHandelsStuecklistenMengeStueck(stueck As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste) As Decimal
        Dim soll As Decimal = 0D
        Try
            If stueck.Stuecklistentyp = Renlarex.OfficeLine.Wawi.Tools.Stuecklistentyp.Handel Then
                soll = Me.calculateHandelsStuecklistenMenge(stueck.Stuecklisten)
            Else
                If stueck.MengeFaktor <> 0D Then
                    soll = stueck.MengeBasis / stueck.MengeFaktor
                Else
                    ' A zero factor cannot be divided by, so the component is reported as invalid
                    ' by throwing.
                    Dim errMsg As String = My.Resources.Resources.errMengenfaktorFuerStuecklistenartikelX0Ungueltig
                    errMsg = String.Format(errMsg, stueck.Artikelnummer)
                    errMsg = String.Format(My.Resources.Resources.errPosMeldung, stueck.Parent.Positionsnummer, errMsg)
                    Throw New OfficeLineException(errMsg)
                End If
            End If
            Return soll

        Catch ex As System.Exception
            Throw

        End Try

    End Function
    ''' <summary>
    ''' Mengenumrechnung und Lizenzprüfung für Paletten.
    ''' </summary>
    ''' <param name="mdePos"></param>
    ''' <returns></returns>
    Private Function prepareMdePosForInsert(mdePos As MdeBelegPosition) As Boolean
        Dim errMsg As String
        Dim refZeroCheck As Boolean = False
        Try

            ' Mengenumrechnung in MdePosReferenz
            If mdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then
                ' Conversions are initialised once before ConvertBasisMenge and
                ' ConvertToBasisMenge are used.
                If Not mdePos.MengenumrechnungInited Then mdePos.InitMengenumrechnungen()

                For Each mdeRef As MdePositionReferenz In mdePos.MdePosReferenzen
                    ' Only article positions are handled. The missing one of Menge and MengeBasis
                    ' is filled from the other using the position's MengeArt; when both are zero
                    ' or both are set, the reference is left unchanged.
                    If mdeRef.Menge = 0 And mdeRef.MengeBasis <> 0 Then
                        mdeRef.Menge = mdePos.ConvertBasisMenge(mdeRef.MengeBasis, mdePos.MengeArt)
                    ElseIf mdeRef.MengeBasis = 0 And mdeRef.Menge <> 0 Then
                        mdeRef.MengeBasis = mdePos.ConvertToBasisMenge(mdeRef.Menge, mdePos.MengeArt)
                    End If

                    ' refZeroCheck makes the licence check run at most once per position, at the
                    ' first reference carrying pallets when MitPaletten is set.
                    If Not refZeroCheck Then
                        If MitPaletten And mdeRef.MdePosRefPaletten.Count > 0 Then
                            ' Lizenzcheck für Paletten
                            If Not MdeBasicFunctions.HatPalettenLizenz(Man, False) Then
                                errMsg = StringHelper.ReplaceString(My.Resources.Resources.errCheckLicenseFailed, My.Resources.Resources.abaPalettenverwaltung)
                                ' A missing pallet licence throws error 5201, which the Catch
                                ' below logs before returning False.
                                Throw New Renlarex.OfficeLine.Shared.OfficeLineException(5201, errMsg)
                            End If
                            refZeroCheck = True
                        End If
                    End If

                Next mdeRef
            End If

            ' Positions that are not article positions pass without changes.
            Return True
        Catch ex As Exception
            Tools.LogError(ex, Errors)
            Return False
        End Try
    End Function
#End Region

#End Region

End Class
