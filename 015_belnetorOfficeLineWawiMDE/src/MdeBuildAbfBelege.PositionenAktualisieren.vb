' Brings an MDE-built document (Beleg) into line with its process (Vorgang) positions and its own
' totals. Payment-condition amounts are rebalanced to the gross amount. Absolute discounts are
' dropped when another document of the same process already carries one. Article positions with
' zero quantity are removed, and positions are linked to open process positions or topped up from
' them. Helpers also set unit prices, delivery dates and position numbers. The methods share the
' class members Man, Beleg, MdeBeleg and Errors and pick EK or VK tables by Erfassungsart; some
' log errors into Errors while others rethrow.
Imports System.Text
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports belnetor.Mde
Imports belnetor.OfficeLine.Wawi.Extension
Imports belnetor.OfficeLine.Wawi.Tools
Imports belnetor.Sage100.Integration.Telrirel
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Chargen
Imports belnetor.OfficeLine.Shared
Imports belnetor.Sage100.Integration.Reservierung
Imports belnetor.Shared
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.OfficeLine.Wawi.Utilities

Partial Public Class MdeBuildAbfBelege
    Inherits MdeBuildBase

    ''' <summary>
    ''' Spreads the difference between beleg.Bruttobetrag and the sum of all ZKD amounts over the
    ''' entries, from last to first. A positive difference goes wholly to the last entry. A negative
    ''' one is taken from the last entry, and if that entry would go below zero it is set to zero
    ''' and the rest moves to the entry before it. Example: amounts 60 and 40 with gross 30 gives a
    ''' difference of -70; the last entry drops to 0 leaving -30, and the first goes from 60 to 30.
    ''' </summary>
    Private Sub RecalcZahlungskonditionen(beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg)
        Try
            Dim zkd As BelegZkd
            Dim i As Int32
            Dim gesamtBetragZkd As Decimal = 0
            Dim differenzNeuZuAlt As Decimal = 0
            Dim tempBetrag As Decimal = 0

            ' A missing collection is replaced by an empty one, so the loops below run zero times
            ' and no amount changes.
            If beleg.ZKDs Is Nothing Then
                beleg.ZKDs = New BelegZkdCollection
            End If
            For i = 0 To beleg.ZKDs.Count - 1
                zkd = beleg.ZKDs(i)
                gesamtBetragZkd = gesamtBetragZkd + zkd.Betrag
            Next i
            differenzNeuZuAlt = beleg.Bruttobetrag - gesamtBetragZkd
            If differenzNeuZuAlt <> 0 Then
                If beleg.ZKDs.Count > 0 Then
                    ' Walking backwards lets a negative difference eat into later entries first;
                    ' if it exceeds all amounts together, every entry ends at zero and the
                    ' remainder is not assigned.
                    For i = beleg.ZKDs.Count - 1 To 0 Step -1
                        If differenzNeuZuAlt = 0 Then Exit For
                        zkd = beleg.ZKDs(i)
                        If differenzNeuZuAlt > 0 Then
                            zkd.Betrag = zkd.Betrag + differenzNeuZuAlt
                            differenzNeuZuAlt = 0
                        Else
                            If zkd.Betrag + differenzNeuZuAlt >= 0 Then
                                zkd.Betrag = zkd.Betrag + differenzNeuZuAlt
                                differenzNeuZuAlt = 0
                            Else
                                ' tempBetrag is the negated amount, so the entry becomes zero and
                                ' the difference shrinks by the amount it held, e.g. -70 minus -40
                                ' leaves -30.
                                tempBetrag = zkd.Betrag * -1
                                zkd.Betrag = zkd.Betrag + tempBetrag
                                differenzNeuZuAlt = differenzNeuZuAlt - tempBetrag
                            End If
                        End If
                        zkd = Nothing
                    Next i
                Else
                    If beleg.ZKDs.Count > 0 Then
                        zkd = beleg.ZKDs(0)
                        zkd.Betrag = zkd.Betrag + differenzNeuZuAlt
                    End If
                    zkd = Nothing
                End If
            End If


        Catch ex As Exception
            ' Exceptions are only logged into Errors, so the ZKD amounts may be left partly
            ' adjusted.
            LogError(ex, Errors)
        End Try
    End Sub


    ''' <summary>
    ''' Runs only for sales documents whose type counts as billed in the balance statistics and that
    ''' carry at least one absolute discount. If another document of the same process already has
    ''' one, warning 4066 is appended and every set absolute-discount flag is cleared with its
    ''' discount value set to zero.
    ''' </summary>
    Private Sub CheckAbsolutrabatt(beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg)
        If beleg.Erfassungsart <> Erfassungsart.Vertrieb Then Return
        If beleg.Belegart.GleichgewichtsStatistikBerechnet And (beleg.HatAbsolutrabatt1 Or beleg.HatAbsolutrabatt2 Or beleg.HatAbsolutrabatt3) Then
            If absolutrabattExists(beleg.Erfassungsart, beleg.VorgangsHandleNew, beleg.Belegart.GleichgewichtsStatistikBerechnetWirkung, beleg.HandleNew) Then
                Errors.AppendWarning(4066, My.Resources.WarningAbsolutrabatt)
                If beleg.HatAbsolutrabatt1 Then
                    beleg.HatAbsolutrabatt1 = False
                    beleg.Rabatt1 = 0
                End If
                If beleg.HatAbsolutrabatt2 Then
                    beleg.HatAbsolutrabatt2 = False
                    beleg.Rabatt2 = 0
                End If
                If beleg.HatAbsolutrabatt3 Then
                    beleg.HatAbsolutrabatt3 = False
                    beleg.Rabatt3 = 0
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the current mandant has at least one other document (BelID differs from
    ''' ignoreBelID) in process vorID that also has an absolute discount, i.e. any of
    ''' RabattAbsolut1..3 equal to -1. That document's type must have a Gleichgewichtsstatistik
    ''' value in the list derived from the given effect. Table names come from the Erfassungsart.
    ''' </summary>
    Private Function absolutrabattExists(lErfassungsart As Erfassungsart, vorID As Integer, ggbErechnetWirkung As Short, ignoreBelID As Integer) As Boolean
        Dim _BelegArten As New Belegarten
        Dim _reader As IGenericRecordset

        Dim TableBelege As String = BelegeTable.Belege(lErfassungsart)
        Dim TableVorgaengeBelege As String = BelegeTable.BelegeVorgaenge(lErfassungsart)
        Dim TableBelegArten As String = BelegeTable.Belegarten(lErfassungsart)

        Dim ggKennzeichen As String = _BelegArten.RechnungsbelegeGleichgewichtsstatistik(Man,
            lErfassungsart,
            CType(ggbErechnetWirkung, GleichgewichtsstatistikWirkung))
        ' An empty list means no document type can match, so False is returned without querying;
        ' this also avoids an empty IN () clause.
        If String.IsNullOrEmpty(ggKennzeichen) Then Return False

        Dim sql As String = "SELECT " & TableBelege & ".BelID"
        sql = sql & " FROM " & TableBelege
        sql = sql & " INNER JOIN " & TableBelegArten & " ON (" & TableBelegArten & ".Kennzeichen = " & TableBelege & ".Belegkennzeichen)"
        sql = sql & " INNER JOIN " & TableVorgaengeBelege & " ON (" & TableBelege & ".BelID = " & TableVorgaengeBelege & ".BelID AND " & TableBelege & ".Mandant = " & TableVorgaengeBelege & ".Mandant)"
        sql = sql & " WHERE " & TableBelege & ".Mandant=" & CInt(Man.Id)
        sql = sql & " AND " & TableVorgaengeBelege & ".VorID = " & vorID

        sql = sql & " AND " & TableBelege & ".BelID <> " & ignoreBelID

        ' ggKennzeichen is inserted unchanged, so it must already be a comma-separated list of SQL
        ' values.
        sql = sql & " AND " & TableBelegArten & ".Gleichgewichtsstatistik IN (" & ggKennzeichen & ") "
        sql = sql & " AND (" & TableBelege & ".RabattAbsolut1 = -1 OR " & TableBelege & ".RabattAbsolut2 = -1 OR " & TableBelege & ".RabattAbsolut3 = -1) "
        _reader = Man.MainDevice.GenericConnection.OpenRecordset(sql)
        ' Only existence matters: any returned row makes the result True.
        Dim Value As Boolean = Not _reader.EOF
        _reader.Close()
        _reader.Dispose()
        Return Value
    End Function

    ''' <summary>
    ''' Numbers article positions whose number is still "0", using the document's own positions
    ''' (useReferenzbeleg False); other position types and already numbered positions are skipped.
    ''' Each new number is part of the collection when the next one is computed, so numbers 1, 2,
    ''' "0", "0" become 1, 2, 3, 4.
    ''' </summary>
    Private Sub refreshPosNumber(ByVal oBeleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg)
        For Each pos As BelegPosition In Beleg.Positionen
            If (Not pos.Positionstyp = Positionstyp.Artikel) Then Continue For

            If pos.Positionsnummer <> "0" Then Continue For

            pos.Positionsnummer = GetNextPosNumber(pos, False)
        Next
    End Sub

    ''' <summary>
    ''' For positions whose article release mode for the MDE document type is one of the two "not
    ''' released, insert into target by Vorgang/reference position" modes, MengeBasis is raised by
    ''' the open quantity of the linked process position. The position is then recalculated, and the
    ''' whole document is recalculated once at the end.
    ''' </summary>
    Private Sub addPositionenOhneFreigabe(ByVal beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg)
        Dim belArtHelper As New MdeBelegArtHelper
        ' Any Erfassungsart other than Einkauf reads the sales process-position table.
        Dim table As String = "KHKVKVorgaengePositionen"
        If beleg.Erfassungsart = Erfassungsart.Einkauf Then
            table = "KHKEKVorgaengePositionen"
        End If

        For Each pos As BelegPosition In beleg.Positionen
            Dim fModus As MdeEnum.MdeFreigabeModusArtikel = belArtHelper.FreigabeModusArtikel(pos.ArtikelItem(Man),
                                                                                              pos.AuspraegungsHandle,
                                                                                              MdeBelegarten.MdeBelegArt(Man, MdeBeleg.MdeBelegKennzeichen))
            If Not fModus = MdeEnum.MdeFreigabeModusArtikel.NichtFreigebenInZielbelegEinfuegenMengeByVorPos AndAlso
                    Not fModus = MdeEnum.MdeFreigabeModusArtikel.NichtFreigebenInZielbelegEinfuegenMengeByReferenzPos Then
                Continue For
            End If

            Dim openMengeSql As New StringBuilder
            openMengeSql.Append("SELECT GGBestellt, GGGeliefert, GGRetour")
            openMengeSql.AppendFormat(" FROM {0} WITH (ReadUnCommitted)", table)
            openMengeSql.Append(" WHERE Mandant = @Mandant")
            openMengeSql.Append("  AND VorPosID = @VorPosID")
            Dim cmd As IGenericCommand = Man.MainDevice.GenericConnection.CreateSqlStringCommand(openMengeSql.ToString(), True)
            cmd.AppendInParameter("Mandant", GetType(Short), CShort(Man.Id))
            cmd.AppendInParameter("VorPosID", GetType(Integer), pos.VorgangspositionsHandle)

            Try
                Using reader As IGenericReader = cmd.ExecuteReader()
                    While reader.Read()
                        ' Open quantity is ordered minus delivered plus returned, e.g. 10 ordered,
                        ' 7 delivered and 1 returned gives 4. The row is skipped when the
                        ' position's Menge already reaches the ordered quantity or nothing is
                        ' open.
                        Dim openMenge As Decimal = (reader.GetDecimal("GGBestellt") - reader.GetDecimal("GGGeliefert")) + reader.GetDecimal("GGRetour")
                        If pos.Menge >= reader.GetDecimal("GGBestellt") Then Continue While

                        If openMenge = 0 Then Continue While

                        ' Each matching row adds its own open quantity to MengeBasis.
                        pos.MengeBasis += openMenge
                    End While
                End Using
            Catch ex As Exception
                Throw
            End Try

            ' Reached for every position that passed the mode check, even when no quantity was
            ' added.
            pos.RefreshMenge()
            pos.Calculate()
        Next
        beleg.Calculate(False)
    End Sub

    ''' <summary>
    ''' Removes article positions with MengeBasis 0 into the delete collection. It walks from the
    ''' last index down so that removals don't shift the positions still to be visited.
    ''' </summary>
    Private Sub mRemoveEmptyPos(ByVal oBeleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg)
        Try
            Dim pos As BelegPosition
            Dim i As Integer
            Dim sql As String
            Dim tVorgang As String
            Dim lRemovePosWhenMengeNull As Boolean

            'leere Pos aus Vorgang löschen
            If oBeleg.Erfassungsart = Erfassungsart.Einkauf Then
                ' A mandant property per Erfassungsart decides whether zero-quantity positions are
                ' removed without further checks.
                If ConversionHelper.ToBoolean(Man.PropertyManager.GetValue(250200453)) = True Then
                    lRemovePosWhenMengeNull = True
                End If
            ElseIf oBeleg.Erfassungsart = Erfassungsart.Vertrieb Then
                If ConversionHelper.ToBoolean(Man.PropertyManager.GetValue(250200454)) = True Then
                    lRemovePosWhenMengeNull = True
                End If
            End If
            ' Without that setting, only document types that count delivered or returned
            ' quantities in the balance statistics go on; for all others nothing is removed.
            If Not lRemovePosWhenMengeNull Then
                Dim belArten As New Belegarten
                Dim belArt As Belegart = belArten.Belegart(Man, oBeleg.Erfassungsart, oBeleg.Kennzeichen)
                If Not (belArt.GleichgewichtsStatistikGeliefert Or belArt.GleichgewichtsStatistikRetour) Then
                    Return
                End If
            End If

            For i = oBeleg.Positionen.Count - 1 To 0 Step -1
                pos = oBeleg.Positionen.ItemByIndex(i)
                If pos.Positionstyp = Positionstyp.Artikel Then
                    If pos.MengeBasis = 0 Then
                        If lRemovePosWhenMengeNull = False Then
                            'wirklich löschen nur wenn der Vorgangspos mit MengeBasis=0 bereits über einen Beleg aktualisiert worden ist
                            sql = "(Mandant = " & Man.Id & ")"
                            sql = sql & " AND (BelID = " & Beleg.HandleReferenzbeleg & ")"
                            sql = sql & " AND (BelPosID = " & ConversionHelper.ToInt32(pos.UserDefinedProperty("USER_ReferenzBelPosID")) & ")"
                            sql = sql & " AND (MengeBasis = 0)"
                            If oBeleg.Erfassungsart = Erfassungsart.Einkauf Then
                                tVorgang = "KHKEKBelegePositionen"
                            Else
                                tVorgang = "KHKVKBelegePositionen"
                            End If
                            If Man.MainDevice.GenericConnection.Lookup.RowExists("BelPosID", tVorgang, sql) Then
                                ' The second check is that the process position is fulfilled:
                                ' either delivered minus returned reaches the ordered quantity
                                ' (e.g. 12 - 2 >= 10) or GGErfuellt is -1.
                                sql = "(Mandant = " & Man.Id & ")"
                                sql = sql & " AND (VorPosID = " & pos.VorgangspositionsHandle & ")"
                                sql = sql & " AND (((GGGeliefert - GGRetour) >= GGBestellt) OR (GGErfuellt = -1))"
                                If oBeleg.Erfassungsart = Erfassungsart.Einkauf Then
                                    tVorgang = "KHKEKVorgaengePositionen"
                                Else
                                    tVorgang = "KHKVKVorgaengePositionen"
                                End If

                                If Man.MainDevice.GenericConnection.Lookup.RowExists("VorPosID", tVorgang, sql) Then
                                    oBeleg.Positionen.RemoveAndAddToDeleteCollection(pos.CollectionKey)
                                End If
                            End If
                        Else
                            oBeleg.Positionen.RemoveAndAddToDeleteCollection(pos.CollectionKey)
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ' Errors are only logged, and positions removed before the exception stay removed.
            LogError(ex, Errors)
        End Try
    End Sub


    ''' <summary>
    ''' Runs only when the position has no process-position link and the MDE reference has no
    ''' reference document id. It looks in other documents of the same process (SaveStatus not 1)
    ''' whose type counts in the balance statistics for an unfulfilled process position with the
    ''' same article number and variant, and links the first hit.
    ''' </summary>
    Private Sub setVorgangsposition(ByVal pos As BelegPosition, mdePosRef As MdePositionReferenz)
        Dim rs As IGenericRecordset = Nothing
        Try
            If pos.VorgangspositionsHandle = 0 And mdePosRef.Parent.Parent.ReferenzBelId = 0 Then
                Dim sql As New System.Text.StringBuilder
                ' The $&$ marker in the table names is replaced below by EK or VK according to the
                ' Erfassungsart.
                sql.Append("SELECT DISTINCT TOP 1 ELBELOR$&$VorgaengePositionen.VorPosID")
                sql.Append(" FROM ELBELOR$&$Belege WITH (ReadUnCommitted)")
                sql.Append("  INNER JOIN ELBELOR$&$Belegarten WITH (ReadUnCommitted)")
                sql.Append("   ON ELBELOR$&$Belege.Belegkennzeichen = ELBELOR$&$Belegarten.Kennzeichen")
                sql.Append("  INNER JOIN ELBELOR$&$BelegePositionen WITH (ReadUnCommitted)")
                sql.Append("   ON ELBELOR$&$Belege.BelID = ELBELOR$&$BelegePositionen.BelID")
                sql.Append("   AND ELBELOR$&$Belege.Mandant = ELBELOR$&$BelegePositionen.Mandant")
                sql.Append("  INNER JOIN ELBELOR$&$VorgaengePositionen WITH (ReadUnCommitted)")
                sql.Append("   ON ELBELOR$&$BelegePositionen.VorPosID = ELBELOR$&$VorgaengePositionen.VorPosID")
                sql.Append("   AND ELBELOR$&$BelegePositionen.Mandant = ELBELOR$&$VorgaengePositionen.Mandant")
                sql.Append(" WHERE (ELBELOR$&$Belege.SaveStatus <> 1)")
                sql.AppendFormat("  AND ELBELOR$&$Belege.Mandant = {0}", Man.Id.ToString)
                sql.AppendFormat("  AND ELBELOR$&$BelegePositionen.BelID <> {0}", Beleg.Handle.ToString)
                ' The article number is quoted through SqlStrings.ToSqlString, while numeric
                ' values are inserted directly.
                sql.AppendFormat("  AND ELBELOR$&$BelegePositionen.Artikelnummer = {0}", SqlStrings.ToSqlString(pos.Artikelnummer))
                sql.AppendFormat("  AND ELBELOR$&$BelegePositionen.AuspraegungID = {0}", pos.AuspraegungsHandle.ToString)
                sql.AppendFormat("  AND ELBELOR$&$VorgaengePositionen.VorID = {0}", Beleg.VorgangsHandle)
                sql.Append("  AND ELBELOR$&$Belegarten.Gleichgewichtsstatistik <> 0")
                sql.Append("  AND ELBELOR$&$VorgaengePositionen.GGErfuellt = 0")
                ' For delivery types a position counts as open when ordered exceeds delivered, and
                ' for billing types when ordered exceeds billed; other types filter only on
                ' GGErfuellt = 0.
                If Beleg.Belegart.GleichgewichtsStatistikGeliefert Then
                    sql.Append("  AND ELBELOR$&$VorgaengePositionen.GGBestellt > ELBELOR$&$VorgaengePositionen.GGGeliefert")
                Else
                    If Beleg.Belegart.GleichgewichtsStatistikBerechnet Then
                        sql.Append("  AND ELBELOR$&$VorgaengePositionen.GGBestellt > ELBELOR$&$VorgaengePositionen.GGBerechnet")
                    End If
                End If

                If Beleg.Erfassungsart = Erfassungsart.Einkauf Then
                    sql.Replace("$&$", "EK")
                ElseIf Beleg.Erfassungsart = Erfassungsart.Vertrieb Then
                    sql.Replace("$&$", "VK")
                End If
                ' Query errors are swallowed here and leave the position unlinked, and the
                ' recordset is always released in Finally.
                Try
                    rs = Man.MainDevice.GenericConnection.OpenRecordset(sql.ToString)
                    If (Not rs.EOF = True And Not rs.BOF = True) Then
                        pos.SetVorgangspositionsReferenz(rs.GetInt32("VorPosID"))
                    End If
                Catch ex As Exception

                Finally
                    DisposeRecordset(rs)
                End Try
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' With a single reference, it copies the position's Menge and MengeBasis into it. It then
    ''' groups all references by depth (the first zero among ReferenzEbene2..5) and caps the running
    ''' sum of each group at pos.Menge. Example: Menge 5 and two level-0 references of 3 and 4 leave
    ''' 3 and 2.
    ''' </summary>
    Private Sub updateVorgangsReferenzen(pos As BelegPosition)
        Try
            If pos.VorgangspositionsReferenzen.Count > 0 Then
                If Not pos.HatMehrereVorgangspositionsReferenzen Then
                    For Each pVorgangsReferenz As BelegVorgangspositionsReferenz In pos.VorgangspositionsReferenzen
                        pVorgangsReferenz.Menge = pos.Menge
                        pVorgangsReferenz.MengeBasis = pos.MengeBasis
                    Next
                End If
                Dim position As Decimal = 0
                Dim posE1 As Decimal = 0
                Dim posE2 As Decimal = 0
                Dim posE3 As Decimal = 0
                Dim posE4 As Decimal = 0
                For Each pVorgangsReferenz As BelegVorgangspositionsReferenz In pos.VorgangspositionsReferenzen
                    If pVorgangsReferenz.ReferenzEbene2 = 0 Then
                        'E0 Position auf Ebene 0 soll aufgelöst werden
                        If position + pVorgangsReferenz.Menge > pos.Menge Then
                            pVorgangsReferenz.Menge = pos.Menge - position
                        End If
                        position += pVorgangsReferenz.Menge
                    ElseIf pVorgangsReferenz.ReferenzEbene3 = 0 Then
                        'E1 Position auf Ebene 1 soll aufgelöst werden
                        If posE1 + pVorgangsReferenz.Menge > pos.Menge Then
                            pVorgangsReferenz.Menge = pos.Menge - posE1
                        End If
                        posE1 += pVorgangsReferenz.Menge
                    ElseIf pVorgangsReferenz.ReferenzEbene4 = 0 Then
                        'E2 Position auf Ebene 2 soll aufgelöst werden
                        If posE2 + pVorgangsReferenz.Menge > pos.Menge Then
                            pVorgangsReferenz.Menge = pos.Menge - posE2
                        End If
                        posE2 += pVorgangsReferenz.Menge
                    ElseIf pVorgangsReferenz.ReferenzEbene5 = 0 Then
                        'E3 Position auf Ebene 3 soll aufgelöst werden
                        If posE3 + pVorgangsReferenz.Menge > pos.Menge Then
                            pVorgangsReferenz.Menge = pos.Menge - posE3
                        End If
                        posE3 += pVorgangsReferenz.Menge
                    ElseIf pVorgangsReferenz.ReferenzEbene5 <> 0 Then
                        'E4 Position auf Ebene 4 soll aufgelöst werden
                        If posE4 + pVorgangsReferenz.Menge > pos.Menge Then
                            pVorgangsReferenz.Menge = pos.Menge - posE4
                        End If
                        posE4 = posE4 + pVorgangsReferenz.Menge
                    End If
                Next
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The article price is refreshed only when it was not entered manually. It must also either
    ''' have no reference document position or have the per-Erfassungsart mandant setting, which
    ''' defaults to False, ask for repricing of referenced positions.
    ''' </summary>
    Private Sub updateEinzelpreis(pos As BelegPosition, mdePosRef As MdePositionReferenz)
        Try
            Dim neuInitEinzelpreis As Boolean = False
            If Not pos.IstEinzelpreisManuell Then
                If mdePosRef.ReferenzBelPosId = 0 Then
                    neuInitEinzelpreis = True
                Else
                    If Beleg.Belegart.Erfassungsart = Erfassungsart.Einkauf Then
                        If Man.PropertyManager.PropertiesAllUsers.GetBoolean(250200450, False) Then
                            neuInitEinzelpreis = True
                        End If
                    ElseIf Beleg.Belegart.Erfassungsart = Erfassungsart.Vertrieb Then
                        If Man.PropertyManager.PropertiesAllUsers.GetBoolean(250200451, False) Then
                            neuInitEinzelpreis = True
                        End If
                    End If
                End If
            End If

            If neuInitEinzelpreis And Not pos.IstEinzelpreisManuell Then
                pos.RefreshArtikelpreis()
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Sets the delivery date to the MDE document date and its DIN 1355 calendar week. This happens
    ''' only when the per-Erfassungsart setting equals 1 and the document type books stock or counts
    ''' delivered quantities; for purchases, returned quantities count as well.
    ''' </summary>
    Private Sub setLiefertermin(ByVal pos As BelegPosition)
        Try
            If pos Is Nothing Then Return
            Dim lBelegSpeziell As Short
            Dim lBelegSpeziellVK As Short
            Dim liefertermin As Boolean = False
            If Beleg.Belegart.Erfassungsart = Erfassungsart.Einkauf Then
                lBelegSpeziell = ConversionHelper.ToInt16(Man.PropertyManager.GetValue(250200427))
                If lBelegSpeziell = 1 And (Beleg.Belegart.GleichgewichtsStatistikGeliefert Or Beleg.Belegart.GleichgewichtsStatistikRetour Or Beleg.Belegart.Lagerbuchung) Then
                    liefertermin = True
                End If
            ElseIf Beleg.Belegart.Erfassungsart = Erfassungsart.Vertrieb Then
                lBelegSpeziellVK = ConversionHelper.ToInt16(Man.PropertyManager.GetValue(250200428))
                If lBelegSpeziellVK = 1 And (Beleg.Belegart.GleichgewichtsStatistikGeliefert Or Beleg.Belegart.Lagerbuchung) Then
                    liefertermin = True
                End If
            End If

            If liefertermin Then
                ' Converting to a short date string and back drops the time of day; both steps use
                ' the current culture.
                pos.Liefertermin = CType(Me.MdeBeleg.Belegdatum.ToShortDateString, System.DateTime)
                pos.Lieferwoche = CalendarWeekDIN1355.FromDate(pos.Liefertermin).ToInt32
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns the highest integer part of the existing position numbers plus one, e.g. "3", "4.1"
    ''' and "2" give "5". With useReferenzbeleg and a reference document, it reads the stored
    ''' positions of that document; otherwise it uses the positions of oPos's parent. Empty or
    ''' negative numbers count as 0.
    ''' </summary>
    Private Function GetNextPosNumber(ByVal oPos As BelegPosition, useReferenzbeleg As Boolean) As String
        Dim rs As IGenericRecordset = Nothing
        Try
            Dim nextPos As String = ""
            Dim maxPos As Integer = 0
            If oPos.Parent.HandleReferenzbeleg > 0 And useReferenzbeleg Then
                Dim where As String = String.Format("Mandant = {0} AND BelID = {1}", Man.Id, oPos.Parent.HandleReferenzbeleg)
                Dim sql As String
                If oPos.Parent.Erfassungsart = Erfassungsart.Einkauf Then
                    sql = String.Format("SELECT Position FROM KHKEKBelegePositionen WHERE {0}", where)
                Else
                    sql = String.Format("SELECT Position FROM KHKVKBelegePositionen WHERE {0}", where)
                End If
                rs = Man.MainDevice.GenericConnection.OpenRecordset(sql)
                While Not rs.BOF And Not rs.EOF
                    Dim idx As Integer = 0
                    Dim mp As Integer = 0
                    Dim sPos As String = ConversionHelper.ToString(rs("Position"))
                    If Not String.IsNullOrEmpty(sPos) Then
                        ' Only the part before the first dot counts, so sub-numbers such as "4.2"
                        ' count as 4.
                        idx = sPos.IndexOf(".")
                        If idx > -1 Then
                            sPos = sPos.Substring(0, idx)
                        End If
                        mp = ConversionHelper.ToInt32(sPos)
                        If mp < 0 Then mp = 0
                    End If
                    If mp > maxPos Then maxPos = mp
                    rs.MoveNext()
                End While
                rs.Close()
                rs.Dispose()
            Else
                For Each p As BelegPosition In oPos.Parent.Positionen
                    Dim idx As Integer = 0
                    Dim mp As Integer = 0
                    Dim sPos As String = ConversionHelper.ToString(p.Positionsnummer)
                    If Not String.IsNullOrEmpty(sPos) Then
                        idx = sPos.IndexOf(".")
                        If idx > -1 Then
                            sPos = sPos.Substring(0, idx)
                        End If
                        mp = ConversionHelper.ToInt32(sPos)
                        If mp < 0 Then mp = 0
                    End If
                    If mp > maxPos Then maxPos = mp
                Next
            End If
            ' The integer is turned into text by implicit conversion; if the maximum is 0, the
            ' document's own numbering is used instead.
            If maxPos > 0 Then nextPos = (maxPos + 1)
            If String.IsNullOrEmpty(nextPos) Then
                nextPos = Beleg.GetNextPositionnumber(Positionstyp.Artikel, oPos.Reihenfolge)
            End If
            Return nextPos
        Catch ex As Exception
            ' The recordset is released here only on error, and an empty string is returned after
            ' logging.
            DisposeRecordset(rs)
            LogError(ex, Errors)
            Return String.Empty
        End Try
    End Function

End Class
