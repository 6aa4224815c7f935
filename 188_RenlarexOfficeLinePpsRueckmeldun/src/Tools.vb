' Shared helpers for production feedback bookings: they work out how many break minutes fall
' inside a booked time span, and they rewrite disposition rows in ELBELORDispoArtikel for a
' production order and for a single order position. PauseGet picks the resource (employee or
' workplace) and checks its break-deduction flag. It then has PausenGetFromSchichtmodell load the
' breaks of the shift model valid on the start day, and on the end day when the span crosses
' midnight, and PausenAdd sums the minutes of breaks lying inside the span. Both disposition
' methods first delete the existing rows, then read the order state, and insert a new row only for
' an active, scheduled, unfinished order with a positive remaining quantity. No state is shared
' between calls.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Common
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps.Kalender
Imports Renlarex.OfficeLine.Pps.Tool
Imports Renlarex.OfficeLine.Wawi.Utilities
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.Shared.Core


''' <summary>
''' Holds only Shared members; the private constructor below keeps it from being instantiated.
''' </summary>
Public NotInheritable Class Tools

#Region "Konstruktor"

    Private Sub New()
    End Sub

#End Region
#Region "Methoden"

    ''' <summary>
    ''' Returns break minutes to deduct for the span datumZeitStart to datumZeitEnde. typ 1 books by
    ''' employee; typ 2 books by workplace. Any other typ leaves ressourceTyp empty, so
    ''' PausenGetFromSchichtmodell finds no plan number and the result is 0. Any exception is
    ''' swallowed by the empty Catch, and the function then ends without Return, giving the Decimal
    ''' default 0.
    ''' </summary>
    Public Shared Function PauseGet(ByVal mandant As Mandant, ByVal mitarbeiternummer As String, ByVal arbeitsplatznummer As String, ByVal datumZeitStart As Date, ByVal datumZeitEnde As Date, ByVal typ As Short) As Decimal

        Dim pausen As SchichtModellPositionCollection

        ' A missing mandant yields 0 here instead of the ArgumentNullException thrown by the
        ' disposition methods.
        If mandant Is Nothing Then
            Return 0
        End If

        Dim ressourceTyp As String = String.Empty
        Dim ressourceNummer As String = String.Empty

        Try
            Select Case typ
                Case 1 ' Rückmeldung nach Mitarbeiter
                    If mitarbeiternummer = String.Empty Then
                        Return 0
                    End If

                    ' Break deduction per employee is switched on by the Pausenabzug flag of the
                    ' employee row; the number is escaped with SqlStrings.ToSqlString before being
                    ' put into the filter.
                    Dim pausenAbzug As Boolean = mandant.MainDevice.Lookup.GetBoolean("Pausenabzug", "ELBELORMitarbeiter", "Mandant = " & mandant.Id & " AND Nummer = " & SqlStrings.ToSqlString(mitarbeiternummer))
                    If Not pausenAbzug Then
                        Return 0
                    End If

                    ressourceTyp = "HR"
                    ressourceNummer = mitarbeiternummer

                Case 2
                    If arbeitsplatznummer = String.Empty Then
                        Return 0
                    End If

                    ' The workplace flag is checked first; only when it is off does the employee
                    ' flag decide. Even when the employee flag enables deduction, the breaks are
                    ' still read from the workplace's shift plan ("AP" below).
                    Dim pausenAbzug As Boolean = mandant.MainDevice.Lookup.GetBoolean("Pausenabzug", "ELBELORPpsArbeitsplaetze", "Mandant = " & mandant.Id & " AND Arbeitsplatznummer = " & SqlStrings.ToSqlString(arbeitsplatznummer))
                    If Not pausenAbzug Then
                        If mitarbeiternummer = String.Empty Then
                            Return 0
                        End If

                        pausenAbzug = mandant.MainDevice.Lookup.GetBoolean("Pausenabzug", "ELBELORMitarbeiter", "Mandant = " & mandant.Id & " AND Nummer = " & SqlStrings.ToSqlString(mitarbeiternummer))
                        If Not pausenAbzug Then
                            Return 0
                        End If

                    End If

                    ressourceTyp = "AP"
                    ressourceNummer = arbeitsplatznummer

            End Select

            ' Pausen zum Buchungsdatum-Start holen und zwischen BuchungStart und Datum Ende prüfen
            Dim pausenStart As Decimal = 0
            ' First pass: breaks of the start day's shift model, anchored to the start date.
            pausen = PausenGetFromSchichtmodell(mandant, datumZeitStart, ressourceTyp, ressourceNummer)
            If pausen IsNot Nothing Then
                pausenStart = PausenAdd(pausen, datumZeitStart, datumZeitEnde, False)
            End If

            ' Nur wenn Buchungsdatum nicht gleich Enddatum ist, dann den Zeitraum vom Anfang des Enddatums bis EndBuchungszeit berücksichtigen.
            If datumZeitStart.Date < datumZeitEnde.Date Then
                pausen = PausenGetFromSchichtmodell(mandant, datumZeitEnde, ressourceTyp, ressourceNummer)
                If pausen IsNot Nothing Then
                    pausenStart += PausenAdd(pausen, datumZeitStart, datumZeitEnde, True)
                End If
            End If

            Return pausenStart
        Catch
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds the planned stock receipt row (type 80) for production order belegHandleFA, with
    ''' BelPosID holding the order handle. menge is the quantity being booked now and is subtracted
    ''' from the open quantity. Example: Fertigungmenge 100, IstMenge 40, factor 1, menge 10 inserts
    ''' 50.
    ''' </summary>
    Public Shared Sub LagerzugangDispoUpdate(ByVal mandant As Mandant, ByVal belegHandleFA As Integer, ByVal menge As Decimal, ByVal dezimalstellenBasis As Short, ByVal umrechnungsfaktorLME As Decimal)

        If mandant Is Nothing Then
            Throw New ArgumentNullException("mandant")
        End If

        ' Handle 0 means no production order, so nothing is deleted or inserted.
        If belegHandleFA = 0 Then
            Return
        End If

        ' The delete runs before every check. An inactive, unscheduled, finished or fully produced
        ' order therefore ends up with no type-80 row at all.
        Dim sql As String = "DELETE FROM ELBELORDispoArtikel" & _
                            " WHERE Mandant = " & mandant.Id & _
                            " AND Type = " & CType(80, DispositionsTyp) & _
                            " AND BelPosID = " & belegHandleFA

        mandant.MainDevice.GenericConnection.ExecuteNonQuery(sql)

        sql = "SELECT Artikelnummer, AuspraegungID, IstMenge, FertigungMenge, IstEingelastet, IstBeendet, Aktiv, " & _
              " Fertigungsart, Sollendtermin, Projekt" & _
              " FROM ELBELORPpsFaBelege WITH(ReadUncommitted)" & _
              " WHERE Mandant = " & mandant.Id &
              " AND BelID = " & belegHandleFA

        Using reader As IGenericReader = mandant.MainDevice.GenericConnection.ExecuteReader(sql, GenericReaderBehaviour.NonTransactional Or GenericReaderBehaviour.CloseConnection)

            If reader.Read Then
                Dim isAktiv As Boolean = reader.GetDBBoolean("Aktiv")
                If Not isAktiv Then
                    Return
                End If

                Dim isEingelastet As Boolean = reader.GetDBBoolean("IstEingelastet")
                If Not isEingelastet Then
                    Return
                End If

                Dim isBeendet As Boolean = reader.GetDBBoolean("IstBeendet")
                If isBeendet Then
                    Return
                End If

                'Sollmenge - istmenge errechnen
                Dim sollmenge As Decimal = reader.GetDecimal("Fertigungmenge") - reader.GetDecimal("IstMenge")

                ' This check runs before conversion and before menge is subtracted, so the
                ' quantity finally inserted can still come out zero or negative.
                If sollmenge <= 0 Then
                    Return
                End If

                ' The open quantity is converted with umrechnungsfaktorLME before menge is
                ' subtracted, so menge has to be in the converted unit. Example: open 60, factor
                ' 2, menge 20 gives 100.
                sollmenge = sollmenge * umrechnungsfaktorLME

                'Lagerzugang entsprechend der Ist-Menge berücksichtigen
                sollmenge -= menge

                ' Rounded to dezimalstellenBasis decimal places using rounding mode 1.
                sollmenge = BasicFunctions.RoundFix(sollmenge, dezimalstellenBasis, 1S)

                sql = "INSERT INTO ELBELORDispoArtikel " & _
                              "(Mandant, Type, BelPosID, Artikelnummer, Liefertermin, Lieferwoche, AuspraegungID, Projektnummer, Menge, Lieferant, Materialteileart)" & _
                       " VALUES(@mandantId, @type, @belPosId, @artikelnummer, @liefertermin, @lieferwoche, @auspraegungId, @projektnummer, @menge, @lieferant, @materialteileart)"

                Dim command As IGenericCommand = mandant.MainDevice.GenericConnection.CreateSqlStringCommand(sql, False)

                With command
                    .AppendInParameter("mandantId", GetType(Integer), mandant.Id)
                    .AppendInParameter("type", GetType(Short), CType(80, DispositionsTyp))
                    .AppendInParameter("belPosId", GetType(Integer), belegHandleFA)
                    .AppendInParameter("artikelnummer", GetType(String), reader.GetString("Artikelnummer"))
                    .AppendInParameter("liefertermin", GetType(Date), reader.GetDateTime("Sollendtermin").Date)
                    ' The delivery week is the DIN 1355 calendar week of the planned end date,
                    ' stored in the integer form given by ToInt32.
                    .AppendInParameter("lieferwoche", GetType(Integer), Renlarex.Core.Tools.CalendarWeekDIN1355.FromDate(reader.GetDateTime("Sollendtermin").Date).ToInt32)
                    .AppendInParameter("auspraegungId", GetType(Integer), reader.GetInt32("AuspraegungID"))
                    .AppendInParameter("projektnummer", GetType(String), reader.GetString("Projekt"))
                    .AppendInParameter("menge", GetType(Decimal), sollmenge)

                    Dim lieferant As String = String.Empty
                    ' For Fertigungsart "FF" the supplier comes from the order's active position
                    ' with resource type "FF"; the lookup yields String.Empty when there is no
                    ' such position.
                    If reader.GetString("Fertigungsart") = "FF" Then
                        ' es wird kein Lagerzugang gebucht, so dass das Feld im Normalfall nicht für einen Aussenfertiger zu interpretieren ist - aber hier wird nur die Dispo behandelt 
                        ' also egal...
                        lieferant = mandant.MainDevice.GenericConnection.Lookup.GetString("Fremdfertiger", "ELBELORPpsFaBelegePositionen", "Mandant = " & mandant.Id & " AND BelID = " & belegHandleFA & " AND Aktiv = -1 AND Ressourcetyp = " & SqlStrings.ToSqlString("FF"), String.Empty)
                    End If

                    ' A supplier found marks the row as Materialteileart "FF"; otherwise both
                    ' columns are written as DBNull.
                    If lieferant <> String.Empty Then
                        .AppendInParameter("lieferant", GetType(String), lieferant)
                        .AppendInParameter("materialteileart", GetType(String), "FF")
                    Else
                        .AppendInParameter("lieferant", GetType(String), DBNull.Value)
                        .AppendInParameter("materialteileart", GetType(String), DBNull.Value)
                    End If

                End With

                command.ExecuteNonQuery()

            End If
        End Using

    End Sub

    ''' <summary>
    ''' Convenience overload that forwards the handles, article, variant, conversion factor and
    ''' decimal places of a Rueckmeldung to the full overload.
    ''' </summary>
    Public Shared Sub UpdatePositionDispo(ByVal mandant As Mandant, ByVal rueckmeldung As Rueckmeldung)

        If mandant Is Nothing Then
            Throw New ArgumentNullException("mandant")
        End If

        UpdatePositionDispo(mandant, rueckmeldung.BelegPositionsHandle, rueckmeldung.BelegHandle, rueckmeldung.Artikelnummer,
                            rueckmeldung.AuspraegungsHandle, rueckmeldung.UmrechnungsfaktorLme, rueckmeldung.NksBasis, rueckmeldung.NksLager)

    End Sub

    ''' <summary>
    ''' Rebuilds the disposition row of one order position, where BelPosID holds the order handle
    ''' and BelPosStID the position handle. Position resources of type "MA" produce a negative
    ''' type-70 row including scrap surcharge; all other resource types produce a positive type-81
    ''' row.
    ''' </summary>
    Public Shared Sub UpdatePositionDispo(ByVal mandant As Mandant, ByVal belegPositionHandle As Long, ByVal belegHandle As Long, ByVal artikelnummer As String,
                                          ByVal auspraegungId As Integer, ByVal umrechnungsfaktorLME As Decimal, ByVal nksBasis As Short, ByVal nksLager As Short)

        If mandant Is Nothing Then
            Throw New ArgumentNullException("mandant")
        End If

        ' Position 0 means nothing to rebuild; no row is deleted.
        If belegPositionHandle = 0 Then
            Return
        End If

        ' Types 70, 80 and 81 are all removed for this position before the new row is computed.
        Dim sql As String = "DELETE FROM ELBELORDispoArtikel" & _
                            " WHERE Mandant = " & mandant.Id & _
                            " AND BelPosID = " & belegHandle & _
                            " AND BelPosStID = " & belegPositionHandle & _
                            " AND Type IN (70,80,81)"

        mandant.MainDevice.GenericConnection.ExecuteNonQuery(sql)

        'Ermitteln ob Artikel lagergeführt ist (bei Ressourcen gibt es Lagerführung ja/nein)
        Dim hasLager As Boolean = False
        ' A Lagerfuehrung value other than 0 means stock-managed; an unknown article falls back to
        ' 0 and counts as not stock-managed.
        If mandant.MainDevice.GenericConnection.Lookup.GetInt16("Lagerfuehrung", "ELBELORArtikel", "Artikelnummer=" & SqlStrings.ToSqlString(artikelnummer) & " AND Mandant=" & mandant.Id, 0) <> 0 Then
            hasLager = True
        End If

        ' For stock-managed articles, consumption is the sum of stock rows of this order
        ' position's feedbacks that carry a booking (LagerbuchungID<>0). Otherwise it is the sum
        ' of feedback Menge filtered by position and mandant only.
        If hasLager Then
            sql = "SELECT SUM(LAGER.Menge) AS MengeEntnahme " &
            "FROM ELBELORPpsRueckmeldungen RM INNER JOIN ELBELORPpsRueckmeldungenLager LAGER ON RM.RueckmeldungID=LAGER.RueckmeldungID AND RM.Mandant=LAGER.Mandant " &
            "WHERE RM.Mandant=" & mandant.Id & " AND RM.BelID=" & belegHandle & " AND RM.BelPosID=" & belegPositionHandle & " AND LAGER.LagerbuchungID<>0"
        Else
            sql = "SELECT SUM(Menge) AS MengeEntnahme " &
            "FROM ELBELORPpsRueckmeldungen  " &
            "WHERE BelPosID=" & belegPositionHandle & " AND Mandant=" & mandant.Id
        End If
        ' SUM over no rows returns NULL, so the IsDBNull check leaves the consumed quantity at 0.
        Dim mengeEntnahme As Decimal = 0
        Using reader As IGenericReader = mandant.MainDevice.GenericConnection.ExecuteReader(sql, GenericReaderBehaviour.CloseConnection)
            If reader.HasRows Then
                reader.Read()
                If Not reader.IsDBNull("MengeEntnahme") Then
                    mengeEntnahme = reader.GetDecimal("MengeEntnahme")
                End If
            End If
        End Using

        sql = "SELECT ELBELORPpsFaBelegePositionen.Sollmenge, " & _
                "ELBELORPpsFaBelegePositionen.Ressourcenummer, " & _
                "ELBELORPpsFaBelegePositionen.AuspraegungID, " & _
                "ELBELORPpsFaBelegePositionen.RessourceTyp, " & _
                "ELBELORPpsFaBelegePositionen.IstMenge, " & _
                "ELBELORPpsFaBelegePositionen.Schwundart, " & _
                "ELBELORPpsFaBelegePositionen.Schwund, " & _
                "ELBELORPpsFaBelegePositionen.Bedarfstermin, " & _
                "ELBELORPpsFaBelegePositionen.Sollendtermin, " & _
                "ELBELORPpsFaBelegePositionen.Aktiv, " & _
                " ELBELORPpsFaBelege.Projekt, " & _
                "ELBELORPpsFaBelege.IstEingelastet, " & _
                "ELBELORPpsFaBelege.IstBeendet, " & _
                "ELBELORPpsFaBelegePositionen.Fremdfertiger, " & _
                "ELBELORPpsFabelegePositionen.Materialteileart " & _
        "FROM ELBELORPpsFaBelegePositionen WITH(Readuncommitted) INNER JOIN ELBELORPpsFaBelege WITH(Readuncommitted) " & _
                "ON ELBELORPpsFaBelegePositionen.Mandant = ELBELORPpsFaBelege.Mandant " & _
                "AND ELBELORPpsFaBelegePositionen.BelID = ELBELORPpsFaBelege.BelID " & _
        "WHERE ELBELORPpsFaBelegePositionen.Mandant = " & mandant.Id & _
        " AND ELBELORPpsFaBelegePositionen.BelID = " & belegHandle & _
        " AND ELBELORPpsFaBelegePositionen.BelPosID = " & belegPositionHandle

        Using reader As IGenericReader = mandant.MainDevice.GenericConnection.ExecuteReader(sql, GenericReaderBehaviour.NonTransactional)

            If reader.Read Then
                Dim isAktiv As Boolean = reader.GetDBBoolean("Aktiv")
                If Not isAktiv Then
                    Return
                End If

                Dim isEingelastet As Boolean = reader.GetDBBoolean("IstEingelastet")
                If Not isEingelastet Then
                    Return
                End If

                Dim isBeendet As Boolean = reader.GetDBBoolean("IstBeendet")
                If isBeendet Then
                    Return
                End If

                'Externe Materialien werden nicht von OL entnommen (Dispotypen werden nicht gebucht!)
                If reader.GetString("Materialteileart") = "IT" Then
                    Return
                End If

                'Sollmenge - istmenge errechnen
                Dim sollmenge As Decimal = reader.GetDecimal("SollMenge")
                ' The consumed quantity comes from the sum computed above, not from the IstMenge
                ' column of the position.
                Dim istMenge As Decimal = mengeEntnahme

                'Rueckruf von bereits gebuchter Ist-Menge berücksichtigen
                Dim mengeRest As Decimal = sollmenge - istMenge


                ' A fully or over-consumed position gets no new disposition row.
                If mengeRest <= 0 Then
                    Return
                End If

                ' The multiplication is skipped for the neutral factor 1.
                If umrechnungsfaktorLME <> 1 Then
                    mengeRest = mengeRest * umrechnungsfaktorLME
                End If

                'Aufschlag berechnen und auf Soll-Menge addieren 
                Dim disposTyp As DispositionsTyp
                ' Percent scrap divides by the yield: rest 90 with Schwund 10 gives 90 / 0.9 =
                ' 100, rounded to nksLager places with mode 2. Schwund 100 divides by zero and
                ' throws. Absolute scrap adds the value: 90 + 5 = 95. The result is then negated,
                ' so 100 is stored as -100.
                If reader.GetString("RessourceTyp") = "MA" Then
                    If reader.GetString("Schwundart") = "%" Then
                        'Zahl runden mit In-Lagermengeneinheit erlaubten Stellen (duch Parameter gegeben)
                        mengeRest = CommonTools.RoundLagerbestand(mengeRest / (1D - (reader.GetDecimal("Schwund") / 100)), nksLager, CType(2, CommonTools.Rundungsmodus))
                    Else
                        'Menge + Mengenwert
                        mengeRest = mengeRest + reader.GetDecimal("Schwund")
                    End If
                    'Disposnegativ
                    mengeRest = mengeRest * -1
                    disposTyp = CType(70, DispositionsTyp)
                Else
                    ' Non-"MA" resources keep the positive remaining quantity and get no scrap
                    ' surcharge.
                    disposTyp = CType(81, DispositionsTyp)
                End If

                ' Final rounding to nksBasis places with mode 1, applied after the nksLager
                ' rounding of the percent case.
                mengeRest = BasicFunctions.RoundFix(mengeRest, nksBasis, 1S)

                sql = "INSERT INTO ELBELORDispoArtikel (Mandant, BelPosID, BelPosStID, Type, Artikelnummer, AuspraegungID, Liefertermin, Lieferwoche, Menge, Materialteileart, Lieferant, Projektnummer) " &
                            "VALUES  (@mandantId, @belegId, @belegPositionId, @type, @artikelnummer, @auspraegungId, " &
                                     " @liefertermin, @lieferwoche, @menge, @materialteileart, @lieferant, @projektnummer)"

                Dim command As IGenericCommand = mandant.MainDevice.GenericConnection.CreateSqlStringCommand(sql)

                With command
                    .AppendInParameter("mandantId", GetType(Short), mandant.Id)
                    .AppendInParameter("belegId", GetType(Integer), belegHandle)
                    .AppendInParameter("belegPositionId", GetType(Integer), belegPositionHandle)
                    .AppendInParameter("type", GetType(Short), disposTyp)
                    .AppendInParameter("artikelnummer", GetType(String), reader.GetString("Ressourcenummer"))
                    .AppendInParameter("auspraegungId", GetType(Integer), reader.GetInt32("AuspraegungID"))
                    ' A null or MinValue Bedarfstermin falls back to the planned end date for both
                    ' date and week.
                    If reader.GetNullableDateTime("Bedarfstermin").GetValueOrDefault(Date.MinValue) <> Date.MinValue Then
                        .AppendInParameter("liefertermin", GetType(Date), reader.GetDateTime("Bedarfstermin").Date)
                        .AppendInParameter("lieferwoche", GetType(Integer), Renlarex.Core.Tools.CalendarWeekDIN1355.FromDate(reader.GetDateTime("Bedarfstermin").Date).ToInt32)
                    Else
                        .AppendInParameter("liefertermin", GetType(Date), reader.GetDateTime("Sollendtermin").Date)
                        .AppendInParameter("lieferwoche", GetType(Integer), Renlarex.Core.Tools.CalendarWeekDIN1355.FromDate(reader.GetDateTime("Sollendtermin").Date).ToInt32)
                    End If
                    .AppendInParameter("menge", GetType(Decimal), mengeRest)
                    .AppendInParameter("materialteileart", GetType(String), reader.GetString("Materialteileart"))
                    .AppendInParameter("lieferant", GetType(String), reader.GetString("Fremdfertiger"))
                    .AppendInParameter("projektnummer", GetType(String), reader.GetString("Projekt"))
                End With

                command.ExecuteNonQuery()

            End If
        End Using

    End Sub

    ''' <summary>
    ''' Sums the minutes of breaks that start strictly after datumZeitStart and end at or before
    ''' datumZeitEnde; breaks that only partly overlap add nothing. Break start and end strings are
    ''' parsed with German culture, and only their time of day is kept and anchored to the reference
    ''' date. A string that fails to parse throws, which PauseGet turns into 0.
    ''' </summary>
    Private Shared Function PausenAdd(ByVal pausen As SchichtModellPositionCollection, ByVal datumZeitStart As Date, ByVal datumZeitEnde As Date, ByVal istTageswechsel As Boolean) As Decimal

        Dim pauseDateTimeStart As DateTime
        Dim pauseDateTimeEnde As DateTime

        Dim bezugsDatum As DateTime
        Dim pausenZeiten As Decimal

        For Each pause As SchichtModellPosition In pausen
            pauseDateTimeStart = DateTime.Parse(pause.PausenStart, New Globalization.CultureInfo("de-DE"))
            pauseDateTimeEnde = DateTime.Parse(pause.PausenEnde, New Globalization.CultureInfo("de-DE"))

            'Prüfen ob pausendefinition aktiv ist (kein startzeitpunkt = 0)
            If pauseDateTimeStart <> Date.MinValue And pauseDateTimeEnde <> Date.MinValue Then

                ' The start date anchors breaks in the first pass; the end date anchors them in
                ' the midnight-crossing second pass.
                If Not istTageswechsel Then
                    bezugsDatum = datumZeitStart
                Else
                    bezugsDatum = datumZeitEnde
                End If

                pauseDateTimeStart = bezugsDatum.Date.Add(GetTimeValue(pauseDateTimeStart))

                ' An end stored as 31.12.1899 carries time 00:00 and is reset; either way only
                ' 00:00 is added to the reference date below.
                If pauseDateTimeEnde = #12/31/1899# Then
                    pauseDateTimeEnde = Date.MinValue
                End If
                pauseDateTimeEnde = bezugsDatum.Date.Add(GetTimeValue(pauseDateTimeEnde))

                ' A break ending at 00:00 is moved to the next day. Example: 23:30-00:00 on day D
                ' becomes D 23:30 to D+1 00:00, which is 30 minutes.
                If Not HasTime(pauseDateTimeEnde) Then
                    pauseDateTimeEnde = pauseDateTimeEnde.AddDays(1)
                End If

                ' Example: booking 08:00-12:00 counts break 10:00-10:15 as 15 minutes but break
                ' 11:50-12:10 as 0.
                If datumZeitStart < pauseDateTimeStart And (datumZeitEnde >= pauseDateTimeEnde) Then
                    pausenZeiten += (pauseDateTimeEnde - pauseDateTimeStart).TotalMinutes
                End If
            End If
        Next

        Return pausenZeiten
    End Function

    ''' <summary>
    ''' gibt die Projektnummer der zu der Rückmeldung (Fertigungsauftrag) gehörige Projektnummer
    ''' </summary>
    ''' <param name="belegHandleFA">ist kein Fertigungsauftrag vorhanden - Rückmeldung ohne Fertigungsauftrag -, so wird String.Empty zurückgegeben</param>
    Public Shared Function ProjektnummerGetFromFA(ByVal belegHandleFA As Integer, ByVal mandant As Mandant) As String

        ' Returns the Projekt of the production order, or String.Empty when no order row matches
        ' the handle.
        Dim projektnummer As String = String.Empty
        If mandant Is Nothing Then
            Throw New ArgumentNullException("mandant")
        End If

        Dim sql As String = "SELECT Projekt" & _
                            " FROM ELBELORPpsFaBelege WITH(Readuncommitted)" & _
                            " WHERE Mandant = " & mandant.Id & _
                            " AND BelID = " & belegHandleFA

        Using reader As Renlarex.OfficeLine.Data.IGenericReader = mandant.MainDevice.GenericConnection.ExecuteReader(sql, Renlarex.OfficeLine.Data.GenericReaderBehaviour.NonTransactional Or Renlarex.OfficeLine.Data.GenericReaderBehaviour.CloseConnection)

            If reader.Read Then
                projektnummer = reader.GetString("Projekt")
            End If

        End Using

        Return projektnummer

    End Function

    ''' <summary>
    ''' Returns the break collection of the shift model valid on datumZeit for the given resource.
    ''' Nothing is returned when there is no plan number, plan, shift day or model, and PauseGet
    ''' then adds no minutes. The plan number comes from ELBELORMitarbeiter for "HR" and from
    ''' KHKppsArbeitsplaetze for "AP".
    ''' </summary>
    Private Shared Function PausenGetFromSchichtmodell(ByVal mandant As Mandant, ByVal datumZeit As Date, ByVal ressourceTyp As String, ByVal ressourceNummer As String) As SchichtModellPositionCollection

        'Pausenliste anhand des Schichtmodells ermitteln
        Dim schichtkalender As Schichtkalender
        Dim schichtPlan As SchichtPlan
        Dim schichtTag As SchichtTag
        Dim schichtModell As SchichtModell

        Dim schichtplannummer As String = String.Empty

        ' The calendar is read for this single resource only.
        Dim schichtressource As New SchichtRessource
        Dim schichtressourcen As New SchichtRessourceCollection

        'Zuerst Schichtplannummer ermitteln
        If ressourceTyp = "HR" Then
            schichtplannummer = mandant.MainDevice.Lookup.GetString("Schichtplannummer", "ELBELORMitarbeiter", "Mandant = " & mandant.Id & " AND Nummer = " & SqlStrings.ToSqlString(ressourceNummer), String.Empty)
        ElseIf ressourceTyp = "AP" Then
            schichtplannummer = mandant.MainDevice.Lookup.GetString("Schichtplannummer", "KHKppsArbeitsplaetze", "Mandant = " & mandant.Id & " AND Arbeitsplatznummer = " & SqlStrings.ToSqlString(ressourceNummer), String.Empty)
        End If

        If schichtplannummer = String.Empty _
        Then
            'Kein Schichtplan hinterlegt //Ressource ist nicht zugeordnet
            Return Nothing
        End If

        'Ressource zuordnen
        schichtressource.RessourceNummer = ressourceNummer
        schichtressource.RessourceTyp = ressourceTyp
        schichtressourcen.Add(schichtressource)

        schichtkalender = New Schichtkalender
        schichtkalender.Initialize(mandant, False, False)

        ' Was braucht der Kalender??? - einloggen, Kalender laden
        ' Das Einloggen wird ausgespart und die Arbeitsressource immer gleich übergeben. Was Einloggen bei den Zeiträumen macht ist vorher nicht
        ' bekannt und kann mit prüfen, ob ein Mitarbeiter erlaubt ist, zusammenhängen
        schichtkalender.Read(String.Empty, 1I, schichtressourcen, False, False, False, False, datumZeit.Date)

        ' A resource-specific plan key such as "S1-HR-4711" is preferred over the plain plan
        ' number "S1".
        If schichtkalender.Schichtplaene.Contains(schichtplannummer + "-" + ressourceTyp + "-" + ressourceNummer) Then
            schichtPlan = schichtkalender.Schichtplaene(schichtplannummer + "-" + ressourceTyp + "-" + ressourceNummer)
        ElseIf schichtkalender.Schichtplaene.Contains(schichtplannummer) Then
            schichtPlan = schichtkalender.Schichtplaene(schichtplannummer)
        Else
            'Schichtplan nicht vorhanden -> Keine Berechnungsgrundlade
            Return Nothing
        End If

        ' Only a shift day existing for the exact date is used.
        If schichtPlan.Schichttage.Contains(datumZeit.Date) Then
            schichtTag = schichtPlan.Schichttage(datumZeit.Date)
        Else
            Return Nothing
        End If


        'Pausen zum Buchungsdatum-Start holen und zwischen BuchungStart und Datum Ende prüfen
        If schichtkalender.Schichtmodelle.Contains(schichtTag.Schichtmodell) Then

            schichtModell = schichtkalender.Schichtmodelle(schichtTag.Schichtmodell)

            Return schichtModell.SchichtmodellPausen
        Else
            'Kein Schichtmodel hinterlegt
            Return Nothing
        End If
    End Function

#Region "Kalender - Helper-Funktionen"

    ''' <summary>
    ''' True only for a positive duration; zero or negative spans count as no time.
    ''' </summary>
    Friend Shared Function HasTime(ByVal value As TimeSpan) As Boolean

        Return value.Ticks > 0

    End Function

    ''' <summary>
    ''' Only hours, minutes and seconds are compared, so 00:00:00.500 counts as no time.
    ''' </summary>
    Friend Shared Function HasTime(ByVal value As DateTime) As Boolean

        Return HasTime(New TimeSpan(value.Hour, value.Minute, value.Second))

    End Function

    ''' <summary>
    ''' Drops the date and any fraction of a second, keeping the time of day to whole seconds.
    ''' </summary>
    Friend Shared Function GetTimeValue(ByVal value As DateTime) As TimeSpan

        Dim returnValue As TimeSpan = New TimeSpan(value.Hour, value.Minute, value.Second)
        Return returnValue

    End Function

#End Region

#Region "Command - Helper-Funktionen"

    ''' <summary>
    ''' Date.MinValue is written as DBNull; any other date is passed as is.
    ''' </summary>
    Friend Shared Sub AppendInParameterOrDbNull(ByRef command As IGenericCommand, ByVal name As String, ByVal value As DateTime)
        If command Is Nothing Then
            Throw New ArgumentNullException("command")
        End If

        If value = Date.MinValue Then
            command.AppendInParameter(name, GetType(DateTime), DBNull.Value)
        Else
            command.AppendInParameter(name, GetType(DateTime), value)
        End If
    End Sub

    ''' <summary>
    ''' Values that Info.IsNullOrEmpty reports as null or empty are written as DBNull with the given
    ''' type.
    ''' </summary>
    Friend Shared Sub AppendInParameterOrDbNull(ByRef command As IGenericCommand, ByVal name As String, ByVal dataType As System.Type, ByVal value As Object)
        If command Is Nothing Then
            Throw New ArgumentNullException("command")
        End If

        If Info.IsNullOrEmpty(value) Then
            command.AppendInParameter(name, dataType, DBNull.Value)
        Else
            command.AppendInParameter(name, dataType, value)
        End If
    End Sub

#End Region

#End Region

End Class
