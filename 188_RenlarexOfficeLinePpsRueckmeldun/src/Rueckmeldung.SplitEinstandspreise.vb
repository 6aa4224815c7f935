' Posts a production order's good-quantity feedback to stock, split across storage places, and
' keeps cost prices in the stock bookings and article variants current. LagerzugangBuchenSplit
' gets the unit cost from EinstandspreisRecalcGet and fixes the order's total and unit prices. It
' then opens a LagerJob and turns each storage-place line of every split position into a
' LagerplatzBuchung. Each booking is checked through Validate and SeriennummernBereitsGebucht
' before it joins the global batch. EinstandspreiseUpdate and ArtikelstammEinkaufspreiseUpdate
' later read the GesamtpreisIst and EinstandspreisEinzeln fields that LagerzugangBuchenSplit sets,
' and write them back to stored bookings and article prices.
Option Strict On
Option Explicit On

Imports Renlarex.Core
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports Renlarex.OfficeLine.Pps.Kalender
Imports Renlarex.OfficeLine.Pps.Kapazitaetsplanung
Imports Renlarex.OfficeLine.Pps.Pelriro
Imports Renlarex.OfficeLine.Pps.SernrZuordnung
Imports Renlarex.OfficeLine.Pps.Tool
Imports Renlarex.OfficeLine.Pps.WawiFct
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools

Partial Public Class Rueckmeldung


    'Wareneingangsbuchung nach Lagerplatzsplit
    Private Sub LagerzugangBuchenSplit()
        Dim lagerbewegung As New LagerplatzBuchung(Me._mandant, DatumZeitStart, MandantenJahr, False)
        Dim fertigmelodung As SplitPosition
        Dim tmpLagerplatzZiel As New Lagerplatz(Me._mandant, DatumZeitStart)
        Dim tmpLagerplatzQuelle As New Lagerplatz(Me._mandant, DatumZeitStart)
        Dim meldung As ApplicationStateInfoItem
        Dim einstandGesamt As Decimal
        Dim lagerpos As LagerPosition
        Dim sumMengeLagerPos As Decimal
        Dim statusError As Boolean
        Dim entnahmeVerfahrenFa As Boolean
        Dim mengeErfuellGut As Decimal
        ' Passed ByRef as the delete flag of EinstandspreisRecalcGet, so the cost is computed in
        ' its non-delete branch, and later passed to each Validate call after being set True.
        Dim change_LagerJob_Cleared As Boolean = False


#Region "Berechnungen"
        ' EinstandspreisRecalcGet returns a price per unit, so multiplying by MengeGut gives the
        ' order total; for example, 12.5 per unit and MengeGut 8 give 100.
        einstandGesamt = Me.EinstandspreisRecalcGet(change_LagerJob_Cleared) * MengeGut
        GesamtpreisIst = einstandGesamt
        ' With a zero good quantity the total above is zero, and leaving here avoids the divisions
        ' by MengeGut and the converted quantity below; no LagerJob or bookings are created then.
        If MengeGut = Decimal.Zero Then Exit Sub
        ' The unit price is only overwritten when there is a total; e.g. 100 / 8 = 12.5. A zero
        ' total leaves EinzelpreisIst as it was.
        If GesamtpreisIst <> Decimal.Zero Then EinzelpreisIst = Mathematic.Round(GesamtpreisIst / MengeGut, 4)
        mengeErfuellGut = ArtikelMengen.Transform(MengeGut, Me.UmrechnungsfaktorLme, True, Me.NksBasis, 0)
        ' Divides by the quantity converted through UmrechnungsfaktorLme, so the result is per
        ' converted unit; if Transform turned 8 into 16, the result would be 100 / 16 = 6.25.
        EinstandspreisEinzeln = Mathematic.Round(einstandGesamt / mengeErfuellGut, 4)

#End Region

#Region "Beginn Lagerbuchung"
        'LagerJob
        LagerJob = New Wawi.LagerEngine.LagerJob(Me._mandant, DatumZeitStart, MandantenJahr, False)
        ' One LagerJob groups all place bookings of this feedback; its standard text and a fresh
        ' job handle from GetTan are fixed before any booking is added to the batch.
        With LagerJob
            .Erfassungsdatum = DatumZeitStart.Date
            .Benutzer = Me._mandant.Benutzer.Name
            If MengeGut > Decimal.Zero Then
                .Standardtext = "FA " & Me.BelegHandle & " " & My.Resources.MessageZugang
            Else
                .Standardtext = "FA " & Me.BelegHandle & " " & My.Resources.MessageEntnahme
            End If
            ' An existing memo is kept; only an empty one takes the standard text.
            If .Memo = String.Empty Then
                .Memo = .Standardtext
            End If
            .JobHandleNew = Me._mandant.MainDevice.GetTan("ELBELORLagerplatzbuchungenJobs", Me._mandant.Id)
        End With

        'Erkennen ob es sich bei FA_Entnahme um reale oder virtuelle Verfügbarkeit handelt
        entnahmeVerfahrenFa = (Me.Entnahmeverfahren <> String.Empty)

#End Region

#Region "Buchung der einzelnen Positionen nach Lagerplätzen"
        ' Ties the split to this feedback before its positions and storage places get this handle
        ' below.
        Split.RueckmeldungsHandle = RueckmeldungsHandle
        For Each fertigmelodung In Split.Positionen.Values
            sumMengeLagerPos = Decimal.Zero
            ' Positions with zero quantity produce no booking and no error.
            If fertigmelodung.Menge <> Decimal.Zero Then
                For Each lagerpos In fertigmelodung.Lagerplaetze
                    sumMengeLagerPos = sumMengeLagerPos + lagerpos.Menge
                Next

                'Prüfung ob gesamte Summe der Positionen nach Lagerplätzen aufgeteilt ist
                If sumMengeLagerPos <> fertigmelodung.Menge Then
                    Errors.AppendError(5081, My.Resources.ErrorPositionNoLagerFormat(CObj(Me.BelegHandle), CObj(Me.RueckmeldungsHandle)))
                    Continue For
                End If

                ' Each storage place becomes its own LagerplatzBuchung with its share of quantity
                ' and cost.
                For Each lagerpos In fertigmelodung.Lagerplaetze

                    'Buchungssatz anlegen
                    lagerbewegung = New LagerplatzBuchung(Me._mandant, DatumZeitStart, MandantenJahr, False)
                    ' The sign of MengeGut picks the movement type and which Lagerplatz object
                    ' gets the place: the target for "ZF" when positive, the source for "EF"
                    ' otherwise.
                    If MengeGut > Decimal.Zero Then
                        lagerbewegung.Lagerbewegungsart.Bewegungsart = "ZF"
                        tmpLagerplatzZiel.PlatzHandle = lagerpos.PlatzHandle
                    Else
                        lagerbewegung.Lagerbewegungsart.Bewegungsart = "EF"
                        tmpLagerplatzQuelle.PlatzHandle = lagerpos.PlatzHandle
                    End If

                    lagerbewegung.Artikelnummer = fertigmelodung.Artikelnummer
                    lagerbewegung.AuspraegungsHandle = fertigmelodung.AuspraegungsHandle
                    lagerbewegung.ChargenPflichtigkeit = fertigmelodung.HatChargen
                    lagerbewegung.SerienNummernPflichtigkeit = fertigmelodung.HatSeriennummer
                    lagerbewegung.MengeBasis = lagerpos.Menge
                    lagerbewegung.MengeLager = lagerpos.Menge

                    ' A non-empty Entnahmeverfahren or Einlagerungsmethode 30 marks the place line
                    ' for BestandBuchen, which later keeps it out of the batch;
                    ' KennzeichenBestandBuchen ends up holding the value of the last line
                    ' processed.
                    If entnahmeVerfahrenFa OrElse Me._mandant.PropertyManager.PropertiesAllUsers.LagerwirtschaftEinlagerungsmethode = 30 Then
                        lagerpos.BestandBuchen = True
                        Me.KennzeichenBestandBuchen = True
                    Else
                        lagerpos.BestandBuchen = False
                        Me.KennzeichenBestandBuchen = False
                    End If

                    'Seriennummernliste aktualisieren
                    If lagerbewegung.SerienNummernPflichtigkeit Then
                        ' A serial-number-bound booking always gets a collection, even an empty
                        ' one, because a null collection from the place line is replaced.
                        lagerbewegung.SerienNummernCollection = lagerpos.SeriennummernEintraege
                        If lagerbewegung.SerienNummernCollection Is Nothing Then
                            lagerbewegung.SerienNummernCollection = New SeriennummernEintragCollection()
                        End If
                    End If

                    'Chargenliste aktualisieren
                    If lagerbewegung.ChargenPflichtigkeit Then
                        lagerbewegung.ChargenCollection = lagerpos.ChargenCollection
                        If lagerbewegung.ChargenCollection Is Nothing Then
                            lagerbewegung.ChargenCollection = New ChargenEintragCollection()
                        End If
                    End If

                    'Artikeldaten in Lagerplatz-Objekt holen
                    If MengeGut > Decimal.Zero Then
                        tmpLagerplatzZiel.GetBestandArtikel(Me.Artikelnummer, fertigmelodung.AuspraegungsHandle)
                    Else
                        tmpLagerplatzQuelle.GetBestandArtikel(Me.Artikelnummer, fertigmelodung.AuspraegungsHandle)
                    End If
                    'Mengen in Basis-Mengeneinheit umrechnen
                    lagerbewegung.MengeBasis = ArtikelMengen.Transform(lagerbewegung.MengeBasis, fertigmelodung.UmrechnungsfaktorLagerME, True, fertigmelodung.NksBasis, 0)

                    ' The place line keeps the quantity converted with the position's own factor
                    ' and decimals, which may differ from the order-level factor used for prices.
                    lagerpos.MengeBasis = lagerbewegung.MengeBasis
                    lagerbewegung.Bewegungsdatum = DatumZeitStart.Date
                    lagerbewegung.Referenz = CStr(Me.BelegHandle)
                    ' Gives the booking its share of the order total, not a unit price; with
                    ' GesamtpreisIst 100, MengeGut 8 and 3 units on this place, 100 * 3 / 8 =
                    ' 37.5.
                    lagerbewegung.Einstandspreis = Mathematic.Round((GesamtpreisIst * lagerpos.Menge) / MengeGut, 4)
                    'ggf. Entnahmemengen negativ setzen
                    If lagerbewegung.MengeLager < Decimal.Zero Then
                        ' Both quantities are stored as magnitudes; the direction comes from the
                        ' movement type set above.
                        lagerbewegung.MengeLager = lagerbewegung.MengeLager * -1
                        lagerbewegung.MengeBasis = lagerbewegung.MengeBasis * -1
                    End If
                    ' The new booking handle is written to the place line twice below, so the line
                    ' points at its booking; it is reset to 0 if the checks fail.
                    lagerbewegung.BuchungsHandleNew = Me._mandant.MainDevice.GetTan("ELBELORLagerplatzbuchungen", Me._mandant.Id)

                    lagerpos.RueckmeldungHandle = RueckmeldungsHandle

                    lagerpos.LagerbuchungHandleNew = lagerbewegung.BuchungsHandleNew
                    lagerpos.LagerbuchungHandle = lagerbewegung.BuchungsHandleNew

                    lagerbewegung.LagerPosition = lagerpos

                    'Zentrales Log deaktivieren, da nur Delta-Bewegungen erfasst werden (aus 'WE'))
                    lagerbewegung.LagerBewegungsProtokollDeactivate = True

                    '***Saemtliche Pruefungen als Batchverfahren
                    change_LagerJob_Cleared = True
                    ' Validate runs before the serial-number check because of AndAlso, so a failed
                    ' Validate skips the duplicate lookup. A failure on either check sets
                    ' statusError.
                    If lagerbewegung.Validate(tmpLagerplatzQuelle, tmpLagerplatzZiel, change_LagerJob_Cleared, False, lagerpos.BestandBuchen) AndAlso Not SeriennummernBereitsGebucht(lagerbewegung) Then
                        ' Place lines marked for BestandBuchen are validated but never added to
                        ' the batch here.
                        If Not lagerpos.BestandBuchen Then
                            Globals.LagerbuchungBatchlauf.Add(LagerJob, lagerbewegung, tmpLagerplatzQuelle, tmpLagerplatzZiel, True, (Me.Entnahmeverfahren <> String.Empty))
                        End If
                    Else
                        lagerpos.LagerbuchungHandle = 0
                        statusError = True
                    End If
                    '***Ende pruefungen als Batchverfahren

                    'Fehlermeldungenübernehmen
                    If statusError Then
                        ' The first message added to an empty error list carries the order and
                        ' feedback handles through ErrorLagerbuchungFormat; later ones carry only
                        ' the text.
                        For Each meldung In lagerbewegung.Errors
                            If Me.Errors.Count = 0 Then
                                ' A short name of "*" is left out of the message; any other short
                                ' name prefixes the description.
                                If lagerpos.Kurzbezeichnung = "*" Then
                                    Me.Errors.AppendError(meldung.Number, My.Resources.ErrorLagerbuchungFormat(CObj(Me.BelegHandle), CObj(Me.RueckmeldungsHandle), meldung.Description))
                                Else
                                    Me.Errors.AppendError(meldung.Number, My.Resources.ErrorLagerbuchungFormat(CObj(Me.BelegHandle), CObj(Me.RueckmeldungsHandle), lagerpos.Kurzbezeichnung & " " & meldung.Description))
                                End If
                            Else
                                If lagerpos.Kurzbezeichnung = "*" Then
                                    Me.Errors.AppendError(meldung.Number, meldung.Description)
                                Else
                                    Me.Errors.AppendError(meldung.Number, lagerpos.Kurzbezeichnung & " " & meldung.Description)
                                End If
                            End If
                        Next
                    End If

                    ' Runs once per storage place, so the position's price ends up as the
                    ' MittlererEk of its variant read after the last place, or zero when no row is
                    ' found.
                    fertigmelodung.Einzelpreis = Me._mandant.MainDevice.Lookup.GetDecimal("MittlererEk", "ELBELORArtikelVarianten", "Mandant = " & Me._mandant.Id & " AND Artikelnummer = " & SqlStrings.ToSqlString(fertigmelodung.Artikelnummer) & " AND AuspraegungID=" & fertigmelodung.AuspraegungsHandle, Decimal.Zero)
                    lagerbewegung = Nothing
                    ' Fresh Lagerplatz objects keep the place handle and stock data of one booking
                    ' from leaking into the next, because only one side is set per booking.
                    tmpLagerplatzQuelle = New Lagerplatz(Me._mandant, DatumZeitStart)
                    tmpLagerplatzZiel = New Lagerplatz(Me._mandant, DatumZeitStart)
                Next
            End If
        Next

#End Region
    End Sub

#Region "SeriennummernPrüfung"

    ''' <summary>
    ''' Returns True only when MengeGut is positive, the booking is serial-number bound,
    ''' PpsSeriennummerncheckDuplicate is on, and the lookup finds a serial already booked; every
    ''' early Exit Function returns the default False.
    ''' </summary>
    Private Function SeriennummernBereitsGebucht(ByVal lagerplatzbuchung As LagerplatzBuchung) As Boolean
        If MengeGut <= 0 Then
            Exit Function
        End If

        'Prüfung nur bei seriennummernpflichtigen Artikeln
        If Not lagerplatzbuchung.SerienNummernPflichtigkeit Then
            Exit Function
        End If


        'Prüfung, ob Duplikate erlaubt? Dann weiter mit der Prüfung
        If Not ConversionHelper.ToBoolean(Me._mandant.PropertyManager.PropertiesAllUsers.PpsSeriennummerncheckDuplicate) Then
            Exit Function
        End If

        If Me.SeriennummernBereitsGebuchtSub(lagerplatzbuchung.Artikelnummer, lagerplatzbuchung) Then
            SeriennummernBereitsGebucht = True
        End If


    End Function

    ''' <summary>
    ''' An empty or missing serial collection returns False without any database lookup.
    ''' </summary>
    Private Function SeriennummernBereitsGebuchtSub(ByVal artikelnummer As String, _
                                                    ByVal lagerplatzbuchung As LagerplatzBuchung) As Boolean
        Dim einzelSeriennummern As String = String.Empty
        Dim lagerJobHandle As Integer
        Dim strHelp As String = String.Empty
        Dim seriennummernliste As New Text.StringBuilder(4096)
        Dim lieferId As Integer
        Dim seriennummerAuswertung As Tool.SerienNummer
        Dim seriennummerGeprueft As Boolean
        Dim seriennummerEintragItem As Wawi.LagerEngine.SeriennummernEintrag

        If lagerplatzbuchung.SerienNummernCollection Is Nothing OrElse lagerplatzbuchung.SerienNummernCollection.Count = 0 Then
            Exit Function
        End If

        'Seriennummern String zusammenstellen
        For Each seriennummerEintragItem In lagerplatzbuchung.SerienNummernCollection
            ' Builds a comma-separated list of ToSqlString values of the serials, with no comma
            ' before the first one.
            If seriennummernliste.Length > 0 Then
                seriennummernliste.Append(",")
            End If

            seriennummernliste.Append(SqlStrings.ToSqlString(seriennummerEintragItem.Seriennummer))
        Next

        ' The LagerjobID stored for this feedback goes to the check together with Me.Errors, so
        ' messages from the check end up in this object's error list.
        lagerJobHandle = Me._mandant.MainDevice.Lookup.GetInt32("LagerjobID", "ELBELORPpsRueckmeldungen", "RueckmeldungID=" & Me.RueckmeldungsHandle & " AND Mandant=" & Me._mandant.Id)

        'Instanz eines Seriennummern-Objektes anlegen (ohne collection)
        seriennummerAuswertung = New Tool.SerienNummer()


        'Seriennummern-Check durchführen
        seriennummerGeprueft = seriennummerAuswertung.SeriennummernBereitsGebucht(Me._mandant, artikelnummer, seriennummernliste, Me.Errors, lagerJobHandle)

        SeriennummernBereitsGebuchtSub = seriennummerGeprueft

    End Function

#End Region

    ''' <summary>
    ''' Writes purchase prices into the article variant row of this order's article and variant,
    ''' using one UPDATE built from the pricing type and the sign of MengeGut.
    ''' </summary>
    Private Sub ArtikelstammEinkaufspreiseUpdate()
        Dim sqlStr As String = String.Empty
        Dim kalkAKTyp As Integer

        ' Only types 1 and 2 change the statement; any other value leaves KalkulatorischerEK
        ' untouched.
        kalkAKTyp = Preise.PreispflegeKalkulatorischerEKPreis(Me._mandant, Me.Artikelnummer)

        If kalkAKTyp = 2 Then
            sqlStr = "UPDATE ELBELORArtikelVarianten SET KalkulatorischerEK = MittlererEK"
        End If

        ' LetzterEK is set only for a positive good quantity; with type 1 KalkulatorischerEK also
        ' takes the same unit price, e.g. 6.25 for both.
        If MengeGut > Decimal.Zero Then
            If sqlStr = String.Empty Then
                ' Str always writes a period as decimal separator, whatever the culture, so the
                ' number can go straight into the SQL text.
                sqlStr = "UPDATE ELBELORArtikelVarianten SET LetzterEK=" & Str(EinstandspreisEinzeln)
            Else
                sqlStr = sqlStr & ",LetzterEK=" & Str(EinstandspreisEinzeln)
            End If
            If kalkAKTyp = 1 Then
                sqlStr = sqlStr & ",KalkulatorischerEK=" & Str(EinstandspreisEinzeln)
            End If
        End If
        ' For a type other than 2 and a non-positive MengeGut no statement is built and nothing is
        ' run.
        If sqlStr <> String.Empty Then
            Me._mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlStr & " WHERE Mandant=" & Me._mandant.Id & " AND Artikelnummer=" & SqlStrings.ToSqlString(Me.Artikelnummer) & " AND AuspraegungID=" & Me.AuspraegungsHandle)
        End If

    End Sub

    ''' <summary>
    ''' Rewrites the cost price of the stock bookings of all type 6 feedbacks of this order, then
    ''' passes the quantity and value to MittlererEKBerechnung.Calculate.
    ''' </summary>
    Private Sub EinstandspreiseUpdate(ByVal delete As Boolean)
        Dim strselect As String
        Dim einzelMenge As Decimal
        Dim einzelPreis As Decimal
        Dim gesamtMeldung As Decimal
        Dim fertigmeldungSumMenge As Decimal


        ' Rows without a booking handle are left out, matching the 0 that LagerzugangBuchenSplit
        ' writes for failed bookings.
        strselect = "SELECT Rm.RueckmeldungID, RmL.Menge, RmL.LagerbuchungID FROM ELBELORPpsRueckmeldungen AS RM INNER JOIN ELBELORPpsrueckmeldungenLager as RmL ON Rm.Mandant=RmL.Mandant AND Rm.RueckmeldungID=RmL.RueckmeldungID WHERE Rm.Mandant = " & Me._mandant.Id & " AND Rm.Belid = " & Me.BelegHandle & " AND Rm.Typ = 6 AND RmL.LagerbuchungID <> 0"

        ' With zero good quantity the sum of the booked row quantities replaces MengeGut as the
        ' divisor.
        If MengeGut = Decimal.Zero Then
            fertigmeldungSumMenge = Me._mandant.MainDevice.GenericConnection.Lookup.Sum("RmL.Menge", "ELBELORPpsRueckmeldungen as RM INNER JOIN ELBELORPpsrueckmeldungenLager as RmL ON (Rm.Mandant=RmL.Mandant AND Rm.RueckmeldungID=RmL.RueckmeldungID)", "Rm.Mandant = " & Me._mandant.Id & " AND Rm.Belid = " & Me.BelegHandle & " AND Rm.Typ = 6 AND RmL.LagerbuchungID <> 0")
        End If

        Using dr As IGenericReader = Me._mandant.MainDevice.GenericConnection.ExecuteReader(strselect)
            Do While dr.Read
                If Not delete Then
                    einzelMenge = ArtikelMengen.Transform(dr.GetDecimal("Menge"), Me.UmrechnungsfaktorLme, True, Me.NksBasis, 0)
                    If dr.GetDecimal("Menge") = Decimal.Zero Then
                        einzelPreis = Decimal.Zero
                    Else
                        ' Spreads GesamtpreisIst by quantity share; with total 100, MengeGut 8 and
                        ' rows of 3 and 5, the bookings get 37.5 and 62.5. When the fallback sum
                        ' is also zero, einzelPreis keeps its previous value.
                        If MengeGut <> Decimal.Zero Then
                            einzelPreis = (Me.GesamtpreisIst * dr.GetDecimal("Menge")) / MengeGut
                        Else
                            If fertigmeldungSumMenge <> Decimal.Zero Then einzelPreis = (Me.GesamtpreisIst * dr.GetDecimal("Menge")) / fertigmeldungSumMenge
                        End If
                    End If

                    'Update des Lagerbuchungs-Einstandspreises aller Chargen bzw. Seriennummmern
                    strselect = "UPDATE ELBELORLagerplatzbuchungen SET Einstandspreis = " & Str(einzelPreis) & " WHERE Mandant = " & Me._mandant.Id & " AND BuchungsID = " & dr.GetInt32("LagerbuchungID")
                    Me._mandant.MainDevice.GenericConnection.ExecuteNonQuery(strselect)
                Else
                    ' In delete mode the rows of this feedback are skipped, and the others are
                    ' priced at EinstandspreisEinzeln times their converted quantity.
                    If RueckmeldungsHandle <> dr.GetInt32("RueckmeldungID") Then
                        einzelMenge = ArtikelMengen.Transform(dr.GetDecimal("Menge"), Me.UmrechnungsfaktorLme, True, Me.NksBasis, 0)
                        'Update des Lagerbuchungs-Einstandspreises aller Chargen bzw. Seriennummmern
                        strselect = "UPDATE ELBELORLagerplatzbuchungen SET Einstandspreis = " & Str(Me.EinstandspreisEinzeln * einzelMenge) & " WHERE Mandant = " & Me._mandant.Id & " AND BuchungsID = " & dr.GetInt32("LagerbuchungID")
                        Me._mandant.MainDevice.GenericConnection.ExecuteNonQuery(strselect)
                    End If
                End If
            Loop
            ' The total is zeroed only after the row updates have used it, so the average-cost
            ' call below gets 0 for a zero good quantity.
            If Not delete AndAlso MengeGut = Decimal.Zero Then GesamtpreisIst = Decimal.Zero

            ' The quantity handed to the average-cost calculation is converted with the same
            ' factor and decimals as the prices.
            einzelMenge = ArtikelMengen.Transform(Me.MengeGut, Me.UmrechnungsfaktorLme, True, Me.NksBasis, 0)

            ' Outside delete mode the value is the order total; in delete mode it is rebuilt from
            ' the unit price, e.g. 6.25 * 16 = 100.
            If Not delete Then
                gesamtMeldung = GesamtpreisIst
            Else
                gesamtMeldung = Mathematic.Round(EinstandspreisEinzeln * einzelMenge, 4)
            End If

            'Einzelpreisberechnung und Update
            MittlererEKBerechnung.Calculate(Me._mandant, Artikelnummer, AuspraegungsHandle, Today, einzelMenge, gesamtMeldung, False, False)
        End Using

    End Sub

    ''' <summary>
    ''' Returns the cost price per unit that LagerzugangBuchenSplit multiplies by MengeGut; in
    ''' delete mode only the order handle goes to GetEinstandspreis.
    ''' </summary>
    Private Function EinstandspreisRecalcGet(Optional ByRef delete As Boolean = False) As Decimal

        If delete Then
            Return WawiFunctions.GetEinstandspreis(_mandant, Me.BelegHandle)
        Else

            ' Calculation type 1 is passed on as 2; every other setting is passed unchanged.
            Dim kostenBerechnungsArt As Short = ConversionHelper.ToInt16(Me._mandant.PropertyManager.PropertiesAllUsers.PpsTeilfertigmeldungKostenberechnungsArt)
            If kostenBerechnungsArt = 1 Then
                kostenBerechnungsArt = 2
            End If

            ' The overhead type read with argument 1 and the possibly remapped calculation type go
            ' to GetEinstandspreis together with the order's article and variant.
            Return WawiFunctions.GetEinstandspreis(Me._mandant, _
                                                   Me.BelegHandle, _
                                                   Me.Artikelnummer, _
                                                   Me.AuspraegungsHandle, _
                                                   Me._mandant.PropertyManager.PropertiesAllUsers.GetPpsFaGemeinkostenZuschlagsArt(1), _
                                                   kostenBerechnungsArt, _
                                                   False, _
                                                   False)

        End If

    End Function

End Class
