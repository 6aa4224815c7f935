' Models a stock feedback for one article variant at one storage place against a stock history
' entry, and proposes how the quantity difference is split across production orders. The Mandant
' constructor loads article master data. InitializeLagerplatzDetails then sets the place and loads
' the history date, lot and serial stocks and bookings, and SetBestandAlt supplies the old stock
' so MengeRM can be derived against BestandNeu. ProposeFertigungsauftraege loads earlier feedback
' entries into RmListProcessed, fills RmList2Process with proposed entries by one of three
' splitting paths, and groups those into Fertigungsauftraege. ToLagerPosition turns the result
' into a stock position with its lots and serial numbers.
Imports System.Collections.Generic
Imports System.Linq
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools

Public Class ArtikelRueckmeldung

#Region "Properties Auftragliste"
    Public Property NeueManuelleErfassung As Boolean
    ''' <summary>
    ''' Records the allLager argument of the last ProposeFertigungsauftraege call.
    ''' </summary>
    Public ProposeFaAllLager As Boolean
    'Untergrenze für Berechnung vom Bestand letzteLeerung
    Public Property LowerDateLimit As DateTime
    'Optionale Obergrenze für Berechnung vorläufiger Bestand 
    Public Property UpperLimit As DateTime
#End Region

#Region " Private Members"
    ''' <summary>
    ''' Set only by the Mandant constructor; the parameterless constructor leaves it Nothing, and
    ''' every database lookup in this class reads it through Man.
    ''' </summary>
    Private _man As Mandant
    Private _errors As ApplicationStateInfo

    ''' <summary>
    ''' Assigned only in the Mandant constructor, where it is set to 1.
    ''' </summary>
    Private _posType As Integer
    Private _artikelnummer As String
    Private _auspraegungID As Integer
    Private _matchcode As String
    Private _platzID As Integer
    ''' <summary>
    ''' A value of zero or below makes initHistorieDetails skip all history loading.
    ''' </summary>
    Private _historieID As Integer
    ''' <summary>
    ''' Filled from the Datum column of the history entry; keeps DateTime's default when no history
    ''' ID was given.
    ''' </summary>
    Private _historieIdDatum As DateTime
    Private _kurzbezeichnung As String

    ''' <summary>
    ''' Old stock as booked, old stock as computed, and the new counted stock, all in storage units;
    ''' MengeRM is the computed old stock minus the new stock.
    ''' </summary>
    Private _bestandAlt As Decimal
    Private _bestandAltBerechnet As Decimal
    Private _bestandNeu As Decimal

    Private _dezimalstellenLager As Int16
    Private _dezimalstellenBasis As Int16
    ''' <summary>
    ''' Factor as read from the article row; BestandNeuBasis and MengeBasisRM read this field
    ''' directly, while other code goes through the UmrechnungsfaktorLME property, which maps zero
    ''' to one.
    ''' </summary>
    Private _umrechnungsfaktorLME As Decimal
    Private _lagermengeneinheit As String
    Private _basismengeneinheit As String

    ''' <summary>
    ''' Both flags gate all lot and serial loading and come from testing the article's
    ''' Chargenpflicht and Nachweispflicht columns with BitOperations.IsTrue against 2.
    ''' </summary>
    Private _chargenpflicht As Boolean
    Private _nachweispflicht As Boolean

    ''' <summary>
    ''' The processed list is loaded by InitArtikelRmList from earlier feedback for this article,
    ''' variant and place; the other list holds the entries the propose methods build from it.
    ''' </summary>
    Private _rmListProcessed As ArtikelRMList
    Private _rmList2Process As ArtikelRMList
#End Region

#Region " Public Properties "

#Region "Interface"

    Public ReadOnly Property Man As Mandant
        Get
            Return _man
        End Get
    End Property

    ''' <summary>
    ''' Created on first access so logging always has a target; initArtikelDetails and
    ''' initHistorieBuchungen write caught exceptions here instead of throwing.
    ''' </summary>
    Public ReadOnly Property Errors As ApplicationStateInfo
        Get
            If _errors Is Nothing Then _errors = New ApplicationStateInfo
            Return _errors
        End Get
    End Property

    Public ReadOnly Property PosType As Integer
        Get
            Return _posType
        End Get
    End Property

    Public ReadOnly Property Artikelnummer As String
        Get
            Return _artikelnummer
        End Get
    End Property

    Public ReadOnly Property AuspraegungID As Integer
        Get
            Return _auspraegungID
        End Get
    End Property

    Public ReadOnly Property Matchcode As String
        Get
            Return _matchcode
        End Get
    End Property

    Public ReadOnly Property PlatzID As Integer
        Get
            Return _platzID
        End Get
    End Property

    Public ReadOnly Property HistorieID As Integer
        Get
            Return _historieID
        End Get
    End Property

    Public ReadOnly Property HistorieIdDatum As DateTime
        Get
            Return _historieIdDatum
        End Get
    End Property

    Public ReadOnly Property Kurzbezeichnung As String
        Get
            ' Looked up once for the current Mandant and PlatzID and then cached. An empty result
            ' is not cached, so each later read queries again. Reading before
            ' InitializeLagerplatzDetails queries with PlatzID 0.
            If String.IsNullOrEmpty(_kurzbezeichnung) Then
                Dim [select] As String = String.Format("Mandant = {0} AND PlatzID = {1}", Man.Id, _platzID)
                ' The ReadUnCommitted hint reads without waiting on locks held by other
                ' transactions, so uncommitted rows may be seen.
                _kurzbezeichnung = Man.MainDevice.GenericConnection.Lookup.GetString("Kurzbezeichnung", "ELBELORLagerplaetze WITH (ReadUnCommitted)", [select])
            End If
            Return _kurzbezeichnung
        End Get
    End Property

    Public ReadOnly Property BestandAlt As Decimal
        Get
            Return _bestandAlt
        End Get
    End Property

    Public ReadOnly Property BestandAltBerechnet As Decimal
        Get
            Return _bestandAltBerechnet
        End Get
    End Property

    Public Property BestandNeu As Decimal
        Get
            Return _bestandNeu
        End Get
        Set(value As Decimal)
            _bestandNeu = value
        End Set
    End Property

    Public ReadOnly Property BestandNeuBasis As Decimal
        Get
            ' Base-unit form of BestandNeu, converted with the raw field factor and
            ' DezimalstellenLager exactly like MengeBasisRM.
            Return ArtikelMengen.Transform(BestandNeu, _umrechnungsfaktorLME, True, _dezimalstellenLager, 0)
        End Get
    End Property


    Public ReadOnly Property MengeRM As Decimal
        Get
            ' Positive when the count is below the computed old stock, e.g. 10 computed and 7
            ' counted gives 3; negative when more was counted.
            Return _bestandAltBerechnet - _bestandNeu
        End Get
    End Property

    Public ReadOnly Property MengeBasisRM As Decimal
        Get
            ' Callers in this class, ToLagerPosition and proposeAufteilung, use only its absolute
            ' value or test it for zero.
            Return ArtikelMengen.Transform(MengeRM, _umrechnungsfaktorLME, True, _dezimalstellenLager, 0)
        End Get
    End Property

    Public ReadOnly Property DezimalstellenLager As Int16
        Get
            Return _dezimalstellenLager
        End Get
    End Property

    Public ReadOnly Property DezimalstellenBasis As Int16
        Get
            Return _dezimalstellenBasis
        End Get
    End Property

    Public ReadOnly Property UmrechnungsfaktorLME As Decimal
        Get
            ' A factor of zero from the article data is replaced by 1 and stored, so conversions
            ' that go through this property never receive zero.
            If _umrechnungsfaktorLME = 0 Then _umrechnungsfaktorLME = 1
            Return _umrechnungsfaktorLME
        End Get
    End Property

    Public ReadOnly Property Lagermengeneinheit As String
        Get
            Return _lagermengeneinheit
        End Get
    End Property

    Public ReadOnly Property Basismengeneinheit As String
        Get
            Return _basismengeneinheit
        End Get
    End Property

    Public ReadOnly Property Chargenpflicht As Boolean
        Get
            Return _chargenpflicht
        End Get
    End Property

    Public ReadOnly Property Nachweispflicht As Boolean
        Get
            Return _nachweispflicht
        End Get
    End Property

    Public ReadOnly Property RmListProcessed() As ArtikelRMList
        Get
            ' Created on demand so the LINQ queries below never see Nothing; InitArtikelRmList
            ' replaces the instance rather than filling it.
            If _rmListProcessed Is Nothing Then _rmListProcessed = New ArtikelRMList
            Return _rmListProcessed
        End Get
    End Property

    Public ReadOnly Property RmList2Process() As ArtikelRMList
        Get
            ' Created on demand; each proposing path clears it first and then appends.
            If _rmList2Process Is Nothing Then _rmList2Process = New ArtikelRMList
            Return _rmList2Process
        End Get
    End Property

    Public Property CollectionKey As String
        Get
            ' Built on first read from article, variant and place, e.g. "A100:0:5", and then kept.
            ' Reading it before InitializeLagerplatzDetails therefore fixes PlatzID 0 into the
            ' key. Assigning an empty string makes the next read rebuild it.
            If String.IsNullOrEmpty(_collectionKey) Then
                _collectionKey = String.Format("{0}:{1}:{2}", Artikelnummer, AuspraegungID, PlatzID)
            End If
            Return _collectionKey
        End Get
        Set(value As String)
            _collectionKey = value
        End Set
    End Property
    Private _collectionKey As String

#Region "Fertigungsaufträge"
    Public ReadOnly Property MengeRmMaterialGesamt As Decimal
        Get
            ' Adds up each production order's MengeRmMaterialGesamt, which FillProposedFas sets
            ' from the signed storage quantities of earlier feedback.
            Dim totalRmMenge As Decimal = 0
            For Each fa As ArtikelRueckmeldungFa In Fertigungsauftraege
                totalRmMenge = totalRmMenge + fa.MengeRmMaterialGesamt
            Next

            Return totalRmMenge
        End Get
    End Property


    Public ReadOnly Property FertigungsauftraegeText As String
        Get
            Return Me.Fertigungsauftraege.ToString
        End Get
    End Property

    Public Property Fertigungsauftraege() As ArtikelRueckmeldungFaCol
        Get
            If _fertigungsauftraege Is Nothing Then _fertigungsauftraege = New ArtikelRueckmeldungFaCol
            Return _fertigungsauftraege
        End Get
        Set(value As ArtikelRueckmeldungFaCol)
            ' Nothing is replaced by an empty collection, so the getter never returns Nothing and
            ' ProposeFertigungsauftraege can always read Count.
            If value Is Nothing Then value = New ArtikelRueckmeldungFaCol
            _fertigungsauftraege = value
        End Set
    End Property
    Private _fertigungsauftraege As ArtikelRueckmeldungFaCol
#End Region

#Region "Chargen"
    Public ReadOnly Property Chargen() As ArtikelRueckmeldungChargeCol
        Get
            If _chargen Is Nothing Then _chargen = New ArtikelRueckmeldungChargeCol
            Return _chargen
        End Get
    End Property
    Private _chargen As ArtikelRueckmeldungChargeCol

    ''' <summary>
    ''' Snapshot of the lot entries as loaded from history. It starts empty in the Mandant
    ''' constructor and is replaced only by initHistorieDetailsChargen, so for articles without lot
    ''' obligation it stays empty.
    ''' </summary>
    Private Property _chargenEintraegeOri As ChargenEintragCollection

    Friend ReadOnly Property ChargenAintraegeOri As ChargenEintragCollection
        Get
            Return _chargenEintraegeOri
        End Get
    End Property

#End Region

#Region "Seriennummern"
    Public ReadOnly Property Seriennummern() As ArtikelRueckmeldungSerienNrCol
        Get
            If _seriennummern Is Nothing Then _seriennummern = New ArtikelRueckmeldungSerienNrCol
            Return _seriennummern
        End Get
    End Property
    Private _seriennummern As ArtikelRueckmeldungSerienNrCol
#End Region

    Public ReadOnly Property LagerbestaendeHistorieBuchungenCollection() As LagerbestaendeHistorieBuchungCol
        Get
            ' Filled by initHistorieBuchungen with one entry per history booking, each carrying
            ' its own lots and serial numbers.
            If _lagerbestaendeHistorieBuchungenCollection Is Nothing Then _lagerbestaendeHistorieBuchungenCollection = New LagerbestaendeHistorieBuchungCol
            Return _lagerbestaendeHistorieBuchungenCollection
        End Get
    End Property
    Private _lagerbestaendeHistorieBuchungenCollection As LagerbestaendeHistorieBuchungCol
#End Region

#End Region

#Region " Public Methods "

#Region " Constructors "

    ''' <summary>
    ''' Leaves Man and all article data unset; members that query the database need the Mandant
    ''' constructor.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal man As Mandant, ByVal artikelnummer As String,
        ByVal auspraegungID As Integer, ByVal historieID As Integer)

        If man Is Nothing Then
            Throw New ArgumentNullException("Mandant")
        End If

        ' If the article query fails or finds no row, construction still completes: the error goes
        ' to Errors and the article fields keep their defaults.
        _man = man
        _artikelnummer = artikelnummer
        _auspraegungID = auspraegungID
        _historieID = historieID

        _posType = 1

        'Artikeldaten füllen
        initArtikelDetails()

        ' Empty snapshot so ChargenAintraegeOri is not Nothing even if no history is ever loaded.
        _chargenEintraegeOri = New ChargenEintragCollection

        '-------------------------------------------------------------------------------------
        '--- Daten gegen Kopieren sind im Historieneintrag selbst
        '-------------------------------------------------------------------------------------
    End Sub
#End Region

    ''' <summary>
    ''' Call after construction and before using history data. It sets the place first because the
    ''' history date lookup filters on it and the SqlPps history selects receive this object.
    ''' </summary>
    Public Sub InitializeLagerplatzDetails(platzID As Integer)

        _platzID = platzID

        'Historiendaten füllen
        initHistorieDetails()

    End Sub

    ''' <summary>
    ''' Until this is called both figures are zero, so MengeRM is just the negated BestandNeu.
    ''' </summary>
    Public Sub SetBestandAlt(bestandAlt As Decimal, bestandAltBerechnet As Decimal)
        _bestandAlt = bestandAlt
        _bestandAltBerechnet = bestandAltBerechnet
    End Sub

    ''' <summary>
    ''' Quantities are made positive here, so the sign of MengeRM does not travel with the returned
    ''' position.
    ''' </summary>
    Public Function ToLagerPosition() As LagerPosition
        Dim result As LagerPosition = New LagerPosition()
        result.PlatzHandle = PlatzID
        result.MengeBasis = Math.Abs(MengeBasisRM)
        ' The storage quantity is recomputed from the rounded base quantity with the opposite
        ' Transform flag, instead of being taken from MengeRM.
        result.Menge = ArtikelMengen.Transform(result.MengeBasis, UmrechnungsfaktorLME, False, DezimalstellenLager, 0)
        result.ChargenCollection = New ChargenEintragCollection
        'Serien werden mit kopiert
        result.SeriennummernEintraege = New SeriennummernEintragCollection

        'Chargen kopieren
        For Each rmSum As ArtikelRueckmeldungCharge In Chargen
            ' Lots without a difference are left out; negative differences are stored as positive
            ' amounts, e.g. -4 becomes 4.
            If rmSum.MengeBasisRM = 0 Then
                Continue For
            End If
            Dim chargeEintrag As ChargenEintrag = New ChargenEintrag
            chargeEintrag.Charge = rmSum.Charge
            chargeEintrag.Menge = rmSum.MengeBasisRM
            If chargeEintrag.Menge < 0 Then chargeEintrag.Menge *= -1
            result.ChargenCollection.Add(chargeEintrag)
        Next

        'Seriennummern kopieren
        For Each rmSum As ArtikelRueckmeldungSerienNr In Seriennummern
            ' A serial number's difference only decides whether it is included; just the number is
            ' copied, with no quantity.
            If rmSum.MengeBasisRM = 0 Then
                Continue For
            End If
            Dim seriennummer As SeriennummernEintrag = New SeriennummernEintrag
            seriennummer.Seriennummer = rmSum.SerienNr
            result.SeriennummernEintraege.Add(seriennummer)
        Next

        Return result
    End Function

#End Region

#Region " Private Methods "

#Region " initData "

    ''' <summary>
    ''' Reads article master data once; a query that returns no row leaves every field at its
    ''' default and records no error.
    ''' </summary>
    Private Sub initArtikelDetails()

        Try

            Using devReader As IGenericReader = SqlPps.ArtikelDetailsSelect(Man, _artikelnummer).ExecuteReader()
                If devReader.Read() Then
                    'Matchcode f. Artikelvariante ermitteln
                    If (_auspraegungID) > 0 Then
                        Dim wawiMethods As WawiMethods = New WawiMethods(_man.MainDevice, _man.Id, _man.PropertyManager)
                        _matchcode = String.Format("{0} {1}", devReader.GetString("Matchcode"), wawiMethods.GetArtikelVariantenText(_auspraegungID, Renlarex.OfficeLine.Engine.ArtikelVariantenTextType.Description, _artikelnummer))
                    Else
                        _matchcode = devReader.GetString("Matchcode")
                    End If

                    _umrechnungsfaktorLME = devReader.GetDecimal("UmrechnungsFaktorLME")
                    _dezimalstellenLager = devReader.GetInt16("DezimalstellenLager")
                    _dezimalstellenBasis = devReader.GetInt16("DezimalstellenBasis")

                    _lagermengeneinheit = devReader.GetString("Lagermengeneinheit")
                    _basismengeneinheit = devReader.GetString("Basismengeneinheit")


                    _chargenpflicht = BitOperations.IsTrue(devReader.GetInt16("Chargenpflicht"), 2)
                    _nachweispflicht = BitOperations.IsTrue(devReader.GetInt16("Nachweispflicht"), 2)
                End If
            End Using

        Catch ex As Exception
            ' Logged, not rethrown, so the constructor completes even when the article lookup
            ' fails.
            LogError(ex, Errors)
        End Try
    End Sub

#Region " initTicketHistorieDetails() "
    Private Sub initHistorieDetails()

        'Falls bereits die historieID gepostet wird
        'Details füllen
        'Chargen, Seriennummern und Buchungen queueen
        If _historieID <= 0 Then
            Return
        End If

        ' The date is read for this exact Mandant, history ID and place. The loaders then run in a
        ' fixed order: lots, then serials, then bookings, each behind its own flag check.
        Dim select1 = String.Format("Mandant = {0} AND ID = {1} AND PlatzID = {2}", Man.Id, _historieID, _platzID)
        _historieIdDatum = ConversionHelper.ToDateTime(Man.MainDevice.GenericConnection.Lookup.GetDateTime("Datum", "abaLagerplatzbestaendeHistorie WITH (ReadUnCommitted)", select1))
        initHistorieDetailsChargen()
        initHistorieDetailsSerienNr()
        initHistorieBuchungen()
    End Sub

    Private Sub initHistorieDetailsChargen()
        ' Only lot-managed articles load per-lot history rows.
        If Not Me.Chargenpflicht Then Return

        Try
            Using devReader As IGenericReader = SqlPps.HistorieChargenSelect(_man, Me).ExecuteReader()
                Dim chargeRueckmeldung As ArtikelRueckmeldungCharge
                While devReader.Read()
                    chargeRueckmeldung = New ArtikelRueckmeldungCharge(Me, devReader.GetString("Charge"))
                    chargeRueckmeldung.BestandAlt = devReader.GetDecimal("Bestand")
                    chargeRueckmeldung.BestandAltBerechnet = devReader.GetDecimal("BestandBerechnet")
                    ' BestandNeu starts equal to the computed old stock, so each lot begins with
                    ' no difference until a new count is set.
                    chargeRueckmeldung.BestandNeu = devReader.GetDecimal("BestandBerechnet")
                    Me.Chargen.Add(chargeRueckmeldung)
                End While
            End Using
            ' Reached only when every row was read, because an exception rethrows before this line
            ' and the previous snapshot then stays.
            _chargenEintraegeOri = Chargen.ToChargenEintraege
        Catch ex As Exception
            ' Rethrown; since initHistorieDetails has no handler, this ends
            ' InitializeLagerplatzDetails before serials and bookings are loaded.
            Throw
        End Try
    End Sub

    Private Sub initHistorieDetailsSerienNr()
        If Not Me.Nachweispflicht Then Return

        Try
            Using devReader As IGenericReader = SqlPps.HistorieSerienNrSelect(_man, Me).ExecuteReader()
                Dim snr As ArtikelRueckmeldungSerienNr
                While devReader.Read()
                    snr = New ArtikelRueckmeldungSerienNr(Me, devReader.GetString("Seriennummer"))
                    ' Serial stock columns are read as Int16, so serial quantities here are whole
                    ' numbers.
                    snr.BestandAlt = devReader.GetInt16("Bestand")
                    snr.BestandAltBerechnet = devReader.GetInt16("BestandBerechnet")
                    snr.BestandNeu = devReader.GetInt16("BestandBerechnet")
                    Me.Seriennummern.Add(snr)
                End While
            End Using
        Catch ex As Exception
            ' Rethrown out of InitializeLagerplatzDetails, so the bookings are not loaded.
            Throw
        End Try
    End Sub

    Private Sub initHistorieBuchungen()
        ' Repeats the guard of initHistorieDetails, so a direct call without a history ID does
        ' nothing.
        If _historieID <= 0 Then Return
        Try
            Using devReader As IGenericReader = SqlPps.HistorieBuchungenSelect(_man, Me).ExecuteReader()
                Dim eintrag As LagerbestaendeHistorieBuchung
                While devReader.Read()
                    ' The Modus column is cast to the history enum and passed on, so the detail
                    ' queries for this booking run while this reader is still open on the current
                    ' row.
                    eintrag = New LagerbestaendeHistorieBuchung(devReader.GetInt32("BuchungsID"), CType(devReader.GetInt16("Modus"), abaPpsEnum.LagerAktualisierenHistorie), Me)
                    eintrag.MengeLager = devReader.GetDecimal("MengeLager")
                    eintrag.MengeBasis = devReader.GetDecimal("MengeBasis")
                    'Buchungsdetails einfügen
                    Me.initHistorieDetailsBuchungenChargen(devReader.GetInt32("BuchungsID"), CType(devReader.GetInt16("Modus"), abaPpsEnum.LagerAktualisierenHistorie), eintrag)
                    Me.initHistorieDetailsBuchungenSerienNr(devReader.GetInt32("BuchungsID"), CType(devReader.GetInt16("Modus"), abaPpsEnum.LagerAktualisierenHistorie), eintrag)
                    Me.LagerbestaendeHistorieBuchungenCollection.Add(eintrag)
                End While

            End Using
        Catch ex As Exception
            ' Unlike the lot and serial loaders, failures here are logged. Exceptions rethrown by
            ' the two booking detail loaders also land here and end the loop, so later bookings
            ' are not added.
            LogError(ex, Errors)
        End Try
    End Sub

    Private Sub initHistorieDetailsBuchungenChargen(buchungsID As Int32, modus As abaPpsEnum.LagerAktualisierenHistorie, artikelRueckmeldungHistorie As LagerbestaendeHistorieBuchung)
        ' Booking IDs of zero or below have no detail rows to load.
        If buchungsID <= 0 Then Return
        If Not Me.Chargenpflicht Then Return

        Try
            Using devReader As IGenericReader = SqlPps.HistorieBuchungenChargenSelect(_man, Me, buchungsID, modus).ExecuteReader()
                Dim eintrag As ChargenEintrag
                While devReader.Read()
                    eintrag = New ChargenEintrag()
                    eintrag.Charge = devReader.GetString("Charge")
                    eintrag.Menge = devReader.GetDecimal("Menge")
                    ' Lots are attached to the booking entry, not to this object's Chargen.
                    artikelRueckmeldungHistorie.Chargen.Add(eintrag)
                End While
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Private Sub initHistorieDetailsBuchungenSerienNr(buchungsID As Int32, modus As abaPpsEnum.LagerAktualisierenHistorie, artikelRueckmeldungHistorie As LagerbestaendeHistorieBuchung)
        If buchungsID <= 0 Then Return
        If Not Me.Nachweispflicht Then Return

        Try
            Using devReader As IGenericReader = SqlPps.HistorieBuchungenSerienNrSelect(_man, Me, buchungsID, modus).ExecuteReader()
                Dim eintrag As SeriennummernEintrag
                While devReader.Read()
                    eintrag = New SeriennummernEintrag()
                    eintrag.Seriennummer = devReader.GetString("Seriennummer")
                    ' Serial entries carry only the number; no quantity is read.
                    artikelRueckmeldungHistorie.Seriennummern.Add(eintrag)
                End While
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Sub
#End Region

#End Region


    ''' <summary>
    ''' Proposed base quantities in RmList2Process are summed per FaBelId into each order's MengeRM.
    ''' MengeRmMaterialGesamt is the signed sum of storage quantities in RmListProcessed for the
    ''' same order.
    ''' </summary>
    Private Sub FillProposedFas()

        Dim faGrouped = From x In RmList2Process Group By Key = x.FaBelId Into group Select New With {.FaBelId = Key, .Menge = group.Sum(Function(m) m.LagerPosition.MengeBasis)}

        For Each item In faGrouped
            Dim fa As New ArtikelRueckmeldungFa(Me, item.FaBelId)
            'Der Vorschlag enthält im Prinzip alle Treffer die Reserviert sind
            'Korrekt wird erst wenn wir in der Bestätigung alles über Rückmeldung quittieren können
            'Das betrifft die Mengen, die bisher ohne Rückmeldung als vorhanden angesehen wurden
            fa.MengeRM = item.Menge
            ' Type 2 entries count positive and every other type negative, e.g. a type 2 entry of
            ' 5 and a type 7 entry of 2 for one order give 3. The field is read directly, so it
            ' must already be loaded, which both ProposeFertigungsauftraege paths do before
            ' reaching here.
            fa.MengeRmMaterialGesamt = _rmListProcessed.Where(Function(x) x.FaBelId = item.FaBelId).Sum(Function(y) y.LagerPosition.Menge * CInt(IIf(y.RueckmeldungTyp = 2, 1, -1)))
            Me.Fertigungsauftraege.Add(fa)
        Next

        ' Fertigungsaufträge welche ohne RM abgesetzt wurden, was so nicht über den Dialog gesteuert werden kann
        If Me.Fertigungsauftraege.Count = 0 Then
            ' Fallback when nothing was proposed: every order found in earlier feedback is listed
            ' with MengeRM 0 but with its signed material total, so it still appears.
            Dim faNoStockTransaction = From x In RmListProcessed Group By Key = x.FaBelId Into group Select New With {.FaBelId = Key, .Menge = group.Sum(Function(m) m.LagerPosition.MengeBasis)}

            For Each item In faNoStockTransaction
                Dim fa As New ArtikelRueckmeldungFa(Me, item.FaBelId)
                fa.MengeRM = 0
                fa.MengeRmMaterialGesamt = _rmListProcessed.Where(Function(x) x.FaBelId = item.FaBelId).Sum(Function(y) y.LagerPosition.Menge * CInt(IIf(y.RueckmeldungTyp = 2, 1, -1)))
                Me.Fertigungsauftraege.Add(fa)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Lot-managed articles always rebuild the proposal, clearing RmList2Process and
    ''' Fertigungsauftraege first. Other articles keep an existing order list untouched and return
    ''' before FillProposedFas.
    ''' </summary>
    Public Sub ProposeFertigungsauftraege(letzteLeerung As DateTime, aktuelleLeerung As DateTime, allLager As Boolean, mitMengenAufteilung As Boolean)

        ProposeFaAllLager = allLager

        LowerDateLimit = letzteLeerung
        If Chargenpflicht Then
            RmList2Process.Clear()
            ' Earlier feedback is loaded only if the list is still empty, so a list from
            ' CanPullCharge or an earlier call is reused with its own date window. UpperLimit
            ' keeps DateTime's default if never assigned.
            If RmListProcessed.Count = 0 Then InitArtikelRmList(LowerDateLimit, UpperLimit)
            Fertigungsauftraege.Clear()
            ' False selects the FIFO split of each lot over single feedback entries; True selects
            ' the proportional split per order.
            If Not mitMengenAufteilung Then
                proposeFasLifoChargen()
            Else
                proposeFasAufteilungChargen()
            End If
        Else
            If Fertigungsauftraege.Count > 0 Then
                Return
            End If

            proposeAufteilung(mitMengenAufteilung)
        End If
        ' Both branches that get here end with Fertigungsauftraege rebuilt from whatever
        ' RmList2Process now holds.
        Me.FillProposedFas()
    End Sub

    Public Sub FillRm2ProcessManuelFas()
        Me.RmList2Process.Clear()
        Dim faListMengeFa = From x In Me.Fertigungsauftraege Select New MengeAufteilerItem() With { _
                .Id = x.FaBelID.ToString, _
                .Menge = x.MengeRM _
                }
        For Each Fa As ArtikelRueckmeldungFa In Me.Fertigungsauftraege
        Next

    End Sub

    ''' <summary>
    ''' Replaces RmListProcessed with feedback for this article, variant and place between the two
    ''' dates, passed through ToArtikelRMListSubstructedVS; it sets LowerDateLimit but not
    ''' UpperLimit.
    ''' </summary>
    Public Sub InitArtikelRmList(dateFrom As DateTime, dateTo As DateTime)
        LowerDateLimit = dateFrom
        _rmListProcessed = ArtikelRMData.GetRMList(Man, Artikelnummer, AuspraegungID, PlatzID, dateFrom, dateTo, Me).ToArtikelRMListSubstructedVS
        For Each rm As ArtikelRM In _rmListProcessed
            ' Base quantities are recomputed from storage quantities with DezimalstellenBasis
            ' rounding, overwriting what the loaded entries carried, so all later sums rest on one
            ' conversion.
            rm.LagerPosition.MengeBasis = ArtikelMengen.Transform(rm.LagerPosition.Menge, UmrechnungsfaktorLME, True, DezimalstellenBasis, 0)
        Next
    End Sub

    ''' <summary>
    ''' Reloads the feedback list for the given window, replacing any earlier list. The lot's delta
    ''' is then compared with the amount ignoring its sign, e.g. a delta of 5 allows 5 or -5 but not
    ''' 6.
    ''' </summary>
    Public Function CanPullCharge(charge As String, menge As Decimal, dateFrom As Date, dateTo As DateTime) As Boolean
        Me.UpperLimit = dateTo
        Me.LowerDateLimit = dateFrom
        InitArtikelRmList(dateFrom, dateTo)
        Return GetChargenDelta(charge).Menge >= Math.Abs(menge)
    End Function

    Public Function GetChargenDelta(charge As String, Optional faBelId As Integer = 0) As ChargenEintrag
        Return RmListProcessed.GetChargeDelta(charge, faBelId)
    End Function

    'Die Chargen, für die bereits zurückgemeldet wurde, verbrauchen 
    Private Sub fillVs2ProcessWithMa(ByVal vsList As List(Of ArtikelRM), maChargen As ChargenEintragCollection)

        'Wie viel MA je Fertigungsauftrag bereits erfasst wurde
        Dim maListFa = (From x In vsList Group By Key = x.FaBelId Into group Select New MengeAufteilerItem() With {.Id = Key.ToString, .Menge = group.Sum(Function(m) m.LagerPosition.MengeBasis)}).ToList

        'Vorschlag richtet sich am letzten noch im Lager verfuͤgbaren Chargenbestand aus
        Dim maListCh = (From x In maChargen Select New MengeAufteilerItem() With {.Id = x.Charge, .Menge = x.Menge}).ToList

        ' At both call sites vsList is RmList2Process. The ToList above fixes the order totals
        ' before the loop below appends to that same list.
        Dim restFa As Decimal = maListFa.Sum(Function(x) x.Menge)
        Dim restCh As Decimal = maChargen.Sum(Function(x) x.Menge)

        ' Only the smaller total is spread over the lots, e.g. lots 8 and orders 10 spread 8; lots
        ' 12 and orders 10 spread 10.
        If restCh < restFa Then
            MengeAufteiler.Aufteilen(maListCh, restCh, DezimalstellenBasis, AufteilungMethod.Proportional)
        Else
            MengeAufteiler.Aufteilen(maListCh, restFa, DezimalstellenBasis, AufteilungMethod.Proportional)
        End If

        For Each maFa As MengeAufteilerItem In maListFa
            ' One type 2 entry per order, collecting a part of every lot.
            Dim alr As ArtikelRM = Me.getNewArtikelRm(maFa.Id, 2)
            For Each maCh As MengeAufteilerItem In maListCh
                ' Each lot's share is split again over all orders on every visit, and this order's
                ' TeilMenge becomes its part of that lot.
                MengeAufteiler.Aufteilen(maListFa, maCh.TeilMenge, DezimalstellenBasis, AufteilungMethod.Proportional)
                Dim prioCharge As New ChargenEintrag() With {.Charge = maCh.Id, .Menge = maFa.TeilMenge}
                alr.AddMenge(prioCharge)
                ' Substruct is applied to maChargen, the caller's own collection, with each
                ' assigned part; proposeFasAufteilungChargen reads that collection again
                ' afterwards.
                Global.belnetor.OfficeLine.Integration.Extensions.ChargenEintragCollection.Substruct(maChargen, prioCharge)
            Next
            RmList2Process.Add(alr)
        Next

    End Sub

    Private Sub proposeFasLifoChargen()

        ' The split works only on lot data, so other articles are rejected.
        If Not (Chargenpflicht) Then Throw New InvalidOperationException("Nicht chargenpflichtiger Artikel")
        ' Own-stock lots are split over earlier feedback entries here; the MA lots are handed to
        ' fillVs2ProcessWithMa afterwards.
        Dim chargenEigenbestand = Chargen.ToChargenEintraegeVS
        Dim chargenMaList = Chargen.ToChargenEintraegeMA

        For Each ch As ChargenEintrag In chargenEigenbestand
            'Rausfinden wie verteilt wurde, anhand der positiven zugeordneten
            Dim maListCh = (From x In RmListProcessed Where x.ContainsCharge(ch.Charge) Select New MengeAufteilerItem() With {.Id = String.Format("{0}:{1}", x.FaBelId, x.RueckmeldungId), .Menge = x.LagerPosition.ChargenCollection.First(Function(charge) charge.Charge.ToLower = ch.Charge.ToLower).Menge}).ToList
            ' Items are single feedback entries keyed "FaBelId:RueckmeldungId", each with its
            ' amount of this lot, matched by lowering both names. The lot's own stock is handed
            ' out over them with FIFO.
            MengeAufteiler.Aufteilen(maListCh, ch.Menge, DezimalstellenBasis, AufteilungMethod.FIFO)
            For Each item In (From x In maListCh Where x.TeilMenge <> 0)
                Dim prioCharge As New ChargenEintrag() With {.Charge = ch.Charge, .Menge = item.TeilMenge}
                ' The order number is the part before the colon, e.g. "123:45" gives 123,
                ' converted implicitly to the Integer parameter. Each entry is type 7 and carries
                ' just this lot.
                Dim aRM As ArtikelRM = Me.getNewArtikelRm(item.Id.Split(":"c)(0), 7, prioCharge)
                RmList2Process.Add(aRM)
            Next
        Next
        Me.fillVs2ProcessWithMa(RmList2Process, chargenMaList)

    End Sub

    ''' <summary>
    ''' Has no lot-obligation check of its own; its only caller runs it in the lot branch. Own-stock
    ''' lots are split per order, then MA lots go through fillVs2ProcessWithMa, and lots still left
    ''' are proposed against type 2 feedback.
    ''' </summary>
    Private Sub proposeFasAufteilungChargen()

        Dim chargenEigenbestand = Chargen.ToChargenEintraegeVS
        For Each ch As ChargenEintrag In chargenEigenbestand
            ' Grouping on an anonymous type with Key fields compares by value, so all entries of
            ' one order collapse into one item holding the summed amount of this lot.
            Dim maListChCheckFa = (From x In RmListProcessed Where x.ContainsCharge(ch.Charge) Group By Key = New With {Key .FaBelId = x.FaBelId, Key .Charge = ch.Charge} Into group Select New MengeAufteilerItem() With {.Id = Key.FaBelId.ToString, _
                                                                                                                                                                                                              .Menge = group.Sum(Function(m) m.LagerPosition.ChargenCollection.First(Function(charge) charge.Charge.ToLower = Key.Charge.ToLower).Menge)}).ToList

            ' Lot stock is spread in proportion to how much of the lot each order received
            ' earlier; orders with a zero share are dropped below.
            MengeAufteiler.Aufteilen(maListChCheckFa, ch.Menge, DezimalstellenBasis, AufteilungMethod.Proportional)
            For Each item In (From x In maListChCheckFa Where x.TeilMenge <> 0)
                Dim prioCharge As New ChargenEintrag() With {.Charge = ch.Charge, .Menge = item.TeilMenge}
                Dim aRM As ArtikelRM = Me.getNewArtikelRm(item.Id, 7, prioCharge)
                RmList2Process.Add(aRM)
            Next
        Next

        'Hier die Chargen prüfen die nur aktuell im VS sind
        Dim chargenMaList = Chargen.ToChargenEintraegeMA
        Me.fillVs2ProcessWithMa(RmList2Process, chargenMaList)


        'Alle Vorschläge ohne Charge
        For Each ma As ChargenEintrag In chargenMaList.Where(Function(x) x.Menge > 0)

            ' First tries the orders whose type 2 feedback already holds this lot.
            Dim maListChCheckFa = (From x In RmListProcessed Where x.ContainsCharge(ma.Charge) And x.RueckmeldungTyp = 2 Group By Key = New With {Key .FaBelId = x.FaBelId, Key .Charge = ma.Charge} Into group Select New MengeAufteilerItem() With {.Id = Key.FaBelId.ToString, _
                                                                                                                                                                                                              .Menge = group.Sum(Function(m) m.LagerPosition.ChargenCollection.First(Function(charge) charge.Charge.ToLower = Key.Charge.ToLower).Menge)}).ToList
            ' If no such order exists, all orders with type 2 feedback are used, weighted by their
            ' total base quantity, so the lot is still spread.
            If maListChCheckFa.Count = 0 Then
                Dim maListFromAll = (From x In RmListProcessed Where x.RueckmeldungTyp = 2 Group By Key = x.FaBelId Into group Select New MengeAufteilerItem() With {.Id = Key.ToString, _
                                                                                                                                                                                                        .Menge = group.Sum(Function(m) m.LagerPosition.MengeBasis)}).ToList

                maListChCheckFa = maListFromAll
            End If

            For Each item In maListChCheckFa
                Dim aRM As ArtikelRM = Me.getNewArtikelRm(item.Id, 2)
                ' The split is recomputed on each iteration with the same inputs; orders whose
                ' share is zero still get an entry here.
                MengeAufteiler.Aufteilen(maListChCheckFa, ma.Menge, DezimalstellenBasis, AufteilungMethod.Proportional)
                Dim prioCharge As New ChargenEintrag() With {.Charge = ma.Charge, .Menge = item.TeilMenge}
                aRM.AddMenge(prioCharge)
                RmList2Process.Add(aRM)
            Next


        Next


    End Sub

    ''' <summary>
    ''' Split for articles without lot obligation: it reloads earlier feedback and spreads the
    ''' absolute base difference either proportionally per order or with FIFO over single entries.
    ''' </summary>
    Private Sub proposeAufteilung(mitAufteilung As Boolean)
        RmList2Process.Clear()
        InitArtikelRmList(LowerDateLimit, UpperLimit)
        ' No difference means nothing to propose, and RmList2Process stays empty.
        If MengeBasisRM = 0 Then
            Return
        End If

        Dim aufteilungList As List(Of MengeAufteilerItem) = Nothing
        If mitAufteilung Then
            aufteilungList = (From x In RmListProcessed Group By Key = x.FaBelId Into group Select New MengeAufteilerItem() With {.Id = Key.ToString, _
                                                                                                                                   .Menge = group.Sum(Function(m) m.LagerPosition.MengeBasis)}).ToList
            MengeAufteiler.Aufteilen(aufteilungList, Math.Abs(MengeBasisRM), DezimalstellenBasis, AufteilungMethod.Proportional)
        Else
            aufteilungList = (From x In RmListProcessed Select New MengeAufteilerItem() With {.Id = String.Format("{0}:{1}", x.FaBelId, x.RueckmeldungId), _
                                                                                                                                   .Menge = x.LagerPosition.MengeBasis}).ToList
            MengeAufteiler.Aufteilen(aufteilungList, Math.Abs(MengeBasisRM), DezimalstellenBasis, AufteilungMethod.FIFO)
        End If

        For Each item In (From x In aufteilungList Where x.TeilMenge <> 0)
            Dim faId As Int32
            If mitAufteilung Then
                ' The string Id is converted implicitly to Int32. In the FIFO case only the part
                ' before the colon is the order number, e.g. "123:45" gives 123.
                faId = item.Id
            Else
                faId = item.Id.Split(":"c)(0)
            End If
            ' Each nonzero share becomes one type 2 entry holding that quantity.
            Dim alr As ArtikelRM = Me.getNewArtikelRm(faId, 2)
            alr.SetMenge(item.TeilMenge)
            RmList2Process.Add(alr)
        Next
    End Sub


    ''' <summary>
    ''' Passes this article's decimal places and conversion factor to the new entry, so each
    ''' proposed entry is built with the same figures as the rest of the class.
    ''' </summary>
    Private Function getNewArtikelRm(faBelId As Integer, rueckmeldungsTyp As Integer) As ArtikelRM
        Dim result As New ArtikelRM(DezimalstellenBasis, DezimalstellenLager, UmrechnungsfaktorLME)
        result.FaBelId = faBelId
        result.Artikel = Artikelnummer
        result.AuspraegungId = AuspraegungID
        result.RueckmeldungTyp = rueckmeldungsTyp
        Return result
    End Function
    ''' <summary>
    ''' Same as the overload above, then sets the entry's quantity from the given lot entry.
    ''' </summary>
    Private Function getNewArtikelRm(faBelId As Integer, rueckmeldungsTyp As Integer, charge As ChargenEintrag) As ArtikelRM
        Dim result As ArtikelRM = Me.getNewArtikelRm(faBelId, rueckmeldungsTyp)
        result.SetMenge(charge)
        return result
    End Function

#End Region

End Class
