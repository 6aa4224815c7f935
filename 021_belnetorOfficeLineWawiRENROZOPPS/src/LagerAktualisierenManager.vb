' Turns a collection of article feedback entries into stock changes and saves them in one database
' transaction, by one of two routes chosen by the value given to SetAbbuchungsArt. With value 1,
' createLagerbuchungen builds one storage place booking per entry, reduces the matching pallet
' positions, and executeLocal saves the bookings under a single LagerJob. With any other value,
' createRueckmeldungen builds production order feedback records (Rueckmeldung), reopening finished
' orders before saving and closing them again afterwards. Both routes share per-run state: the
' distinct history IDs drive history rows and a final pallet reset. Execute catches all failures
' and records them in Errors.
Imports System.Text
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Extensions.ChargenEintragCollection
Imports belnetor.OfficeLine.Integration.LagerPositionen
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine.FunctionFactory.Standard
Imports Renlarex.OfficeLine.Wawi.LagerEngine.LagerInfoFunctionsFactory
Imports Renlarex.OfficeLine.Wawi.LagerEngine.Enums
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Wawi.Basic

Public Class LagerAktualisierenManager

#Region "private fields"

    ''' <summary>
    ''' Set only by the three-argument constructor; every command, LagerJob, Beleg and pallet
    ''' manager below is built against it.
    ''' </summary>
    Private _man As Mandant
    ''' <summary>
    ''' Only the value 1 selects the booking route; the default 0 and every other value select the
    ''' feedback route.
    ''' </summary>
    Private _abbuchungsart As Short
    ''' <summary>
    ''' Finished production order documents loaded by prepareFaBeleg, keyed by their BelegHandle;
    ''' executeLocal reactivates each before saving feedback and closes it afterwards.
    ''' </summary>
    Private _faBelege As New Dictionary(Of Integer, Beleg)
    ''' <summary>
    ''' Distinct HistorieID values above 0 seen in the current run; executeLocal uses them to zero
    ''' pallets that are no longer in stock.
    ''' </summary>
    Private _historieNummern As New List(Of Integer)
    ''' <summary>
    ''' Handed to PalettenManagerManuell when that is first created, so changing it after the first
    ''' access to the property has no effect on the existing manager.
    ''' </summary>
    Private _silentMode As Boolean = True
    ''' <summary>
    ''' Read at construction from the stored automatic processing date and replaced with
    ''' _aktuelleLeerung near the end of executeLocal.
    ''' </summary>
    Private _letzteLeerung As Date
    Private _aktuelleLeerung As Date
    Private _lagerkennung As String
    ''' <summary>
    ''' Lazily created; collects the pallets whose positions clearPaletten reduced, and is executed
    ''' inside the transaction on the booking route.
    ''' </summary>
    Private _palettenManagerManuell As PalettenManagerManuell
    Private _errors As ApplicationStateInfo
    Private _lagerplatzbuchungen As List(Of belnetorLagerplatzBuchung)
    Private _rueckmeldungen As List(Of Rueckmeldung)
    Private _lagerJob As LagerJob

#End Region

#Region "ctors"

    Public Sub New()
    End Sub

    Public Sub New(ByVal man As Mandant, ByVal lagerkennung As String, ByVal aktuelleLeerung As Date)
        If man Is Nothing Then Throw New ArgumentNullException("Mandant")
        If String.IsNullOrEmpty(lagerkennung) Then Throw New ArgumentNullException("Lagerkennung")

        _man = man
        _lagerkennung = lagerkennung
        _aktuelleLeerung = aktuelleLeerung
        ' Must follow the assignment of _lagerkennung, because the memo used as the lookup key is
        ' formatted from Lagerkennung.
        _letzteLeerung = BasicFunctions.GetDatumAutomatischeVerarbeitung(_man, LagerAktualisierenLagerjobMemo)
    End Sub

#End Region

#Region "Exposed fields"

    ''' <summary>
    ''' silent mode for ArtikelRueckmeldungCollectionBusinessEntity.ConflictCheckManuell
    ''' default = true
    ''' </summary>
    Public Property SilentMode() As Boolean
        Get
            Return _silentMode
        End Get
        Set(value As Boolean)
            If Object.Equals(value, _silentMode) Then Return
            _silentMode = value
        End Set
    End Property
    Public ReadOnly Property LagerAktualisierenLagerjobMemo As String
        Get
            ' Besides labelling the job and bookings, this string is the key under which the
            ' automatic processing date is read and written, so a different template or
            ' Lagerkennung reads a different stored date.
            Return String.Format(My.Resources.LagerAktualisierenLagerjobMemo, Lagerkennung)
        End Get
    End Property

    Public ReadOnly Property LetzteLeerung As Date
        Get
            Return _letzteLeerung
        End Get
    End Property

    Public Property AktuelleLeerung() As Date
        Get
            Return _aktuelleLeerung
        End Get
        Set(value As Date)
            _aktuelleLeerung = value
        End Set
    End Property

    Public ReadOnly Property Lagerkennung() As String
        Get
            Return _lagerkennung
        End Get
    End Property

    Public ReadOnly Property PalettenManagerManuell() As PalettenManagerManuell
        Get
            ' The manager takes the current Errors object, memo and silent flag; these are fixed
            ' from the first call on.
            If _palettenManagerManuell Is Nothing Then _palettenManagerManuell = New PalettenManagerManuell(_man, Me.Errors, TrackingEventType.ComGARRITIXLagerbuchung, LagerAktualisierenLagerjobMemo, 0, My.Computer.Name, _silentMode)
            Return _palettenManagerManuell
        End Get
    End Property

    Public ReadOnly Property Errors As ApplicationStateInfo
        Get
            If _errors Is Nothing Then _errors = New ApplicationStateInfo()
            Return _errors
        End Get
    End Property

    Public ReadOnly Property Lagerplatzbuchungen As List(Of belnetorLagerplatzBuchung)
        Get
            If _lagerplatzbuchungen Is Nothing Then _lagerplatzbuchungen = New List(Of belnetorLagerplatzBuchung)()
            Return _lagerplatzbuchungen
        End Get
    End Property

    Public ReadOnly Property Rueckmeldungen As List(Of Rueckmeldung)
        Get
            If _rueckmeldungen Is Nothing Then _rueckmeldungen = New List(Of Rueckmeldung)
            Return _rueckmeldungen
        End Get
    End Property
    Public ReadOnly Property LagerJob As LagerJob
        Get
            ' Built on first access only; it is saved solely on the booking route, where its
            ' JobHandle is written into every booking.
            If _lagerJob Is Nothing Then _lagerJob = getNewLagerJob()
            Return _lagerJob
        End Get
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Has to be called before Execute to pick the route; the value stays in effect for later runs.
    ''' </summary>
    Public Sub SetAbbuchungsArt(ByVal abbuchungsart As Short)
        _abbuchungsart = abbuchungsart
    End Sub

    Public Sub Execute(ByVal artikelRueckmeldungen As ArtikelRueckmeldungCol)
        ' Nothing or an empty collection returns before the reset below, so Errors and the result
        ' lists still hold the previous run's contents.
        If artikelRueckmeldungen Is Nothing OrElse artikelRueckmeldungen.Count = 0 Then Return
        Me.Errors.Clear()
        Me.Rueckmeldungen.Clear()
        Me.Lagerplatzbuchungen.Clear()
        _historieNummern.Clear()
        ' A new dictionary rather than Clear, so documents from a previous run are never
        ' reactivated or closed again.
        _faBelege = New Dictionary(Of Integer, Beleg)()

        ' Exceptions from building or saving do not propagate; LogError records them in Errors, so
        ' callers have to inspect Errors to detect a failed run.
        Try
            ' Lagerbuchungen machen
            If _abbuchungsart = 1 Then
                createLagerbuchungen(artikelRueckmeldungen)
            Else
                createRueckmeldungen(artikelRueckmeldungen)
            End If

            ' Runs on both routes; it decides again by _abbuchungsart which list to save.
            executeLocal(artikelRueckmeldungen)
        Catch ex As Exception
            LogError(ex, Me.Errors)
        End Try
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Builds one booking per entry with nonzero MengeRM, taking the direction from the sign:
    ''' MengeRM 5 becomes a withdrawal with PlatzID as the source handle and target 0, MengeRM -3 a
    ''' receipt with PlatzID as the target handle and source 0.
    ''' </summary>
    Private Sub createLagerbuchungen(ByVal artikelRueckmeldungen As ArtikelRueckmeldungCol)
        Try
            Dim lagerFunctions As New Renlarex.OfficeLine.Wawi.LagerEngine.LagerFunctions(_man, BasicFunctions.AppDate, BasicFunctions.ManJahr)

            For Each artRm In artikelRueckmeldungen
                If artRm.MengeRM = 0 Then Continue For
                Dim bewArt As String
                Dim bewArtHandleVon As Integer = 0
                Dim bewArtHandleAn As Integer = 0
                If artRm.MengeRM > 0 Then
                    bewArt = My.Resources.LagerbewegungsartEntnahme
                    bewArtHandleVon = artRm.PlatzID
                Else
                    bewArt = My.Resources.LagerbewegungsartZugang
                    bewArtHandleAn = artRm.PlatzID
                End If

                Dim buchungsText As String = ""
                ' The order text is added only when present, giving for example "FA " followed by
                ' that text; otherwise the booking text stays empty.
                If Not String.IsNullOrEmpty(artRm.FertigungsauftraegeText) Then
                    buchungsText = String.Format("FA {0}", artRm.FertigungsauftraegeText)
                End If
                Dim buchung As belnetorLagerplatzBuchung = BasicFunctions.CreateLagerPlatzBuchung(_man, artRm.Artikelnummer, artRm.AuspraegungID, artRm.ToLagerPosition,
                                                                                                bewArt, buchungsText, bewArtHandleVon, bewArtHandleAn)
                ' Falls back to the entry's own position when the created booking has none, since
                ' the history insert in executeLocal reads LagerPosition.
                If buchung.LagerPosition Is Nothing Then
                    buchung.LagerPosition = artRm.ToLagerPosition
                End If
                ' The source entry rides along in the booking's object properties under a resource
                ' key; executeLocal reads it back to decide on the history insert.
                buchung.GarritixProperties.ObjectValues.Item(My.Resources.GarritixPropertyAbaArtikelRueckmeldung) = artRm
                buchung.MeldungsText = Me.LagerAktualisierenLagerjobMemo
                ' After queuing the booking, clearPaletten lowers the matching pallet positions by
                ' the entry's base quantity.
                Me.Lagerplatzbuchungen.Add(buchung)

                'Die Mengen in der abaArtikelRueckmeldungenPaletten buchen
                clearPaletten(artRm)

                ' Only IDs above 0 are collected, each once even if several entries share it.
                If artRm.HistorieID > 0 Then
                    If Not _historieNummern.Contains(artRm.HistorieID) Then
                        _historieNummern.Add(artRm.HistorieID)
                    End If
                End If
            Next

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Leaves an already filled RmList2Process untouched; otherwise, when no production orders are
    ''' attached yet, asks the entry to propose them for the range from LowerDateLimit up to now.
    ''' </summary>
    Private Sub fillRMList2Process(artRm As ArtikelRueckmeldung)
        If artRm.RmList2Process.Count > 0 Then Return

        If artRm.Fertigungsauftraege.Count = 0 Then
            'Liste evt. noch nicht gefüllt
            artRm.ProposeFertigungsauftraege(artRm.LowerDateLimit, Date.Now, artRm.ProposeFaAllLager, True)
        Else
            ' Reached only when RmList2Process is empty; looks for an order picked by hand.
            Dim teil As ArtikelRueckmeldungFa = artRm.Fertigungsauftraege.FirstOrDefault(Function(x) x.AuswahlManuell)
            If teil IsNot Nothing Then
                artRm.RmList2Process.Clear()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Batch-managed entries with a prepared RmList2Process yield one feedback per list item with
    ''' nonzero base quantity, using the item's own type and batches; all other entries with nonzero
    ''' MengeRM spread their batches and serial numbers over their orders, one feedback per order
    ''' with nonzero quantity.
    ''' </summary>
    Private Sub createRueckmeldungen(ByVal artikelRueckmeldungen As ArtikelRueckmeldungCol)
        For Each artRM In artikelRueckmeldungen.Rueckmeldungen2Process
            fillRMList2Process(artRM)

            If artRM.Chargenpflicht And artRM.RmList2Process.Count > 0 Then
                For Each rmliste In artRM.RmList2Process.Where(Function(x) x.LagerPosition.MengeBasis <> 0)

                    ' The order is looked up in the entry's order collection by the list item's
                    ' FaBelId.
                    Dim fa As ArtikelRueckmeldungFa = artRM.Fertigungsauftraege(rmliste.FaBelId)
                    prepareFaBeleg(fa)
                    ' The position gets its own batch collection, into which the list item's
                    ' batches are merged, instead of sharing the item's collection.
                    Dim lagerPos As LagerPositionWithArtikel = New LagerPositionWithArtikel()
                    lagerPos.Artikelnummer = artRM.Artikelnummer
                    lagerPos.AuspraegungId = artRM.AuspraegungID
                    lagerPos.PlatzHandle = artRM.PlatzID
                    lagerPos.MengeBasis = rmliste.LagerPosition.MengeBasis
                    lagerPos.Menge = rmliste.LagerPosition.Menge
                    lagerPos.ChargenCollection = New ChargenEintragCollection()
                    lagerPos.ChargenCollection.Merge(rmliste.LagerPosition.ChargenCollection)


                    Dim rueckmeldung As Rueckmeldung = getNewRueckmeldung(fa, rmliste.RueckmeldungTyp, lagerPos)
                    ' An entry for which no feedback could be created is skipped and the loop goes
                    ' on with the next list item.
                    If rueckmeldung Is Nothing Then Continue For
                    Rueckmeldungen.Add(rueckmeldung)
                Next
                Continue For
            ElseIf artRM.MengeRM = 0 Then
                Continue For
            End If

            ' Converted once per entry and consumed across its orders: addChargen and
            ' addSeriennummern remove what they assign, so each later order only receives what
            ' earlier orders left.
            Dim chargen As ChargenEintragCollection = artRM.Chargen.ToChargenEintraege
            Dim serienNr As SeriennummernEintragCollection = artRM.Seriennummern.ToSerienNrEintraege
            For Each fa In artRM.Fertigungsauftraege
                ' Orders with zero quantity neither get a feedback nor consume batches or serial
                ' numbers.
                If fa.MengeRM = 0 Then Continue For

                Try
                    prepareFaBeleg(fa)

                    '1 Menge ab Fa
                    Dim rmTyp As Short = 2
                    Dim lagerPos As LagerPositionWithArtikel

                    ' The sign picks the type: a positive order quantity keeps type 2, a negative
                    ' one switches to type 7.
                    If fa.MengeRM < 0 Then
                        rmTyp = 7
                    End If

                    lagerPos = fa.ToLagerPosition
                    ' Assignment uses the absolute value, so an order with MengeRM -4 takes batch
                    ' and serial quantities up to 4.
                    addChargen(lagerPos, chargen, Math.Abs(fa.MengeRM))
                    addSeriennummern(lagerPos, serienNr, Math.Abs(fa.MengeRM))

                    Dim rueckmeldung As Rueckmeldung = getNewRueckmeldung(fa, rmTyp, lagerPos)
                    If rueckmeldung Is Nothing Then Continue For
                    Rueckmeldungen.Add(rueckmeldung)
                Catch ex As Exception
                    ' The rethrown error names the article and the order ID; Execute catches it
                    ' and records it in Errors.
                    Throw New OfficeLineException(25020, String.Format("Artikel: {0}; FA: {1}; {2}", artRM.Artikelnummer, fa.FaBelID, ex.Message))
                End Try

            Next

            If artRM.HistorieID > 0 Then
                If Not _historieNummern.Contains(artRM.HistorieID) Then
                    _historieNummern.Add(artRM.HistorieID)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Runs every save in one transaction: manual entry inserts are built first, then either the
    ''' job and its bookings or the feedback records are saved, then pallets are reset, the
    ''' processing date is stored and the manual inserts run last before commit.
    ''' </summary>
    Private Sub executeLocal(artikelRueckmeldungen As ArtikelRueckmeldungCol)
        Dim transactionStarted As Boolean = False
        Try
            Dim neueManuelleErfassungen As New List(Of IGenericCommand)
            For Each artRm In artikelRueckmeldungen.Where(Function(x) x.NeueManuelleErfassung)
                neueManuelleErfassungen.Add(SqlPps.GetInsertArtikelRueckmeldungCommand(_man, artRm))
            Next

            ' Everything from here on runs inside the transaction; the Finally block rolls it back
            ' unless the commit was reached.
            _man.MainDevice.GenericConnection.BeginTransaction()
            transactionStarted = True

            If _abbuchungsart = 1 Then
                ' The job is saved before any booking so that its JobHandle exists when it is
                ' written into each booking.
                If Not LagerJob.SaveJob() Then Throw New OfficeLineException(25020, LagerJob.Errors.GetDescriptionSummary())
                For Each lagerplatzBuchung In Lagerplatzbuchungen
                    ' Each booking gets a fresh Message wired to the handler below, so its prompts
                    ' are answered automatically instead of waiting for a user.
                    lagerplatzBuchung.Message = New Message()
                    AddHandler lagerplatzBuchung.Message.MessageBox, AddressOf _message_MessageBox
                    lagerplatzBuchung.GarritixProperties.IntegerValues.Item("belnetorLagerJobID") = LagerJob.JobHandle
                    ' A failed save throws with the booking's error summary, which rolls back the
                    ' job and every earlier booking.
                    If Not lagerplatzBuchung.Save(lagerplatzBuchung.HerkunftsLagerPlatz, lagerplatzBuchung.ZielLagerPlatz, LagerJob, False, False, True, True, False) Then Throw New OfficeLineException(25020, lagerplatzBuchung.Errors.GetDescriptionSummary())

                    ' Bookings without the attached source entry get no history rows; the same
                    ' holds when that entry has no HistorieID above 0.
                    If Not lagerplatzBuchung.GarritixProperties.ExistParameter(My.Resources.GarritixPropertyAbaArtikelRueckmeldung) Then Continue For
                    Dim rm As ArtikelRueckmeldung = lagerplatzBuchung.GarritixProperties.ObjectValues.Item(My.Resources.GarritixPropertyAbaArtikelRueckmeldung)

                    ' Insert in LagerbestaendeHistorisch falls HistorieID 
                    If rm.HistorieID <= 0 Then Continue For
                    lagerbestaendeHistorischBuchungSaveCommand(lagerplatzBuchung)
                Next
                ' Saves the pallet reductions gathered by clearPaletten inside the same
                ' transaction.
                Me.PalettenManagerManuell.Execute()
            Else
                ' Runs before any feedback is saved, so finished orders are open again when their
                ' feedback is written.
                For Each beleg In _faBelege.Values
                    ' Reaktivieren des Beleges falls die letzte Rückmeldung gestorno wird
                    beleg.Reaktivieren(False, False, False)
                Next
                For Each rm In Rueckmeldungen
                    ' Success is judged by the Errors count after Save; any error aborts the whole
                    ' run with article, document handle and summary.
                    rm.Save(False, True, False)
                    If rm.Errors.Count > 0 Then
                        Throw New OfficeLineException(25020, String.Format("Artikel: {0}; FA: {1}; {2}", rm.Artikelnummer, rm.BelegHandle, rm.Errors.GetDescriptionSummary()))
                    End If
                    If Not rm.GarritixProperties.ExistParameter(My.Resources.GarritixPropertyAbaArtikelRueckmeldung) Then Continue For
                    Dim arm As ArtikelRueckmeldung = rm.GarritixProperties.ObjectValues.Item(My.Resources.GarritixPropertyAbaArtikelRueckmeldung)

                    ' Insert in LagerbestaendeHistorisch falls HistorieID 
                    If arm.HistorieID <= 0 Then Continue For
                    lagerbestaendeHistorischBuchungSaveCommand(rm)
                Next

                ' Closes again every document that was reactivated above.
                For Each beleg In _faBelege.Values
                    beleg.BelegBeenden(beleg.BelegHandle, _man, False)
                Next
            End If

            ' Paletten auf 0 und loeschen
            Dim rmPaletten As PalettenManagerManuell = New PalettenManagerManuell(_man, Me.Errors, TrackingEventType.ComGARRITIXLagerAktualisieren, "Lager aktualisieren", 0, My.Computer.Name, False)
            ' A separate pallet manager with its own tracking type and silent mode off; for each
            ' collected history ID, every pallet returned by the query has its quantity reset to
            ' 0.
            For Each historieID In _historieNummern
                If rmPaletten Is Nothing Then
                    Exit For
                End If
                'Paletten mit Menge 0 im Bestand kommen als positionen, auf welche nicht gebucht wurde
                Using reader As IGenericReader = SqlPps.LagerbestaendeHistorischPalettenAusserBestandSelectCommand(_man, historieID).ExecuteReader()
                    While reader.Read()
                        ' Pallets are identified by the shipping unit number, converted to a
                        ' string, together with the document year.
                        Dim palette = rmPaletten.GetPalette(ConversionHelper.ToString(reader.GetInt64("Versandeinheit")), reader.GetInt16("Belegjahr"))
                        palette.ResetMenge()
                        rmPaletten.AddPalette(palette)
                    End While
                End Using
            Next

            If rmPaletten IsNot Nothing Then
                rmPaletten.Execute()
            End If

            ' Stores the current emptying date under the memo key so the next construction reads
            ' it as LetzteLeerung.
            _letzteLeerung = Me._aktuelleLeerung
            BasicFunctions.SetDatumAutomatischeVerarbeitung(_man, LagerAktualisierenLagerjobMemo, Me._aktuelleLeerung)

            ' Manual entries are inserted only after every save above succeeded, within the same
            ' transaction.
            neueManuelleErfassungen.ForEach(Sub(x) x.ExecuteNonQuery())

            ' Clearing the flag after commit keeps the Finally block from rolling back a committed
            ' transaction.
            If transactionStarted Then
                _man.MainDevice.GenericConnection.CommitTransaction()
                transactionStarted = False
            End If

        Catch ex As Exception

            Throw
        Finally
            If transactionStarted Then
                _man.MainDevice.GenericConnection.RollbackTransaction()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes one history row for the feedback, then one row per batch and one per serial number
    ''' for each of its storage positions.
    ''' </summary>
    Private Sub lagerbestaendeHistorischBuchungSaveCommand(rm As Rueckmeldung)
        Try
            SqlPps.LagerbestaendeHistorischBuchungSaveCommand(_man, rm).ExecuteNonQuery()
            For Each lagerPos As LagerPosition In rm.Lagerplaetze
                For Each charge In lagerPos.ChargenCollection
                    SqlPps.LagerbestaendeHistorischBuchungChargeSaveCommand(_man, rm, charge).ExecuteNonQuery()
                Next
                For Each serienNr In lagerPos.SeriennummernEintraege
                    SqlPps.LagerbestaendeHistorischBuchungSerienNrSaveCommand(_man, rm, serienNr).ExecuteNonQuery()
                Next
            Next
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Same history rows for a booking, but from its single LagerPosition, skipping the batch or
    ''' serial rows when that collection is Nothing.
    ''' </summary>
    Private Sub lagerbestaendeHistorischBuchungSaveCommand(abaLagerplatzbuchung As belnetorLagerplatzBuchung)
        Try
            SqlPps.LagerbestaendeHistorischBuchungSaveCommand(_man, abaLagerplatzbuchung).ExecuteNonQuery()
            If abaLagerplatzbuchung.LagerPosition.ChargenCollection IsNot Nothing Then
                For Each charge In abaLagerplatzbuchung.LagerPosition.ChargenCollection
                    SqlPps.LagerbestaendeHistorischBuchungChargeSaveCommand(_man, abaLagerplatzbuchung, charge).ExecuteNonQuery()
                Next
            End If
            If abaLagerplatzbuchung.LagerPosition.SeriennummernEintraege IsNot Nothing Then
                For Each serienNr In abaLagerplatzbuchung.LagerPosition.SeriennummernEintraege
                    SqlPps.LagerbestaendeHistorischBuchungSerienNrSaveCommand(_man, abaLagerplatzbuchung, serienNr).ExecuteNonQuery()
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Loads each finished order's document at most once per run; unfinished orders are ignored,
    ''' and a failed load throws with the document's error summary.
    ''' </summary>
    Private Sub prepareFaBeleg(artikelRueckmeldungFa As ArtikelRueckmeldungFa)
        If Not artikelRueckmeldungFa.IstBeendet Then Return

        ' The check uses FaBelID while the stored key is the loaded BelegHandle, so deduplication
        ' relies on the two being equal.
        If _faBelege.ContainsKey(artikelRueckmeldungFa.FaBelID) Then Return

        Dim beleg As Beleg = New Beleg(_man)
        beleg.Initialize()
        If Not beleg.Load(artikelRueckmeldungFa.FaBelID) Then
            Throw New OfficeLineException(25020, beleg.Errors.GetDescriptionSummary())
        End If

        _faBelege.Add(beleg.BelegHandle, beleg)
    End Sub

    ''' <summary>
    ''' Moves batch quantities from the shared pool into the position until maxMenge is reached,
    ''' splitting the last batch if needed; the only caller passes the absolute value of a nonzero
    ''' order quantity, so maxMenge is positive there.
    ''' </summary>
    Private Sub addChargen(lagerPos As LagerPositionWithArtikel, chargen As ChargenEintragCollection, maxMenge As Decimal)
        Dim mengeZugeordnet As Decimal = 0
        If lagerPos.ChargenCollection Is Nothing Then
            lagerPos.ChargenCollection = New ChargenEintragCollection()
        End If
        ' Walks from the end so RemoveAt never shifts entries still to be visited. Example with
        ' maxMenge 10 and pool A 4, B 8: B is taken whole (8), then A is split into 2 for the
        ' position and 2 left in the pool.
        For i As Integer = chargen.Count - 1 To 0 Step -1
            Dim charge = chargen.Item(i)
            ' Batches with quantity 0 are dropped from the pool and never assigned.
            If charge.Menge = 0 Then
                chargen.RemoveAt(i)
            Else
                ' /// max menge erreicht, Abbruch
                If maxMenge > 0 Then
                    If mengeZugeordnet = maxMenge Then
                        Return
                    End If
                End If

                Dim chargenEintragNeu As New ChargenEintrag()
                chargenEintragNeu.Charge = charge.Charge
                chargenEintragNeu.BestandsHandle = charge.BestandsHandle
                ' /// restmenge kleiner chargenmenge
                If (maxMenge - mengeZugeordnet) < charge.Menge Then
                    chargenEintragNeu.Menge = (maxMenge - mengeZugeordnet)
                    charge.Menge -= chargenEintragNeu.Menge
                Else
                    chargenEintragNeu.Menge = charge.Menge
                    chargen.RemoveAt(i)
                End If
                ' /// rest in cacheliste
                mengeZugeordnet += chargenEintragNeu.Menge
                lagerPos.ChargenCollection.Add(chargenEintragNeu)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Assigns one serial number per unit from the end of the pool until maxMenge numbers are
    ''' taken, removing each from the pool; with maxMenge 2 and three numbers, the last two move and
    ''' the first stays.
    ''' </summary>
    Private Sub addSeriennummern(lagerPos As LagerPositionWithArtikel, serienNummern As SeriennummernEintragCollection, maxMenge As Decimal)
        Dim mengeZugeordnet As Decimal = 0
        If lagerPos.SeriennummernEintraege Is Nothing Then
            lagerPos.SeriennummernEintraege = New SeriennummernEintragCollection()
        End If
        For i As Integer = serienNummern.Count - 1 To 0 Step -1
            Dim snr = serienNummern.Item(i)
            ' /// max menge erreicht, Abbruch
            If maxMenge > 0 Then
                If mengeZugeordnet = maxMenge Then
                    Return
                End If
            End If

            Dim seriennummernEintragNeu As New SeriennummernEintrag()
            seriennummernEintragNeu.Seriennummer = snr.Seriennummer
            lagerPos.SeriennummernEintraege.Add(seriennummernEintragNeu)
            serienNummern.RemoveAt(i)
            mengeZugeordnet += 1
        Next
    End Sub

    ''' <summary>
    ''' Subtracts the entry's base quantity from matching pallet positions in the order the query
    ''' returns the pallets. Example: 10 to remove, a position of 6 is reset to 0 (4 left), a
    ''' position of 9 is set to 5 (0 left) and the loop ends. A negative base quantity removes
    ''' nothing.
    ''' </summary>
    Private Sub clearPaletten(ByVal artikelRueckmeldung As ArtikelRueckmeldung)
        Dim mengeRestAuszubuchen As Decimal = artikelRueckmeldung.MengeBasisRM

        Using reader As IGenericReader = SqlPps.PalettenAusserBestandLagerbuchungSelectCommand(_man, artikelRueckmeldung).ExecuteReader()
            Dim palette As Palette
            Do While reader.Read()
                If mengeRestAuszubuchen <= 0 Then
                    'Alles zugewiesen
                    Exit Do
                End If
                ' Pallets come from the lazily created manager, which also collects them for
                ' saving in executeLocal.
                palette = PalettenManagerManuell.GetPalette(ConversionHelper.ToString(reader.GetInt64("Versandeinheit")), reader.GetInt16("Belegjahr"))

                For Each positon As PalettePosition In palette.Positionen
                    ' Only positions with the same article number and variant ID are reduced;
                    ' other positions on the pallet stay as they are.
                    If positon.Artikelnummer <> artikelRueckmeldung.Artikelnummer Then Continue For
                    If positon.AuspraegungID <> artikelRueckmeldung.AuspraegungID Then Continue For

                    Dim restMenge As Decimal = 0
                    Dim ausgebuchteMenge As Decimal = 0
                    If positon.MengeBasis <= mengeRestAuszubuchen Then
                        'Die ganze Menge wird als palette ausgebucht
                        ausgebuchteMenge = positon.MengeBasis
                        positon.ResetMenge()
                    Else
                        restMenge = (positon.MengeBasis - mengeRestAuszubuchen)
                        ausgebuchteMenge = mengeRestAuszubuchen
                        positon.SetMenge(restMenge)
                    End If

                    mengeRestAuszubuchen = mengeRestAuszubuchen - ausgebuchteMenge
                    If mengeRestAuszubuchen <= 0 Then
                        'Alles zugewiesen
                        Exit For
                    End If
                Next

                ' Every pallet read before the quantity was used up is handed to the manager, even
                ' when none of its positions matched.
                PalettenManagerManuell.AddPalette(palette)
            Loop
        End Using
    End Sub

    ''' <summary>
    ''' The job carries the application date, the current user, a resource standard text and the
    ''' same memo as the bookings.
    ''' </summary>
    Private Function getNewLagerJob() As LagerJob
        Dim neuerLagerJob As LagerJob = New LagerJob(_man, BasicFunctions.AppDate, BasicFunctions.ManJahr)
        With neuerLagerJob
            .Erfassungsdatum = BasicFunctions.AppDate
            .Benutzer = _man.Benutzer.Name
            .Standardtext = My.Resources.LagerAktualisierenLagerjobStandardtext
            .Memo = Me.LagerAktualisierenLagerjobMemo
        End With

        Return neuerLagerJob
    End Function

    ''' <summary>
    ''' Picks the feedback date from a client setting: today, the history date of the parent entry,
    ''' or the start time of an existing feedback for the order. Unmatched cases fall through to
    ''' Date.Now, including the history option when the parent's HistorieID is not above 0.
    ''' </summary>
    Private Function getRueckmeldungDatum(artikelRueckmeldungFa As ArtikelRueckmeldungFa) As Date
        Dim wert = ConversionHelper.ToInt16(_man.PropertyManager.GetValue(250207808))
        Select Case wert
            Case abaPpsEnum.DatumFuerRueckmeldung.Heute
                Return Date.Now
            Case abaPpsEnum.DatumFuerRueckmeldung.DatumHistorieID
                If artikelRueckmeldungFa.Parent.HistorieID > 0 Then
                    Return artikelRueckmeldungFa.Parent.HistorieIdDatum
                End If
            Case Else
                Dim sql As New StringBuilder()
                ' Reads the latest DatumZeitStart for the order, filtered by type 6 or type 2
                ' depending on the setting, or unfiltered for any other value.
                sql.Append("SELECT TOP 1 DatumZeitStart FROM ELBELORPpsRueckmeldungen WITH (ReadUncommitted)")
                sql.AppendFormat(" WHERE Mandant = {0} AND BelId = {1}", _man.Id, artikelRueckmeldungFa.FaBelID)

                If wert = abaPpsEnum.DatumFuerRueckmeldung.LetzteStart Then
                    sql.AppendFormat(" ANd Typ = {0}", 6)
                ElseIf wert = abaPpsEnum.DatumFuerRueckmeldung.ErsterStart Then
                    sql.AppendFormat(" AND Typ = {0}", 2)
                End If
                sql.Append(" ORDER BY DatumZeitStart DESC ")

                Try
                    Using reader = _man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)
                        While reader.Read()
                            Dim datum = ConversionHelper.ToDateTime(reader("DatumZeitStart"))
                            ' The first row is truncated to the minute and moved one minute on, so
                            ' 14:37:42 becomes 14:38:00; with no row the method returns Date.Now.
                            Return New Date(datum.Year, datum.Month, datum.Day, datum.Hour, datum.Minute, 0, 0).AddMinutes(1)
                        End While
                    End Using
                Catch
                    Throw
                End Try
        End Select
        Return Date.Now
    End Function

    ''' <summary>
    ''' Start and end are both set to the same chosen date; the memo text names the user only for
    ''' manually selected orders.
    ''' </summary>
    Private Function getNewRueckmeldung(ByVal artikelRueckmeldungFa As ArtikelRueckmeldungFa, rueckmeldungTyp As Short, lagerPos As LagerPositionWithArtikel) As Rueckmeldung
        Dim rueckmeldung As Rueckmeldung = PPSIntegration.GetRueckmeldung(_man, artikelRueckmeldungFa.FaBelID, rueckmeldungTyp, lagerPos, Me.Errors)
        If rueckmeldung Is Nothing Then Return Nothing

        Dim datum As Date = getRueckmeldungDatum(artikelRueckmeldungFa)
        rueckmeldung.DatumZeitStart = datum
        rueckmeldung.DatumZeitEnde = datum
        If artikelRueckmeldungFa.AuswahlManuell Then
            rueckmeldung.Meldung = String.Format(My.Resources.LagerAktualisierenRmMemoManuell, Date.Now(), _man.Benutzer.Name)
        Else
            rueckmeldung.Meldung = String.Format(My.Resources.LagerAktualisierenRmMemo, Date.Now())
        End If
        ' The parent entry is attached so executeLocal can find its HistorieID for the history
        ' insert.
        rueckmeldung.GarritixProperties.ObjectValues.Item(My.Resources.GarritixPropertyAbaArtikelRueckmeldung) = artikelRueckmeldungFa.Parent
        Return rueckmeldung
    End Function

    ''' <summary>
    ''' Answers known prompts without user input: Yes for 42700, 41034 and 42703, No for 41183 and
    ''' 41184; other message numbers leave the result unchanged.
    ''' </summary>
    Private Sub _message_MessageBox(sender As Object, e As Renlarex.OfficeLine.Wawi.Basic.MessageBoxEventArgs)
        Select Case e.MessageNumber
            Case 42700
                e.Result = MsgBoxResult.Yes
            Case 41034
                e.Result = MsgBoxResult.Yes
            Case 41183
                e.Result = MsgBoxResult.No
            Case 41184
                e.Result = MsgBoxResult.No
            Case 42703 ' Request summary save ?
                e.Result = MsgBoxResult.Yes
        End Select
    End Sub
#End Region

End Class
