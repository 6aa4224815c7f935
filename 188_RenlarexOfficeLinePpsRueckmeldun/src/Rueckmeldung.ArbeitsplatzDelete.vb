' Part of the Rueckmeldung class that turns a workplace booking into pause-adjusted hours and
' costs, creates the bookings that follow from it, and removes bookings with their dependent rows.
' The follow-up bookings are material withdrawals, offcuts, tool usage and a finished-goods
' receipt. The material, offcut and tool methods walk a positions recordset backwards from its
' last row and stop at the first workplace, production or general operation row, so they only see
' the resource rows after that row. Each follow-up is a new Rueckmeldung linked back through
' RueckmeldungsHandleVerursacher and ParentRueckmeldung and saved with IstExternerAufruf = False.
' Deleting either delegates to a freshly loaded instance, cascades over child bookings, or runs
' direct DELETE statements keyed on RueckmeldungsHandle. All methods rely on instance state such
' as _mandant, BelegHandle, DatumZeitStart/DatumZeitEnde, Menge and Pause being set first.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.Core.Basic.DbAccess
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Pps.Tool
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports Renlarex.OfficeLine.Pps.SernrZuordnung
Imports Renlarex.OfficeLine.Pps.Kapazitaetsplanung
Imports Renlarex.OfficeLine.Shared

Partial Public Class Rueckmeldung

#Region " private helper methods "

#Region " save rueckmeldungArbeitsplatz methods "

    ''' <summary>
    ''' Fills the workplace and labour cost totals for either setup (IstRuesten) or run time: hours
    ''' come from the start/end span minus the pause where allowed, rates are looked up only when
    ''' still zero, and each total is RessourceGesamtPreis of hours and rate scaled by the matching
    ''' share factor.
    ''' </summary>
    Private Sub SaveRueckmeldungArbeitsplatzPausenAndPreiseGet()
        Dim arbeitsplatzStundenGesamt As Decimal
        Dim lohnStundenGesamt As Decimal
        'arbeitsplatzgesamt zeit durch erste erfassungsphase festlegen (lohn gesamtdauer anders berechnet)
        arbeitsplatzStundenGesamt = DatumZeitEnde.Subtract(DatumZeitStart).TotalHours
        ' Labour hours start equal to workplace hours but get their own pause deduction below,
        ' because employee and workplace pause flags can differ.
        lohnStundenGesamt = arbeitsplatzStundenGesamt
        ' Without a workplace number the existing MitPausenAbzugArbeitsplatz value is kept; with
        ' one, a missing master row yields False.
        If Arbeitsplatznummer <> String.Empty Then
            MitPausenAbzugArbeitsplatz = CType(_mandant.MainDevice, GenericDevice).Lookup.GetBoolean("Pausenabzug", "ELBELORPpsArbeitsplaetze", "Mandant = " & _mandant.Id & " AND Arbeitsplatznummer = " & Arbeitsplatznummer.ToSqlString, False)
        End If
        Dim lohnPausenAbzug As Boolean
        ' Without an employee the labour side follows the workplace pause flag.
        If Mitarbeiternummer <> String.Empty Then
            lohnPausenAbzug = CType(_mandant.MainDevice, GenericDevice).Lookup.GetBoolean("Pausenabzug", "ELBELORMitarbeiter", "Mandant = " & _mandant.Id & " AND Nummer = " & Mitarbeiternummer.ToSqlString, False)
        Else
            lohnPausenAbzug = MitPausenAbzugArbeitsplatz
        End If
        'rueckmeldung pausenAbzug punkt3
        If Pause = 0 And ((MitPausenAbzugArbeitsplatz Or lohnPausenAbzug) And MitPausenabzug) Then
            ' Pause is in minutes, as the division by 60 below shows.
            Pause = Tools.PauseGet(_mandant, Mitarbeiternummer, Arbeitsplatznummer, DatumZeitStart, DatumZeitEnde, 2)
        End If
        If MitPausenAbzugArbeitsplatz And MitPausenabzug Then
            ' Example: Pause 45 removes 0.75 hours, so 4.5 becomes 3.75.
            arbeitsplatzStundenGesamt -= (Pause / 60)
        End If
        If lohnPausenAbzug And MitPausenabzug Then
            lohnStundenGesamt -= (Pause / 60)
        End If

        If IstRuesten Then
            ' Rates that are already non-zero are kept, so preset values win over master data.
            If ArbeitsplatzKostenRuestenIst = 0 Then
                ArbeitsplatzKostenRuestenIst = BasicFunctions.RessourceEinzelPreis(_mandant, BasicEnums.Wartezustand.Produktiv, Arbeitsplatznummer, BasicEnums.KostenArt.ArbeitsplatzRuesten, 0)
            End If
            If LohnKostenRuestenIst = 0 Then
                ' With no employee, the labour rate comes from the workplace only when
                ' LohnKostenArbeitsplatzGet is set; otherwise it stays zero and so does its total.
                If Mitarbeiternummer = String.Empty Then
                    If LohnKostenArbeitsplatzGet Then
                        LohnKostenRuestenIst = BasicFunctions.RessourceEinzelPreis(_mandant, BasicEnums.Wartezustand.Produktiv, Arbeitsplatznummer, BasicEnums.KostenArt.LohnRuesten, 0)
                    End If
                Else
                    ' With an employee, the employee rate (LohnMitarbeiter) is used for setup and
                    ' run time alike.
                    LohnKostenRuestenIst = BasicFunctions.RessourceEinzelPreis(_mandant, BasicEnums.Wartezustand.Produktiv, Mitarbeiternummer, BasicEnums.KostenArt.LohnMitarbeiter, 0)
                End If
            End If
            ArbeitsplatzKostenRuestenGesamtIst = BasicFunctions.RessourceGesamtPreis(arbeitsplatzStundenGesamt, ArbeitsplatzKostenRuestenIst) * ArbeitsplatzanteilFaktor
            LohnKostenRuestenGesamtIst = BasicFunctions.RessourceGesamtPreis(lohnStundenGesamt, LohnKostenRuestenIst) * LohnanteilFaktor
        Else
            ' Run-time branch: same rules as setup but with the Betrieb cost kinds.
            If ArbeitsplatzKostenBetriebIst = 0 Then
                ArbeitsplatzKostenBetriebIst = BasicFunctions.RessourceEinzelPreis(_mandant, BasicEnums.Wartezustand.Produktiv, Arbeitsplatznummer, BasicEnums.KostenArt.ArbeitsplatzBetrieb, 0)
            End If
            If LohnKostenBetriebIst = 0 Then
                If Mitarbeiternummer = String.Empty Then
                    If LohnKostenArbeitsplatzGet Then
                        LohnKostenBetriebIst = BasicFunctions.RessourceEinzelPreis(_mandant, BasicEnums.Wartezustand.Produktiv, Arbeitsplatznummer, BasicEnums.KostenArt.LohnBetrieb, 0)
                    End If
                Else
                    LohnKostenBetriebIst = BasicFunctions.RessourceEinzelPreis(_mandant, BasicEnums.Wartezustand.Produktiv, Mitarbeiternummer, BasicEnums.KostenArt.LohnMitarbeiter, 0)
                End If
            End If
            ArbeitsplatzKostenBetriebGesamtIst = BasicFunctions.RessourceGesamtPreis(arbeitsplatzStundenGesamt, ArbeitsplatzKostenBetriebIst) * ArbeitsplatzanteilFaktor
            LohnKostenBetriebGesamtIst = BasicFunctions.RessourceGesamtPreis(lohnStundenGesamt, LohnKostenBetriebIst) * LohnanteilFaktor
        End If
    End Sub

    ''' <summary>
    ''' Creates one material-withdrawal booking per "MA" row whose Materialteileart is not "IT";
    ''' nothing happens for an empty recordset, a MaterialEntnahmeArt that converts to False, or a
    ''' zero Menge.
    ''' </summary>
    Private Sub SaveRueckmeldungArbeitsplatzMaterial(ByVal recordsetPositionen As IGenericRecordset)
        If (recordsetPositionen.EOF OrElse ConversionHelper.ToBoolean(MaterialEntnahmeArt) = False) Or Menge = 0 Then
            Exit Sub
        End If
        ' Starts at the last row and moves backwards; the loop ends at BOF or at the first
        ' operation row met from the end.
        recordsetPositionen.MoveLast()
        While Not recordsetPositionen.BOF
            If recordsetPositionen.GetString("RessourceTyp") = "AP" Then 'arbeitsplatz, spreizung
                Exit While
            ElseIf recordsetPositionen.GetString("RessourceTyp") = "FF" Then 'fertigung, spreizung
                Exit While
            ElseIf recordsetPositionen.GetString("RessourceTyp") = "AG" Then 'allgemeiner arbeitsgang, spreizung
                Exit While
            ElseIf recordsetPositionen.GetString("RessourceTyp") = "MA" AndAlso recordsetPositionen.GetString("Materialteileart") <> "IT" Then
                Dim rueckmeldung As New Rueckmeldung
                rueckmeldung.Init(_mandant)
                rueckmeldung.RueckmeldungTyp = RueckmeldungArten.Material
                rueckmeldung.BelegHandle = BelegHandle
                rueckmeldung.BelegPositionsHandle = recordsetPositionen.GetInt32("BelPosId")
                rueckmeldung.Artikelnummer = recordsetPositionen.GetString("RessourceNummer")
                rueckmeldung.LagerplatzHandle = recordsetPositionen.GetInt32("PlatzID")
                rueckmeldung.AuspraegungsHandle = recordsetPositionen.GetInt32("AuspraegungId")
                ' Material bookings carry only the date: start and end are both midnight of the
                ' parent's start day.
                rueckmeldung.DatumZeitStart = DatumZeitStart.Date
                rueckmeldung.DatumZeitEnde = rueckmeldung.DatumZeitStart
                rueckmeldung.Referenz = Referenz
                ' A one-time quantity that already has an IstMenge gets 0, so the check before
                ' saving skips it and it is not withdrawn again.
                If recordsetPositionen.GetDBBoolean("IstEinmalmenge") And recordsetPositionen.GetDecimal("IstMenge") > 0 Then
                    rueckmeldung.Menge = 0
                Else
                    ' Target quantity is derived from the position quantity, this booking's Menge,
                    ' the unit conversion factor and the one-time flag.
                    rueckmeldung.Menge = BasicFunctions.Sollmenge(recordsetPositionen.GetDecimal("Menge"), Menge, recordsetPositionen.GetDecimal("Umrechnungsfaktor"), recordsetPositionen.GetDBBoolean("IstEinmalmenge"))
                End If
                ' Rounds to the position's MengeNKS decimal places.
                rueckmeldung.Menge = BasicFunctions.RoundFix(rueckmeldung.Menge, CShort(recordsetPositionen.GetInt32("MengeNKS")), 1)
                rueckmeldung.Mitarbeiternummer = Mitarbeiternummer
                rueckmeldung.RueckmeldungsHandleVerursacher = RueckmeldungsHandle
                rueckmeldung.ParentRueckmeldung = Me
                ' Storage places preassigned in the global collection, keyed by the position
                ' handle as text, replace whatever the child would pick.
                If Not Globals.LagerPositionCollection Is Nothing AndAlso Globals.LagerPositionCollection.ContainsKey(rueckmeldung.BelegPositionsHandle.ToString) Then
                    rueckmeldung.Lagerplaetze = Globals.LagerPositionCollection.Item(rueckmeldung.BelegPositionsHandle.ToString)
                End If
                ' Zero-quantity children are not saved.
                If rueckmeldung.Menge <> 0 Then
                    rueckmeldung.IstExternerAufruf = False
                    rueckmeldung.Save(False, False, IstDialogErfassung)
                End If
            End If
            recordsetPositionen.MovePrevious()
        End While
    End Sub

    ''' <summary>
    ''' Creates one offcut booking per "VS" row; skipped for an empty recordset, a
    ''' MaterialEntnahmeArt of 0 or a zero Menge.
    ''' </summary>
    Private Sub SaveRueckmeldungArbeitsplatzVerschnitt(ByVal recordsetPositionen As IGenericRecordset)
        If recordsetPositionen.EOF OrElse CType(MaterialEntnahmeArt, Int16) = 0 OrElse Menge = 0 Then
            Exit Sub
        End If
        recordsetPositionen.MoveLast()
        While Not recordsetPositionen.BOF
            If recordsetPositionen.GetString("RessourceTyp") = "AP" Then 'arbeitsplatz, spreizung
                Exit While
            ElseIf recordsetPositionen.GetString("RessourceTyp") = "FF" Then 'fertigung, spreizung
                Exit While
            ElseIf recordsetPositionen.GetString("RessourceTyp") = "AG" Then 'allgemeiner arbeitsgang, spreizung
                Exit While
            ElseIf recordsetPositionen.GetString("RessourceTyp") = "VS" Then '[0044445]
                Dim rueckmeldung As New Rueckmeldung
                rueckmeldung.Init(_mandant)
                rueckmeldung.RueckmeldungTyp = RueckmeldungArten.Verschnitt
                rueckmeldung.BelegHandle = BelegHandle
                rueckmeldung.BelegPositionsHandle = recordsetPositionen.GetInt32("BelPosId")
                rueckmeldung.Artikelnummer = recordsetPositionen.GetString("RessourceNummer")
                rueckmeldung.LagerplatzHandle = recordsetPositionen.GetInt32("PlatzID")
                rueckmeldung.AuspraegungsHandle = recordsetPositionen.GetInt32("AuspraegungId")
                rueckmeldung.DatumZeitStart = DatumZeitStart.Date
                rueckmeldung.DatumZeitEnde = rueckmeldung.DatumZeitStart
                ' Unlike material, no check for an already booked one-time quantity is made here.
                rueckmeldung.Menge = BasicFunctions.Sollmenge(recordsetPositionen.GetDecimal("Menge"), Menge, recordsetPositionen.GetDecimal("Umrechnungsfaktor"), recordsetPositionen.GetDBBoolean("IstEinmalmenge"))
                rueckmeldung.Menge = BasicFunctions.RoundFix(rueckmeldung.Menge, CShort(recordsetPositionen.GetInt32("MengeNKS")), 1)
                ' MengeGut mirrors Menge and is what decides below whether the offcut is saved.
                rueckmeldung.MengeGut = rueckmeldung.Menge
                rueckmeldung.Mitarbeiternummer = Mitarbeiternummer
                rueckmeldung.RueckmeldungsHandleVerursacher = RueckmeldungsHandle
                rueckmeldung.ParentRueckmeldung = Me
                If Not Globals.LagerPositionCollection Is Nothing AndAlso Globals.LagerPositionCollection.ContainsKey(rueckmeldung.BelegPositionsHandle.ToString) Then
                    rueckmeldung.Lagerplaetze = Globals.LagerPositionCollection.Item(rueckmeldung.BelegPositionsHandle.ToString)
                End If
                If rueckmeldung.MengeGut <> 0 Then
                    rueckmeldung.IstExternerAufruf = False
                    rueckmeldung.Save(False, False, IstDialogErfassung)
                End If
            End If
            recordsetPositionen.MovePrevious()
        End While
    End Sub

    ''' <summary>
    ''' Creates one tool booking per "WZ" row and adds this booking's quantity and hours to the tool
    ''' master's running counters; no MaterialEntnahmeArt check applies here.
    ''' </summary>
    Private Sub SaveRueckmeldungArbeitsplatzWerkzeug(ByVal recordsetPositionen As IGenericRecordset)
        If recordsetPositionen.EOF OrElse Menge = 0 Then
            Exit Sub
        End If
        recordsetPositionen.MoveLast()
        While Not recordsetPositionen.BOF
            If recordsetPositionen.GetString("RessourceTyp") = "AP" Then 'arbeitsplatz, spreizung
                Exit While
            ElseIf recordsetPositionen.GetString("RessourceTyp") = "FF" Then 'fertigung, spreizung
                Exit While
            ElseIf recordsetPositionen.GetString("RessourceTyp") = "AG" Then 'allgemeiner arbeitsgang, spreizung
                Exit While
            ElseIf recordsetPositionen.GetString("RessourceTyp") = "WZ" Then
                Dim rueckmeldung As New Rueckmeldung
                rueckmeldung.Init(_mandant)
                rueckmeldung.RueckmeldungTyp = RueckmeldungArten.Werkzeug
                rueckmeldung.BelegHandle = BelegHandle
                rueckmeldung.BelegPositionsHandle = recordsetPositionen.GetInt32("BelPosId")
                rueckmeldung.Werkzeugnummer = recordsetPositionen.GetString("RessourceNummer")
                ' Tool bookings keep the full timestamps and the parent's pause settings, unlike
                ' material bookings which carry only the date.
                rueckmeldung.DatumZeitStart = DatumZeitStart
                rueckmeldung.DatumZeitEnde = DatumZeitEnde
                rueckmeldung.Menge = Menge
                rueckmeldung.SaveWerkzeug = False
                rueckmeldung.Pause = Pause
                rueckmeldung.Arbeitsplatznummer = Arbeitsplatznummer
                rueckmeldung.MitPausenabzug = MitPausenabzug
                rueckmeldung.ParentRueckmeldung = Me
                ' Reads the tool master row for its cost settings and counters; the same recordset
                ' is then updated.
                Dim sqlSelect As String = "SELECT Werkzeugnummer, Mandant, KalkulatorischeKosten, IstKalkKostenProStueck, StueckzahlProduziert, ZeitProduziert, ZeitProduziertText FROM ELBELORPpsWerkzeuge WHERE Mandant = " & _mandant.Id & " AND Werkzeugnummer = " & rueckmeldung.Werkzeugnummer.ToSqlString
                Dim zeit As Decimal
                Using recordset As IGenericRecordset = CType(_mandant.MainDevice, GenericDevice).GenericConnection.OpenRecordset(sqlSelect, False)
                    ' When costs are not per piece, the cost counts once: total equals unit cost.
                    ' Otherwise, e.g. 2.50 per piece times Menge 10 gives 25.
                    rueckmeldung.IstEinmalpreis = Not recordset.GetDBBoolean("IstKalkKostenProStueck")
                    rueckmeldung.EinzelpreisIst = recordset.GetDecimal("KalkulatorischeKosten")
                    If rueckmeldung.IstEinmalpreis Then
                        rueckmeldung.GesamtpreisIst = rueckmeldung.EinzelpreisIst
                    Else
                        rueckmeldung.GesamtpreisIst = rueckmeldung.EinzelpreisIst * rueckmeldung.Menge
                    End If
                    ' Counters are written before the child is saved, so they are updated whatever
                    ' that save returns.
                    recordset("StueckzahlProduziert") = recordset.GetDecimal("StueckzahlProduziert") + rueckmeldung.Menge
                    zeit = CDec(rueckmeldung.DatumZeitEnde.Subtract(rueckmeldung.DatumZeitStart).TotalHours)
                    ' Uses MitPausenAbzugArbeitsplatz as last stored on this instance, for example
                    ' by SaveRueckmeldungArbeitsplatzPausenAndPreiseGet, so calling that first
                    ' makes it reflect the workplace master.
                    If MitPausenAbzugArbeitsplatz And MitPausenabzug Then
                        ' The pause is only taken off a positive span, and added back if that
                        ' makes it negative: 0.25 hours with Pause 30 gives -0.25, which is
                        ' restored to 0.25.
                        If zeit > 0 Then
                            zeit -= (Pause / 60)
                        End If
                        If zeit < 0 Then
                            zeit += (Pause / 60)
                        End If
                    End If
                    recordset("ZeitProduziert") = recordset.GetDecimal("ZeitProduziert") + zeit
                    ' Converts the cumulative ZeitProduziert hours to its display text.
                    recordset("ZeitProduziertText") = ZeitKonvertierung.TimeToText(Convert.ToDouble(recordset.GetDecimal("ZeitProduziert")), _mandant, False, False)
                    recordset.Update()
                End Using
                rueckmeldung.Mitarbeiternummer = Mitarbeiternummer
                rueckmeldung.RueckmeldungsHandleVerursacher = RueckmeldungsHandle
                If rueckmeldung.Menge <> 0 Then
                    rueckmeldung.IstExternerAufruf = False
                    rueckmeldung.Save(False, False, IstDialogErfassung)
                End If
            End If
            recordsetPositionen.MovePrevious()
        End While
    End Sub

    ''' <summary>
    ''' Creates the finished-goods receipt when material is received on the last operation and this
    ''' booking belongs to the order's last active position; work costs are copied from
    ''' rueckmeldungArbeitsplatz when it is given.
    ''' </summary>
    Private Sub SaveRueckmeldungArbeitsplatzFertigmeldung(ByVal rueckmeldungArbeitsplatz As Rueckmeldung)
        Dim fertigmeldung As New Rueckmeldung
        If Not MaterialZugangArt = MaterialZugangArten.BeiRueckmeldungAufLetzenArbeitsgang Then
            Exit Sub
        End If
        ' Zero good quantity is only booked when this is an end booking that is not setup, so the
        ' order can still be closed.
        If MengeGut = 0 AndAlso (Not IstEnde OrElse IstRuesten) Then
            Exit Sub
        End If
        ' Only active positions (Aktiv = -1) in Position order count when looking for the last
        ' operation.
        Dim sqlSelect As String = "SELECT Ressourcetyp, BelPosID FROM ELBELORPpsFABelegePositionen WHERE Mandant = " & _mandant.Id & " AND BelID = " & BelegHandle & " AND Aktiv=-1 ORDER BY Position"
        Using recordset As IGenericRecordset = CType(_mandant.MainDevice, GenericDevice).GenericConnection.OpenRecordset(sqlSelect, False)
            ' Leaving inside Using still disposes the recordset.
            If Not FaPositionGotoLast(recordset) OrElse recordset.GetInt32("BelPosId") <> BelegPositionsHandle Then Exit Sub
        End Using
        If MaterialZugangArt = MaterialZugangArten.BeiRueckmeldungAufLetzenArbeitsgang Then
            fertigmeldung = New Rueckmeldung
            fertigmeldung.Init(_mandant)
            fertigmeldung.RueckmeldungTyp = RueckmeldungArten.Artikel
            fertigmeldung.BelegHandle = BelegHandle
            fertigmeldung.DatumZeitStart = DatumZeitEnde
            fertigmeldung.DatumZeitEnde = DatumZeitEnde
            ' Setup bookings or FertigmeldungDoNotEnd keep the receipt from ending the order.
            If IstRuesten OrElse FertigmeldungDoNotEnd Then
                fertigmeldung.IstEnde = False
            Else
                fertigmeldung.IstEnde = IstEnde
            End If
            fertigmeldung.Menge = Menge
            fertigmeldung.MengeGut = MengeGut
            fertigmeldung.Mitarbeiternummer = Mitarbeiternummer
            fertigmeldung.RueckmeldungsHandleVerursacher = RueckmeldungsHandle
            fertigmeldung.ParentRueckmeldung = Me
            ' Article and variant come from the order header.
            sqlSelect = "SELECT Artikelnummer, Auspraegungid FROM ELBELORPpsFaBelege WITH(ReadUncommitted) WHERE Mandant = " & _mandant.Id & " AND BelID = " & BelegHandle
            Using recordset As IGenericReader = CType(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteReader(sqlSelect, CType(20, GenericReaderBehaviour))
                recordset.Read()
                fertigmeldung.Artikelnummer = recordset.GetString("Artikelnummer")
                fertigmeldung.AuspraegungsHandle = recordset.GetInt32("AuspraegungId")
            End Using
            fertigmeldung.LagerplatzHandle = LagerplatzHandle
            ' Moves this booking's storage places into a new collection for the receipt and
            ' empties this booking's list, so the places are not kept on both; this only happens
            ' when the receipt has none yet.
            If fertigmeldung.Lagerplaetze Is Nothing AndAlso Not Lagerplaetze Is Nothing AndAlso Lagerplaetze.Count > 0 Then
                fertigmeldung.Lagerplaetze = New LagerPositionCollection
                For Each lagerPos As LagerPosition In Lagerplaetze
                    fertigmeldung.Lagerplaetze.Add(lagerPos)
                Next
                Lagerplaetze.Clear()
                Lagerplaetze = Nothing
            End If
            fertigmeldung.MandantenJahr = MandantenJahr
            ' A global collection entry for the receipt's position handle overrides the places
            ' moved above.
            If Not Globals.LagerPositionCollection Is Nothing AndAlso Globals.LagerPositionCollection.ContainsKey(fertigmeldung.BelegPositionsHandle.ToString) Then
                fertigmeldung.Lagerplaetze = Globals.LagerPositionCollection.Item(fertigmeldung.BelegPositionsHandle.ToString)
            End If
            fertigmeldung.Split = Me.Split
            ' Copies the four work cost totals and the workplace number; with Nothing they stay at
            ' the receipt's defaults.
            If Not rueckmeldungArbeitsplatz Is Nothing Then
                With fertigmeldung
                    .ArbeitsplatzKostenBetriebGesamtIst = rueckmeldungArbeitsplatz.ArbeitsplatzKostenBetriebGesamtIst
                    .ArbeitsplatzKostenRuestenGesamtIst = rueckmeldungArbeitsplatz.ArbeitsplatzKostenRuestenGesamtIst
                    .LohnKostenBetriebGesamtIst = rueckmeldungArbeitsplatz.LohnKostenBetriebGesamtIst
                    .LohnKostenRuestenGesamtIst = rueckmeldungArbeitsplatz.LohnKostenRuestenGesamtIst
                    .Arbeitsplatznummer = rueckmeldungArbeitsplatz.Arbeitsplatznummer
                End With
            End If
            fertigmeldung.IstExternerAufruf = False
            ' Unlike the other follow-up bookings, the second Save argument is True here.
            fertigmeldung.Save(False, True, IstDialogErfassung)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Deletes the rows of this RueckmeldungsHandle directly from the booking, serial number,
    ''' batch, storage, split and demand-originator tables, then resyncs serial number assignment
    ''' for material and article bookings.
    ''' </summary>
    Private Function DeleteRueckmeldungPhysically(ByVal batchHandle As Int32, ByVal allBatch As Boolean) As Boolean
        Dim sqlCommand As String
        Dim batchCondition As String = String.Empty
        ' A non-zero batchHandle limits deletes to that batch; allBatch replaces this with all
        ' non-zero batches. Example: batchHandle 5 with allBatch True gives " AND BatchID <> 0"; 0
        ' and False give no batch filter.
        If batchHandle <> 0 Then
            batchCondition = " AND BatchID = " & batchHandle
        End If

        If allBatch = True Then
            batchCondition = " AND BatchID <> 0"
        End If

        ' Shared key fragment for the first four tables.
        Dim primaryKey As String = " WHERE Mandant = " & _mandant.Id & " AND RueckmeldungID = " & RueckmeldungsHandle

        sqlCommand = "DELETE FROM KHKppsRueckmeldungen" & primaryKey & batchCondition
        CType(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sqlCommand)

        sqlCommand = "DELETE FROM KHKppsRueckmeldungenSerienNr" & primaryKey & batchCondition
        CType(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sqlCommand)

        sqlCommand = "DELETE FROM KHKppsRueckmeldungenChargen" & primaryKey & batchCondition
        CType(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sqlCommand)

        sqlCommand = "DELETE FROM ELBELORPpsRueckmeldungenLager" & primaryKey & batchCondition
        CType(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sqlCommand)

        ' Statistic rows are only removed without a batch; rows for the same order, position and
        ' article with a NULL RueckmeldungID go too.
        If batchHandle = 0 Then
            sqlCommand = " DELETE FROM ELBELORPpsStatArtikel WHERE Mandant = " & _mandant.Id & " AND BelID = " & BelegHandle & " AND BelPosID = " & BelegPositionsHandle & " AND Artikelnummer = " & Artikelnummer.ToSqlString & " AND (RueckmeldungID = " & RueckmeldungsHandle & " OR RueckmeldungID IS NULL)"
            CType(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sqlCommand)
        End If

        ' This table's key column is RueckmeldungsID, so the shared key fragment cannot be reused.
        sqlCommand = "DELETE FROM ELBELORPpsRueckmeldungenSplit WHERE Mandant = " & _mandant.Id & " AND RueckmeldungsID = " & RueckmeldungsHandle & batchCondition
        CType(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sqlCommand)

        sqlCommand = "DELETE FROM ELBELORPpsFaBelegeBedarfVerursacher WHERE Mandant = " & _mandant.Id & " AND RueckmeldungId = " & RueckmeldungsHandle & batchCondition
        CType(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sqlCommand)

        If RueckmeldungTyp = RueckmeldungArten.Material OrElse RueckmeldungTyp = RueckmeldungArten.Artikel Then
            ' Skipped while a save is in progress; otherwise, if reading the assignment fails, its
            ' errors are added to this instance's Errors.
            If Not _isInSaveProcess Then
                Dim sernrZ As New SernrZuordnungEngine(_mandant)
                If sernrZ.Read(BelegHandle, SernrZuordnungEngine.AufrufModi.Fertigung_Fertigmeldung_loeschen, 0) Then
                    sernrZ.Synchronize()
                    sernrZ.Save(False)
                Else
                    Errors.Add(sernrZ.Errors)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Loads a fresh copy of this booking (batch 0) and lets it run Delete, passing on the
    ''' save-process flag and serial number assignment. Its originator handle is copied back to this
    ''' instance and its errors are merged. A failed load returns False without adding errors.
    ''' </summary>
    Private Function DeleteRueckmeldung() As Boolean
        Dim vrueckmeldung As New Rueckmeldung
        vrueckmeldung.Init(_mandant)
        If Not vrueckmeldung.Load(RueckmeldungsHandle, 0) Then
            Return False
        Else
            vrueckmeldung.IsInSaveProcess = _isInSaveProcess
            vrueckmeldung.SerienNummerZuordnung = _serienNummerZuordnung
            RueckmeldungsHandleVerursacher = vrueckmeldung.RueckmeldungsHandleVerursacher
            vrueckmeldung.IstExternerAufruf = False
            Dim result As Boolean
            result = vrueckmeldung.Delete(False, IstDialogErfassung)
            Errors.Add(vrueckmeldung.Errors)
            Return result
        End If
    End Function

    Private Function DeleteRueckmeldungMaterial() As Boolean
        ' OrElse skips the planning undo when the stock withdrawal undo fails.
        If Not LagerentnahmeUndo() OrElse Not LagerentnahmeDispoUndo() Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Function DeleteRueckmeldungVerschnitt() As Boolean
        ' Same pattern for offcuts: stock receipt undo first, planning undo only if that
        ' succeeded.
        If Not LagerzugangUndo() OrElse Not DeleteRueckmeldungVerschnittDispoUndo() Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Deletes every booking that names this one as originator with BatchID 0. It stops at the
    ''' first failed delete and merges that child's errors; no children sets
    ''' CreateRueckmeldungenSubAuto to False and returns True.
    ''' </summary>
    Private Function DeleteChildRueckmeldungen() As Boolean
        Dim sqlCommand As String
        Dim rueckmeldung As Rueckmeldung
        Dim dictionary As New Dictionary(Of Int32, Int32)
        Dim result As Boolean = True

        sqlCommand = "SELECT RueckmeldungID, BatchID FROM ELBELORPpsRueckmeldungen WITH(Readuncommitted) WHERE Mandant = " & _mandant.Id & " AND RueckmeldungIDVerursacher = " & RueckmeldungsHandle & " AND BatchID = 0"
        Using recordset As IGenericReader = CType(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteReader(sqlCommand, CType(4, GenericReaderBehaviour))
            If Not recordset.HasRows Then
                Me.CreateRueckmeldungenSubAuto = False
            Else
                ' IDs are buffered before any delete, so all rows are read before the child
                ' deletes run.
                While recordset.Read
                    dictionary.Add(recordset.GetInt32("RueckmeldungID"), recordset.GetInt32("BatchID"))
                End While
                For Each kvp As KeyValuePair(Of Int32, Int32) In dictionary
                    rueckmeldung = New Rueckmeldung()
                    rueckmeldung.Init(_mandant)
                    ' Children that fail to load are skipped and leave the result unchanged.
                    If rueckmeldung.Load(CInt(kvp.Key), CInt(kvp.Value)) Then
                        rueckmeldung.IstExternerAufruf = False
                        ' Each child delete runs with MitFAKopfUpdate set to True.
                        rueckmeldung.MitFAKopfUpdate = True
                        result = result And rueckmeldung.Delete(False, IstDialogErfassung)
                    End If
                    If Not result Then
                        Errors.Add(rueckmeldung.Errors)
                        Exit For
                    End If
                Next
            End If
        End Using
        Return result
    End Function

#End Region

End Class
