' Collects picked quantities into commissioning documents (KomBeleg), each owning a result pallet,
' then saves them, books the stock moves and queues tracking events. A caller first picks or
' creates a destination through SetDestinationPalette, which sets the current KomBeleg;
' AddPosition, SplitPalette and InitColliPalette then add positions to it. Each position is
' mirrored onto the result pallet and taken off the source pallet's master copy held by the parent
' manager. Execute walks every KomBeleg in turn: it saves the document, builds and books stock
' movements under a LagerJob, and enqueues tracking events, then saves the tracking queue once.
' Errors, the parent's pallet master data and the current KomBeleg are shared by all methods.
Option Explicit On

Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Integration.Tools
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports belnetor.OfficeLine.Wawi.RENROZO.Chargen
Imports belnetor.OfficeLine.Wawi.Verleihung
Imports belnetor.Sage100.Integration.Data
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools

''' <summary>
''' Manager für Zusammenstellung von Kommissionier- oder Mischpaletten.
''' </summary>
Partial Public Class KomBelegManager
    Implements IKomBelegManager

    ''' <summary>
    ''' Every KomBeleg created or selected by SetDestinationPalette, keyed by its result pallet's
    ''' CollectionKey; Execute and both booking counters walk it in insertion order.
    ''' </summary>
    Private _komBelege As KomBelegeCollection
    ''' <summary>
    ''' The document that AddPosition, InitMischpalette and updateFreigabeStatus write to; it stays
    ''' Nothing until SetDestinationPalette runs, and AddPosition throws while it is Nothing.
    ''' </summary>
    Private _komBeleg As KomBeleg
    ''' <summary>Mandant, in dem die Datensätze abgelegt werden.</summary>
    Private _man As Mandant

    ''' <summary>
    ''' Receives one tracking event per position in trackResultPalette and is saved once at the end
    ''' of Execute; only the constructor taking a Mandant creates it.
    ''' </summary>
    Private _trackingQueue As TrackingQueue

    ''' <summary>
    ''' Single error collector handed to data providers, helpers and LogError, so failures from
    ''' every document end up in the same list.
    ''' </summary>
    Private _errors As ApplicationStateInfo

    ''' <summary>
    ''' Read by _message_MessageBox: while it is true, a booking prompt whose number has no fixed
    ''' answer there raises an OfficeLineException.
    ''' </summary>
    Private _silentMode As Boolean = True
    ''' <summary>
    ''' Owner of the pallet master data (_palettenStamm, GetPaletteStamm, GetPalettePosStamm); this
    ''' manager adds new result pallets there and subtracts picked quantities from its position
    ''' copies.
    ''' </summary>
    Private _parent As PalettenManagerBase

    Public Event Progress As EventHandler(Of ProgressEventArgs) Implements IKomBelegManager.Progress
    Public EventType As TrackingEventType
    ''' <summary>
    ''' Read once from the Mandant's property store in the constructor and only exposed through
    ''' ArtikelZusammenfassen.
    ''' </summary>
    Private _artikelZusammenfassen As Boolean

    Public ReadOnly Property AnzahlBuchungenOK As Integer Implements IKomBelegManager.AnzahlBuchungenOK
        Get
            ' Sum over all documents of the successful bookings counted by executeLagerbuchungen;
            ' 0 before Execute or with no documents.
            Dim anz As Integer
            For Each komBeleg As KomBeleg In KomBelege
                anz += komBeleg.AnzahlBuchungenOK
            Next

            Return anz
        End Get
    End Property

    Public ReadOnly Property AnzahlBuchungenFehlerhaft As Integer Implements IKomBelegManager.AnzahlBuchungenFehlerhaft
        Get
            ' Sum over all documents of the failed bookings counted by executeLagerbuchungen; 0
            ' before Execute or with no documents.
            Dim anz As Integer
            For Each komBeleg As KomBeleg In KomBelege
                anz += komBeleg.AnzahlBuchungenFehlerhaft
            Next

            Return anz
        End Get
    End Property

    Public ReadOnly Property ArtikelZusammenfassen As Boolean
        Get
            Return _artikelZusammenfassen
        End Get
    End Property

    ''' <summary>Detaillierte Fehlerausgaben.</summary>
    Public Property Errors As ApplicationStateInfo Implements IKomBelegManager.Errors
        Get
            ' Created on first read, so errors can be appended even after the constructor received
            ' Nothing or the parameterless constructor was used.
            If _errors Is Nothing Then _errors = New ApplicationStateInfo
            Return _errors
        End Get
        Set(value As ApplicationStateInfo)
            _errors = value
        End Set
    End Property

    ''' <summary>
    ''' Falls auf false gesetzt, so wird im Falle einer Bestätigungsabfrage eine Exception geworfen.
    ''' </summary>
    Public Property SilentMode As Boolean Implements IKomBelegManager.SilentMode
        Get
            Return _silentMode
        End Get
        Set(ByVal value As Boolean)
            ' Setting the current value again changes nothing.
            If Equals(value, _silentMode) Then Exit Property
            _silentMode = value
        End Set
    End Property

    Public ReadOnly Property CurrentKomBeleg As KomBeleg
        Get
            Return _komBeleg
        End Get
    End Property

    ''' <summary>Die einzelnen Kommissionierbelege einer Kommissionierpalette.</summary>
    Public ReadOnly Property KomBelege As KomBelegeCollection
        Get
            ' Created on first use, so Execute and the counters also work when no destination was
            ' ever set.
            If _komBelege Is Nothing Then _komBelege = New KomBelegeCollection
            Return _komBelege
        End Get
    End Property

    ''' <summary>
    ''' Leaves _man, _parent and _trackingQueue unset, although SetDestinationPalette, AddPosition
    ''' and Execute all use them.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal man As Mandant, ByVal parent As PalettenManagerBase, ByVal errors As ApplicationStateInfo)
        ' Only the Mandant is checked; parent and errors are stored as passed.
        If man Is Nothing Then Throw New ArgumentNullException("Mandant")
        _man = man
        _parent = parent
        _trackingQueue = New TrackingQueue
        _errors = errors
        ' ConversionHelper turns the stored property value into a Boolean.
        _artikelZusammenfassen = ConversionHelper.ToBoolean(_man.PropertyManager.GetValue(250203976))
    End Sub

    Public Sub New(man As Mandant, parent As PalettenManager, errors As ApplicationStateInfo, verursacheTyp As TrackingEventType, verursacheTypDetaliert As String, verursacheId As Long, mashineId As String)
        ' Chaining first guarantees _trackingQueue exists before the originator fields below are
        ' set on it; those fields identify the source of every event later saved by Execute.
        Me.New(man, parent, errors)
        _trackingQueue.VerursacherTyp = verursacheTyp
        _trackingQueue.VerursacherTypDetaliert = verursacheTypDetaliert
        _trackingQueue.VerursacherId = verursacheId
        _trackingQueue.MachineId = mashineId
    End Sub

    ''' <summary>
    ''' Fills the current KomBeleg's result pallet with defaults, so _komBeleg must already be set
    ''' (SetDestinationPalette calls this right after creating one). Returns True only when address
    ''' and customer were set and Validate passed; any exception is logged and gives False.
    ''' </summary>
    Public Function InitMischpalette(ByVal herstellungsdatum As Date, ByVal empfaenger As String, ByVal bestellnummer As String, ByVal arbeitsplatz As String, faBelID As Integer) As Boolean Implements IKomBelegManager.InitMischpalette
        Dim hasErrors As Boolean = False
        Dim status As abaEnum.abaFREIGABE_STATUS

        Try
            With _komBeleg.ResultPalette
                .IstAnbruchPalette = False

                'Herstellungsdatum übernehmen, falls gültiges Datum übergeben wurde
                If DateTimeHelper.IsValidDate(herstellungsdatum) Then
                    .Herstellungsdatum = herstellungsdatum
                Else
                    .Herstellungsdatum = Date.Now
                End If

                'MW30NT: wenn kein Arbeitsplatz als Parameter übergeben wurde, dann GARRITIX-Property auslesen.
                If Info.IsNullOrEmpty(arbeitsplatz) Then
                    .MaschinenNummer = ConversionHelper.ToString(_man.PropertyManager.GetValue(250203930, String.Empty))  'abaPalProperties.scActiveMachineId
                Else
                    .MaschinenNummer = arbeitsplatz
                End If

                ' Order number and production order id go both onto the document and onto the
                ' pallet.
                _komBeleg.Bestellnummer = bestellnummer
                _komBeleg.FaBelID = faBelID

                'MW30OLDEV-158
                .Bestellnummer = bestellnummer

                ' An empty recipient skips address and customer entirely; each failure appends
                ' error 5215 and continues, so the remaining pallet fields are still filled.
                If Not String.IsNullOrEmpty(empfaenger) Then
                    ' The recipient is looked up as a Kontokorrent account of this Mandant; when
                    ' found, its address is copied onto the document.
                    Dim lieferant As KontokorrentItem = _man.MainDevice.Entities.Kontokorrent.GetItem(empfaenger, _man.Id, True)
                    If lieferant IsNot Nothing Then
                        If Not KomBelegDataProvider.SetAdresse(_man, _komBeleg, lieferant.AdresseValue, Errors) Then
                            Errors.AppendError(5215, Constants.LoadResString(5215))
                            hasErrors = True
                        End If
                        lieferant = Nothing
                    End If

                    If Not PalettenDataProvider.SetKunde(_man, _komBeleg.ResultPalette, empfaenger) Then
                        Errors.AppendError(5215, Constants.LoadResString(5215))
                        hasErrors = True
                    End If
                End If

                ' Runs for every call, including faBelID 0 as passed by SetDestinationPalette.
                PalettenDataProvider.SetFremdFertiger(_man, _komBeleg.ResultPalette, faBelID)

                .ProdAuftragNummer = faBelID

                'Mw3018
                'Das Feld "Hergestellt von" wird um Informationen zur Quelle ergänzt. 
                'MW30OLDEV-70: Der Konfigurationsparameter wird als Text für das Feld "HergestelltVon" hinzugefügt.
                .HergestelltVon = ConversionHelper.ToString(_man.PropertyManager.GetValue(250203921, String.Empty)) 'abaPalProperties.scFromMachineId
                ' The source label comes from a Mandant property and falls back to the connection
                ' name when blank.
                If String.IsNullOrWhiteSpace(.HergestelltVon) Then .HergestelltVon = _man.ConnectionName
                ' Writing the user-defined field sits in its own Try with an empty Catch, so a
                ' failure there never aborts the pallet setup.
                Try
                    .UserDefinedProperty("USER_Betrieb") = .HergestelltVon
                Catch ex As Exception
                End Try
                'Der Benutzer wird in die Palette übertragen.
                .HergestelltVonBenutzer = CurrentKomBeleg.Bearbeiter
                ' With no Bearbeiter on the document, the employee number of the logged-on user is
                ' used.
                If String.IsNullOrWhiteSpace(.HergestelltVonBenutzer) Then
                    .HergestelltVonBenutzer = Mitarbeiternummer(_man, _man.Benutzer.Name)
                End If
                If Not DateTimeHelper.IsValidDate(herstellungsdatum) Then .Herstellungsdatum = Date.Now
                ' Shift id, type and number are taken from the Mandant at the time of this call.
                .SchichtId = CurrentSchichtID(_man)
                .Schichtart = CurrentSchichtArt(_man)
                .Schichtnummer = CurrentSchichtNummer(_man)
                ' Place 0 means no place yet; add2Mischpalette later assigns the first position's
                ' target place.
                .LagerplatzID = 0
                .Aktiv = True
                ' Configured release status from the Mandant properties; 0 means none is
                ' configured.
                status = CType(_man.PropertyManager.GetValue(250203970), abaEnum.abaFREIGABE_STATUS) 'abaPalProperties.scFreigabestatus

                .IstInBestand = True
                ' A configured nonzero status is used as is; with 0 the pallet is released at
                ' once, dated now, with "<System>" as releaser, a marker that updateFreigabeStatus
                ' replaces with the source pallet's releaser.
                If CInt(status) <> 0 Then
                    .FreigabeStatus = status
                Else
                    .FreigabeStatus = abaEnum.abaFREIGABE_STATUS.Freigabe
                    .Freigabedatum = Date.Now
                    .FreigegebenVon = "<System>"
                End If
            End With

            If Not hasErrors Then
                ' Validation only runs when the earlier steps succeeded.
                If Not _komBeleg.ResultPalette.Validate(Nothing, Nothing) Then hasErrors = True
            End If

            'Vorhandene Palette schon mit Fertigmeldungs Positionen angelegt. 
            'Daher entfällt erneute Verarbeitung im RueckmeldungManager in Funktion ApplyPalette
            CurrentKomBeleg.ResultPalette.IstScanVerarbeitet = True
            ' Both flags are set whether or not errors occurred.
            CurrentKomBeleg.ResultPalette.IstVerarbeitet2Fertigmeldung = True

            Return Not hasErrors
        Catch ex As Exception
            LogError(ex, Errors)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Always starts a new KomBeleg with a fresh mixed pallet, marks it with machine number
    ''' "&lt;Colli&gt;" and adds one position whose source and target place are both
    ''' lagerpos.PlatzHandle, so getLagerBuchungen creates no booking for it. Returns the new target
    ''' pallet position, or Nothing on failure.
    ''' </summary>
    Public Function InitColliPalette(ByVal artikelnummer As String, ByVal auspraegungID As Integer, ByVal mengeneinheit As String, ByVal mengeart As Renlarex.OfficeLine.Engine.ArtikelMengenart, ByVal lagerpos As LagerPosition, ByVal collis As ColliCollection) As IPalettePosition Implements IKomBelegManager.InitColliPalette
        Dim hasErrors As Boolean = False

        'Arbeitsplatz auf Colli setzen.
        'Zur Kennzeichnung von Colli

        Try
            SetDestinationPalette(CType(Nothing, Palette))
            With CurrentKomBeleg.ResultPalette
                .MaschinenNummer = "<Colli>"
            End With

            ' Batches are passed as a new ChargenCollection built from the storage position's
            ' batches; no source pallet position is given, so no master copy is reduced.
            Dim pos As KomBelegPosition = AddPosition(CStr(artikelnummer), auspraegungID, lagerpos.Menge, mengeneinheit, mengeart, lagerpos.MengeBasis, New ChargenCollection(lagerpos.ChargenCollection), lagerpos.SeriennummernEintraege, collis, lagerpos.PlatzHandle, lagerpos.PlatzHandle, Nothing)
            If pos Is Nothing Then hasErrors = True

            If Not hasErrors Then
                Return pos.ZielPalettePosition
            Else
                Return Nothing
            End If
        Catch ex As Exception
            LogError(ex, Errors)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' When the picked base quantity equals the whole pallet position, that position is returned
    ''' unchanged and no KomBeleg position is made. Otherwise, e.g. a position of 100 with a pick of
    ''' 30, a new 30 position heads for zielLP on the current result pallet and the source master
    ''' copy is reduced by those 30.
    ''' </summary>
    Public Function SplitPalette(palettePos As PalettePosition, ByVal lagerPos As LagerPosition, ByVal zielLP As Integer, ByVal resetPalPosMenge As Boolean) As PalettePosition
        Dim kompos As KomBelegPosition
        Try
            ' Both checks are inside the Try, so a missing argument is logged and Nothing returned
            ' rather than thrown to the caller.
            If palettePos Is Nothing Then Throw New ArgumentNullException("PalettePosition")
            If lagerPos Is Nothing Then Throw New ArgumentNullException("LagerPos")

            If palettePos.MengeBasis = lagerPos.MengeBasis Then
                Return palettePos
            Else
                ' Source pallets are tracked by the string form of the parent pallet, so each one
                ' is registered once per KomBeleg.
                If Not _komBeleg.SourcePaletten.Contains(palettePos.ParentPalette.ToString) Then
                    _komBeleg.SourcePaletten.Add(palettePos.ParentPalette)
                End If

                ' Source place is the storage position's PlatzHandle; passing palettePos makes
                ' add2Mischpalette subtract from its master copy and take its release status into
                ' account.
                kompos = AddPosition(palettePos.Artikelnummer, palettePos.AuspraegungID, lagerPos.Menge, palettePos.Mengeneinheit, CType(palettePos.Mengeart, Renlarex.OfficeLine.Engine.ArtikelMengenart), lagerPos.MengeBasis, New ChargenCollection(lagerPos.ChargenCollection), lagerPos.SeriennummernEintraege, Nothing, lagerPos.PlatzHandle, zielLP, palettePos)
                kompos.resetPalPosMenge = resetPalPosMenge
                Return kompos.ZielPalettePosition
            End If
        Catch ex As Exception
            LogError(ex, Errors)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Splittet die übergebene Palettenposition und erzeugt eine Mischpalettenposition
    ''' </summary>
    ''' <param name="palettePos">Vollständige Palettenposition</param>
    ''' <param name="lagerPos">Hat bereits kommissionierte Menge und vollständige Charge</param>
    ''' <returns>Gibt kommissionierte Palettenposition zurück</returns>
    Public Function SplitPalette(palettePos As PalettePosition, ByVal lagerPos As LagerPosition, ByVal resetPalPosMenge As Boolean) As PalettePosition
        ' The target defaults to the source pallet's own place; when that equals the storage
        ' position's place, getLagerBuchungen books nothing for the split.
        Return SplitPalette(palettePos, lagerPos, palettePos.ParentPalette.LagerplatzID, resetPalPosMenge)
    End Function

    Public Function AddPosition(ByVal artikelnummer As String, ByVal auspraegungID As Integer, ByVal menge As Decimal, ByVal mengeneinheit As String, ByVal mengeart As Renlarex.OfficeLine.Engine.ArtikelMengenart, ByVal mengeBasis As Decimal, ByVal chargen As ChargenCollection, ByVal seriennummern As SeriennummernEintragCollection, ByVal herkunftsLagerplatzID As Integer, ByVal zielLagerplatzID As Integer) As KomBelegPosition
        ' Overload without collis and source position: nothing is subtracted from a master copy
        ' and the release status follows only the batches.
        Return AddPosition(artikelnummer, auspraegungID, menge, mengeneinheit, mengeart, mengeBasis, chargen, seriennummern, Nothing, herkunftsLagerplatzID, zielLagerplatzID, Nothing)
    End Function

    ''' <summary>
    ''' Creates a position on the current KomBeleg, sets its article through the data provider,
    ''' copies quantities, places, batches, serial numbers and collis, and takes the source key
    ''' (Versandeinheit, Belegjahr, StID) that add2Mischpalette and getLagerBuchungen use. Errors
    ''' after the first check are logged and give Nothing.
    ''' </summary>
    Public Function AddPosition(ByVal artikelnummer As String, ByVal auspraegungID As Integer, ByVal menge As Decimal, ByVal mengeneinheit As String, ByVal mengeart As Renlarex.OfficeLine.Engine.ArtikelMengenart, ByVal mengeBasis As Decimal, ByVal chargen As ChargenCollection, ByVal seriennummern As SeriennummernEintragCollection, collis As ColliCollection, ByVal herkunftsLagerplatzID As Integer, ByVal zielLagerplatzID As Integer, sourcePalPos As PalettePosition) As KomBelegPosition
        ' This check is outside the Try, so it reaches the caller as an exception instead of
        ' landing in Errors.
        If _komBeleg Is Nothing Then Throw New OfficeLineException("Call SetDestinationPalette first!")

        Try
            Dim kp As KomBelegPosition = _komBeleg.AddPosition()
            With kp
                KomBelegPositionDataProvider.SetArtikel(_man, kp, artikelnummer, auspraegungID, mengeart)
                .Menge = menge
                .MengeBasis = mengeBasis
                .Mengeneinheit = mengeneinheit

                .HerkunftsLagerplatzID = herkunftsLagerplatzID
                .ZielLagerplatzID = zielLagerplatzID

                ' Batches are merged into the position's own collection instead of replacing it.
                .Chargen.Merge(chargen)

                ' Serial numbers and collis are optional; Nothing leaves the position's
                ' collections as they are.
                If seriennummern IsNot Nothing Then .SerienNummern.AddRange(seriennummern)

                If collis IsNot Nothing Then .Collis.Merge(collis)

                If sourcePalPos IsNot Nothing Then
                    ' The source key is what identifies the master copy in GetPalettePosStamm and
                    ' the memo parameters in getLagerBuchungen.
                    .Versandeinheit = sourcePalPos.Versandeinheit
                    .Belegjahr = sourcePalPos.Belegjahr
                    .StID = sourcePalPos.StID
                End If
            End With

            add2Mischpalette(kp, sourcePalPos)
            Return kp
        Catch ex As Exception
            LogError(ex, Errors)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Interface entry point: the incoming batches are merged into a new pallet ChargenCollection
    ''' and the source position is cast to PalettePosition, then the full AddPosition does the work.
    ''' </summary>
    Public Function AddPosition1(ByVal artikelnummer As String, ByVal auspraegungID As Integer, ByVal menge As Decimal, ByVal mengeneinheit As String, ByVal mengeart As Renlarex.OfficeLine.Engine.ArtikelMengenart, ByVal mengeBasis As Decimal, ByVal chargen As belnetor.OfficeLine.Integration.ChargenCollection, ByVal seriennummern As SeriennummernEintragCollection, collis As ColliCollection, ByVal herkunftsLagerplatzID As Integer, ByVal zielLagerplatzID As Integer, sourcePalPos As IPalettePosition) As IKomBelegPosition Implements IKomBelegManager.AddPosition
        Dim palChargen As New ChargenCollection
        palChargen.Merge(chargen)
        Return AddPosition(artikelnummer, auspraegungID, menge, mengeneinheit, mengeart, mengeBasis, palChargen, seriennummern, collis, herkunftsLagerplatzID, zielLagerplatzID, CType(sourcePalPos, PalettePosition))
    End Function

    Public Function AddPosition(palpos As PalettePosition) As KomBelegPosition
        ' Takes the whole position of an existing pallet: source place is that pallet's place,
        ' target its ZielLagerplatzId, and the full quantity is subtracted from the master copy.
        Return AddPosition(palpos.Artikelnummer, palpos.AuspraegungID, palpos.Menge, palpos.Mengeneinheit, CType(palpos.Mengeart, Renlarex.OfficeLine.Engine.ArtikelMengenart), palpos.MengeBasis, palpos.Chargen, palpos.Seriennummern, palpos.Collis, palpos.ParentPalette.LagerplatzID, palpos.ParentPalette.ZielLagerplatzId, palpos)
    End Function

    Private Sub add2Mischpalette(komPos As KomBelegPosition)
        add2Mischpalette(komPos, Nothing)
    End Sub

    ' The position's target on the mixed pallet (what trackResultPalette and the save read), with the picked quantity,
    ' which is taken off the source's master copy (looked up by its key: a caller may pass a copy); a mixed pallet without
    ' a place stands where executeLagerbuchungen books the position to; the pallet's release state follows the batches
    ' and the source pallet.
    Private Sub add2Mischpalette(komPos As KomBelegPosition, sourcePalPos As PalettePosition)
        ' The target position is created on the current result pallet and linked back to the
        ' KomBeleg position right after.
        Dim zielPos As PalettePosition = _komBeleg.ResultPalette.AddPosition(0)
        zielPos.Artikelnummer = komPos.Artikelnummer
        zielPos.AuspraegungID = komPos.AuspraegungID
        ' The target gets exactly the picked quantity, converted from the KomBeleg position, plus
        ' its collis.
        zielPos.SetMenge(komPos.ToLagerPosition, komPos.Collis)
        komPos.ZielPalettePosition = zielPos
        ' Only a pallet without a place takes one: if the place is 0 and the first position
        ' targets 17, the pallet gets 17; a later position targeting 20 leaves it at 17.
        If _komBeleg.ResultPalette.LagerplatzID = 0 Then _komBeleg.ResultPalette.LagerplatzID = komPos.ZielLagerplatzID
        ' The master copy is fetched from the parent by the source's key, so it is reduced even
        ' when the caller holds a different copy of that position.
        If sourcePalPos IsNot Nothing Then _parent.GetPalettePosStamm(sourcePalPos.Versandeinheit, sourcePalPos.Belegjahr, sourcePalPos.StID).Substract(komPos.ToLagerPosition, komPos.Collis)
        ' Runs for each added position, so the pallet's release fields are recomputed every time.
        updateFreigabeStatus(komPos, sourcePalPos)
    End Sub

    ''' <summary>
    ''' Nothing creates a new KomBeleg with a fresh mixed pallet, registers the pallet in the
    ''' parent's master list and keys the document by the pallet. An existing pallet is swapped for
    ''' its master instance and either reuses the KomBeleg already keyed by it or gets a new one.
    ''' </summary>
    Public Sub SetDestinationPalette(ByVal palette As Palette)
        Try
            If palette Is Nothing Then
                _komBeleg = New KomBeleg(_man)
                ' The result is ignored; a failed setup still leaves this KomBeleg in place and
                ' its errors in Errors.
                InitMischpalette(AppDate, "", "", "", 0)

                ' Registering the new pallet in the master list makes it the shared instance for
                ' later lookups through the parent.
                _parent._palettenStamm.Add(_komBeleg.ResultPalette)

                ' "IU" must exist in ELBELORLagerbewegungsarten, or executeLagerbuchungen rejects the
                ' KomBeleg.
                _komBeleg.BelegKennzeichen = "IU"

                'Zielpalette gleich eindeutig festlegen.
                _komBeleg.CollectionKey = _komBeleg.ResultPalette.CollectionKey
                ' Keying the document by the pallet's CollectionKey lets a later call with the
                ' same pallet find this KomBeleg.
                KomBelege.Add(_komBeleg)
            Else
                If Not String.IsNullOrEmpty(palette.Versandeinheit) Then
                    ' Only pallets with a Versandeinheit are replaced by the master instance;
                    ' others are used as passed.
                    palette = _parent.GetPaletteStamm(palette.Versandeinheit, palette.Belegjahr)
                End If

                ' A pallet not in stock goes through ResetMenge before being flagged as in stock;
                ' one already in stock keeps its quantities.
                If Not palette.IstInBestand Then palette.ResetMenge()
                palette.IstInBestand = True

                ' Choosing the same pallet again gathers all positions in one KomBeleg.
                If KomBelege.Contains(palette.CollectionKey) Then
                    _komBeleg = KomBelege(palette.CollectionKey)
                Else
                    _komBeleg = New KomBeleg(_man, palette, Nothing)
                    _komBeleg.BelegKennzeichen = "IU"
                    KomBelege.Add(_komBeleg)
                End If
            End If
        Catch ex As Exception
            ' Rethrows, so callers see exceptions from here directly, unlike the other public
            ' methods, which log and return.
            Throw
        End Try
    End Sub

    Public Sub SetDestinationPalette(palette As IPalette) Implements IKomBelegManager.SetDestinationPalette
        ' Interface entry point; the cast requires the concrete Palette type, and Nothing passes
        ' through to the new-pallet branch.
        SetDestinationPalette(CType(palette, Palette))
    End Sub

    ''' <summary>
    '''Führt Lagerbuchungen und belegung aus.
    ''' </summary>
    ''' <param name="saveByWarnings">Ermöglicht speichern bei Warningmeldungen in der Speicherung</param>
    Public Sub Execute(ByVal saveByWarnings As Boolean) Implements IKomBelegManager.Execute
        ' Documents without positions are skipped and not counted, while anzahl counts all
        ' documents: with three documents, one of them empty, progress ends at 2 of 3. Any
        ' exception is logged and ends the loop, and the tracking queue is then not saved.
        Try
            Dim anzahl, counter As Integer
            anzahl = KomBelege.Count
            counter = 0

            RaiseEvent Progress(Me, New ProgressEventArgs(0, 0, counter, anzahl, My.Resources.StatusSavingKomBelege))
            For Each komBeleg As KomBeleg In KomBelege
                If komBeleg.Positionen.Count = 0 Then
                    Continue For
                End If
                counter += 1

                KomBelegDataProvider.Save(_man, komBeleg)
                ' The result is not checked: failed bookings show up in Errors and the counters,
                ' and the document stays saved.
                executeLagerbuchungen(komBeleg, saveByWarnings)

                RaiseEvent Progress(Me, New ProgressEventArgs(0, 0, counter, anzahl, My.Resources.StatusSavingKomBelege))

                ' Tracking runs after booking, whether or not the bookings succeeded.
                trackResultPalette(komBeleg)
            Next

            ' Events from all documents are saved together in one call.
            TrackingQueueDataProvider.Save(_man, _trackingQueue)
        Catch ex As Exception
            LogError(ex, Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Enqueues one event per position, each carrying its own clone of the result pallet with a
    ''' position built from the target pallet position and given the picked quantity.
    ''' </summary>
    Private Sub trackResultPalette(komBeleg As KomBeleg)
        ' Tracking für die Services
        For Each kompos As KomBelegPosition In komBeleg.Positionen
            Dim copy As Palette = komBeleg.ResultPalette.Clone(False)
            Dim t As New TrackingEvent(False)
            With t
                .Palette = copy

                'Mw37039
                If komBeleg.ResultPalette.IstInBestand Then
                    .LagerWirkung = PalettenEnum.PalLagerWirkung.Zugang
                Else
                    .LagerWirkung = PalettenEnum.PalLagerWirkung.kein
                End If

                .KomBeleg = komBeleg
            End With
            _trackingQueue.enqueue(_man, t)

            ' The clone's position is created with the target's StID, filled from the target
            ' position and then given the KomBeleg position's quantity and collis.
            Dim destPos As PalettePosition = copy.AddPosition(kompos.ZielPalettePosition.StID)
            kompos.ZielPalettePosition.CopyTo(destPos, False)
            destPos.SetMenge(kompos.ToLagerPosition, kompos.Collis)
        Next
    End Sub

    Private Function getNewLagerJob(ByVal komBeleg As KomBeleg, ByVal saveByWarnings As Boolean) As LagerJob
        Try
            ' Placeholders in the memo template are resolved first; the remaining $&$ marker then
            ' receives the result pallet's Versandeinheit, and the memo is also stored on the
            ' KomBeleg.
            Dim refMemo As String = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(_man, "Kommissionierbeleg für $PaletteLang$ '$&$'")
            refMemo = StringHelper.ReplaceString(refMemo, komBeleg.ResultPalette.Versandeinheit)

            komBeleg.Memo = refMemo

            Dim lagerJobStd As String = komBeleg.Standardtext
            ' The $&$ marker in the document's standard text receives its BelID; an empty standard
            ' text falls back to the memo.
            lagerJobStd = StringHelper.ReplaceString(lagerJobStd, CStr(komBeleg.BelID), "$&$")

            If String.IsNullOrEmpty(lagerJobStd) Then lagerJobStd = refMemo

            'Neuen Lagerjob anlegen.
            Dim lagerJob As New LagerJob(_man, komBeleg.Belegdatum.Date, belnetor.OfficeLine.Integration.BasicFunctions.ManJahr)
            With lagerJob

                'Job-Handle des Lagerjobs ermitteln
                If (.JobHandle = 0) And (.JobHandleNew = 0) Then
                    ' A new handle is drawn from ELBELORLagerplatzbuchungenJobs only when the job has
                    ' neither handle.
                    .JobHandleNew = _man.MainDevice.GetTan("ELBELORLagerplatzbuchungenJobs", _man.Id)
                End If

                'BenutzerID setzen
                If Not Info.IsNullOrEmpty(komBeleg.Bearbeiter) Then
                    .Benutzer = komBeleg.Bearbeiter
                Else
                    .Benutzer = _man.Benutzer.Name
                End If

                '' Erfassungsdatum
                .Erfassungsdatum = Date.Now

                'LagerJob-Standardtext
                .Standardtext = lagerJobStd

                'LagerJob-Memo
                .Memo = refMemo

                'Neuen Lagerjob speichern:  
                If Not .JobHandle > 0 Then
                    If Not .SaveJob Then
                        Errors.AppendError(25020, String.Format(My.Resources.ErrorObjectInit, My.Resources.Lagerjob, .JobHandle))
                        Return Nothing
                    End If
                End If
            End With

            Return lagerJob
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds one booking per position that really moves stock: positions with equal source and
    ''' target places, sub-placeholders (StuecklistenTyp 2) and articles without stock management
    ''' are skipped, and trade bills of materials are expanded by the article helper. Returns
    ''' Nothing at the first rule violation after appending an error with the position index.
    ''' </summary>
    Private Function getLagerBuchungen(komBeleg As KomBeleg) As LagerplatzBuchungCollection
        Dim bewegungsdatum As Date
        Dim vertraeglichkeitsDatum As Date
        Dim lagerJobNr As String = String.Empty
        Dim refMemo As String = String.Empty
        Dim mengeBasis As Decimal
        Dim abbuchmenge As Decimal
        Dim meldung As String
        Dim lagerbuchungen As New LagerplatzBuchungCollection

        lagerbuchungen = New LagerplatzBuchungCollection

        For idx As Integer = 0 To komBeleg.Positionen.Count - 1
            Dim pos As KomBelegPosition = komBeleg.Positionen(idx)

            ' Example: a position picked at place 12 onto a pallet at place 12 gets no booking.
            If pos.HerkunftsLagerplatzID = pos.ZielLagerplatzID Then Continue For

            If pos.ZielPalettePosition.StuecklistenTyp = 2 Then 'Sub Placeholder. Positions not saved on ChargeChange, Cause, so don't need to book from/to same Lagerplatz.
                Continue For
            End If

            Dim art As New ArtikelHelperOL(_man, pos.Artikelnummer, pos.AuspraegungID, Errors)

            If Not Info.IsNullOrEmpty(pos.Versandeinheit) Then
                ' refMemo is declared outside the loop, so the parameters set here carry over to
                ' the following positions.
                refMemo = Expression.SetParameter(refMemo, "Versandeinheit", pos.Versandeinheit)
                refMemo = Expression.SetParameter(refMemo, "Belegjahr", CStr(CInt(pos.Belegjahr)))
                refMemo = Expression.SetParameter(refMemo, "StID", CStr(pos.StID))
            End If

            If art.StuecklistenTyp = Renlarex.OfficeLine.Wawi.Tools.Stuecklistentyp.HandelsStueckliste Then
                Dim artStk As New ArtikelHelperOL(_man, pos.Artikelnummer, pos.AuspraegungID, Errors)
                ' For trade bills of materials, the helper appends the component bookings directly
                ' into lagerbuchungen, using the document's movement type and both places.
                art.FillLagerbuchungen4HandelStueckliste(pos.MengeBasis, lagerbuchungen, komBeleg.BelegKennzeichen, pos.HerkunftsLagerplatzID, pos.ZielLagerplatzID, refMemo)
            Else

                If Not art.Lagerfuehrung Then
                    Continue For
                End If

                ' Source and target places are built from the position's place handles.
                Dim srcLagerplatz As New Lagerplatz(_man, vertraeglichkeitsDatum)
                Dim dstLagerplatz As New Lagerplatz(_man, vertraeglichkeitsDatum)
                srcLagerplatz.PlatzHandle = pos.HerkunftsLagerplatzID
                dstLagerplatz.PlatzHandle = pos.ZielLagerplatzID

                Dim buchung As New belnetorLagerplatzBuchung(_man, vertraeglichkeitsDatum, belnetor.OfficeLine.Integration.BasicFunctions.ManJahr)
                Dim bwa As New Lagerbewegungsart(_man, vertraeglichkeitsDatum)
                buchung.Lagerbewegungsart = bwa
                buchung.HerkunftsLagerPlatz = srcLagerplatz
                buchung.ZielLagerPlatz = dstLagerplatz
                ' The movement type is the document's BelegKennzeichen; the reference stays empty.
                buchung.Lagerbewegungsart.Bewegungsart = komBeleg.BelegKennzeichen
                buchung.BuchungsHandle = 0
                buchung.Referenz = lagerJobNr
                buchung.Bewegungsdatum = bewegungsdatum

                buchung.Artikelnummer = pos.Artikelnummer
                buchung.AuspraegungsHandle = pos.AuspraegungID
                buchung.MengeBasis = pos.MengeBasis

                ' Stock quantity is converted from the base quantity; cost is last MEK × base
                ' quantity, unit price is cost ÷ stock quantity when that is nonzero. Example: MEK
                ' 2.50, base 40, stock quantity 4 gives cost 100 and unit price 25.
                buchung.MengeLager = art.GetMenge(pos.MengeBasis, abaEnum.abaArtikelMengenart.MengenartLager)
                mengeBasis = pos.MengeBasis
                buchung.Einstandspreis = art.GetLetzterMEK() * mengeBasis
                If buchung.MengeLager <> 0 Then buchung.Einzelpreis = buchung.Einstandspreis / buchung.MengeLager

                buchung.Zugangskennung = String.Empty

                Dim lagerFunktion As New LagerFunctions(_man, vertraeglichkeitsDatum, belnetor.OfficeLine.Integration.BasicFunctions.ManJahr)
                ' Any article with a configured withdrawal method stops the whole build; the
                ' message depends on whether the movement type is an inflow.
                If Not String.IsNullOrEmpty(lagerFunktion.Entnahmeverfahren(pos.Artikelnummer)) Then
                    If bwa.IstZugang Then
                        meldung = My.Resources.ErrorLagerbuchungFLIFOArtikelOhneZugangskennung
                    Else
                        meldung = ReplaceBezRueckverfolgbarkeitPlatzhalter(_man, My.Resources.ErrorPaletteLagerbuchungFLIFOArtikelNichtZulaessig)
                    End If
                    meldung = String.Format(My.Resources.ErrorMessagePosition, pos.PosIndex, meldung)
                    Errors.AppendError(25020, meldung)
                    Return Nothing
                End If

                If bwa.IstAbgang Or bwa.IstUmbuchung Then
                    ' Reached only with no withdrawal method, so for outflows and transfers the
                    ' stock handle is 0 and the withdrawal quantity is the unassigned abbuchmenge,
                    ' i.e. 0.
                    If lagerFunktion.Entnahmeverfahren(buchung.Artikelnummer) = Nothing Then
                        buchung.AbbuchBestand.BestandsHandle = 0
                        buchung.AbbuchBestand.Abbuchmenge = abbuchmenge
                    End If
                End If

                ' An existing booking memo keeps its text and gets refMemo on a new line.
                If Len(buchung.Memo) > 0 Then
                    buchung.Memo += ControlChars.NewLine + refMemo
                Else
                    buchung.Memo = refMemo
                End If

                'MW3056 
                If bwa.IstZugang Then
                    If dstLagerplatz.PlatzHandle < 1 Then
                        meldung = My.Resources.ErrorZielLagerPlatzInvalid
                        meldung = String.Format(My.Resources.ErrorMessagePosition, pos.PosIndex, meldung)
                        Errors.AppendError(25020, meldung)
                        Return Nothing
                    End If
                ElseIf bwa.IstAbgang Then
                    If srcLagerplatz.PlatzHandle < 1 Then
                        meldung = My.Resources.ErrorHerkunftsLagerPlatzInvalid
                        meldung = String.Format(My.Resources.ErrorMessagePosition, pos.PosIndex, meldung)
                        Errors.AppendError(25020, meldung)
                        Return Nothing
                    End If
                ElseIf bwa.IstUmbuchung Then
                    If dstLagerplatz.PlatzHandle < 1 Then
                        meldung = My.Resources.ErrorZielLagerPlatzInvalid
                        meldung = String.Format(My.Resources.ErrorMessagePosition, pos.PosIndex, meldung)
                        Errors.AppendError(25020, meldung)
                        Return Nothing
                    End If
                    If srcLagerplatz.PlatzHandle < 1 Then
                        meldung = My.Resources.ErrorHerkunftsLagerPlatzInvalid
                        meldung = String.Format(My.Resources.ErrorMessagePosition, pos.PosIndex, meldung)
                        Errors.AppendError(25020, meldung)
                        Return Nothing
                    End If
                End If

                ' Serial and batch duty are read from the article's flags via BitOperations with
                ' 2; only then are the position's serials or batches attached.
                buchung.SerienNummernPflichtigkeit = BitOperations.IsTrue(art.Nachweispflicht, 2)
                buchung.ChargenPflichtigkeit = BitOperations.IsTrue(art.Chargenpflicht, 2)
                If buchung.SerienNummernPflichtigkeit Then buchung.SerienNummernCollection = pos.SerienNummern
                If buchung.ChargenPflichtigkeit Then buchung.ChargenCollection = pos.Chargen.ToChargenEintragCollection

                ' Bookings are keyed by their running index as a string: "0", "1", …
                lagerbuchungen.Add(buchung, lagerbuchungen.Count.ToString)
            End If
        Next

        Return lagerbuchungen
    End Function

    ''' <summary>
    '''Erstellt Lagerbuchungen und belegung für einen KomBeleg einer Kommissionierpalette.
    ''' </summary>
    ''' <param name="saveByWarnings">Ermöglicht speichern bei Warningmeldungen in der Speicherung</param>
    Private Function executeLagerbuchungen(komBeleg As KomBeleg, ByVal saveByWarnings As Boolean) As Boolean
        Dim idx As Integer
        Dim lagerJobNr As String = String.Empty
        Dim meldung As String
        Dim res As IGenericRecordset = Nothing

        If Info.IsNullOrEmpty(komBeleg.BelegKennzeichen) Then
            Return True
        End If

        ' The BelegKennzeichen must exist as Bewegungsart in ELBELORLagerbewegungsarten; ToSqlString
        ' quotes it for the filter.
        If Not _man.MainDevice.Lookup.RowExists("Bewegungsart", "ELBELORLagerbewegungsarten", "(Bewegungsart = " + SqlStrings.ToSqlString(komBeleg.BelegKennzeichen) + ")") Then
            Errors.AppendError(250200007, StringHelper.ReplaceString("Lagerbewegungsart '$&$' ist ungültig!", komBeleg.BelegKennzeichen))
            Return False
        End If

        Try
            '1:   Ggf. KomBeleg.BelegDatum als Vorgabe
            Dim bd As Date = komBeleg.Belegdatum
            ' The booking date is the document date, or today if that is invalid, always without
            ' time.
            If Not DateTimeHelper.IsValidDate(bd) Then bd = Today 'Wenn kein gültiges Datum, dann aktuelles Datum nehmen.
            bd = bd.Date

            Dim bewegungsdatum As Date = bd

            'Lagerplatzbuchung erstellen
            Dim lagerbuchungen As LagerplatzBuchungCollection = getLagerBuchungen(komBeleg)

            If lagerbuchungen.Count > 0 Then
                ' An existing LagerJob on the document is reused, so repeated runs book under the
                ' same job.
                If komBeleg.LagerJob Is Nothing Then komBeleg.LagerJob = getNewLagerJob(komBeleg, saveByWarnings)
            End If

            For Each lagerBuchung As belnetorLagerplatzBuchung In lagerbuchungen
                With lagerBuchung
                    .Bewegungsdatum = bewegungsdatum
                    .Eingangsdatum = bd 'Mw3018 abfüllzeit in datenbank eintragen
                    .Message = New Message
                    ' Prompts raised while saving this booking are answered by _message_MessageBox
                    ' instead of a dialog.
                    AddHandler .Message.MessageBox, AddressOf _message_MessageBox
                    ' The job handle is passed to the booking as GARRITIX property belnetorLagerJobID.
                    .GarritixProperties.IntegerValues.Item("belnetorLagerJobID") = komBeleg.LagerJob.JobHandle
                End With

                '  Buchen
                Dim erg As Boolean = lagerBuchung.Save(lagerBuchung.HerkunftsLagerPlatz, lagerBuchung.ZielLagerPlatz, komBeleg.LagerJob, False, False, True, True, False)


                If erg Then
                    Debug.Print("lagerplatzBuchung gespeichert.")
                    ' Only the counter changes on success; the result pallet itself is not touched
                    ' here.
                    komBeleg.AnzahlBuchungenOK += 1
                Else
                    ' A failed booking puts its error summary into Errors with a position index,
                    ' and its message text, if any, is added as a warning.
                    meldung = lagerBuchung.Errors.GetDescriptionSummary
                    meldung = String.Format(My.Resources.ErrorMessagePosition, komBeleg.Positionen(idx).PosIndex, meldung)
                    Errors.AppendError(25020, meldung)

                    Debug.Print("Fehler bei Lagerbuchung: " + meldung)
                    komBeleg.AnzahlBuchungenFehlerhaft += 1

                    If Not String.IsNullOrEmpty(lagerBuchung.MeldungsText) Then
                        meldung = lagerBuchung.MeldungsText
                        meldung = String.Format(My.Resources.ErrorMessagePosition, komBeleg.Positionen(idx).PosIndex, meldung)
                        Errors.AppendWarning(25020, meldung)
                    End If
                End If
            Next

            ' Errors is shared, so errors from earlier documents or from building the bookings
            ' also make this return False.
            If Errors.Count <= 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            LogError(ex, Errors)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets the result pallet's release fields from the configured status, the position's batches
    ''' and the source pallet. A nonzero configured status always wins; status 3 also records the
    ''' current user and now as release. With 0, the status comes from GetFreigabestatus with each
    ''' batch and then with the source pallet.
    ''' </summary>
    Private Sub updateFreigabeStatus(kompos As KomBelegPosition, sourcePalettePos As PalettePosition)
        Dim status As abaEnum.abaFREIGABE_STATUS = CType(_man.PropertyManager.GetValue(250203970), abaEnum.abaFREIGABE_STATUS)  'abaPalProperties.scFreigabestatus
        If kompos.Chargen.Count > 0 Then
            For Each charge As Charge In kompos.Chargen
                Dim cHelper As New ChargeHelper(_man, kompos.Artikelnummer, charge.Charge)

                ' The status is reset to the configured value on each pass, so with 0 each batch
                ' is combined with 0 alone and the last batch's result stays.
                _komBeleg.ResultPalette.FreigabeStatus = status
                'Mw30 verleihung
                'Es gibt ein neues Feld "Freigabestatus Ware" in den Chargen.
                'Bei Verwendung von Chargen wird der Freigabestatus automatisch basierend auf den Chargen gesetzt. 
                'Der Freigabestatus wird „vorrangig“ aber generell nach dem „schlechtesten“ Wert gesetzt. 
                If _komBeleg.ResultPalette.FreigabeStatus = 0 Then
                    _komBeleg.ResultPalette.FreigabeStatus = GetFreigabestatus(_komBeleg.ResultPalette.FreigabeStatus, Chargen.BasicFunctions.GetChargeFreigabestatus(_man, kompos.Artikelnummer, kompos.AuspraegungID, charge.Charge))
                    _komBeleg.ResultPalette.FreigegebenVon = cHelper.FreigegebenVon
                    _komBeleg.ResultPalette.Freigabedatum = Date.Now
                ElseIf _komBeleg.ResultPalette.FreigabeStatus = 3 Then
                    _komBeleg.ResultPalette.FreigegebenVon = _man.Benutzer.Name
                    _komBeleg.ResultPalette.Freigabedatum = Date.Now
                End If
            Next
        End If
        If sourcePalettePos IsNot Nothing Then
            ' The current status is saved first, so the batch result takes part in the comparison
            ' with the source pallet.
            Dim currentStatus As abaEnum.abaFREIGABE_STATUS = _komBeleg.ResultPalette.FreigabeStatus
            _komBeleg.ResultPalette.FreigabeStatus = status
            If _komBeleg.ResultPalette.FreigabeStatus = 0 Then
                _komBeleg.ResultPalette.FreigabeStatus = GetFreigabestatus(currentStatus, sourcePalettePos.ParentPalette.FreigabeStatus)

                ' The releaser is taken from the source pallet when the status changed or when it
                ' is still the "<System>" marker set by InitMischpalette.
                If currentStatus <> _komBeleg.ResultPalette.FreigabeStatus Or _komBeleg.ResultPalette.FreigegebenVon = "<System>" Then
                    _komBeleg.ResultPalette.FreigegebenVon = sourcePalettePos.ParentPalette.FreigegebenVon
                    _komBeleg.ResultPalette.Freigabedatum = Date.Now
                End If

                ' A blocked result copies the source pallet's block reason.
                If _komBeleg.ResultPalette.FreigabeStatus = abaEnum.abaFREIGABE_STATUS.Sperrung Then
                    _komBeleg.ResultPalette.SperrGrund = sourcePalettePos.ParentPalette.SperrGrund
                End If
            ElseIf _komBeleg.ResultPalette.FreigabeStatus = 3 Then
                _komBeleg.ResultPalette.FreigegebenVon = _man.Benutzer.Name
                _komBeleg.ResultPalette.Freigabedatum = Date.Now
            End If
        End If
    End Sub

    Private Sub _message_MessageBox(sender As Object, e As Renlarex.OfficeLine.Wawi.Basic.MessageBoxEventArgs)
        ' Answers booking prompts with fixed replies by message number; an unlisted number throws
        ' while SilentMode is true and otherwise leaves e.Result as it was.
        Select Case e.MessageNumber
            Case 42700             'Lagerbestand wäre negativ. Vorgang abbrechen ?
                e.Result = MsgBoxResult.Yes
            Case 41034 'Charge ist bereits im Bestand für diesen Lagerplatz vorhanden.
                e.Result = MsgBoxResult.Yes
            Case 41183 'Sollen neue Zugangskennungen für dieses Lagerplatzsystem angelegt werden?
                e.Result = MsgBoxResult.No
            Case 41184 'Das Lagerplatzsystem hat die Eigenschaft "abaLagerplatzGARRITIX". Bitte prüfen Sie die Konfiguration des Systems!
                e.Result = MsgBoxResult.No
            Case 42703 'Soll für die neue Lagerstufe ein Bestand angelegt werden? 
                e.Result = MsgBoxResult.Yes
            Case Else
                If SilentMode Then Throw New OfficeLineException(25020, String.Format(My.Resources.errAbfMsgX0ForX1ForAutoModeNotAvailable, e.MessageNumber.ToString, Me.GetType.Name))
        End Select
    End Sub

    Public Function SplitPalette1(palettePos As IPalettePosition, lagerPos As LagerPosition, resetPalPosMenge As Boolean) As IPalettePosition Implements IKomBelegManager.SplitPalette
        ' Interface entry point: casts to PalettePosition and uses the source pallet's place as
        ' the target.
        Return SplitPalette(CType(palettePos, PalettePosition), lagerPos, resetPalPosMenge)
    End Function
End Class
