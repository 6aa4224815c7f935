' Assigns a framework contract (Rahmenvertrag) to a document position automatically when exactly
' one matching contract exists. The public Sub first calls the private lookup, which builds one
' SQL query over ELBELORRahmenvertrag, filtered by mandant, account eligibility, article, variant,
' delivery date and contract type. The lookup reports a chosen handle, a match count and
' found/ended/out-of-period flags through ByRef parameters. The Sub then decides whether the
' position is considered at all and checks the open contract quantity. It either validates and
' assigns the contract or leaves warnings and a manual-selection request on
' belegPosition.DataServiceTransfer.
Imports belnetor.Sage100.Integration.Data
Imports belnetor.Sage100.Integration.Logging
Imports belnetor.[Shared].Data.Data
Imports Renlarex.Core.Tools
Imports Renlarex.Core.Tools.SqlStrings
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.Tools

Public Class RahmenvertragsHelper

    ''' <summary>
    ''' Returns nothing, so every outcome is written to belegPosition:
    ''' DataServiceTransfer.RahmenvertragMoeglich is always set, RahmenvertragFehler carries
    ''' warnings or lookup errors, and ZeigeRAVAuswahl requests manual selection. When assignment
    ''' succeeds, the position itself is changed by RahmenvertragValidateAndZuordnung and Calculate.
    ''' </summary>
    Public Shared Sub RahmenvertragZuordnungAutomatisch(
        mandant As Mandant,
        beleg As Beleg,
        belegPosition As BelegPosition)
        ' wie Renlarex
        Dim fehlertext As String = String.Empty
        Dim offeneMenge As Decimal
        Dim rahmenAuswahlverfahren As RahmenvertragAuswahlverfahren
        Dim zuordnungOK As Boolean
        Dim mehrereRArraysVorhanden As Boolean = False
        Dim zusatzFehlertext As String = String.Empty
        Dim zubehoerzeile As Boolean = False
        Dim stuecklistenverweis As Boolean = False
        Dim zuordnungErmitteln As Boolean
        Dim rahmenvertragGueltig As Boolean = False
        Dim keineZuordnungBeendet As Boolean = False
        Dim keineZuordnungZeitraum As Boolean = False
        Dim sofortige_zuordnung_zulaessig As Boolean = False
        Dim rahemnBestellMengeisLoad As Decimal = 0
        Dim rahmenBestellMenge As Decimal = 0
        Dim alleOffenenMengenGleich As Boolean = False
        Dim zugeordnetesRahmenvertragsHandle As Integer
        Dim anzahlGefundeneRahmenvertraege As Integer

        ' The lookup does not set the count when the account or article is missing, so these
        ' starting zeros are what the checks below see in that case.
        zugeordnetesRahmenvertragsHandle = 0
        anzahlGefundeneRahmenvertraege = 0
        rahmenAuswahlverfahren = 0

        sofortige_zuordnung_zulaessig = HatMoeglicheRAVAutomatisch(
            mandant,
            beleg,
            belegPosition,
            zugeordnetesRahmenvertragsHandle,
            anzahlGefundeneRahmenvertraege,
            rahmenvertragGueltig,
            keineZuordnungBeendet,
            keineZuordnungZeitraum,
            fehlertext)

        ' A lookup exception text is stored here first and can be overwritten by the messages
        ' written further down.
        If fehlertext <> String.Empty Then
            belegPosition.DataServiceTransfer.RahmenvertragFehler = fehlertext
        End If

        ' This flag only says whether a valid (in-period, not ended) contract was found; fallback
        ' matches on ended or out-of-period contracts leave it False.
        belegPosition.DataServiceTransfer.RahmenvertragMoeglich = rahmenvertragGueltig

        ' entspricht cDataService.RahmenvertragZuweisen
        ' verkürzt auf eine Rahmeneintragssuche

        If beleg.Erfassungsart = Erfassungsart.Verkauf Then
            ' Only sales documents classify the line. IsTrue with 16 decides whether it is an
            ' accessory line. A non-accessory line that has a positive VKUrsprungsHandle or
            ' VKZubehoerHandle counts as a parts-list reference.
            zubehoerzeile = BitOperations.IsTrue(belegPosition.VKZubehoerKennung, 16)
            If zubehoerzeile = False Then
                stuecklistenverweis = belegPosition.VKUrsprungsHandle > 0 Or belegPosition.VKZubehoerHandle > 0
            End If
        End If

        ' 3. Bestellung und 2. Teillieferung und 1. Teilnachlieferung und 1. Teilauftrag nicht beachten
        zuordnungErmitteln =
        ((beleg.Erfassungsart = Erfassungsart.Einkauf) OrElse zubehoerzeile OrElse Not stuecklistenverweis) _
        AndAlso (belegPosition.PosMerkmalTemp <> PosMerkmalTemp.Erste_Teilrechnung)

        ' Purchase positions are always considered. Sales positions are considered when they are
        ' accessory lines or carry no reference handle, and never when they are a first partial
        ' invoice. Example: a non-accessory sales line with VKUrsprungsHandle = 5 is skipped, so
        ' only the flags set above remain.
        If zuordnungErmitteln Then
            ' jetzt prüfen
            If anzahlGefundeneRahmenvertraege > 0 Then
                ' The lookup stops counting at two, so any count above 1 means "at least two".
                ' Automatic assignment needs exactly one match, the all-current selection
                ' procedure and a positive handle.
                If anzahlGefundeneRahmenvertraege = 1 _
                AndAlso rahmenAuswahlverfahren = RahmenvertragAuswahlverfahren.Alle_Aktuellen_Rahmenvertraege _
                AndAlso zugeordnetesRahmenvertragsHandle > 0 Then
                    fehlertext = String.Empty
                    zuordnungOK = True

                    ' The open-quantity check only runs for a positive base quantity. Zero or
                    ' negative quantities go straight to validation with zuordnungOK still True.
                    If belegPosition.MengeBasis > 0 Then
                        ' The loaded base quantity is passed only for a document type whose
                        ' ordered statistic has a positive effect, and only if the position is
                        ' already stored (Handle > 0) with a positive loaded quantity. Otherwise 0
                        ' is passed.
                        If belegPosition.Parent.Belegart.GleichgewichtsStatistikBestellt _
                   AndAlso belegPosition.Parent.Belegart.GleichgewichtsStatistikBestelltWirkung > 0 _
                   AndAlso belegPosition.Handle > 0 _
                   AndAlso belegPosition.MengeBasisLoad > 0 Then
                            rahemnBestellMengeisLoad = belegPosition.MengeBasisLoad
                        End If

                        ' Geliefert Menge abzuziehen, wenn kein Bestellbezug
                        If belegPosition.Parent.Belegart.GleichgewichtsStatistikGeliefert _
                AndAlso belegPosition.Parent.Belegart.GleichgewichtsStatistikGeliefertWirkung > 0 Then
                            ' wird später auch erzeugen, so dass Bestellung nur erzeugt wird wenn Lferung schon vorhanden
                            alleOffenenMengenGleich = Not belegPosition.Parent.Belegart.GleichgewichtsStatistikBestellt

                            ' oder Geliefert Menge abzuziehen, wenn Bestellbezug. Bei Lieferbezug hier immer 0
                            ' Bestellerstellung von kunde wird später nicht vorgenommen, da vorher immer erst Lieferung notwendig
                            If belegPosition.Handle > 0 _
                    AndAlso belegPosition.MengeBasisLoad > 0 Then
                                ' rahmenBestellMenge follows the same stored-position rule, but
                                ' under the delivered statistic. alleOffenenMengenGleich is True
                                ' only when the delivered statistic applies and the ordered one
                                ' does not.
                                rahmenBestellMenge = belegPosition.MengeBasisLoad
                            End If

                        End If

                        ' The open base quantity of the chosen contract is computed from these
                        ' inputs and the capture type. mehrereRArraysVorhanden is passed along and
                        ' then decides whether the overbooking check below applies.
                        offeneMenge = RahmenvertragHelper.GetRAVOffeneMengeBasis2(
                   mandant,
                   zugeordnetesRahmenvertragsHandle,
                   beleg.Erfassungsart,
                   rahemnBestellMengeisLoad,
                   rahmenBestellMenge,
                   alleOffenenMengenGleich,
                    mehrereRArraysVorhanden)

                        'Ist die Angegebene Menge größer als die Offene Menge, soll
                        'man nicht mehr automatisch zugeordnet Werden.
                        If (Not mehrereRArraysVorhanden And offeneMenge < belegPosition.MengeBasis) Then
                            ' Overbooking blocks automatic assignment. Example: open quantity 10
                            ' and MengeBasis 12 gives this warning with article number and
                            ' contract handle, and no validation call is made.
                            zuordnungOK = False
                            fehlertext = String.Format(My.Resources.Resources.WarningRAVUeberbuchung, belegPosition.Artikelnummer, zugeordnetesRahmenvertragsHandle)
                        End If
                    End If
                    If zuordnungOK Then
                        ' Rahmenvertrag hunzuweisen und damit Preis und weitere Zuordnungsdaten abzuholen
                        ' Warning in Flag zurueckgeliefert
                        zuordnungOK = belegPosition.RahmenvertragValidateAndZuordnung(zugeordnetesRahmenvertragsHandle, True, fehlertext)

                    End If
                    If zuordnungOK Then
                        'Info: Also Menge und Preise etc. schoon neu rechnen, da dieser Rahmen eventuell jetz ein
                        'anderer ist als der Vorherige?
                        belegPosition.Calculate()

                        If zusatzFehlertext <> Nothing Then
                            fehlertext = fehlertext & vbCrLf & zusatzFehlertext
                        End If
                        ' An accessory line that still has no contract position and a zero base
                        ' quantity gets an extra warning line appended.
                        If belegPosition.RahmenvertragPositionsHandle = 0 And belegPosition.MengeBasis = 0 And zubehoerzeile Then
                            fehlertext = fehlertext & vbCrLf & String.Format(My.Resources.Resources.WarningRAVOhneMenge, belegPosition.Artikelnummer)
                        End If
                        If fehlertext <> String.Empty Then
                            belegPosition.DataServiceTransfer.RahmenvertragFehler = fehlertext
                        End If
                    Else
                        zuordnungOK = False
                    End If
                    ' On failure the text is written even when empty, replacing any lookup error
                    ' stored earlier.
                    If zuordnungOK = False Then
                        belegPosition.DataServiceTransfer.RahmenvertragFehler = fehlertext
                    End If
                ElseIf (anzahlGefundeneRahmenvertraege > 1 AndAlso rahmenAuswahlverfahren = RahmenvertragAuswahlverfahren.Alle_Aktuellen_Rahmenvertraege) _
            OrElse rahmenAuswahlverfahren = RahmenvertragAuswahlverfahren.Manuelle_Zuordnung Then
                    ' Anzeigen der RV-Zuordnung und manuelle auswahl
                    belegPosition.DataServiceTransfer.ZeigeRAVAuswahl = True

                    ' Rahmenvertragsstorno
                    belegPosition.GARRITIXProperties.StringValues("abaInfoRahmenvertrag") = "Rahmenverträge vorhanden aber keine eindeutige Zuordnung möglich"

                Else
                    ' Reached for any other combination. Examples are exactly one match under
                    ' another selection procedure, or a count above zero with handle 0. The
                    ' manual-assignment warning names the article and handle.
                    belegPosition.DataServiceTransfer.RahmenvertragFehler = String.Format(My.Resources.Resources.WarningRAVManuell, belegPosition.Artikelnummer,
                                                                       zugeordnetesRahmenvertragsHandle)
                End If

            Else
                ' With no valid match, the lookup sets at most one of these flags. Its fallback
                ' handle is then the one named in the message. Example: only an ended contract
                ' with ID 7 is found, so the count stays 0 and the ended warning names 7.
                If keineZuordnungBeendet Then
                    ' alle beendet und kein anderer offener vorhanden
                    belegPosition.DataServiceTransfer.RahmenvertragFehler = String.Format(My.Resources.Resources.WarningRAVBeendet, belegPosition.Artikelnummer, zugeordnetesRahmenvertragsHandle)
                ElseIf keineZuordnungZeitraum Then
                    belegPosition.DataServiceTransfer.RahmenvertragFehler = String.Format(My.Resources.Resources.WarningRAVZeitraum, belegPosition.Artikelnummer, zugeordnetesRahmenvertragsHandle)  ' nicht im Zeitraum
                End If

            End If
        End If
    End Sub


    ''' <summary> Ermitteln ob automatische Rahmenvertragszuordnung möglich ist </summary>
    Private Shared Function HatMoeglicheRAVAutomatisch(mandant As Mandant, beleg As Beleg, belegPosition As BelegPosition, ByRef rahmenvertragsHandle As Integer, ByRef anzahlRahmenvertraegeGefunden As Integer, ByRef ravGueltigExist As Boolean, ByRef ravBeendetExist As Boolean, ByRef ravAndererZeitraumExist As Boolean, ByRef fehler As String) As Boolean

        ' Returns True when a valid contract, an ended fallback or an out-of-period fallback was
        ' found, in that priority. The handle, count and flags are returned ByRef, and fehler is
        ' only written on an exception.
        Dim rs As IGenericRecordset
        Dim sql As String
        Dim besteht As Boolean
        Dim datumPruefen As Boolean
        Dim ravStart As DateTime
        Dim ravEnde As DateTime
        Dim ravBeendet As Boolean
        Dim typ As Integer
        Dim altHandleBeendet As Integer
        Dim altHandleNichtImZeitraum As Integer


        Try
            altHandleBeendet = 0
            altHandleNichtImZeitraum = 0

            ' All values are concatenated into the SQL text. Text values go through ToSqlString
            ' and numeric ids are appended directly. Aktiv = -1 keeps only active contracts.
            sql = "SELECT ID, Vertragsbeginn, Vertragsende, IstBeendet FROM ELBELORRahmenvertrag " &
            " WHERE Aktiv=-1 AND Mandant = " & mandant.Id

            besteht = True

            ' Without an account no query runs: besteht becomes False and the outputs are cleared
            ' below.
            If beleg.A0Konto <> Nothing Then
                ' If the detail table exists, contract eligibility is evaluated. Otherwise only
                ' contracts whose Kto equals the document account match.
                If belnetor.Sage100.Integration.Data.DataSchemaHelper.ObjectExists(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), "abaRahmenvertragKtoDetails") Then

                    'Fall 1: abaRahmenvertragKtoDetails existiert
                    sql = sql & " AND ("

                    'Fall 1a: Bezugsberechtigung = leer
                    sql = sql & "     ((ISNULL($RAV_BEZUG$, 0) = 0) AND (Kto = $Konto$))"

                    'Fall 1b: Bezugsberechtigung = Rechnungsempfänger
                    sql = sql & " OR "
                    ' Eligibility 0 or NULL matches the document account, and 1 matches the
                    ' invoice party chosen below.
                    sql = sql & "     ((ISNULL($RAV_BEZUG$, 0) = 1) AND (Kto = $RechnungsEmpfaenger$))"

                    'Fall 1c: Bezugsberechtigung = Kontoliste
                    sql = sql & " OR "
                    ' Eligibility 2 matches the document account or any active detail row in which
                    ' each of Kto, KtoGruppe and Vertreter is either NULL (any value) or equal to
                    ' the document's value. Example: a row with only KtoGruppe = 'A' matches every
                    ' document whose account group is 'A'.
                    sql = sql & "     ((ISNULL($RAV_BEZUG$, 0) = 2) "
                    sql = sql & "     AND (Kto = $Konto$ OR EXISTS (SELECT 1 FROM abaRahmenvertragKtoDetails WITH (ReadUnCommitted)"
                    sql = sql & "                 WHERE abaRahmenvertragKtoDetails.Mandant = ELBELORRahmenvertrag.Mandant"
                    sql = sql & "                  AND abaRahmenvertragKtoDetails.RahmenvertragsID = ELBELORRahmenvertrag.ID"
                    sql = sql & "                  AND abaRahmenvertragKtoDetails.Aktiv = -1"
                    sql = sql & "                  AND isnull(abaRahmenvertragKtoDetails.Kto, isnull($Konto$, '')) = isnull($Konto$, '')"
                    sql = sql & "                  AND isnull(abaRahmenvertragKtoDetails.KtoGruppe, isnull($KontoGruppe$, '')) = isnull($KontoGruppe$, '')"
                    sql = sql & "                  AND isnull(abaRahmenvertragKtoDetails.Vertreter, isnull($Vertreter$, '')) = isnull($Vertreter$, '')"
                    sql = sql & "                )"
                    sql = sql & "         )"
                    sql = sql & "     )"

                    'Fall 1: Schluss
                    sql = sql & " )"


                    ' Placeholders are filled after the text is complete. Replace affects every
                    ' occurrence, so $Konto$ is substituted in all four places. $RAV_BEZUG$
                    ' becomes a column reference, not a literal.
                    sql = sql.Replace("$RAV_BEZUG$", "ELBELORRahmenvertrag.USER_Bezugsberechtigung")
                    sql = sql.Replace("$Konto$", ToSqlString(beleg.A0Konto))
                    sql = sql.Replace("$KontoGruppe$", ToSqlString(beleg.Kontogruppe))
                    sql = sql.Replace("$Vertreter$", ToSqlString(beleg.VKVertreter))

                    ' Purchase documents compare against the invoicing supplier, and sales
                    ' documents against the invoice recipient.
                    If beleg.Erfassungsart = Erfassungsart.Einkauf Then
                        sql = sql.Replace("$RechnungsEmpfaenger$", ToSqlString(beleg.EKRechnungsersteller))
                    Else
                        sql = sql.Replace("$RechnungsEmpfaenger$", ToSqlString(beleg.VKRechnungsempfaenger))
                    End If
                Else
                    'Fall 2: abaRahmenvertragKtoDetails existiert nicht
                    sql = sql & " AND Kto=" & ToSqlString(beleg.A0Konto)


                End If

            Else
                besteht = False
            End If

            ' The article number is required too, and the variant id is always appended alongside
            ' it.
            If belegPosition.Artikelnummer <> Nothing Then
                sql = sql & " AND Artikelnummer=" & ToSqlString(belegPosition.Artikelnummer) & " AND AuspraegungId=" & belegPosition.AuspraegungsHandle
            Else
                besteht = False
            End If

            If besteht = False Then
                ravGueltigExist = False
                ravBeendetExist = False
                ravAndererZeitraumExist = False
                rahmenvertragsHandle = 0
            Else
                besteht = False
                anzahlRahmenvertraegeGefunden = 0

                ' Without a valid delivery date no date filter is added. With one, ended contracts
                ' must cover the date, while non-ended ones pass regardless of their period.
                If DateTimeHelper.IsValidDate(belegPosition.Liefertermin) Then
                    'Datumsprüfung erfolgt nur, wenn auch Datum in BP vorhanden
                    datumPruefen = True

                    sql = sql & " AND ((Vertragsbeginn<=" & DateTimeHelper.DateToAdo(belegPosition.Liefertermin) & " AND Vertragsende>=" & DateTimeHelper.DateToAdo(belegPosition.Liefertermin) & ") OR (IstBeendet=0))"
                End If

                ' Contract type is derived from the capture type, so purchase and sales contracts
                ' never mix.
                sql = sql & " AND Typ=" & ToSqlString(RahmenvertragHelper.ErfassungsArtToTyp(beleg.Erfassungsart))

                'Sortierung wichtig bei mehreren unbeendeten RAV
                sql = sql & " ORDER BY Id DESC"

                ' Because of ORDER BY Id DESC, the first row of each kind seen below is the one
                ' with the highest ID.
                rs = mandant.MainDevice.GenericConnection.OpenRecordset(sql, False)
                Try

                    If rs.EOF Then
                        ravGueltigExist = False
                        ravBeendetExist = False
                        ravAndererZeitraumExist = False
                        besteht = False
                        rahmenvertragsHandle = 0
                    Else

                        ' Reading ends at end of data or after two valid matches, so the count is
                        ' 0, 1 or 2.
                        While rs.EOF = False And anzahlRahmenvertraegeGefunden < 2
                            'CAVEAAT: Entgegen der Logik der GetRahmenvertrag wird hier nur nach dem Gültigen gesucht,
                            'abgelhen davon erfolgt die Zuordnung bei nur einem vorhandenem unbeendeten Zeitraum auch
                            'wenn er sich anderem Zeitraum befindet, auch das wird hier nicht unterstützt (hier wird nur auf AndererZeitraum
                            'geprüft. GetRahmenvertrag wiederum prüft nur auf Gültigkeit und Beendetheit.
                            'Führt dazu, das bei 2 RAV, beendet und nicht im Zeitraum, GetRahmen dann einen beendeten nimmt, aber hier im Erstellungsdialog
                            'diese Rahmmen als nicht gefunden gelten
                            typ = rs.GetInt32("ID")
                            ravStart = rs.GetDateTime("Vertragsbeginn")
                            ravEnde = rs.GetDateTime("Vertragsende")
                            ravBeendet = rs.GetDBBoolean("IstBeendet")

                            'Wenn nicht gefunden und beendet gefunden, dann wird bei Bestellung beendeter Rahmen Zugeordnet
                            If ravBeendet = True And altHandleBeendet = 0 Then
                                altHandleBeendet = typ
                                'Wenn nicht gefunden und nicht im Zeitraum, dann wird bei Bestellung Rahmen ausserhalb des Zeitraums Zugeordnet
                            ElseIf ravBeendet = False And datumPruefen = True Then
                                'Zuordnung wenn Liefertermin zwischen Vertragsbeginn und Vertragsende
                                If (belegPosition.Liefertermin <= ravEnde And belegPosition.Liefertermin >= ravStart) Then
                                    anzahlRahmenvertraegeGefunden = anzahlRahmenvertraegeGefunden + 1
                                    ravGueltigExist = True

                                    ' Only the first valid row sets the handle. A second one just
                                    ' raises the count to 2, which the caller treats as ambiguous.
                                    If anzahlRahmenvertraegeGefunden = 1 Then
                                        rahmenvertragsHandle = typ
                                    End If

                                    'Nicht Beliefertermin  im Zeitraum
                                Else
                                    If altHandleNichtImZeitraum = 0 Then
                                        altHandleNichtImZeitraum = typ
                                    End If
                                End If
                            End If
                            rs.MoveNext()
                        End While


                        ' Fallback cases leave the count at 0 and set only their own flag, so the
                        ' caller shows the ended or period warning with that handle.
                        If ravGueltigExist Then
                            ravBeendetExist = False
                            ravAndererZeitraumExist = False

                            besteht = True
                            'ZuordHandle ist schon vorher gesetzt
                        ElseIf altHandleBeendet > 0 Then

                            'wenn nicht der erste, der passt
                            rahmenvertragsHandle = altHandleBeendet
                            ravBeendetExist = True

                            'Bestellung nur bei Anzahl = 1
                            besteht = True

                        ElseIf altHandleNichtImZeitraum > 0 Then
                            'wenn nicht der erste, der passt
                            rahmenvertragsHandle = altHandleNichtImZeitraum
                            ravAndererZeitraumExist = True
                            besteht = True

                        End If
                    End If
                Finally
                    ' The recordset is disposed even when reading throws, before the outer Catch
                    ' runs.
                    If rs IsNot Nothing Then
                        rs.Dispose()
                    End If
                End Try

            End If

            ' On the missing-input path besteht is False and the count keeps whatever value the
            ' caller passed in.
            Return besteht
        Catch ex As Exception
            ' Any failure is logged and returns False, with an inner message joined by "||".
            ' ByRef outputs are reset so no partial lookup is used.
            TraceLog.LogException(ex)
            rahmenvertragsHandle = 0
            anzahlRahmenvertraegeGefunden = 0
            ravGueltigExist = False
            ravBeendetExist = False
            ravAndererZeitraumExist = False
            fehler = ex.Message
            If ex.InnerException IsNot Nothing AndAlso Not String.IsNullOrEmpty(ex.InnerException.Message) Then
                fehler = fehler & "||" & ex.InnerException.Message
            End If

            Return False
        End Try
    End Function


End Class
