' Recomputes the actual figures of a production order from its stored feedback rows in
' ELBELORPpsRueckmeldungen and writes them back to the order header, its positions, the feedback
' row itself and tool counters. The order and position handles, the client in _mandant and the
' current feedback values (RueckmeldungTyp, Menge, EinzelpreisIst, IstEnde and others) are class
' state that every routine reads and several write. FaBelegStartUpdate sets the header start,
' FaPositionUpdate sums one position by feedback type, and FaKopfEndeUpdate sums type 6 rows into
' the header and then redoes final costing. The remaining routines clear dispo and resource
' booking rows, price the current feedback, walk a recordset backwards, and reverse tool counters.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.Core
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps.Tool
Imports Renlarex.OfficeLine.Pps.Kalender
Imports Renlarex.OfficeLine.Pps.SernrZuordnung
Imports Renlarex.OfficeLine.Pps.WawiFct
Imports Renlarex.OfficeLine.Wawi.Basic


Partial Public Class Rueckmeldung
#Region "private Instanzvariablen"
#End Region

#Region "Methoden"

    ''' <summary>
    ''' Takes the earliest start over all feedback rows of the order, across every position, status
    ''' and batch. If one exists the header is marked begun with that start; otherwise the begun
    ''' flag is cleared and the start is set to NULL.
    ''' </summary>
    Private Sub FaBelegStartUpdate()
        Dim sql As String

        'datum Start ermitteln
        sql = "SELECT min(DatumZeitStart) as DatumZeitStart " _
            & "FROM ELBELORPpsRueckmeldungen " _
            & "WHERE Mandant = " & _mandant.Id _
            & " AND BelID = " & BelegHandle

        Using reader As IGenericReader = _mandant.MainDevice.GenericConnection.ExecuteReader(sql)
            ' The result is not checked because an aggregate without GROUP BY returns exactly one
            ' row even when nothing matches. In that case the value is NULL and the Else branch
            ' runs.
            reader.Read()
            ' The update is built and run while the reader is still open. Only the two Ist columns
            ' of the header row selected by client and order are written.
            Dim cmd As IGenericCommand = _mandant.MainDevice.GenericConnection.CreateSqlStringCommand("UPDATE ELBELORPpsFaBelege SET IstBegonnen = @istBegonnen, IstStarttermin = @istStarttermin WHERE Mandant = @mandantId AND BelID = @belegId")
            With cmd
                If reader.GetNullableDateTime("DatumZeitStart").HasValue Then
                    cmd.AppendInParameter("istBegonnen", GetType(Short), ConversionHelper.ToDBBoolean(True))
                    cmd.AppendInParameter("istStarttermin", GetType(DateTime), reader.GetDateTime("DatumZeitStart"))
                Else
                    cmd.AppendInParameter("istBegonnen", GetType(Short), ConversionHelper.ToDBBoolean(False))
                    cmd.AppendInParameter("istStarttermin", GetType(DateTime), DBNull.Value)
                End If
                cmd.AppendInParameter("mandantId", GetType(Short), _mandant.Id)
                cmd.AppendInParameter("belegId", GetType(Integer), BelegHandle)
            End With
            cmd.ExecuteNonQuery()
        End Using


    End Sub

    ''' <summary>
    ''' Sums all feedback rows of the current position and writes the totals into the active
    ''' position row. Which columns are summed and written depends on RueckmeldungTyp, and the end
    ''' date decides whether the position's resource booking is removed.
    ''' </summary>
    Private Sub FaPositionUpdate()
        Dim cmd As IGenericCommand

        Dim sql As New Text.StringBuilder(800)


        ' A position handle of 0 means no position is selected, so nothing is read or written.
        If BelegPositionsHandle = 0 Then Return

        With sql
            'datum Start ermitteln

            Const belaFeld As String = "BelPosID, DatumZeitStart, DatumZeitEnde, Menge, " _
                                & "IstGesamtpreis, MengeGut, IstRuesten, IstApkostenRuestenGes, IstLokostenRuestenGes, " _
                                & "IstApkostenBetriebGes, IstLokostenBetriebGes, Arbeitsplatznummer, Mitarbeiternummer, " _
                                & "IstEnde, Status, BatchID"
            Dim bela_Where = " WHERE Mandant = " & _mandant.Id _
                       & " AND BelID = " & BelegHandle _
                       & " AND BelPosID = " & BelegPositionsHandle

            Dim sSql = "SELECT " & belaFeld & " FROM ELBELORPpsRueckmeldungen" & bela_Where & " ORDER BY DatumZeitStart"
            ' bende becomes True as soon as any counted, non-setup row of type 1 or 4 carries
            ' IstEnde. It selects the end date written below and triggers RessourcenbelegungClear.
            Dim bende As Boolean
            Dim min As Decimal
            Dim dauer As Decimal
            Dim datumStart As DateTime
            Dim datumEnde As DateTime
            Dim mengeIst As Decimal
            Dim pruefen As Boolean
            Dim pausenabzug As Boolean
            Dim gesamtpreisIst As Decimal
            ' These four cost totals are filled only for type 1, split by the setup flag of each
            ' row.
            Dim rmEinAPKostenRuesten As Decimal
            Dim rmEinLOKostenRuesten As Decimal
            Dim rmEinAPKostenBetrieb As Decimal
            Dim rmEinLOKostenBetrieb As Decimal
            ' Hour totals for setup and running time; they are filled only for types 1 and 4.
            Dim rmgGesamtZeitRuesten As Decimal
            Dim rmGesamtZeitBetrieb As Decimal

            Using rsBela As IGenericRecordset = _mandant.MainDevice.GenericConnection.OpenRecordset(sSql)
                ' Rows are ordered by DatumZeitStart, so for types 1 and 4 the first counted row
                ' with a start date gives the earliest start. For other types datumStart keeps its default.
                While Not rsBela.EOF
                    'Rueckmeldungstyp ermitteln
                    If rsBela.GetInt16("Status") = 0 AndAlso rsBela.GetInt32("BatchID") = 0 Then
                        ' Only rows with Status 0 and BatchID 0 count. Any other row is still read
                        ' but adds nothing to quantities, prices, times, start or end.
                        pruefen = True
                    Else
                        pruefen = False
                    End If

                    ' Types 2, 4 and 8 sum Menge, while 1 and 7 sum MengeGut. Type 1 sums split
                    ' costs instead of IstGesamtpreis. Any other type leaves every total at zero.
                    ' For example, two counted type 2 rows with Menge 3 and 5 and prices 10 and 20
                    ' give mengeIst 8 and gesamtpreisIst 30.
                    Select Case RueckmeldungTyp
                        Case 2
                            If pruefen = True Then
                                mengeIst = mengeIst + rsBela.GetDecimal("Menge")
                                gesamtpreisIst = gesamtpreisIst + rsBela.GetDecimal("IstGesamtpreis")
                            End If
                        Case 7
                            If pruefen = True Then
                                mengeIst = mengeIst + rsBela.GetDecimal("Mengegut")
                                gesamtpreisIst = gesamtpreisIst + rsBela.GetDecimal("IstGesamtpreis")
                            End If
                        Case 1
                            If pruefen = True Then
                                mengeIst = mengeIst + rsBela.GetDecimal("Mengegut")
                                ' Setup rows add to the Ruesten costs and all other rows to the
                                ' Betrieb costs; a row never adds to both.
                                If rsBela.GetDBBoolean("IstRuesten") Then
                                    rmEinAPKostenRuesten = rmEinAPKostenRuesten + rsBela.GetDecimal("IstApkostenRuestenGes")
                                    rmEinLOKostenRuesten = rmEinLOKostenRuesten + rsBela.GetDecimal("IstLokostenRuestenGes")
                                Else
                                    rmEinAPKostenBetrieb = rmEinAPKostenBetrieb + rsBela.GetDecimal("IstApkostenBetriebGes")
                                    rmEinLOKostenBetrieb = rmEinLOKostenBetrieb + rsBela.GetDecimal("IstLokostenBetriebGes")
                                End If
                            End If
                        Case 4
                            If pruefen = True Then
                                mengeIst = mengeIst + rsBela.GetDecimal("Menge")
                                gesamtpreisIst = gesamtpreisIst + rsBela.GetDecimal("IstGesamtpreis")
                            End If
                        Case 8
                            If pruefen = True Then
                                mengeIst = mengeIst + rsBela.GetDecimal("Menge")
                                gesamtpreisIst = gesamtpreisIst + rsBela.GetDecimal("IstGesamtpreis")
                            End If
                    End Select

                    ' Start, end and durations are only gathered for types 1 and 4.
                    If RueckmeldungTyp = 1 Or _
                       RueckmeldungTyp = 4 Then
                        If pruefen = True Then
                            ' An unset DateTime equals Nothing, so only the first counted row with
                            ' a start sets datumStart and later rows never overwrite it.
                            If datumStart = Nothing AndAlso rsBela.GetNullableDateTime("DatumZeitStart").HasValue Then datumStart = rsBela.GetDateTime("DatumZeitStart")
                            'zeiten zusammen rechnen
                            If rsBela.GetNullableDateTime("DatumZeitStart").HasValue And rsBela.GetNullableDateTime("DatumZeitEnde").HasValue Then
                                ' Duration in decimal hours: a start of 08:00 and an end of 10:30
                                ' give 2.5.
                                dauer = CDec(rsBela.GetDateTime("DatumZeitEnde").Subtract(rsBela.GetDateTime("DatumZeitStart")).TotalHours)

                                If RueckmeldungTyp = 1 Then
                                    ' The break flag is looked up per row for that row's
                                    ' workplace, so each counted type 1 row costs one extra
                                    ' database lookup.
                                    pausenabzug = _mandant.MainDevice.Lookup.GetBoolean("Pausenabzug", "ELBELORPpsArbeitsplaetze", _
                                                          "Mandant = " + CType(_mandant.Id, String) + " AND " + _
                                                          "Arbeitsplatznummer = " + SqlStrings.ToSqlString(rsBela("Arbeitsplatznummer")))
                                    If pausenabzug And MitPausenabzug Then
                                        ' The returned value is divided by 60 before it is
                                        ' subtracted from the hours. A result of 30 turns 2.5
                                        ' hours into 2.0.
                                        min = Tools.PauseGet(_mandant, rsBela.GetString("Mitarbeiternummer"), rsBela.GetString("Arbeitsplatznummer"), rsBela.GetDateTime("DatumZeitStart"), rsBela.GetDateTime("datumzeitende"), 2)
                                        dauer = dauer - min / 60
                                    End If
                                End If

                                ' Setup time and running time are kept apart. IstEnde is only
                                ' honoured on running rows, so a finished setup row never closes
                                ' the position.
                                If rsBela.GetDBBoolean("IstRuesten") Then
                                    rmgGesamtZeitRuesten = rmgGesamtZeitRuesten + dauer
                                Else
                                    rmGesamtZeitBetrieb = rmGesamtZeitBetrieb + dauer
                                    If rsBela.GetDBBoolean("IstEnde") Then bende = True
                                End If

                                ' Keeps the latest end seen; reading it here is guarded by the
                                ' date check above.
                                If datumEnde < rsBela.GetDateTime("datumzeitende") Then datumEnde = rsBela.GetDateTime("datumzeitende")
                            End If
                        End If
                    End If

                    rsBela.MoveNext()
                End While
            End Using

            'Update der Position durchführen
            .Append(" UPDATE ELBELORPpsFaBelegePositionen SET ")

            ' The SET list matches the totals gathered for each type: price types write quantity
            ' and total price, type 1 writes the split costs, and types 1 and 4 also write times
            ' and start.
            Select Case RueckmeldungTyp
                Case 2, 7, 8
                    .Append("IstMenge = @istMenge, " _
                          & "IstGesamtpreis = @istGesamtpreis")
                Case 1
                    .Append("IstMenge = @istMenge, " _
                         & "IstArbeitsplatzkostenRuesten = @istArbeitsplatzkostenRuesten, " _
                         & "IstLohnkostenRuesten = @istLohnkostenRuesten, " _
                         & "IstArbeitsplatzkostenBetrieb = @istArbeitsplatzkostenBetrieb, " _
                         & "IstLohnkostenbetrieb = @istLohnkostenBetrieb, " _
                         & "IstRuestzeit = @istRuestzeit, " _
                         & "IstStueckzeit = @istStueckzeit, " _
                         & "IstStarttermin = @istStartTermin")
                Case 4
                    .Append("IstMenge = @istMenge, " _
                           & "IstGesamtpreis = @istGesamtpreis, " _
                           & "IstRuestzeit = @istRuestzeit, " _
                           & "IstStueckzeit = @istStueckzeit, " _
                           & "IstStarttermin = @istStartTermin")
            End Select

            ' When a running row has ended, the latest end date is written and this position's
            ' resource booking rows are deleted. Otherwise any end date is reset to NULL.
            If bende Then
                .Append(",Istendtermin = @istEndTermin")
                RessourcenbelegungClear(False)

            Else
                .Append(",Istendtermin = NULL")
            End If

            ' Only the active position row (Aktiv = -1) is updated.
            .Append(" WHERE Mandant = @mandantId " _
                   & "AND BelID = @belegId " _
                   & "AND BelPosID = @belegPositionId " _
                   & "AND Aktiv = -1")

            cmd = _mandant.MainDevice.GenericConnection.CreateSqlStringCommand(.ToString)

            With cmd
                ' Parameters for every type are appended; the statement text built above names
                ' only the subset used by the current type.
                .AppendInParameter("istMenge", GetType(Decimal), mengeIst)
                .AppendInParameter("istGesamtpreis", GetType(Decimal), gesamtpreisIst)
                .AppendInParameter("istArbeitsplatzkostenRuesten", GetType(Decimal), rmEinAPKostenRuesten)
                .AppendInParameter("istLohnkostenRuesten", GetType(Decimal), rmEinLOKostenRuesten)
                .AppendInParameter("istArbeitsplatzkostenBetrieb", GetType(Decimal), rmEinAPKostenBetrieb)
                .AppendInParameter("istLohnkostenBetrieb", GetType(Decimal), rmEinLOKostenBetrieb)
                .AppendInParameter("istRuestzeit", GetType(Decimal), rmgGesamtZeitRuesten)
                .AppendInParameter("istStueckzeit", GetType(Decimal), rmGesamtZeitBetrieb)
                ' datumStart and datumEnde keep their default value when no counted row supplied a
                ' date.
                Tools.AppendInParameterOrDbNull(cmd, "istStartTermin", GetType(DateTime), datumStart)
                Tools.AppendInParameterOrDbNull(cmd, "istEndTermin", GetType(DateTime), datumEnde)
                .AppendInParameter("mandantId", GetType(Short), _mandant.Id)
                .AppendInParameter("belegId", GetType(Integer), BelegHandle)
                .AppendInParameter("belegPositionId", GetType(Integer), BelegPositionsHandle)
            End With

            cmd.ExecuteNonQuery()

        End With
    End Sub

    ''' <summary>
    ''' Sums good quantity and latest end of the order's counted type 6 rows into the header, closes
    ''' or reopens the header, and then redoes final costing for the current feedback. With delete
    ''' set, the header is always reopened and costing is skipped.
    ''' </summary>
    Private Sub FaKopfEndeUpdate(ByVal delete As Boolean)
        If Not delete Then
            ' If any feedback row of the order still has a nonzero Status or BatchID, IstEnde is
            ' cleared so the header cannot be closed below.
            If _mandant.MainDevice.Lookup.RowExists("RueckmeldungID", "ELBELORPpsRueckmeldungen", _
                            "Mandant=" & _mandant.Id & " AND BelID=" & BelegHandle & " AND (Status<>0 or BatchID<> 0)") Then
                IstEnde = False
            End If
        End If
        'Rückmeldungen auf positionsebene aufsummieren
        Dim sqlString As String =
            "SELECT DatumZeitEnde, Menge, MengeGut, IstEnde " _
            & "FROM ELBELORPpsRueckmeldungen WITH(Readuncommitted) " _
            & "WHERE Mandant = " & _mandant.Id _
            & " AND BelID = " & BelegHandle _
            & " AND Typ = " & 6 _
            & " AND BatchID=0" _
            & " AND Status=0" _
            & " ORDER BY DatumZeitEnde"
        ' menge sums MengeGut even though Menge is also selected. endTermin stays at the minimum
        ' date when no row has an end.
        Dim menge As Decimal
        Dim endTermin As Date
        Using rd As IGenericReader = _mandant.MainDevice.GenericConnection.ExecuteReader(sqlString, _
                                                    GenericReaderBehaviour.NoLocking)
            ' The reader uses the NoLocking option and the query uses ReadUncommitted, so the sums
            ' are built from rows read without taking locks.
            While rd.Read
                menge += rd.GetDecimal("MengeGut")

                If rd.GetNullableDateTime("datumzeitende").HasValue Then
                    If rd.GetDateTime("datumzeitende") > endTermin Then endTermin = rd.GetDateTime("datumzeitende")
                End If
            End While
        End Using

        ' Str writes the number with a period as decimal separator regardless of culture, which
        ' keeps the SQL literal valid.
        sqlString = "UPDATE ELBELORPpsFaBelege SET IstMenge = " & Str(menge)
        ' The header is only closed when IstEnde holds and this is not a delete. Closing also
        ' clears IstReaktiviert; otherwise the end date and the closed flag are reset.
        If IstEnde And Not delete Then
            sqlString = sqlString & ",Istendtermin = " & DateTimeHelper.DateToAdo(endTermin, True) & ",IstBeendet = -1, IstReaktiviert = 0"
        Else
            sqlString = sqlString & ",IstEndtermin = NULL, IstBeendet = 0"
        End If
        sqlString = sqlString _
           & " WHERE Mandant = " & _mandant.Id _
           & " AND BelID = " & BelegHandle
        _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlString)

        'schlußkalkulation
        If Not delete Then
            ' The cost price is recalculated and, only if it differs, stored on this feedback row.
            ' The total is price times MengeGut, so 12.5 and 4 give 50.
            Dim dEinstand As Decimal = WawiFunctions.GetEinstandspreis(_mandant, BelegHandle, Artikelnummer, AuspraegungsHandle, ConversionHelper.ToInt16(_mandant.PropertyManager.PropertiesAllUsers.PpsFaGemeinkostenZuschlagsArt), _mandant.PropertyManager.PropertiesAllUsers.GetPpsTeilfertigmeldungKostenberechnungsArt(), IstEnde, True)
            If dEinstand <> EinzelpreisIst Then
                EinzelpreisIst = dEinstand
                GesamtpreisIst = EinzelpreisIst * MengeGut
                sqlString = "UPDATE ELBELORPpsRueckmeldungen SET IstEinzelpreis=" & Str(EinzelpreisIst) _
                            & ", IstGesamtpreis = " & Str(GesamtpreisIst) _
                            & " WHERE Mandant = " & _mandant.Id _
                            & " AND RueckmeldungID = " & RueckmeldungsHandle
                _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlString)

            End If

            ' For split feedback the first split position is skipped (schritt 0), and
            ' GetEinstandspreis runs for each later one with that position's article. Its return
            ' value is discarded here.
            If Not Split Is Nothing Then
                If Not Split.Positionen Is Nothing Then
                    If Split.Positionen.Count > 0 Then
                        Dim schritt As Integer = 0
                        For Each pos As SplitPosition In Split.Positionen.Values
                            If schritt > 0 Then
                                WawiFunctions.GetEinstandspreis(_mandant, BelegHandle, pos.Artikelnummer, pos.AuspraegungsHandle, ConversionHelper.ToInt16(_mandant.PropertyManager.PropertiesAllUsers.PpsFaGemeinkostenZuschlagsArt), _mandant.PropertyManager.PropertiesAllUsers.GetPpsTeilfertigmeldungKostenberechnungsArt(), IstEnde, True)
                            End If
                            schritt += 1
                        Next
                    End If
                End If
            End If
        End If



    End Sub

    ''' <summary>
    ''' Deletes dispo rows of the production, transfer, storage and subcontracting types. Rows are
    ''' matched by the client and by the BelPosId column against the order handle.
    ''' </summary>
    Private Sub DispoForFaBelegClear()
        Dim sql As String = "DELETE FROM ELBELORDispoArtikel " _
                            & " WHERE Mandant = " & _mandant.Id _
                            & " AND BelPosId = " & BelegHandle _
                            & " AND (Type = " & DispoArtikelTyp.Fertigungsauftrag _
                            & " OR Type = " & DispoArtikelTyp.Umlagerung _
                            & " OR Type = " & DispoArtikelTyp.Lagerung _
                            & " OR Type = " & DispoArtikelTyp.Fremdfertigung & ")"
        _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sql)
    End Sub

    ''' <summary>
    ''' With clearAll the booking rows of the whole order are deleted; otherwise only those of the
    ''' current position. An order handle of 0 deletes nothing.
    ''' </summary>
    Private Sub RessourcenbelegungClear(ByVal clearAll As Boolean)
        If BelegHandle = 0 Then Exit Sub
        Dim cmdText As String = "DELETE FROM ELBELORPpsRessourcenbelegung" _
                                & " WHERE Mandant=" & _mandant.Id _
                                & " AND BelID=" & BelegHandle
        If Not clearAll Then
            cmdText = cmdText & " AND BelPosID = " & BelegPositionsHandle
        End If
        _mandant.MainDevice.GenericConnection.ExecuteNonQuery(cmdText)
    End Sub

    ''' <summary>
    ''' Positions the recordset on the last row whose RessourceTyp is AP, FF or AG by walking
    ''' backwards from the end. If none exists it returns to the last row. Rows AP, MA, WZ leave the
    ''' cursor on AP. An empty recordset returns False and the cursor is not moved.
    ''' </summary>
    Private Shared Function FaPositionGotoLast(ByVal recordset As IGenericRecordset) As Boolean
        If Not (recordset.EOF Or recordset.BOF) Then
            Dim bAPErr As Boolean

            recordset.MoveLast()

            While True
                If recordset.GetString("RessourceTyp") = "AP" Or recordset.GetString("RessourceTyp") = "FF" _
                    Or recordset.GetString("RessourceTyp") = "AG" Then

                    bAPErr = True
                    Exit While
                Else
                    recordset.MovePrevious()

                    ' Hitting BOF ends the search without a match, and the MoveLast below then
                    ' repositions the cursor.
                    If recordset.BOF Then
                        Exit While
                    End If
                End If
            End While

            If Not bAPErr Then recordset.MoveLast()

            Return True
        End If

        Return False
    End Function


    ''' <summary>
    ''' Sets the total price from Menge and EinzelpreisIst via RessourceGesamtPreis. Nothing happens
    ''' unless both order and position handles are set.
    ''' </summary>
    Private Sub SaveRueckmeldungKosten()
        'Kosten
        If BelegHandle = 0 Or BelegPositionsHandle = 0 Then Exit Sub

        GesamtpreisIst = BasicFunctions.RessourceGesamtPreis(Menge, EinzelpreisIst)

    End Sub
    ''' <summary>
    ''' Prices a subcontracting feedback and derives its total. When automatic sub-feedback is on,
    ''' it also books material, tool and completion feedback for the position linked through
    ''' BelPosIDAP.
    ''' </summary>
    Private Sub SaveRueckmeldungFremdfertigung()
        'Kosten
        If BelegHandle = 0 Or BelegPositionsHandle = 0 Then Exit Sub
        Dim sql As String
        Dim dVpe As Decimal
        Dim dRabProz As Decimal
        Dim waehrung As Integer = 1

        'Einzelpreis ermitteln, wenn manuelle Rückmeldung
        sql = "SELECT Ressourcenummer,AuspraegungID,Fremdfertiger,Umrechnungsfaktor FROM ELBELORPpsFaBelegePositionen WITH(ReadUncommitted) WHERE Mandant = " & _mandant.Id _
            & " AND BelID = " & BelegHandle _
            & " AND BelPosID = " & BelegPositionsHandle

        Using rd As IGenericReader = _mandant.MainDevice.GenericConnection.ExecuteReader(sql, GenericReaderBehaviour.Keyset)
            ' The result is not checked; the code reads the position row's columns right after
            ' this call.
            rd.Read()
            ' A manual booking without a price takes the purchase price for the position's
            ' resource, variant, subcontractor and quantity. A manual booking with a price is
            ' instead divided by the position's conversion factor.
            If EinzelpreisIst = 0 And IstManuellGebucht Then
                'Stukturlisteneinzelpreis ermitteln
                Preise.GetEKEinzelpreis(_mandant, rd.GetString("RessourceNummer"), rd.GetInt32("AuspraegungId"), rd.GetString("Fremdfertiger"), Menge, dVpe, dRabProz, waehrung)

                EinzelpreisIst = dVpe

                ' A waehrung value n above 1 becomes the divisor 10^(n-1). For example, dVpe 250
                ' with waehrung 3 gives 2.5, and a 10 percent discount then gives 2.25.
                If waehrung > 1 Then
                    waehrung = CInt(10 ^ (waehrung - 1))
                Else
                    waehrung = 1
                End If

                EinzelpreisIst = EinzelpreisIst / waehrung

                If dRabProz > 0 Then
                    EinzelpreisIst = EinzelpreisIst - ((EinzelpreisIst / 100) * dRabProz)
                End If
            ElseIf IstManuellGebucht Then
                ' A NULL factor counts as 1. A price of 12 with factor 4 becomes 3.
                Dim umrechnungsfaktor = rd.GetNullableDecimal("Umrechnungsfaktor").GetValueOrDefault(1)
                EinzelpreisIst = EinzelpreisIst / umrechnungsfaktor
            End If

        End Using
        ' The total is computed in every case, including non-manual bookings, from whatever
        ' EinzelpreisIst now holds.
        GesamtpreisIst = Menge * EinzelpreisIst

        If CreateRueckmeldungenSubAuto Then


            sql = "SELECT * FROM ELBELORPpsFaBelegePositionen WITH(Readuncommitted) " _
                & "WHERE Mandant = " & _mandant.Id _
                & " AND BelID = " & BelegHandle _
                & " AND BelPosIDAP = " & BelegPositionsHandle _
                & " ORDER BY Position"

            ' Only the first linked position in Position order is considered. Material and tool
            ' feedback need it to be active, while the completion feedback is always created and
            ' is passed Nothing.
            Using rs As IGenericRecordset = _mandant.MainDevice.GenericConnection.OpenRecordset(sql)

                If Not rs.EOF Then
                    If rs.GetDBBoolean("Aktiv") Then
                        SaveRueckmeldungArbeitsplatzMaterial(rs)
                        SaveRueckmeldungArbeitsplatzWerkzeug(rs)
                    End If
                End If

                SaveRueckmeldungArbeitsplatzFertigmeldung(Nothing)

            End Using
        End If
    End Sub


    ''' <summary>
    ''' Reverses this feedback on the tool. Menge is subtracted from the produced count, and the
    ''' booked duration is subtracted from the produced time, which is then re-rendered as text. A
    ''' missing tool row changes nothing.
    ''' </summary>
    Private Sub WerkzeugUpdate()
        Dim min As Decimal
        Dim pausenabzug As Boolean

        Dim sSql As String = "SELECT Werkzeugnummer, Mandant, " _
                          & " StueckzahlProduziert,ZeitProduziert,ZeitProduziertText" _
                          & " FROM ELBELORPpsWerkzeuge" _
                          & " WHERE Mandant = " & _mandant.Id _
                          & " AND Werkzeugnummer = " & SqlStrings.ToSqlString(Werkzeugnummer)

        Using rs As IGenericRecordset = _mandant.MainDevice.GenericConnection.OpenRecordset(sSql)

            If Not rs.EOF Then
                rs("StueckzahlProduziert") = rs.GetDecimal("StueckzahlProduziert") + Menge * (-1)

                ' Unset dates equal Nothing, so the time is only adjusted when both start and end
                ' are set.
                If DatumZeitStart <> Nothing And DatumZeitEnde <> Nothing Then
                    ' min holds the negated duration in hours, so 08:00 to 10:00 gives -2.
                    min = CDec(DatumZeitEnde.Subtract(DatumZeitStart).TotalHours) * (-1)

                    If Arbeitsplatznummer <> String.Empty Then
                        pausenabzug = _mandant.MainDevice.Lookup.GetBoolean("Pausenabzug", "ELBELORPpsArbeitsplaetze", _
                                            "Mandant = " + CType(_mandant.Id, String) + " AND " + _
                                            "Arbeitsplatznummer = " + SqlStrings.ToSqlString(Arbeitsplatznummer))
                        ' With break deduction, the break minutes divided by 60 move the value
                        ' toward zero. A Pause of 30 turns -2 into -1.5, so less time is taken off
                        ' the tool.
                        If pausenabzug And MitPausenabzug Then
                            If min > 0 Then min = min - Pause / 60
                            If min < 0 Then min = min + Pause / 60
                        End If
                    End If
                    rs("ZeitProduziert") = rs.GetDecimal("ZeitProduziert") + min
                    ' The text is built from ZeitProduziert read after the assignment above, so
                    ' these two lines must stay in this order.
                    rs("ZeitProduziertText") = ZeitKonvertierung.TimeToText(CType(rs.GetDecimal("ZeitProduziert"), Double), _mandant)
                End If

                ' Writes the changed count and times back to the tool row in a single update.
                rs.Update()
            End If
        End Using
    End Sub

#End Region

End Class
