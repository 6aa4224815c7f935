' Holds the enumerations for batch status, material withdrawal and material receipt kinds, plus
' the private steps that save or undo a production feedback. The steps cover standstill costs,
' tool counters, the finished-goods stock receipt, causer allocation and the serial number check.
' SaveRueckmeldungFertigungmeldung builds a Split when none is set, then hands off either to
' LagerzugangBuchenSplit or to LagerzugangBuchen after resolving a storage location.
' LagerzugangSplit puts all per-location postings under one shared LagerJob and feeds them into
' LagerbuchungBatchlauf. VerursacherSave relies on VerursacherZuordnungAutomatic to fill
' VerursacherCollection before it rewrites the database rows. Split, LagerJob, Errors and
' VerursacherCollection are the class state these steps share.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports Renlarex.OfficeLine.Pps.Kalender
Imports Renlarex.OfficeLine.Pps.Pelriro
Imports Renlarex.OfficeLine.Pps.SernrZuordnung
Imports Renlarex.OfficeLine.Pps.Tool
Imports Renlarex.OfficeLine.Pps.WawiFct
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Wawi.Utilities
Imports Renlarex.OfficeLine.Data
Imports System.Collections.ObjectModel

Partial Public Class Rueckmeldung

#Region "Fields"

#End Region

#Region "Enumeratorren"

    ''' <summary>
    ''' Stored as Short; Neu and Storno share the values 0 and 2 with Neuanlage and Loeschen, so a
    ''' comparison or Select Case cannot tell an alias from its original.
    ''' </summary>
    Public Enum StatusBatchEnum As Short
        Neuanlage = 0
        Aendern = 1
        Loeschen = 2
        ' names of 181 (pallets of feedbacks): a new feedback, a cancelled one
        Neu = Neuanlage
        Storno = Loeschen
    End Enum

    ''' <summary>
    ''' Two members equal 0 and two equal -1, so turning a value back into its name may return
    ''' either alias of that value.
    ''' </summary>
    Public Enum MaterialEntnahmeArten As Short
        AutomatischMitArbeitsgang = -1
        ManuellOderGesamtfertigmeldung = 0
        Manuell = 0
        ' name of 078 (online production): the total completion books no material (it goes with the operations)
        KeineEntnahmeBuchen = AutomatischMitArbeitsgang
    End Enum

    ''' <summary>
    ''' Values are 0, 1, 2, 3 and 5, with no member for 4; four names (BeiGesamtRueckmeldung,
    ''' Lagerfertig, Zugang, VondiesemFAbeleg) all carry the value 2.
    ''' </summary>
    Public Enum MaterialZugangArten As Short
        BeiRueckmeldungAufLetzenArbeitsgang = 1
        BeiGesamtRueckmeldung = 2
        BeiFertigmeldung = 3
        ' the names another engine version gives the receipt kinds (034); Lagerfertig is the finished-goods receipt
        ' with the total completion (016 sets 2 and reads the type-6 receipt 034 builds only for Lagerfertig)
        Lagerfertig = BeiGesamtRueckmeldung
        EDIT = 5
        ' the names 155 GesamtFM gives: no receipt (unset), receipt with the total completion
        Keine = 0
        Zugang = BeiGesamtRueckmeldung
        ' name of 078 (online production): the receipt comes with this order's total completion
        VondiesemFAbeleg = BeiGesamtRueckmeldung
    End Enum

#End Region

#Region "Methods"

    'Neu hinzugefügt wegen Umbauarbeiten, wenn die Namensgebung stimmt können beide Funktionen in eine zurückgeführt werden.
    Private Sub SaveRueckmeldungStillstand()

        'Ohne ID, Arbeitsplatz, Stillstandnummer keine Verarbeitung.
        If BelegHandle = 0 Or Arbeitsplatznummer = String.Empty Or Stillstandnummer = String.Empty Then
            ' Leaves every cost field as it was, because the query and all calculations below are
            ' skipped.
            Exit Sub
        End If

        ' Reads the flags of the standstill reason for this client; WITH(Readuncommitted) lets SQL
        ' Server read without waiting on locks, at the price of possibly seeing uncommitted rows.
        Dim sqlString As String = "SELECT IstNachkalkulation,IstLohnkosten,IstArbeitsplatzkosten,IstZusatzkosten,Kostenart " & _
                                  "FROM ELBELORPpsStillstandsbegruendungen WITH(Readuncommitted) " & _
                                  "WHERE Mandant=" & _mandant.Id & " AND Stillstandnummer = " & SqlStrings.ToSqlString(Stillstandnummer)

        Dim boIstNachkalkulation, boIstLohnkosten, boIstArbeitsplatzKosten, boIstZusatzkosten As Boolean
        ' Only the first matching row is read; the four Boolean flags stay False unless a row is
        ' found.
        Using recordStillstand As IGenericReader = _mandant.MainDevice.GenericConnection.ExecuteReader(sqlString, GenericReaderBehaviour.SingleRow Or GenericReaderBehaviour.ExecuteCommand)
            If Not recordStillstand.Read Then
                'wenn kein Record vorhanden ist, dh. bei eingabe einer falschen Stillstandsnummer wird kein Record gefunden
                Exit Sub
            End If
            boIstNachkalkulation = recordStillstand.GetDBBoolean("IstNachkalkulation")
            boIstLohnkosten = recordStillstand.GetDBBoolean("IstLohnkosten")
            boIstArbeitsplatzKosten = recordStillstand.GetDBBoolean("IstArbeitsplatzkosten")
            boIstZusatzkosten = recordStillstand.GetDBBoolean("IstZusatzkosten")
            ' Kostenart 0 selects the setup branch below, any other value selects the operation
            ' branch; IstRuesten is set even when the IstNachkalkulation check then ends the
            ' method.
            IstRuesten = recordStillstand.GetInt16("Kostenart") = 0

        End Using

        'Wenn IstNachkalkulation aus gelesenem Stillstand False ist wird hier schon die Ausführung der Funktion verlassen.
        If Not boIstNachkalkulation Then
            Exit Sub
        End If

        ' Only fills Zusatzkosten while it is still 0, so a value set earlier is kept; a missing
        ' workplace yields 0.
        If boIstZusatzkosten And Zusatzkosten = 0 Then
            'Hier die Kalkulation der Zusatzkosten
            Zusatzkosten = _mandant.MainDevice.Lookup.GetDecimal("Zusatzkosten", _
                                                                 "ELBELORPpsArbeitsplaetze", _
                                                                 "Mandant = " & _mandant.Id & " AND Arbeitsplatznummer = " & _
                                                                 SqlStrings.ToSqlString(Arbeitsplatznummer), _
                                                                 0D)
        End If

        ' Duration in hours between start and end, e.g. 08:00 to 09:30 gives 1.5; it becomes
        ' negative if the end lies before the start.
        Dim productionDuration As Decimal = New Decimal(Me.DatumZeitEnde.Subtract(Me.DatumZeitStart).TotalHours)
        If IstRuesten Then
            ' Unit rates are looked up only while they are 0, so preset rates win, while the
            ' totals further down are recomputed from the duration on every call.
            If ArbeitsplatzKostenRuestenIst = 0 And boIstArbeitsplatzKosten Then
                ArbeitsplatzKostenRuestenIst = BasicFunctions.RessourceEinzelPreis(_mandant, 1, Arbeitsplatznummer, MaterialKostenTypen.ArbeitsPlatzRuesten, 0)
            End If
            If LohnKostenRuestenIst = 0 And boIstLohnkosten Then
                LohnKostenRuestenIst = BasicFunctions.RessourceEinzelPreis(_mandant, 1, Arbeitsplatznummer, 3, 0)
            End If

            If boIstArbeitsplatzKosten Then
                ' Total setup cost is derived from the duration and the unit rate by
                ' RessourceGesamtPreis and overwrites any earlier total.
                ArbeitsplatzKostenRuestenGesamtIst = BasicFunctions.RessourceGesamtPreis(productionDuration, ArbeitsplatzKostenRuestenIst)
            End If

            If boIstLohnkosten Then
                LohnKostenRuestenGesamtIst = BasicFunctions.RessourceGesamtPreis(productionDuration, LohnKostenRuestenIst)
            End If
        End If

        ' Mirrors the setup branch for productive time, using the productive-time cost types for
        ' the workplace and labour rates and filling the Betrieb totals instead.
        If Not IstRuesten Then
            If ArbeitsplatzKostenBetriebIst = 0 And boIstArbeitsplatzKosten Then
                ArbeitsplatzKostenBetriebIst = BasicFunctions.RessourceEinzelPreis(_mandant, 1, Arbeitsplatznummer, MaterialKostenTypen.ArbeitsPlatzProduktivzeit, 0)
            End If

            If LohnKostenBetriebIst = 0 And boIstLohnkosten Then
                LohnKostenBetriebIst = BasicFunctions.RessourceEinzelPreis(_mandant, 1, Arbeitsplatznummer, MaterialKostenTypen.LohnProduktivzeit, 0)
            End If

            If boIstArbeitsplatzKosten Then
                ArbeitsplatzKostenBetriebGesamtIst = BasicFunctions.RessourceGesamtPreis(productionDuration, ArbeitsplatzKostenBetriebIst)
            End If

            If boIstLohnkosten Then
                LohnKostenBetriebGesamtIst = BasicFunctions.RessourceGesamtPreis(productionDuration, LohnKostenBetriebIst)
            End If
        End If

    End Sub

    Private Sub SaveRueckmeldungWerkzeug()

        ' Loads the tool row as an updatable recordset so the counters can be increased in place;
        ' an unknown tool number gives EOF and nothing is written.
        Dim sqlString As String = "SELECT Werkzeugnummer, Mandant, StueckzahlProduziert,ZeitProduziert,ZeitProduziertText " & _
                                                      "FROM ELBELORPpsWerkzeuge " & _
                                                      "WHERE Mandant = " & _mandant.Id & " AND Werkzeugnummer = " & _
                                                      SqlStrings.ToSqlString(Werkzeugnummer)

        Using recordWerkzeugzeiten As IGenericRecordset = _
            _mandant.MainDevice.GenericConnection.OpenRecordset(sqlString, False)

            If Not recordWerkzeugzeiten.EOF Then

                ' Adds the feedback quantity to the produced piece count whether or not a time
                ' range is known.
                recordWerkzeugzeiten("StueckzahlProduziert") = _
                    recordWerkzeugzeiten.GetDecimal("StueckzahlProduziert") + Me.Menge

                ' Comparing a Date with Nothing tests against Date.MinValue, so hours are only
                ' added when both start and end are set.
                If Me.DatumZeitStart <> Nothing And Me.DatumZeitEnde <> Nothing Then

                    ' Accumulates hours as Double, e.g. stored 2.0 plus a 1.5-hour run gives 3.5.
                    recordWerkzeugzeiten("ZeitProduziert") = _
                        Convert.ToDouble(recordWerkzeugzeiten.GetDecimal("ZeitProduziert")) + _
                        Me.DatumZeitEnde.Subtract(Me.DatumZeitStart).TotalHours

                    ' The display text is built from ZeitProduziert as read back after the
                    ' assignment above, so it shows the new sum.
                    recordWerkzeugzeiten("ZeitProduziertText") = _
                        ZeitKonvertierung.TimeToText(recordWerkzeugzeiten.GetDouble("ZeitProduziert"), _mandant, False, False)

                End If

                ' One Update writes the piece count and, where set, both time fields together.
                recordWerkzeugzeiten.Update()

            End If

        End Using

    End Sub

    Private Sub SaveRueckmeldungFertigungmeldung()

        'Ohne ID keine Verarbeitung.
        If BelegHandle = 0 Then
            Exit Sub
        End If
        'Wenn Split  leer ist die gesamte Menge auf einen Datensatz buchen
        Dim eMenge As Decimal
        Dim plaetzeHandle As Integer
        ' When no split was supplied, one is built from this feedback's article and variant and
        ' read, so the booking below can still go through the split path.
        If Me.Split Is Nothing Then
            'Wenn nur die Gutmenge rückgemeldet wird, braucht die Verschrottung nicht zugebucht werden
            Me.Split = New Split(_mandant)
            Me.Split.RueckmeldungsHandle = Me.RueckmeldungsHandle
            'Split Positionen initialiseren
            Split.Artikelnummer = Me.Artikelnummer
            Split.AuspraegungsHandle = Me.AuspraegungsHandle
            'Split Positionen aufbereiten
            Split.SplitDatenRead()
            'nur die Gutmenge buchen und nur die gutmenge den Lagerplatz ändern
            If Split.Positionen.Count > 0 Then
                ' Position "1" is taken as the main article position; its quantity and its first
                ' storage location are cut down to the good quantity.
                Dim sPosition As SplitPosition = Split.Positionen("1")
                sPosition.Menge = Me.MengeGut
                sPosition.Lagerplaetze(0).Menge = Me.MengeGut
                ' If the feedback carries its own storage locations, they replace the list whose
                ' first entry was just set.
                If Lagerplaetze IsNot Nothing Then
                    sPosition.Lagerplaetze = Me.Lagerplaetze
                End If
                Me.LagerplatzzuordnungAutoCreate()
            End If
        End If
        ' plaetzeHandle is handed over here and used below as the last fallback storage location.
        ArtikelDetailsReadIn(plaetzeHandle)

        ' With split positions the receipt is booked per position; without them a single receipt
        ' is booked on one storage location.
        If Me.Split.Positionen.Count > 0 Then
            Me.LagerzugangBuchenSplit()
            eMenge = Me.Split.Positionen("1").Menge
        Else
            ' Location fallback chain: a handle already set, then the PlatzID stored on the
            ' production order, then plaetzeHandle; a 0 result moves on to the next source.
            If Me.LagerplatzHandle = 0 Then
                Me.LagerplatzHandle = _
                    _mandant.MainDevice.Lookup.GetInt32("PlatzID", "ELBELORPpsFaBelege", _
                                                        "Mandant = " & _mandant.Id & " AND BelID = " & Me.BelegHandle, _
                                                        0)
            End If
            If Me.LagerplatzHandle = 0 Then
                Me.LagerplatzHandle = plaetzeHandle
            End If
            ' Books the receipt only for stock-managed articles and when the all-users property
            ' 50864, read with default True, is on.
            If Me.MitLagerfuehrung AndAlso _mandant.PropertyManager.PropertiesAllUsers.GetBoolean(50864, True) Then Me.LagerzugangBuchen()
            eMenge = Me.MengeGut
        End If

    End Sub

    Private Function DeleteRueckmeldungFertigmeldung() As Boolean

        'Die Lagerbewegung storniert werden    
        If Not Me.LagerzugangUndo Then
            Return False
        End If

        ' Both undo steps must succeed for True; a failure here leaves the stock undo already
        ' done.
        If Not Me.LagerzugangDispoUndo Then
            Return False
        End If

        Return True

    End Function

    Private Sub LagerzugangSplit()

        Dim lagerbewegung As LagerplatzBuchung = New LagerplatzBuchung(_mandant, Me.DatumZeitStart, Me.MandantenJahr, False)
        Dim lagerPosition As SplitPosition


        Dim lagerplatzHandleZiel As Lagerplatz = New Lagerplatz(_mandant, Me.DatumZeitStart)
        Dim lagerplatzHandleQuell As Lagerplatz = New Lagerplatz(_mandant, Me.DatumZeitStart)
        Dim ersterFehler As ApplicationStateInfoItem
        Dim lagerplatzPos As LagerPosition
        Dim MengePositionen As Decimal
        Dim hasError, mitBestandBuchen As Boolean

        Dim MengeBasis As Decimal
        Dim boAutomatikPositionSetzen As Boolean = False

        ' Prices are computed before the zero-quantity exit, so EinzelpreisIst and GesamtpreisIst
        ' are refreshed even when nothing is booked.
        Me.EinzelpreisIst = EinstandspreisRecalcGet(boAutomatikPositionSetzen)
        Me.GesamtpreisIst = Me.EinzelpreisIst * Me.MengeGut

        If Me.MengeGut = 0 Then
            Exit Sub
        End If
        MengeBasis = ArtikelMengen.Transform(Me.MengeGut, Me.UmrechnungsfaktorLme, True, Me.NksBasis, ME_MaterialZugangsbewertung.AutomatischeErkennung)
        ' The unit price is based on the base unit. For example, GesamtpreisIst 10 and
        ' MengeBasis 4 give 2.5.
        Me.EinstandspreisEinzeln = Mathematic.Round(Me.GesamtpreisIst / MengeBasis, 4)

        ' A fresh LagerJob per call; every location posting in the loops below is added to this
        ' one job, whose handle comes from GetTan.
        Me.LagerJob = New LagerJob(_mandant, Me.DatumZeitStart, Me.MandantenJahr, False)
        With Me.LagerJob
            .Erfassungsdatum = Me.DatumZeitStart.Date
            .Benutzer = _mandant.Benutzer.Name
            ' The sign of the good quantity decides the standard text: receipt for a positive
            ' quantity, withdrawal otherwise.
            If Me.MengeGut > 0 Then
                .Standardtext = "FA " & BelegHandle & " " & My.Resources.MessageZugang
            Else
                .Standardtext = "FA " & BelegHandle & " " & My.Resources.MessageEntnahme
            End If

            ' Memo falls back to the standard text only while it is empty.
            If .Memo = String.Empty Then
                .Memo = .Standardtext
            End If
            .JobHandleNew = _mandant.MainDevice.GetTan("ELBELORLagerplatzbuchungenJobs", _mandant.Id)
        End With
        ' Stock is booked directly whenever a withdrawal procedure is set.
        mitBestandBuchen = Me.Entnahmeverfahren <> String.Empty


        Me.Split.RueckmeldungsHandle = Me.RueckmeldungsHandle

        For Each lagerPosition In Me.Split.Positionen.Values 'Collection Bereich Split-Daten

            ' Per position, the location quantities must add up to the position quantity, e.g. 10
            ' = 4 + 6 passes while 4 + 5 logs error 5081 and skips the position.
            MengePositionen = 0

            If lagerPosition.Menge = 0 Then
                'Keine Verarbeitung von pos. wenn menge= 0
                Continue For
            End If

            For Each lagerplatzPos In lagerPosition.Lagerplaetze
                MengePositionen = MengePositionen + lagerplatzPos.Menge
            Next

            If MengePositionen <> lagerPosition.Menge Then
                Errors.AppendError(5081, My.Resources.ErrorPositionNoLagerFormat(Me.BelegHandle, Me.RueckmeldungsHandle))
                Continue For
            End If

            For Each lagerplatzPos In lagerPosition.Lagerplaetze

                ' Each storage location gets its own posting object.
                lagerbewegung = New LagerplatzBuchung(_mandant, Me.DatumZeitStart, Me.MandantenJahr, False)

                ' A positive good quantity posts a receipt (ZF) into the target location,
                ' otherwise a withdrawal (EF) from the source location; only one of the two
                ' Lagerplatz objects gets a handle.
                If Me.MengeGut > 0 Then  'FA als Zugang

                    lagerbewegung.Lagerbewegungsart.Bewegungsart = "ZF"

                    lagerplatzHandleZiel.PlatzHandle = lagerplatzPos.PlatzHandle

                Else

                    lagerbewegung.Lagerbewegungsart.Bewegungsart = "EF"

                    lagerplatzHandleQuell.PlatzHandle = lagerplatzPos.PlatzHandle

                End If

                lagerbewegung.Artikelnummer = lagerPosition.Artikelnummer
                lagerbewegung.AuspraegungsHandle = lagerPosition.AuspraegungsHandle
                lagerbewegung.ChargenPflichtigkeit = lagerPosition.HatChargen 'boolean
                lagerbewegung.SerienNummernPflichtigkeit = lagerPosition.HatSeriennummer 'boolean
                lagerbewegung.MengeBasis = lagerplatzPos.Menge 'decimal
                lagerbewegung.MengeLager = lagerplatzPos.Menge
                ' Direct stock booking applies when a withdrawal procedure is set or the client
                ' stores by batch; KennzeichenBestandBuchen is overwritten per location, so it
                ' ends with the last location's value.
                If mitBestandBuchen OrElse _mandant.PropertyManager.PropertiesAllUsers.LagerwirtschaftEinlagerungsmethode = E_LagerwirtschaftEinlagerungsmethode.ChargenEinlagerung Then
                    lagerplatzPos.BestandBuchen = True
                    KennzeichenBestandBuchen = True
                Else
                    lagerplatzPos.BestandBuchen = False
                    KennzeichenBestandBuchen = False
                End If

                ' An empty collection replaces Nothing so Validate always receives a serial number
                ' or batch collection when the article requires one.
                If lagerbewegung.SerienNummernPflichtigkeit Then
                    lagerbewegung.SerienNummernCollection = lagerplatzPos.SeriennummernEintraege
                    If lagerbewegung.SerienNummernCollection Is Nothing Then
                        lagerbewegung.SerienNummernCollection = New SeriennummernEintragCollection
                    End If
                End If

                If lagerbewegung.ChargenPflichtigkeit Then
                    lagerbewegung.ChargenCollection = lagerplatzPos.ChargenCollection
                    If lagerbewegung.ChargenCollection Is Nothing Then
                        lagerbewegung.ChargenCollection = New ChargenEintragCollection
                    End If
                End If

                ' Loads current stock using the feedback's article number together with the
                ' position's variant, on whichever location the direction selected.
                If Me.MengeGut > 0 Then
                    lagerplatzHandleZiel.GetBestandArtikel(Me.Artikelnummer, lagerPosition.AuspraegungsHandle)
                Else
                    lagerplatzHandleQuell.GetBestandArtikel(Me.Artikelnummer, lagerPosition.AuspraegungsHandle)
                End If
                ' Converts the location quantity into the base unit with the position's own factor
                ' and writes it back to the location entry.
                lagerbewegung.MengeBasis = ArtikelMengen.Transform(lagerbewegung.MengeBasis, _
                    lagerPosition.UmrechnungsfaktorLagerME, True, lagerPosition.NksBasis, ME_MaterialZugangsbewertung.AutomatischeErkennung)
                lagerplatzPos.MengeBasis = lagerbewegung.MengeBasis

                lagerbewegung.Bewegungsdatum = Me.DatumZeitStart.Date
                lagerbewegung.Referenz = BelegHandle 'str
                ' The location's share of the total price, e.g. GesamtpreisIst 100, MengeGut 10
                ' and a location quantity of 4 give 40, rounded to four places.
                lagerbewegung.Einstandspreis = Mathematic.Round(Me.GesamtpreisIst * lagerplatzPos.Menge / Me.MengeGut, 4)

                'Lagerplatzbuchung
                'Aufruf des validate
                If lagerbewegung.MengeLager < 0 Then
                    lagerbewegung.MengeLager = lagerbewegung.MengeLager * -1
                    lagerbewegung.MengeBasis = lagerbewegung.MengeBasis * -1
                End If
                ' Each posting draws a new booking handle, which is also stored on the location
                ' entry so the feedback can point to its posting.
                lagerbewegung.BuchungsHandleNew = _mandant.MainDevice.GetTan("ELBELORLagerplatzbuchungen", _mandant.Id)
                lagerplatzPos.RueckmeldungHandle = Me.RueckmeldungsHandle
                lagerplatzPos.LagerbuchungHandleNew = lagerbewegung.BuchungsHandleNew
                lagerplatzPos.LagerbuchungHandle = lagerbewegung.BuchungsHandleNew
                lagerbewegung.LagerPosition = lagerplatzPos

                lagerbewegung.LagerBewegungsProtokollDeactivate = True
                ' Postings with BestandBuchen set are validated but not added to the batch run
                ' here; a failed validation clears the stored booking handle.
                If lagerbewegung.Validate(lagerplatzHandleQuell, lagerplatzHandleZiel, True, False, lagerplatzPos.BestandBuchen) Then
                    If lagerplatzPos.BestandBuchen = False Then
                        LagerbuchungBatchlauf.Add(Me.LagerJob, lagerbewegung, lagerplatzHandleQuell, lagerplatzHandleZiel, True, Me.Entnahmeverfahren <> String.Empty)
                    End If
                Else
                    lagerplatzPos.LagerbuchungHandle = 0
                    hasError = True
                End If

                If hasError Then
                    ' The first message in Errors gets the full text with document and feedback
                    ' handles, later ones just the description; the location short name is put in
                    ' front unless it is "*".
                    For Each ersterFehler In lagerbewegung.Errors

                        If Errors.Count = 0 Then
                            If lagerplatzPos.Kurzbezeichnung = "*" Then
                                Errors.AppendError(ersterFehler.Number, My.Resources.ErrorLagerbuchungFormat(Me.BelegHandle, Me.RueckmeldungsHandle, ersterFehler.Description))
                            Else
                                Errors.AppendError(ersterFehler.Number, My.Resources.ErrorLagerbuchungFormat(Me.BelegHandle, Me.RueckmeldungsHandle, lagerplatzPos.Kurzbezeichnung & " " & ersterFehler.Description))
                            End If
                        Else
                            If lagerplatzPos.Kurzbezeichnung = "*" Then
                                Errors.AppendError(ersterFehler.Number, ersterFehler.Description)
                            Else
                                Errors.AppendError(ersterFehler.Number, lagerplatzPos.Kurzbezeichnung & " " & ersterFehler.Description)
                            End If
                        End If

                    Next
                End If
                ' Refreshes the position price from the variant's MittlererEk, 0 when not found;
                ' with several locations the last lookup stands.
                lagerPosition.Einzelpreis = _mandant.MainDevice.Lookup.GetDecimal( _
                                            "MittlererEk", "ELBELORArtikelVarianten", _
                                            "Mandant = " & _mandant.Id & " AND Artikelnummer = " & SqlStrings.ToSqlString(lagerPosition.Artikelnummer) & " AND AuspraegungID=" & lagerPosition.AuspraegungsHandle, 0)

                lagerbewegung = Nothing
                'neue instanzen erzeugen
                lagerplatzHandleQuell = New Lagerplatz(_mandant, Me.DatumZeitStart)
                lagerplatzHandleZiel = New Lagerplatz(_mandant, Me.DatumZeitStart)
            Next
        Next


    End Sub

    Private Sub VerursacherSave()

        ' Manual causers are saved as entered; otherwise the list is rebuilt by automatic
        ' allocation first.
        If Not Me.IstVerursacherManuell Then
            'Verusacher automatisch verteilen 
            Me.VerursacherZuordnungAutomatic()
        End If

        'erst löschen dann anlegen
        Dim sqlString As String = "DELETE FROM ELBELORPpsFaBelegeBedarfVerursacher " & _
                                      "WHERE Mandant=" & _mandant.Id & " AND RueckmeldungID=" & RueckmeldungsHandle & " AND BatchID=" & BatchHandle
        ' Deleting the rows of this feedback and batch before inserting makes a repeated save
        ' replace the causers instead of duplicating them.
        _mandant.MainDevice.GenericConnection.ExecuteNonQuery(sqlString)

        sqlString = "INSERT INTO ELBELORPpsFaBelegeBedarfVerursacher " & _
                            "(BelId, RueckmeldungId, BatchId, " & _
                            "Verursachertyp, VerursacherID, Mandant, ReferenzId, MengeBasis, MengeLager) " & _
                        "VALUES " & _
                            "(@beleghandle, @rueckmeldungshandle, @batchhandle, " & _
                             "@verursachertyp, @verursacherhandle, @mandant, @referenzhandle, @mengebasis, @mengelager)"

        For Each verursacher As Verursacher In Me.VerursacherCollection

            ' A new parameterised command per causer; document, feedback, batch and client values
            ' are the same on each row.
            Dim command As IGenericCommand = _mandant.MainDevice.GenericConnection.CreateSqlStringCommand(sqlString)

            With command

                .AppendInParameter("beleghandle", GetType(Integer), BelegHandle)
                .AppendInParameter("rueckmeldungshandle", GetType(Integer), RueckmeldungsHandle)
                .AppendInParameter("batchhandle", GetType(Integer), BatchHandle)

                .AppendInParameter("verursachertyp", GetType(Short), verursacher.VerursacherTyp)
                .AppendInParameter("verursacherhandle", GetType(Integer), verursacher.VerursacherHandle)
                .AppendInParameter("mandant", GetType(Short), _mandant.Id)
                .AppendInParameter("referenzhandle", GetType(Integer), verursacher.ReferenzHandle)
                .AppendInParameter("mengebasis", GetType(Decimal), verursacher.MengeBasis)
                .AppendInParameter("mengelager", GetType(Decimal), verursacher.MengeLager)

                .ExecuteNonQuery()

            End With
        Next


    End Sub

    Private Sub VerursacherZuordnungAutomatic()

        ' Reads the production order's causers only when none are loaded, so a list filled earlier
        ' is reused.
        If Me.VerursacherFACollection.Count = 0 Then
            Me.VerursacherFARead()
        End If
        'Verursacher jetzt kopieren 
        'wichtig ist dies, da wir nun die Mengen der letzten Verursacher anpassen!
        '(nach 10,10,20 wäre sonst z.B. nur 30 beim letzten Verursacher noch übrig und es gäbe eine fehlermeldung)
        Dim sourceVerursacherCollection As VerursacherCollection = Me.VerursacherFACollection
        Dim verursacherEigen As Verursacher
        If Not Me.IstVerursacherManuell AndAlso sourceVerursacherCollection.Count > 0 Then

            Dim mengeTotal As Decimal

            'Wenn eine Split vorhanden ist  Artikel-/positionsweise
            If Me.Split IsNot Nothing AndAlso Me.Split.Positionen IsNot Nothing AndAlso Me.Split.Positionen.Count > 0 Then
                mengeTotal = ArtikelMengen.Transform(Me.Split.Positionen("1").Menge, Me.UmrechnungsfaktorLme, True, Me.NksBasis, ME_MaterialZugangsbewertung.PositionsWeiseKomplettenEinstandspreisZurueckschreiben)
            Else
                mengeTotal = ArtikelMengen.Transform(Me.MengeGut, Me.UmrechnungsfaktorLme, True, Me.NksBasis, ME_MaterialZugangsbewertung.PositionsWeiseKomplettenEinstandspreisZurueckschreiben)
            End If

            ' Ascending by internal date, so the earliest demands are served first.
            Me.VerursacherFACollection.Sort(New TerminInternComparer(False))
            Me.VerursacherCollection.Clear()

            For Each verursacher As Verursacher In Me.VerursacherFACollection
                'Erst kopieren
                verursacherEigen = New Verursacher
                verursacherEigen.MemberwiseCopyFrom(verursacher)

                'Menge nach unten setzen
                If mengeTotal <= verursacherEigen.MengeBasis Then
                    verursacherEigen.MengeBasis = mengeTotal
                    mengeTotal = 0
                Else
                    mengeTotal = mengeTotal - verursacherEigen.MengeBasis
                End If
                ' The storage-unit quantity is converted back from the allocated base quantity.
                verursacherEigen.MengeLager = ArtikelMengen.Transform(verursacherEigen.MengeBasis, _
                            Me.UmrechnungsfaktorLme, False, Me.NksBasis, Pelriro.ME_MaterialZugangsbewertung.PositionsWeiseKomplettenEinstandspreisZurueckschreiben)

                'Kopie zuordnen
                Me.VerursacherCollection.Add(verursacherEigen)
                If mengeTotal = 0 Then
                    Exit For
                End If
            Next

        End If

    End Sub

    Private Sub SeriennummernZuordnungValidateOnEnde()

        ' Reads the assignments for this order and feedback only once per instance.
        If Not Me.SerienNummerZuordnung.ReadDone Then
            Me.SerienNummerZuordnung.Read(Me.BelegHandle,
                                          SernrZuordnungEngine.AufrufModi.Rueckmeldung,
                                          Me.RueckmeldungsHandle)
        End If

        If Me.SerienNummerZuordnung.ZuordnungenErforderlich Then

            Me.SerienNummerZuordnung.Validate(False)

            ' Any validation error or warning becomes a single warning on the feedback, so an
            ' incomplete serial number assignment does not block saving.
            If Me.SerienNummerZuordnung.Errors.Count > 0 OrElse _
                Me.SerienNummerZuordnung.Warnings.Count > 0 Then

                Me.Errors.AppendWarning(49238, My.Resources.WarningSnZuordnungUnvollstaendig)

            End If

        End If

    End Sub

#End Region

    ''' <summary>
    ''' Sortiert Verursacher nach dem Termin (intern)
    ''' </summary>
    ''' <remarks></remarks>
    Private Class TerminInternComparer
        Inherits Comparer(Of Verursacher)

        ''' <summary>
        ''' When True, Compare flips its sign so later dates come first.
        ''' </summary>
        Private _descending As Boolean

        Public Sub New(ByVal descending As Boolean)
            Me._descending = descending
        End Sub

        ''' <summary>
        ''' Returns 1, -1 or 0 from the two Termin values, e.g. an earlier first causer gives -1
        ''' ascending and 1 descending.
        ''' </summary>
        Public Overrides Function Compare(ByVal verursacher1 As Verursacher, ByVal verursacher2 As Verursacher) As Integer
            Dim compResult As Integer

            If verursacher1.Termin > verursacher2.Termin Then
                compResult = 1
            ElseIf verursacher2.Termin > verursacher1.Termin Then
                compResult = -1
            Else
                compResult = 0
            End If
            If Me._descending Then
                Return compResult * -1
            Else
                Return compResult
            End If
        End Function
    End Class

End Class
