' Holds one MDE document header with its positions, tracks unsaved changes in _dirty, and loads,
' saves and deletes it through MdeBelegDataProvider and MdeBelegPositionDataProvider. The expected
' order is New, then Initialize to bind the client object _man, then Load or property assignments,
' then Save, and finally Dispose. Most lookups, the MdeBelegKennzeichen setter and every database
' method read _man, so they need Initialize first. Progress and status events raised at type level
' by both providers are relayed through handlers that New adds and Dispose removes. Most methods
' catch exceptions and log them into Errors instead of throwing, and SaveFehler writes the
' collected texts back to abaMdeBelege. Further methods resolve the recipient account or process,
' find the matching Soll document, align pallet storage locations and serial numbers, and count
' the document's elements.
Imports Renlarex.Core.Tools
Imports belnetor.OfficeLine.Integration.Tools

Public Class MdeBeleg
    Implements IDisposable

#Region "membervariables"
    ' Storage for the module name
    Private Const _modulname As String = "MdeBeleg"
    ''' <summary>
    ''' Only stored and returned by CollectionKey; nothing else in this class reads it.
    ''' </summary>
    Private _collectionKey As String
    ''' <summary>
    ''' Client context set by Initialize, or taken from the source in CopyValues when still empty.
    ''' Every database lookup, every provider call and the MdeBelegKennzeichen setter go through it;
    ''' DisposeObjects sets it to Nothing.
    ''' </summary>
    Private _man As Renlarex.OfficeLine.Engine.Mandant

    ''' <summary>
    ''' Header linked through MdeMasterbeleg. CopyValues rebuilds it as a new, separately
    ''' initialized instance instead of sharing the source's object; DisposeObjects disposes it,
    ''' while Clear only drops the reference.
    ''' </summary>
    Private _mdeMasterbeleg As MdeBeleg

    Private _istMdeFolgebeleg As Boolean

    ''' <summary>
    ''' Change flag. Most setters raise it unconditionally, some only on a real change, and the
    ''' Referenz setters and ClearFehler raise it as well; Save, Load and Clear reset it. The
    ''' capture times and direct field writes leave it alone.
    ''' </summary>
    Private _dirty As Boolean

    ''' <summary>
    ''' Together with _sessionId and _mdeBelID this is the record key used by SaveFehler, Load, the
    ''' semaphore key and every position created by addPosition.
    ''' </summary>
    Private _machineID As String = String.Empty
    Private _sessionId As Int32
    Private _mdeBelID As Int64
    Private _belegjahr As Int16
    Private _aenderungsNummer As Int32
    Private _standort As String = String.Empty
    Private _mdeBelegkennzeichen As String = String.Empty
    Private _mdeBelegart As String = String.Empty
    Private _belegkennzeichen As String = String.Empty
    Private _belegart As String = String.Empty
    ''' <summary>
    ''' Initialize sets this to Now through the property; Clear resets it, like the other dates,
    ''' with Date.FromOADate(0).
    ''' </summary>
    Private _belegdatum As DateTime
    Private _mdeErfasser As String = String.Empty
    Private _bearbeiter As String = String.Empty
    Private _vorgangID As Int32
    Private _lagerjobID As Int32
    Private _empfaenger As String = String.Empty
    Private _empfaengerILN As String = String.Empty
    Private _kostenstelle As String = String.Empty
    Private _kostentraeger As String = String.Empty
    Private _liefertermin As DateTime
    Private _bestellnummer As String = String.Empty
    Private _referenzTyp As String = String.Empty
    Private _referenznummer As String = String.Empty
    Private _referenzBelID As Int32
    Private _referenzA0Empfaenger As String = String.Empty
    Private _referenzA1AdressNr As Int32
    Private _versandart As String = String.Empty
    Private _lieferbedingung As String = String.Empty
    Private _a1Anrede As String = String.Empty
    Private _a1Name1 As String = String.Empty
    Private _a1Name2 As String = String.Empty
    Private _a1Zusatz As String = String.Empty
    Private _a1Strasse As String = String.Empty
    Private _a1PLZ As String = String.Empty
    Private _a1Ort As String = String.Empty
    Private _a1Land As String = String.Empty
    Private _a1LandMatchcode As String = String.Empty
    Private _faBelID As Int32
    Private _projektnummer As String = String.Empty
    Private _projektMatchcode As String = String.Empty
    Private _endtermin As DateTime
    Private _farbeID As Int32
    ''' <summary>
    ''' Starts as Nothing, unlike most string fields here; Clear sets it to String.Empty.
    ''' </summary>
    Private _farbeIDHex As String
    ''' <summary>
    ''' When True, Save also recomputes and writes the header and position colours after the
    ''' provider save.
    ''' </summary>
    Private _istSollBeleg As Boolean
    Private _istBearbeitet As Boolean
    Private _istVerarbeitet As Boolean
    Private _belIdELBELOR As Int32
    Private _belegnummerELBELOR As String = String.Empty
    Private _transporteinheit As String = String.Empty
    Private _transporteinheitSchliessen As Boolean
    Private _zielbelegDrucken As Int16 = 0
    ''' <summary>
    ''' Save overwrites this with OK, or FEHLER when Errors holds an error, so a value assigned
    ''' earlier through lStatus does not survive a save; SaveFehler only raises OK to FEHLER.
    ''' </summary>
    Private _mlStatus As MdeEnum.MDE_BELEG_STATUS
    Private _statusbearbeiter As String = String.Empty
    Private _statusdatum As DateTime
    Private _memo As String = String.Empty
    Private _rowGuid As String = String.Empty
    ''' <summary>
    ''' Flat list of positions; MdePositionen derives the top-level view from it by leaving out
    ''' entries that appear in another entry's Stueckliste.
    ''' </summary>
    Private _mdePositionenAll As MdePositionen
    Private _mcolUserProperties As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
    ''' <summary>
    ''' Created on the first read of Errors with the prefix 'MDE-Beleg {id}'; the MdeBelID setter
    ''' keeps that prefix current only once the object exists.
    ''' </summary>
    Private _errors As MDEApplicationStateInfo
    Private _inBearbeitung As String = String.Empty
    Private _autoFreigabe As Boolean
    Private _istSammelbeleg As Boolean

    ''' <summary>
    ''' Pallet container. Its Auto, Mde and MdeAb pallet collections count into
    ''' AnzahlGesamtElemente, and CopyValues creates a fresh one through ObjectFactory rather than
    ''' sharing the source's.
    ''' </summary>
    Private _ladungstraegerContainer As belnetor.OfficeLine.Integration.Paletten.ILadungstraegerContainer

    ''' <summary>
    ''' Lock taken by LockSemaphore; Clear and DisposeObjects dispose it.
    ''' </summary>
    Private _semaphore As Renlarex.Core.MultiUser.Semaphore

    ''' <summary>
    ''' Cache for MdeSollbeleg: once _mdeSollbelegInited is True the stored result, Nothing
    ''' included, is returned without another query until Clear resets both fields.
    ''' </summary>
    Private _mdeSollbeleg As MdeBeleg
    Private _mdeSollbelegInited As Boolean

    Private _defaultZiellagerplatzID As Int32
    Private _lagerplatzID As Int32

    ''' <summary>
    ''' Filled from the account row in SetKonto; starts as Nothing until set, and Clear sets it to
    ''' String.Empty.
    ''' </summary>
    Private _matchcode As String

    ''' <summary>
    ''' Created by Initialize, or lazily by Eigenschaften once _man exists; compared in Equal and
    ''' copied in CopyValues.
    ''' </summary>
    Private _eigenschaften As MdeObjektEigenschaften

    ''' <summary>
    ''' Key of the Soll document this one refers to; MdeSollbeleg follows it first when the machine
    ''' id is non-empty and the id is positive.
    ''' </summary>
    Private _referenzMachineID As String = String.Empty
    Private _referenzSessionId As Int32
    Private _referenzMdeBelID As Int64

    ''' <summary>
    ''' Capture start and end; their setters do not mark the document dirty, and CopyValues, Equal
    ''' and Clear leave both fields out.
    ''' </summary>
    Private _mdeErfassungBeginn As DateTime
    Private _mdeErfassungEnde As DateTime
    ''' <summary>
    ''' Total element count, recomputed by RefreshAnzahlGesamtElemente during a standard-mode Save.
    ''' </summary>
    Private _anzahlGesamtElemente As Integer
    Private _scanModus As MdeEnum.MDE_BELEG_SCAN_MODE

    ''' <summary>
    ''' Created lazily by GarritixProperties, which never returns Nothing; CopyValues makes both
    ''' documents share the same bag instance.
    ''' </summary>
    Private _garritixProperties As Renlarex.OfficeLine.Shared.ParameterBag

#End Region 'membervariables

#Region "Events"

    ''' <summary>
    ''' Progress and status events re-raised from the provider events with this document as sender,
    ''' plus direct raises from Save, Delete, Load and the pallet methods.
    ''' </summary>
    Public Event MeterInit As EventHandler(Of Renlarex.OfficeLine.Engine.TaskMeterInitEventArgs)

    Public Event MeterUpdate As EventHandler(Of Renlarex.OfficeLine.Engine.TaskMeterUpdateEventArgs)

    Public Event MeterRemove As EventHandler(Of EventArgs)

    Public Event StatusSet As EventHandler(Of Renlarex.OfficeLine.Engine.TaskStatusSetEventArgs)

    Public Event StatusReset As EventHandler(Of EventArgs)

    ''' <summary>
    ''' Relay target for the provider events subscribed in New; the incoming sender is dropped and
    ''' Me is passed on, so listeners cannot tell which provider raised the event.
    ''' </summary>
    Public Sub OnMeterInit(ByVal sender As Object, ByVal args As Renlarex.OfficeLine.Engine.TaskMeterInitEventArgs)
        RaiseEvent MeterInit(Me, args)
    End Sub

    Public Sub OnMeterUpdate(ByVal sender As Object, ByVal args As Renlarex.OfficeLine.Engine.TaskMeterUpdateEventArgs)
        RaiseEvent MeterUpdate(Me, args)
    End Sub

    ''' <summary>
    ''' Save raises MeterRemove itself as well, so a listener can receive this event several times
    ''' during one save.
    ''' </summary>
    Public Sub OnMeterRemove(ByVal sender As Object, ByVal args As System.EventArgs)
        RaiseEvent MeterRemove(Me, args)
    End Sub

    Public Sub OnStatusSet(ByVal sender As Object, ByVal args As Renlarex.OfficeLine.Engine.TaskStatusSetEventArgs)
        RaiseEvent StatusSet(Me, args)
    End Sub

    Public Sub OnStatusReset(ByVal sender As Object, ByVal args As System.EventArgs)
        RaiseEvent StatusReset(Me, args)
    End Sub



#End Region 'Events

#Region "constructors"

    ''' <summary>
    ''' Information kennt keinen Parent-Typ, daher parameterlos
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' Subscribes to type-level provider events. These events are not tied to one document, so
        ' every live MdeBeleg relays each raise, and the provider side keeps a reference to this
        ' instance until Dispose removes the handlers.
        AddHandler MdeBelegDataProvider.MeterInit, New EventHandler(Of Renlarex.OfficeLine.Engine.TaskMeterInitEventArgs)(AddressOf OnMeterInit)
        AddHandler MdeBelegDataProvider.MeterUpdate, New EventHandler(Of Renlarex.OfficeLine.Engine.TaskMeterUpdateEventArgs)(AddressOf OnMeterUpdate)
        AddHandler MdeBelegDataProvider.MeterRemove, New EventHandler(Of EventArgs)(AddressOf OnMeterRemove)
        AddHandler MdeBelegDataProvider.StatusSet, New EventHandler(Of Renlarex.OfficeLine.Engine.TaskStatusSetEventArgs)(AddressOf OnStatusSet)
        AddHandler MdeBelegDataProvider.StatusReset, New EventHandler(Of EventArgs)(AddressOf OnStatusReset)

        ' The same five relays for the position provider, so position loads and saves report
        ' progress through this header too.
        AddHandler MdeBelegPositionDataProvider.MeterInit, New EventHandler(Of Renlarex.OfficeLine.Engine.TaskMeterInitEventArgs)(AddressOf OnMeterInit)
        AddHandler MdeBelegPositionDataProvider.MeterUpdate, New EventHandler(Of Renlarex.OfficeLine.Engine.TaskMeterUpdateEventArgs)(AddressOf OnMeterUpdate)
        AddHandler MdeBelegPositionDataProvider.MeterRemove, New EventHandler(Of EventArgs)(AddressOf OnMeterRemove)
        AddHandler MdeBelegPositionDataProvider.StatusSet, New EventHandler(Of Renlarex.OfficeLine.Engine.TaskStatusSetEventArgs)(AddressOf OnStatusSet)
        AddHandler MdeBelegPositionDataProvider.StatusReset, New EventHandler(Of EventArgs)(AddressOf OnStatusReset)

    End Sub

#End Region 'constructors

#Region "properties"

    Public Property CollectionKey() As String
        Get
            Return _collectionKey
        End Get
        Set(ByVal value As String)
            _collectionKey = value
        End Set
    End Property

    Public Property MachineID() As String
        Get
            Return _machineID
        End Get
        Set(ByVal value As String)
            ' An equal value returns early, so neither the flag nor the positions change. Only
            ' top-level positions receive the new id, because MdePositionen leaves out Stueckliste
            ' sub-positions; that list is rebuilt on each access.
            If String.Equals(value, _machineID) Then Return
            _dirty = True
            _machineID = value

            For Each mdePos As MdeBelegPosition In MdePositionen
                mdePos.MachineID = value
            Next
        End Set
    End Property

    Public Property SessionId() As Int32
        Get
            Return _sessionId
        End Get
        Set(ByVal value As Int32)
            ' Same early return and cascade as MachineID; sub-positions held in a Stueckliste are
            ' not reached by this loop.
            If value = _sessionId Then Return
            _dirty = True
            _sessionId = value

            For Each mdePos As MdeBelegPosition In MdePositionen
                mdePos.SessionId = value
            Next
        End Set
    End Property

    Public Property MdeBelID() As Int64
        Get
            Return _mdeBelID
        End Get
        Set(ByVal value As Int64)
            ' Object.Equals boxes both Int64 values and compares them by value, so assigning the
            ' current id changes nothing.
            If Object.Equals(value, _mdeBelID) Then Return
            _dirty = True
            _mdeBelID = value

            ' Refreshes the message prefix only if Errors was already created; otherwise the
            ' getter builds it from the new id later.
            If _errors IsNot Nothing Then
                _errors.ParentErrorPrefix = String.Format("MDE-Beleg {0}", _mdeBelID)
            End If

            For Each mdePos As MdeBelegPosition In MdePositionen
                mdePos.MdeBelID = value
            Next
        End Set
    End Property

    Public Property AenderungsNummer() As Int32
        Get
            Return _aenderungsNummer
        End Get
        Friend Set(ByVal value As Int32)
            ' Friend setter, so only code in the same assembly, such as CopyValues, can change the
            ' revision; it cascades to top-level positions.
            If Object.Equals(value, _aenderungsNummer) Then Return
            _dirty = True
            _aenderungsNummer = value

            For Each mdePosition As MdeBelegPosition In MdePositionen
                mdePosition.AenderungsNummer = value
            Next
        End Set
    End Property

    Public Property Belegjahr() As Int16
        Get
            Return _belegjahr
        End Get
        Set(ByVal value As Int16)
            If Object.Equals(value, _belegjahr) Then Return
            _dirty = True
            _belegjahr = value
        End Set
    End Property

    Public Property Dirty() As Boolean
        Get
            Return _dirty
        End Get
        Set(ByVal value As Boolean)
            ' Only False cascades: clearing the flag resets the top-level positions as well, while
            ' setting True leaves them untouched. Save writes _dirty directly and so skips this
            ' cascade.
            If value = False Then
                For Each mdePosition As MdeBelegPosition In MdePositionen
                    mdePosition.Dirty = value
                Next
            End If
            _dirty = value
        End Set
    End Property

    Public Property LadungstraegerContainer() As belnetor.OfficeLine.Integration.Paletten.ILadungstraegerContainer
        Get
            Return _ladungstraegerContainer
        End Get
        Friend Set(ByVal value As belnetor.OfficeLine.Integration.Paletten.ILadungstraegerContainer)
            _ladungstraegerContainer = value
        End Set
    End Property

    Public Property InBearbeitung() As String
        Get
            Return _inBearbeitung
        End Get
        Set(ByVal value As String)
            _dirty = True
            _inBearbeitung = value
        End Set
    End Property

    Public Property DefaultZiellagerplatzID() As Int32
        Get
            Return _defaultZiellagerplatzID
        End Get
        Set(ByVal value As Int32)
            _dirty = True
            _defaultZiellagerplatzID = value
        End Set
    End Property

    Public Property LagerplatzID() As Int32
        Get
            Return _lagerplatzID
        End Get
        Set(ByVal value As Int32)
            ' Or keeps an earlier True: the flag is raised only on a real change and never cleared
            ' here. Example: 7 to 7 leaves a clean document clean; 7 to 9 marks it dirty.
            _dirty = _dirty Or (value <> _lagerplatzID)
            _lagerplatzID = value
        End Set
    End Property

    Public Property Matchcode() As String
        Get
            Return _matchcode
        End Get
        Set(ByVal value As String)
            _dirty = True
            _matchcode = value
        End Set
    End Property

    Public Property Standort() As String
        Get
            Return _standort
        End Get
        Set(ByVal value As String)
            ' Standort is only held here: it is not copied by CopyValues, not compared by Equal,
            ' not size-checked and not reset by Clear.
            _dirty = True
            _standort = value
        End Set
    End Property

    ''' <summary>
    ''' Hauptbeleg
    ''' </summary>
    Public Property MdeMasterbeleg() As MdeBeleg
        Get
            Return _mdeMasterbeleg
        End Get
        Set(ByVal value As MdeBeleg)
            ' Assigning Nothing also marks the document dirty; Clear uses this setter and resets
            ' the flag at its end.
            _mdeMasterbeleg = value
            _dirty = True
        End Set
    End Property

    Public Property Errors() As MDEApplicationStateInfo
        Get
            ' Lazy creation: reading istFehler, istWarnung, Fehler or Warnungen is enough to
            ' create the container.
            If _errors Is Nothing Then
                _errors = New MDEApplicationStateInfo(Nothing, String.Format("MDE-Beleg {0}", _mdeBelID))
            End If
            Return _errors
        End Get
        Set(ByVal value As MDEApplicationStateInfo)
            ' Messages gathered so far are copied into the incoming container before it replaces
            ' the old one, so none are lost. value must not be Nothing, because the prefix is
            ' assigned on it right after.
            If Not _errors Is Nothing Then
                _errors.CopyTo(value)
            End If
            _errors = value
            _errors.ParentErrorPrefix = String.Format("MDE-Beleg {0}", _mdeBelID)
        End Set
    End Property

    Public Property MdeBelegKennzeichen() As String
        Get
            Return _mdeBelegkennzeichen
        End Get
        Set(ByVal value As String)
            ' An unchanged code returns early; otherwise the class is resolved through
            ' MdeBelegarten with _man, so Initialize must have run first.
            If String.Equals(value, _mdeBelegkennzeichen) Then Return
            _dirty = True

            Dim mdeBelegartInfo As MdeBelegart
            mdeBelegartInfo = MdeBelegarten.MdeBelegArt(_man, value)
            With mdeBelegartInfo
                ' The stored code comes from the master data rather than from value, and the
                ' lookup also overwrites the MdeBelegArt name, Belegkennzeichen, Belegart and
                ' DefaultZiellagerplatzID, discarding values assigned to them before.
                _mdeBelegkennzeichen = .Kennzeichen
                _mdeBelegart = .Bezeichnung
                _belegkennzeichen = .StandardBelegartKennzeichen
                _belegart = .StandardBelegartBezeichnung
                _defaultZiellagerplatzID = .DefaultZiellagerplatzID
            End With
        End Set
    End Property

    Public Property MdeBelegArt() As String
        Get
            Return _mdeBelegart
        End Get
        Set(ByVal value As String)
            ' Sets only the name; the code is untouched, and a later change of MdeBelegKennzeichen
            ' overwrites this value from the master data.
            _dirty = True
            _mdeBelegart = value
        End Set
    End Property

    Public Property Belegkennzeichen() As String
        Get
            Return _belegkennzeichen
        End Get
        Set(ByVal value As String)
            ' Like MachineID, an unchanged value returns early and leaves the dirty flag alone.
            If String.Equals(value, _belegkennzeichen) Then Return
            _dirty = True
            _belegkennzeichen = value
        End Set
    End Property

    Public Property Belegart() As String
        Get
            Return _belegart
        End Get
        Set(ByVal value As String)
            _dirty = True
            _belegart = value
        End Set
    End Property

    Public Property ScanModus() As MdeEnum.MDE_BELEG_SCAN_MODE
        Get
            Return _scanModus
        End Get
        Set(ByVal value As MdeEnum.MDE_BELEG_SCAN_MODE)
            _dirty = True
            _scanModus = value
        End Set
    End Property

    Public Property VorgangID() As Int32
        Get
            Return _vorgangID
        End Get
        Set(ByVal value As Int32)
            _dirty = True
            _vorgangID = value
        End Set
    End Property


    Public Property LagerJobID() As Int32
        Get
            Return _lagerjobID
        End Get
        Set(ByVal value As Int32)
            _dirty = True
            _lagerjobID = value
        End Set
    End Property

    Public Property Empfaenger() As String
        Get
            Return _empfaenger
        End Get
        Set(ByVal value As String)
            _dirty = True
            _empfaenger = value
        End Set
    End Property

    Public Property EmpfaengerILN() As String
        Get
            Return _empfaengerILN
        End Get
        Set(ByVal value As String)
            _dirty = True
            _empfaengerILN = value
        End Set
    End Property

    Public Property Belegdatum() As DateTime
        Get
            Return _belegdatum
        End Get
        Set(ByVal value As DateTime)
            _dirty = True
            _belegdatum = value
        End Set
    End Property

    Public Property MdeErfasser() As String
        Get
            Return _mdeErfasser
        End Get
        Set(ByVal value As String)
            _dirty = True
            _mdeErfasser = value
        End Set
    End Property

    Public Property Bearbeiter() As String
        Get
            Return _bearbeiter
        End Get
        Set(ByVal value As String)
            _dirty = True
            _bearbeiter = value
        End Set
    End Property


    Public Property Kostenstelle() As String
        Get
            Return _kostenstelle
        End Get
        Set(ByVal value As String)
            _dirty = True
            _kostenstelle = value
        End Set
    End Property

    Public Property Kostentraeger() As String
        Get
            Return _kostentraeger
        End Get
        Set(ByVal value As String)
            _dirty = True
            _kostentraeger = value
        End Set
    End Property

    Public Property ZielbelegDrucken() As Int16
        Get
            Return _zielbelegDrucken
        End Get
        Set(ByVal value As Int16)
            ' Object.Equals on the boxed Int16 values makes an equal assignment a no-op.
            If Object.Equals(value, _zielbelegDrucken) Then Return
            _dirty = True
            _zielbelegDrucken = value
        End Set
    End Property

    Public Property Memo() As String
        Get
            Return _memo
        End Get
        Set(ByVal value As String)
            If String.Equals(_memo, value) Then Return
            _dirty = True
            _memo = value
        End Set
    End Property

    Public Property lStatus() As MdeEnum.MDE_BELEG_STATUS
        Get
            Return _mlStatus
        End Get
        Set(ByVal value As MdeEnum.MDE_BELEG_STATUS)
            _dirty = True
            _mlStatus = value
        End Set
    End Property

    Public Property Statusbearbeiter() As String
        Get
            Return _statusbearbeiter
        End Get
        Set(ByVal value As String)
            _dirty = True
            _statusbearbeiter = value
        End Set
    End Property

    Public Property Statusdatum() As DateTime
        Get
            Return _statusdatum
        End Get
        Set(ByVal value As DateTime)
            _dirty = True
            _statusdatum = value
        End Set
    End Property

    Public Property Bestellnummer() As String
        Get
            Return _bestellnummer
        End Get
        Set(ByVal value As String)
            _dirty = True
            _bestellnummer = value
        End Set
    End Property

    Public Property ReferenzTyp() As String
        Get
            Return _referenzTyp
        End Get
        Set(ByVal value As String)
            _dirty = True
            _referenzTyp = value
        End Set
    End Property

    Public Property Referenznummer() As String
        Get
            Return _referenznummer
        End Get
        Set(ByVal value As String)
            _dirty = True
            _referenznummer = value
        End Set
    End Property

    Public Property ReferenzBelId() As Int32
        Get
            Return _referenzBelID
        End Get
        Set(ByVal value As Int32)
            _dirty = True
            _referenzBelID = value
        End Set
    End Property

    Public Property ReferenzA0Empfaenger() As String
        Get
            Return _referenzA0Empfaenger
        End Get
        Set(ByVal value As String)
            _dirty = True
            _referenzA0Empfaenger = value
        End Set
    End Property

    Public Property ReferenzA1AdressNr() As Int32
        Get
            Return _referenzA1AdressNr
        End Get
        Set(ByVal value As Int32)
            _dirty = True
            _referenzA1AdressNr = value
        End Set
    End Property

    Public Property Versandart() As String
        Get
            Return _versandart
        End Get
        Set(ByVal value As String)
            _dirty = True
            _versandart = value
        End Set
    End Property

    Public Property Lieferbedingung() As String
        Get
            Return _lieferbedingung
        End Get
        Set(ByVal value As String)
            _dirty = True
            _lieferbedingung = value
        End Set
    End Property

    Public Property A1Anrede() As String
        Get
            Return _a1Anrede
        End Get
        Set(ByVal value As String)
            _dirty = True
            _a1Anrede = value
        End Set
    End Property

    Public Property A1Name1() As String
        Get
            Return _a1Name1
        End Get
        Set(ByVal value As String)
            _dirty = True
            _a1Name1 = value
        End Set
    End Property

    Public Property A1Name2() As String
        Get
            Return _a1Name2
        End Get
        Set(ByVal value As String)
            _dirty = True
            _a1Name2 = value
        End Set
    End Property

    Public Property A1Zusatz() As String
        Get
            Return _a1Zusatz
        End Get
        Set(ByVal value As String)
            _dirty = True
            _a1Zusatz = value
        End Set
    End Property

    Public Property A1Strasse() As String
        Get
            Return _a1Strasse
        End Get
        Set(ByVal value As String)
            _dirty = True
            _a1Strasse = value
        End Set
    End Property

    Public Property A1PLZ() As String
        Get
            Return _a1PLZ
        End Get
        Set(ByVal value As String)
            _dirty = True
            _a1PLZ = value
        End Set
    End Property

    Public Property A1Ort() As String
        Get
            Return _a1Ort
        End Get
        Set(ByVal value As String)
            _dirty = True
            _a1Ort = value
        End Set
    End Property

    Public Property A1Land() As String
        Get
            Return _a1Land
        End Get
        Set(ByVal value As String)
            _dirty = True
            _a1Land = value
        End Set
    End Property

    Public Property BelIdELBELOR() As Int32
        Get
            Return _belIdELBELOR
        End Get
        Set(ByVal value As Int32)
            _dirty = True
            _belIdELBELOR = value
        End Set
    End Property

    Public Property AnzahlGesamtElemente() As Integer
        Get
            Return _anzahlGesamtElemente
        End Get
        Set(ByVal value As Integer)
            ' Save replaces this value in standard mode through RefreshAnzahlGesamtElemente.
            _dirty = True
            _anzahlGesamtElemente = value
        End Set
    End Property

    Public Property BelegnummerELBELOR() As String
        Get
            Return _belegnummerELBELOR
        End Get
        Set(ByVal value As String)
            _dirty = True
            _belegnummerELBELOR = value
        End Set
    End Property

    Public Property IstSollBeleg() As Boolean
        Get
            Return _istSollBeleg
        End Get
        Set(ByVal value As Boolean)
            _dirty = True
            _istSollBeleg = value
        End Set
    End Property

    Public Property IstMdeFolgebeleg() As Boolean
        Get
            Return _istMdeFolgebeleg
        End Get
        Set(ByVal value As Boolean)
            _dirty = True
            _istMdeFolgebeleg = value
        End Set
    End Property

    Public Property RowGuid() As String
        Get
            Return _rowGuid
        End Get
        Set(ByVal value As String)
            _dirty = True
            _rowGuid = value
        End Set
    End Property

    Public ReadOnly Property MdePositionen() As MdePositionen
        Get
            ' Builds a fresh collection on every read, so adding to or removing from the returned
            ' collection does not change the document; new positions go through addPosition.
            Dim positionen As New MdePositionen()
            If positionen Is Nothing Then
                positionen = New MdePositionen
            End If

            Dim isSubPos As Boolean

            ' A position counts as a sub-position when any other position's Stueckliste holds that
            ' same object, compared by reference. Example: with A, B and C where A.Stueckliste
            ' contains C, the result is A and B. The scan is quadratic in the number of positions.
            For Each mdePos As MdeBelegPosition In MdePositionenAll
                isSubPos = False
                For Each mdeParentPos As MdeBelegPosition In MdePositionenAll
                    ' Stops scanning parents once the position was found in a Stueckliste.
                    If isSubPos Then Exit For
                    If mdeParentPos Is mdePos Then
                        ' A position is never checked against its own Stueckliste.
                        Continue For
                    End If
                    For Each mdeSubPos As MdeBelegPosition In mdeParentPos.Stueckliste
                        If mdeSubPos Is mdePos Then
                            isSubPos = True
                            Exit For
                        End If
                    Next
                Next
                If Not isSubPos Then
                    positionen.AddItem(mdePos)
                End If
            Next

            Return positionen
        End Get
    End Property

    Public ReadOnly Property MdePositionenAll() As MdePositionen
        Get
            ' Created on demand so callers never get Nothing; Clear and DisposeObjects drop it,
            ' and the next read starts an empty list.
            If _mdePositionenAll Is Nothing Then
                _mdePositionenAll = New MdePositionen
            End If
            Return _mdePositionenAll
        End Get
    End Property

    Public Property TransportEinheit() As String
        Get
            Return _transporteinheit
        End Get
        Set(ByVal value As String)
            _dirty = True
            _transporteinheit = value
        End Set
    End Property

    Public Property TransporteinheitSchliessen() As Boolean
        Get
            Return _transporteinheitSchliessen
        End Get
        Set(ByVal value As Boolean)
            _dirty = True
            _transporteinheitSchliessen = value
        End Set
    End Property

    Public Property Liefertermin() As DateTime
        Get
            Return _liefertermin
        End Get
        Set(ByVal value As DateTime)
            _dirty = True
            _liefertermin = value
        End Set
    End Property

    Public Property IstVerarbeitet() As Boolean
        Get
            Return _istVerarbeitet
        End Get
        Set(ByVal value As Boolean)
            If Object.Equals(_istVerarbeitet, value) Then Return
            _dirty = True
            _istVerarbeitet = value
        End Set
    End Property

    Public Property IstBearbeitet() As Boolean
        Get
            Return _istBearbeitet
        End Get
        Set(ByVal value As Boolean)
            _dirty = True
            _istBearbeitet = value
        End Set
    End Property

    Public Property FaBelID() As Int32
        Get
            Return _faBelID
        End Get
        Set(ByVal value As Int32)
            _dirty = True
            _faBelID = value
        End Set
    End Property

    Public Property Projektnummer() As String
        Get
            Return _projektnummer
        End Get
        Set(ByVal value As String)
            _dirty = True
            _projektnummer = value
        End Set
    End Property

    Public Property ProjektMatchcode() As String
        Get
            Return _projektMatchcode
        End Get
        Set(ByVal value As String)
            _dirty = True
            _projektMatchcode = value
        End Set
    End Property

    Public Property Endtermin() As DateTime
        Get
            Return _endtermin
        End Get
        Set(ByVal value As DateTime)
            _dirty = True
            _endtermin = value
        End Set
    End Property

    Public Property FarbeID() As Int32
        Get
            Return _farbeID
        End Get
        Set(ByVal value As Int32)
            _dirty = True
            _farbeID = value
        End Set
    End Property

    Public Property FarbeIDHex() As String
        Get
            Return _farbeIDHex
        End Get
        Set(ByVal value As String)
            _dirty = True
            _farbeIDHex = value
        End Set
    End Property

    Public Property AutoFreigabe() As Boolean
        Get
            Return _autoFreigabe
        End Get
        Set(ByVal value As Boolean)
            _dirty = True
            _autoFreigabe = value
        End Set
    End Property

    Public Property IstSammelbeleg() As Boolean
        Get
            Return _istSammelbeleg
        End Get
        Set(ByVal value As Boolean)
            _dirty = True
            _istSammelbeleg = value
        End Set
    End Property

    Public Property Semaphore() As Renlarex.Core.MultiUser.Semaphore
        Get
            Return _semaphore
        End Get
        Set(ByVal value As Renlarex.Core.MultiUser.Semaphore)
            _semaphore = value
        End Set
    End Property

    Public ReadOnly Property istFehler() As Boolean
        Get
            Return (Errors.NumberOfErrors > 0)
        End Get
    End Property

    Public ReadOnly Property istWarnung() As Boolean
        Get
            Return (Errors.NumberOfWarnings > 0)
        End Get
    End Property

    Public ReadOnly Property Warnungen(Optional ByVal del As String = vbCrLf) As String
        Get
            ' Joins the descriptions with del between them; no warnings give an empty string.
            ' Example: warnings 'a' and 'b' with the default give 'a', CrLf, 'b'. Fehler below
            ' works the same way on the errors.
            Dim sb As New System.Text.StringBuilder
            For Each asi As Renlarex.OfficeLine.Shared.ApplicationStateInfoItem In Errors.Warnings
                If sb.Length > 0 Then sb.Append(del)
                sb.Append(asi.Description)
            Next
            Return sb.ToString
        End Get
    End Property

    Public ReadOnly Property Fehler(Optional ByVal del As String = vbCrLf) As String
        Get
            Dim sb As New System.Text.StringBuilder
            For Each asi As Renlarex.OfficeLine.Shared.ApplicationStateInfoItem In Errors.Errors
                If sb.Length > 0 Then sb.Append(del)
                sb.Append(asi.Description)
            Next
            Return sb.ToString
        End Get
    End Property

    Public Property UserProperties() As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
        Get
            ' Loaded once from the user field definitions for 'MDE-Beleg' when _man is set; before
            ' Initialize the property returns Nothing.
            If _mcolUserProperties Is Nothing And Not _man Is Nothing Then
                _mcolUserProperties = _man.UserDefinedFieldManager.GetUserDefinedFields("MDE-Beleg")
            End If
            Return _mcolUserProperties
        End Get
        Set(ByVal value As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection)
            _mcolUserProperties = Nothing
            _mcolUserProperties = value
        End Set
    End Property

    Public Property UserDefinedProperty(ByVal name As String) As Object
        Get
            ' Unknown names read as DBNull.Value and writes to them are ignored. Both paths call
            ' Contains on UserProperties, so _man must be set or that collection is Nothing.
            Dim retValue As Object = DBNull.Value
            If UserProperties.Contains(name) Then
                Dim prop As Renlarex.OfficeLine.Engine.UserDefinedField = UserProperties(name)
                retValue = prop.Value
            End If
            Return retValue
        End Get
        Set(ByVal Value As Object)
            If UserProperties.Contains(name) Then
                Dim prop As Renlarex.OfficeLine.Engine.UserDefinedField = UserProperties(name)
                prop.Value = Value
            End If
        End Set
    End Property

    Public ReadOnly Property Eigenschaften() As MdeObjektEigenschaften
        Get
            ' Created on demand only if Initialize has not already made one; without _man the
            ' property returns Nothing.
            If _eigenschaften Is Nothing And Not _man Is Nothing Then
                _eigenschaften = New MdeObjektEigenschaften
                _eigenschaften.Initialize(_man)
            End If
            Return _eigenschaften
        End Get
    End Property

    Public Property GarritixProperties() As Renlarex.OfficeLine.Shared.ParameterBag
        Get
            If _garritixProperties Is Nothing Then _garritixProperties = New Renlarex.OfficeLine.Shared.ParameterBag
            Return _garritixProperties
        End Get
        Set(ByVal value As Renlarex.OfficeLine.Shared.ParameterBag)
            ' Nothing is replaced by an empty bag, which keeps the getter's never-Nothing
            ' guarantee.
            If Not value Is Nothing Then
                _garritixProperties = value
            Else
                _garritixProperties = New Renlarex.OfficeLine.Shared.ParameterBag
            End If
        End Set
    End Property

    Public Property ReferenzMachineID() As String
        Get
            Return _referenzMachineID
        End Get
        Friend Set(ByVal value As String)
            ' Friend setters: SetSollbelegReferenz and CopyValues fill this Soll key, and each
            ' assignment marks the document dirty.
            _referenzMachineID = value
            _dirty = True
        End Set
    End Property

    Public Property ReferenzSessionId() As Int32
        Get
            Return _referenzSessionId
        End Get
        Friend Set(ByVal value As Int32)
            _referenzSessionId = value
            _dirty = True
        End Set
    End Property

    Public Property ReferenzMdeBelID() As Int64
        Get
            Return _referenzMdeBelID
        End Get
        Friend Set(ByVal value As Int64)
            _referenzMdeBelID = value
            _dirty = True
        End Set
    End Property

    Public Property MdeErfassungBeginn() As DateTime
        Get
            Return _mdeErfassungBeginn
        End Get
        Set(ByVal value As DateTime)
            _mdeErfassungBeginn = value
        End Set
    End Property

    Public Property MdeErfassungEnde() As DateTime
        Get
            Return _mdeErfassungEnde
        End Get
        Set(ByVal value As DateTime)
            _mdeErfassungEnde = value
        End Set
    End Property

#End Region 'properties

#Region "initialize"

    ''' <summary>
    ''' Overload that also assigns the document class. The inner Initialize result is not checked,
    ''' so a failure there is visible only in Errors, and an empty code leaves the class fields as
    ''' they are.
    ''' </summary>
    Public Function Initialize(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal belegjahr As Int16, ByVal mdeBelegKennzeichen As String) As Boolean

        Try
            Me.Initialize(man, belegjahr)
            If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(mdeBelegKennzeichen) Then
                Me.MdeBelegKennzeichen = mdeBelegKennzeichen
            End If
            Return True
        Catch ex As Exception
            ' After a logged exception the function returns its default, False.
            LogError(ex, Me.Errors)
        End Try

    End Function

    ''' <summary>
    ''' Binds the client and year. The year goes straight into the field, but Belegdatum = Now uses
    ''' the setter, so a freshly initialized document is already dirty.
    ''' </summary>
    Public Function Initialize(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal belegjahr As Int16) As Boolean

        Try
            _man = man
            _belegjahr = belegjahr
            Me.Belegdatum = Now

            ' Replaces the properties object with one bound to the new client on each call.
            _eigenschaften = New MdeObjektEigenschaften
            _eigenschaften.Initialize(_man)

            Return True
        Catch ex As Exception
            LogError(ex, Me.Errors)
        End Try

        Return False

    End Function

#End Region 'initialize

#Region "Save"

    ''' <summary>
    ''' Saves the header through the provider, with GARRITIX hooks around it. The order is fixed:
    ''' field-length check, status, collective flag, before-save GARRITIX (which may cancel), element
    ''' count and provider save, target-document colours, after-save GARRITIX. Returns False on an
    ''' overlong field, a cancel or an exception; an exception is logged into Errors, and the
    ''' function result then keeps its default False. useOwnTrans is only passed on to the
    ''' provider.
    ''' </summary>
    Public Function Save(ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal useOwnTrans As Boolean) As Boolean
        ' abort gates each later stage; it is set by the field check or by a cancel from the
        ' before-save GARRITIX list.
        Dim abort As Boolean = False
        ' Timer for the duration printed in Finally.
        Dim st As Stopwatch = Stopwatch.StartNew
        Dim Context As GarritixContextMdeBeleg = Nothing
        Try

            ' Feldgrößen überprüfen
            If Not CheckFieldSize("abaMdeBelege", True) Then
                ' Returning here still runs Finally; nothing has been written and _dirty keeps its
                ' value.
                abort = True
                Return False
            End If

            ' The status is recomputed on each save: OK here, then FEHLER below if Errors holds an
            ' error, so a stored FEHLER is cleared once the errors are gone.
            _mlStatus = MdeEnum.MDE_BELEG_STATUS.MDE_BELEG_STATUS_OK
            ' User and time are stamped only for changed documents, so saving an unchanged one
            ' keeps the previous status author and date in these fields.
            If _dirty Then
                _statusbearbeiter = _man.Benutzer.Name
                _statusdatum = Now
            End If

            ' MDE-Beleg
            If Me.istFehler = True Then _mlStatus = MdeEnum.MDE_BELEG_STATUS.MDE_BELEG_STATUS_FEHLER

            ' Must run before the GARRITIX hooks and the provider save, so IstSammelbeleg matches
            ' the current position references when it is written.
            Me.RecalcIstSammelbeleg()

            ' GARRITIX
            If Not abort Then
                ' The context is built from this document, the save mode and Errors, so the hook
                ' list works on the same object and message container.
                Context = New GarritixContextMdeBeleg(Me, saveMode, Me.Errors)
                ' The before-save GARRITIX list may set Cancel. Then nothing is written and the
                ' after-save list is skipped as well.
                _man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBelegBeforeSave), Context)
                abort = Context.Cancel
                Context = Nothing
            End If

            ' MDE-Beleg
            If Not abort Then
                ' The element count is refreshed only in standard mode; other modes save the count
                ' held from before.
                If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD Then
                    Me.RefreshAnzahlGesamtElemente()
                End If
                ' useOwnTrans reaches only this call; the colour updates below are separate
                ' provider calls.
                MdeBelegDataProvider.Save(_man, Me, saveMode, useOwnTrans)

                If Me.IstSollBeleg Then
                    ' For Soll documents the expected header colour is read and written back only
                    ' when the id or the hex value differs, which saves an update. The FarbeID and
                    ' FarbeIDHex setters mark the document dirty, but _dirty is cleared after the
                    ' after-save hook anyway.
                    Dim sollFarbeID As Integer = MdeBasicFunctions.GetSollBelegFarbe(_man, Me)
                    Dim farbeHex As String = MdeBasicFunctions.GetSollBelegFarbeHex(_man, Me)

                    ' Not applies to the equality only, because Not binds looser than comparisons:
                    ' the test is (FarbeID <> sollFarbeID) Or (FarbeIDHex <> farbeHex).
                    If Not Me.FarbeID = sollFarbeID Or Me.FarbeIDHex <> farbeHex Then
                        Me.FarbeID = sollFarbeID
                        Me.FarbeIDHex = farbeHex
                        MdeBelegDataProvider.UpdateSollBelegFarbe(_man, Me, saveMode)
                    End If

                    Dim sbdColorHelper As New MdeSollBelegeColorDefinitionHelper(_man)
                    ' Only top-level positions are coloured. A position missing its id or its hex
                    ' value first gets both from the helper; any position that then has either one
                    ' is written through the position provider.
                    For Each MdePos As MdeBelegPosition In Me.MdePositionen

                        ' Or evaluates both sides; a FarbeIDHex that is Nothing or whitespace
                        ' counts as missing too.
                        If MdePos.FarbeID = 0 Or String.IsNullOrWhiteSpace(MdePos.FarbeIDHex) Then

                            sbdColorHelper.UpdateMdeBelegePositionenColors(MdePos)
                        End If

                        If MdePos.FarbeID > 0 Or Not String.IsNullOrWhiteSpace(MdePos.FarbeIDHex) Then
                            MdeBelegPositionDataProvider.UpdateSollBelegPositionFarbe(_man, MdePos, saveMode)
                        End If
                    Next
                End If
            End If

            ' GARRITIX
            If Not abort Then
                ' Runs with a fresh context; a Cancel set by this list changes nothing, because
                ' the header is already written.
                Context = New GarritixContextMdeBeleg(Me, saveMode, Me.Errors)
                _man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBelegAfterSave), Context)
                Context = Nothing
            End If

            ' Raised on success and again in Finally, so listeners receive MeterRemove twice for a
            ' successful save.
            RaiseEvent MeterRemove(Me, New EventArgs)
            ' Only the header flag is cleared: assigning the field skips the Dirty setter, so
            ' positions keep their own flags.
            _dirty = False

            Return (Not abort)

        Catch ex As Exception
            ' The function result stays False after a logged exception, and _dirty keeps its
            ' value.
            LogError(ex, Me.Errors)
        Finally
            Try
                ' Exceptions from listeners in this raise are swallowed so the timing output still
                ' runs.
                RaiseEvent MeterRemove(Me, New EventArgs)
            Catch
            End Try
            st.Stop()
            ' Debug.Print is compiled only into builds with DEBUG defined, so release builds print
            ' nothing here.
            Debug.Print(String.Format("{0} Methode '{1}' beendet. Dauer: {2} ms. ", Me.Errors.ParentErrorPrefix, TypeName(Me) & "::" & "Save", st.ElapsedMilliseconds))
        End Try

    End Function

    ''' <summary>
    ''' Checks the string fields against the column sizes of tableName in a fixed order and returns
    ''' False at the first overlong value; raiseErr and strCol are passed on to
    ''' MdeBasicFunctions.OverFieldSize. The address, memo, project and shipping fields are not
    ''' checked here.
    ''' </summary>
    Private Function CheckFieldSize(ByVal tableName As String, ByVal raiseErr As Boolean) As Boolean
        Dim strCol As String = String.Empty

        Try
            If MdeBasicFunctions.OverFieldSize(_man, tableName, "MdeBelegart", Renlarex.Core.Tools.ConversionHelper.ToString(_mdeBelegart), strCol, raiseErr) Then
                Return False
            End If
            If MdeBasicFunctions.OverFieldSize(_man, tableName, "MdeBelegKennzeichen", Renlarex.Core.Tools.ConversionHelper.ToString(_mdeBelegkennzeichen), strCol, raiseErr) Then
                Return False
            End If
            If MdeBasicFunctions.OverFieldSize(_man, tableName, "Belegart", Renlarex.Core.Tools.ConversionHelper.ToString(_belegart), strCol, raiseErr) Then
                Return False
            End If
            If MdeBasicFunctions.OverFieldSize(_man, tableName, "Empfaenger", Renlarex.Core.Tools.ConversionHelper.ToString(_empfaenger), strCol, raiseErr) Then
                Return False
            End If
            If MdeBasicFunctions.OverFieldSize(_man, tableName, "EmpfaengerILN", Renlarex.Core.Tools.ConversionHelper.ToString(_empfaengerILN), strCol, raiseErr) Then
                Return False
            End If
            If MdeBasicFunctions.OverFieldSize(_man, tableName, "MdeErfasser", Renlarex.Core.Tools.ConversionHelper.ToString(_mdeErfasser), strCol, raiseErr) Then
                Return False
            End If
            If MdeBasicFunctions.OverFieldSize(_man, tableName, "Bearbeiter", Renlarex.Core.Tools.ConversionHelper.ToString(_bearbeiter), strCol, raiseErr) Then
                Return False
            End If
            If MdeBasicFunctions.OverFieldSize(_man, tableName, "KostenStelle", Renlarex.Core.Tools.ConversionHelper.ToString(_kostenstelle), strCol, raiseErr) Then
                Return False
            End If
            If MdeBasicFunctions.OverFieldSize(_man, tableName, "KostenTraeger", Renlarex.Core.Tools.ConversionHelper.ToString(_kostentraeger), strCol, raiseErr) Then
                Return False
            End If
            If MdeBasicFunctions.OverFieldSize(_man, tableName, "StatusBearbeiter", Renlarex.Core.Tools.ConversionHelper.ToString(_statusbearbeiter), strCol, raiseErr) Then
                Return False
            End If
            If MdeBasicFunctions.OverFieldSize(_man, tableName, "Bestellnummer", Renlarex.Core.Tools.ConversionHelper.ToString(_bestellnummer), strCol, raiseErr) Then
                Return False
            End If
            If MdeBasicFunctions.OverFieldSize(_man, tableName, "ReferenzTyp", Renlarex.Core.Tools.ConversionHelper.ToString(_referenzTyp), strCol, raiseErr) Then
                Return False
            End If
            If MdeBasicFunctions.OverFieldSize(_man, tableName, "Referenznummer", Renlarex.Core.Tools.ConversionHelper.ToString(_referenznummer), strCol, raiseErr) Then
                Return False
            End If
            If MdeBasicFunctions.OverFieldSize(_man, tableName, "Transporteinheit", Renlarex.Core.Tools.ConversionHelper.ToString(_transporteinheit), strCol, raiseErr) Then
                Return False
            End If
            If MdeBasicFunctions.OverFieldSize(_man, tableName, "BelegnummerELBELOR", Renlarex.Core.Tools.ConversionHelper.ToString(_belegnummerELBELOR), strCol, raiseErr) Then
                Return False
            End If
            ' Every listed value fits its column.
            Return True
        Catch ex As Exception
            ' A logged exception returns the default False, so Save treats it like an overlong
            ' field and aborts.
            LogError(ex, Me.Errors)
        End Try

    End Function

    ''' <summary>
    ''' Writes the collected error and warning texts and the status into this document's
    ''' abaMdeBelege row, then optionally into each top-level position. With overwrite the stored
    ''' texts are replaced; otherwise the current texts are appended to them.
    ''' </summary>
    Public Function SaveFehler(ByVal unterobjekte As Boolean, ByVal overwrite As Boolean) As Boolean

        Dim retValue As Boolean

        Dim mdeBel As MdeBelegPosition
        Dim i As Int32
        Dim whereClause As String
        Dim updateStmt As String
        Dim mdeFehler As String = String.Empty
        Dim mdeWarnungen As String = String.Empty
        Dim sererror As String
        Dim serWarnings As String
        Dim gcon As Renlarex.OfficeLine.Data.IGenericConnection

        Try
            ' Without an id there is no row to update, and the function returns False.
            If _mdeBelID = 0 Then
                Exit Function
            End If

            ' nur Fehlersätze
            retValue = True

            ' Filter on client, session, machine and id; the machine id is quoted through
            ' SqlStrings.ToSqlString, the numbers are inserted as text.
            whereClause = "(Mandant = " & CType(_man, Renlarex.OfficeLine.Engine.MandantBase).Id & ")"
            whereClause = whereClause & " AND (SessionId = " & CStr(_sessionId) & ")"
            whereClause = whereClause & " AND (MachineID = " & SqlStrings.ToSqlString(_machineID) & ")"
            whereClause = whereClause & " AND (MdeBelID = " & CStr(_mdeBelID) & ")"

            If Not overwrite Then
                ' Reads the stored texts with ReadUncommitted, without waiting on locks, so they
                ' can be extended below.
                updateStmt = "SELECT MdeFehler, MdeWarnungen"
                updateStmt = updateStmt & " FROM abaMdeBelege WITH(ReadUncommitted)"
                updateStmt = updateStmt & " WHERE " & whereClause

                gcon = _man.MainDevice.GenericConnection
                ' Using disposes the recordset even if reading fails.
                Using rs As Renlarex.OfficeLine.Data.IGenericRecordset = gcon.OpenRecordset(updateStmt)
                    ' No matching row leaves both stored texts empty, so only the current texts
                    ' are written.
                    If Not rs.BOF And Not rs.EOF Then
                        mdeFehler = Renlarex.Core.Tools.ConversionHelper.ToString(rs.Item("MdeFehler"))
                        mdeWarnungen = Renlarex.Core.Tools.ConversionHelper.ToString(rs.Item("MdeWarnungen"))
                    End If
                    rs.Close()
                End Using

            End If

            If Not overwrite Then
                ' A CrLf separates old and new text only when both are non-empty. Example: stored
                ' 'E1' and current 'E2' give 'E1', CrLf, 'E2'; stored '' and current 'E2' give
                ' 'E2'. Warnings follow the same rule.
                If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(mdeFehler) And Not Renlarex.Core.Tools.Info.IsNullOrEmpty(Fehler()) Then
                    sererror = String.Format("{0}{1}{2}", mdeFehler, vbCrLf, Fehler())
                Else
                    sererror = String.Format("{0}{1}", mdeFehler, Fehler())
                End If

                If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(mdeWarnungen) And Not Renlarex.Core.Tools.Info.IsNullOrEmpty(Warnungen) Then
                    serWarnings = String.Format("{0}{1}{2}", mdeWarnungen, vbCrLf, Warnungen)
                Else
                    serWarnings = String.Format("{0}{1}", mdeWarnungen, Warnungen())
                End If
            Else
                ' overwrite keeps only the current messages; with none, both columns are set to
                ' NULL below.
                sererror = Fehler()
                serWarnings = Warnungen()
            End If

            If _dirty Then
                _statusbearbeiter = _man.Benutzer.Name
                _statusdatum = Now
            End If

            ' MDE-Beleg
            If Me.istFehler = True And _mlStatus = MdeEnum.MDE_BELEG_STATUS.MDE_BELEG_STATUS_OK Then
                _mlStatus = MdeEnum.MDE_BELEG_STATUS.MDE_BELEG_STATUS_FEHLER
            End If

            updateStmt = "UPDATE abaMdeBelege"
            updateStmt = updateStmt & " " & String.Empty
            ' Empty texts are stored as NULL rather than as empty strings.
            If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(sererror) Then
                updateStmt = updateStmt & " SET MdeFehler = " & SqlStrings.ToSqlString(sererror)
            Else
                updateStmt = updateStmt & " SET MdeFehler = NULL"
            End If
            If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(serWarnings) Then
                updateStmt = updateStmt & ", MdeWarnungen = " & SqlStrings.ToSqlString(serWarnings)
            Else
                updateStmt = updateStmt & ", MdeWarnungen = NULL"
            End If
            ' CStr on the enum writes its numeric value.
            updateStmt = updateStmt & ", Status = " & CStr(_mlStatus)
            updateStmt = updateStmt & ", StatusBearbeiter = " & SqlStrings.ToSqlString(_statusbearbeiter)
            updateStmt = updateStmt & ", StatusDatum = " & DateTimeHelper.DateToAdo(CDate(_statusdatum))
            ' UPDATE ... FROM on the same table is T-SQL syntax; the WHERE clause alone selects
            ' the row.
            updateStmt = updateStmt & " FROM abaMdeBelege" & String.Empty
            updateStmt = updateStmt & " WHERE " & whereClause
            gcon = _man.MainDevice.GenericConnection
            gcon.ExecuteNonQuery(updateStmt)

            ' MDE-Belegpositionen
            If retValue And unterobjekte Then
                ' And, not AndAlso: later positions are still processed after one fails, and the
                ' result is False if any failed. MdePositionen is rebuilt on each access in this
                ' loop.
                For i = 0 To Me.MdePositionen.Count - 1
                    mdeBel = Me.MdePositionen.Item(i)
                    retValue = retValue And mdeBel.SaveFehler(overwrite)
                    mdeBel = Nothing
                Next i
            End If

        Catch ex As Exception
            ' The exception is logged and retValue is returned as it stands at that point.
            LogError(ex, Me.Errors)
        End Try

        Return retValue

    End Function

#End Region 'Save

#Region "Sperren"

    ''' <summary>
    ''' Takes an exclusive multi-user lock on this document's key in ExclusiveNoWait mode and keeps
    ''' it in _semaphore. Returns False if a key part is empty or the semaphore reports Failed.
    ''' </summary>
    Public Function LockSemaphore(ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo) As Boolean

        ' A Nothing argument gets a local container, so the lock error is then not visible to the
        ' caller.
        If errors Is Nothing Then
            errors = New Renlarex.OfficeLine.Shared.ApplicationStateInfo()
        End If

        ' Or evaluates both checks; either one reporting empty ends the call before any lock is
        ' requested, and no error is added.
        If Renlarex.Core.Tools.Info.IsNullOrEmpty(_machineID) _
            Or Renlarex.Core.Tools.Info.IsNullOrEmpty(_mdeBelID) Then
            Return False
        End If

        Dim ressource As String = "MDE-Beleg"
        ' Template whose three parameters are replaced with the current key values through
        ' Expression.SetParameter.
        Dim semaphore_key As String = "MachineID:=0; sessionId:=0; MdeBelID:=0"

        semaphore_key = Renlarex.Core.Tools.Expression.SetParameter(semaphore_key, "MachineID", Me.MachineID)
        semaphore_key = Renlarex.Core.Tools.Expression.SetParameter(semaphore_key, "SessionID", CStr(Me.SessionId))
        semaphore_key = Renlarex.Core.Tools.Expression.SetParameter(semaphore_key, "MdeBelID", CStr(Me.MdeBelID))

        ' Sperre anlegen
        _semaphore = CType(_man.MultiUserServiceMain, Renlarex.Core.MultiUser.ISemaphoreService).AquireSemaphore(ressource, semaphore_key, Renlarex.Core.MultiUser.SemaphoreLockMode.ExclusiveNoWait)
        ' A failed lock is disposed, and message 1112 goes into the passed container, not into
        ' Errors.
        If _semaphore.Failed Then
            _semaphore.Dispose()
            Dim loc_obj As String = Renlarex.Core.Tools.StringHelper.ReplaceString(LoadResString(1112), String.Empty, "MDE-Beleg")
            errors.AppendError(1112, loc_obj)
            Return False
        End If

        Return True

    End Function
#End Region 'Sperren

#Region "load"

    ''' <summary>
    ''' Loads header and positions for the given key through the providers; saveMode and
    ''' aenderungsNummer are passed through. Returns False after a logged exception, including the
    ''' argument checks below.
    ''' </summary>
    Public Function Load(ByVal machId As String, ByVal sessionId As Int32, ByVal belegID As Int64, ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal aenderungsNummer As Int32) As Boolean

        Dim abort As Boolean = False
        Dim whereClause As String
        Dim selectStmt As String
        Dim sollBelegKennzeichen As String

        Dim st As Stopwatch = Stopwatch.StartNew
        Try

            ' Both checks throw into the Catch below, so bad arguments end up as a logged error
            ' and a False result rather than an exception for the caller.
            If String.IsNullOrEmpty(machId) Then
                Throw New ArgumentNullException("MachineID")
            End If

            If Not belegID > 0 Then
                Throw New ArgumentNullException("MDEBelID")
            End If

            whereClause = "(Mandant = " & CStr(_man.Id) & ")"
            whereClause = whereClause & " AND (MachineID = " & SqlStrings.ToSqlString(machId) & ")"
            whereClause = whereClause & " AND (SessionId = " & sessionId & ")"
            whereClause = whereClause & " AND (MdeBelID = " & belegID & ")"

            ' Standard mode only: if the stored non-Soll row with this key has a class that uses
            ' position references, missing reference rows are created in the database first, so
            ' the positions load together with their references.
            If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD Then
                selectStmt = whereClause & " AND (IstSollBeleg = 0)"
                ' An empty result means no such row, and the reference step is skipped.
                sollBelegKennzeichen = _man.MainDevice.GenericConnection.Lookup.GetString("MdeBelegKennzeichen", "abaMdeBelege", selectStmt, String.Empty)
                If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(sollBelegKennzeichen) Then
                    If MdeBelegarten.MdeBelegartMitPositionsReferenzen(_man, sollBelegKennzeichen) Then
                        If Not Me.MdeBelegMakePositionsreferenzen(machId, sessionId, belegID) Then
                            Me.Errors().AppendError(5400, "Fehlende Positionsreferenzen erzeugen fehlgeschlagen.")
                            abort = True
                            ' abort is True here, so this returns False without loading anything.
                            Return Not abort
                        End If
                    End If
                End If
            End If

            ' Daten laden
            MdeBelegDataProvider.Load(_man, Me, machId, sessionId, belegID, saveMode, aenderungsNummer)
            ' Positions load after the header; both loaders receive this instance to fill.
            MdeBelegPositionDataProvider.LoadMdeBelegPositionen(_man, Me, saveMode, aenderungsNummer)

            ' Through the property, so the flags of the loaded top-level positions are cleared
            ' too.
            Me.Dirty = False

            Return Not abort

        Catch ex As Exception
            LogError(ex, Me.Errors)
            Return False
        Finally
            st.Stop()
            Debug.Print(String.Format("{0} Methode '{1}' beendet. Dauer: {2} ms. ", Me.Errors.ParentErrorPrefix, TypeName(Me) & "::" & "Load", st.ElapsedMilliseconds))
        End Try

    End Function

#End Region 'load

#Region "Delete"

    ''' <summary>
    ''' multiuserfähig
    ''' </summary>
    Public Function Delete(ByVal useOwnTrans As Boolean, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As Boolean

        Try
            ' The status text is shown during the provider delete and reset in Finally on both
            ' outcomes; the in-memory fields are not cleared by a delete.
            RaiseEvent StatusSet(Me, New Renlarex.OfficeLine.Engine.TaskStatusSetEventArgs(LoadResString(312))) ' Wird gelöscht...

            MdeBelegDataProvider.Delete(_man, Me, saveMode, useOwnTrans)

            Return True
        Catch ex As Exception
            LogError(ex, Me.Errors)
            Return False
        Finally
            RaiseEvent StatusReset(Me, New EventArgs)
        End Try
    End Function


#End Region 'Delete

#Region "initialisieren"

    ''' <summary>
    ''' Resets the document for reuse while keeping _man, the event subscriptions and the Errors
    ''' container, which is emptied. Fields not listed here keep their values, among them the A1
    ''' address fields, Versandart, Lieferbedingung, Standort, ReferenzA0Empfaenger,
    ''' ReferenzA1AdressNr, the Soll reference key, the pallet container and the capture times.
    ''' </summary>
    Public Sub Clear()
        Try

            ' Positions are cleared before the list is dropped; only top-level positions are
            ' reached through MdePositionen.
            For Each mdePos As MdeBelegPosition In Me.MdePositionen
                mdePos.Clear()
            Next

            ' Resetting the flag makes the next MdeSollbeleg call query again; the cached document
            ' is dropped here without Dispose.
            _mdeSollbeleg = Nothing
            _mdeSollbelegInited = False

            _mdePositionenAll = Nothing

            _mcolUserProperties = Nothing

            ' Goes through the setter, which marks dirty; the flag is cleared at the end. The
            ' previous master document is released here without Dispose.
            MdeMasterbeleg = Nothing

            _machineID = String.Empty
            _sessionId = 0
            _mdeBelID = 0
            _belegjahr = 0
            _anzahlGesamtElemente = 0
            _scanModus = MdeEnum.MDE_BELEG_SCAN_MODE.MDE_SCAN_MODE_STANDARD
            _mdeBelegkennzeichen = String.Empty
            _mdeBelegart = String.Empty
            _belegkennzeichen = String.Empty
            _belegart = String.Empty
            _vorgangID = 0
            _lagerjobID = 0
            _empfaenger = String.Empty
            _empfaengerILN = String.Empty
            ' Dates return to the OLE Automation zero date through Date.FromOADate(0).
            _belegdatum = Date.FromOADate(0)
            _mdeErfasser = String.Empty
            _bearbeiter = String.Empty
            _kostenstelle = String.Empty
            _kostentraeger = String.Empty
            _statusbearbeiter = String.Empty
            _statusdatum = Date.FromOADate(0)
            _bestellnummer = String.Empty
            _referenzTyp = String.Empty
            _referenznummer = String.Empty
            _referenzBelID = 0
            _kostenstelle = String.Empty
            _kostentraeger = String.Empty
            _istSollBeleg = False
            _istMdeFolgebeleg = False
            _istVerarbeitet = False
            _istBearbeitet = False
            _transporteinheit = String.Empty
            _transporteinheitSchliessen = False
            _liefertermin = Date.FromOADate(0)
            _faBelID = 0
            _projektnummer = String.Empty
            _projektMatchcode = String.Empty
            _endtermin = Date.FromOADate(0)
            _farbeID = 0
            _farbeIDHex = String.Empty
            If Not _errors Is Nothing Then
                _errors.Clear()
            End If
            _belIdELBELOR = 0
            _belegnummerELBELOR = String.Empty
            _zielbelegDrucken = 0
            _memo = String.Empty
            _mlStatus = MdeEnum.MDE_BELEG_STATUS.MDE_BELEG_STATUS_OK
            _rowGuid = String.Empty
            _inBearbeitung = String.Empty
            _autoFreigabe = False
            _istSammelbeleg = False

            _defaultZiellagerplatzID = 0
            _lagerplatzID = 0

            _matchcode = String.Empty

            If Not _eigenschaften Is Nothing Then
                ' Disposed and dropped; Eigenschaften recreates it on the next read as long as
                ' _man is set.
                _eigenschaften.Dispose()
            End If
            _eigenschaften = Nothing

            _garritixProperties = Nothing

            ' Clearing disposes any lock taken by LockSemaphore.
            If Not _semaphore Is Nothing Then
                _semaphore.Dispose()
            End If
            _semaphore = Nothing

            ' Set last, after the setter calls above have raised it.
            _dirty = False

        Catch ex As Exception
            LogError(ex, Me.Errors)
        End Try
    End Sub

#End Region 'initialisieren

#Region "Equal"

    ''' <summary>
    ''' Copies header values from sourceBeleg onto this document, mostly through the property
    ''' setters, so they mark it dirty and cascade to existing positions. onlyInfos skips RowGuid
    ''' and the key; deepCopy also appends copies of the source's top-level positions. Existing
    ''' positions are kept, so copying into a filled document adds to them.
    ''' </summary>
    Public Sub CopyValues(ByVal sourceBeleg As MdeBeleg, ByVal deepCopy As Boolean, ByVal onlyInfos As Boolean)

        Try
            If sourceBeleg Is Nothing Then
                Exit Sub
            End If

            ' Borrows the source's client so the lookups below work on a target that was never
            ' initialized.
            If _man Is Nothing Then
                _man = sourceBeleg._man
            End If

            With sourceBeleg

                ' Informationsbelege müssen nur teilweise kopiert werden
                If Not onlyInfos Then
                    ' An empty source RowGuid leaves the target's own RowGuid in place.
                    If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(.RowGuid) Then
                        Me.RowGuid = .RowGuid
                    End If

                    Me.MachineID = .MachineID
                    Me.SessionId = .SessionId
                    Me.MdeBelID = .MdeBelID

                End If

                Me.ScanModus = .ScanModus

                ' Belegjahr is set before the master document, which is initialized with this
                ' year.
                Me.Belegjahr = .Belegjahr
                Me.IstVerarbeitet = .IstVerarbeitet

                Me.BelIdELBELOR = .BelIdELBELOR
                Me.BelegnummerELBELOR = .BelegnummerELBELOR
                Me.AnzahlGesamtElemente = .AnzahlGesamtElemente
                ' The master document is copied into a new instance, recursively with the same
                ' flags, instead of sharing the source's object.
                If Not .MdeMasterbeleg Is Nothing Then
                    Me.MdeMasterbeleg = New MdeBeleg
                    Me.MdeMasterbeleg.Initialize(Me._man, Me._belegjahr)
                    Me.MdeMasterbeleg.CopyValues(.MdeMasterbeleg, deepCopy, onlyInfos)
                End If
                If Not .LadungstraegerContainer Is Nothing Then
                    ' Created fresh from a type name string through ObjectFactory, filled from the
                    ' source container, then bound to this document's key, which was copied above
                    ' unless onlyInfos is set.
                    _ladungstraegerContainer = CType(belnetor.OfficeLine.Integration.ObjectFactory.Create("belnetor.OfficeLine.Wawi.RENROZO.Paletten, belnetor.OfficeLine.Wawi.RENROZO.Paletten.LadungstraegerContainer"), belnetor.OfficeLine.Integration.Paletten.ILadungstraegerContainer)
                    _ladungstraegerContainer.CopyValues(Me._man, .LadungstraegerContainer)
                    _ladungstraegerContainer.Init(Me.MdeBelID, Me.SessionId, Me.MachineID)
                End If

                ' Order matters: the MdeBelegKennzeichen setter reloads MdeBelegArt,
                ' Belegkennzeichen, Belegart and DefaultZiellagerplatzID from the master data when
                ' the code changes. Belegkennzeichen and Belegart are therefore copied after it,
                ' DefaultZiellagerplatzID further down, and MdeBelegArt keeps the looked-up value.
                Me.MdeBelegArt = .MdeBelegArt
                Me.MdeBelegKennzeichen = .MdeBelegKennzeichen
                Me.Belegkennzeichen = .Belegkennzeichen
                Me.Belegart = .Belegart

                Me.IstBearbeitet = .IstBearbeitet
                Me.IstSollBeleg = .IstSollBeleg
                Me.IstMdeFolgebeleg = .IstMdeFolgebeleg
                Me.TransporteinheitSchliessen = .TransporteinheitSchliessen

                Me.Belegdatum = .Belegdatum
                Me.Endtermin = .Endtermin
                Me.Liefertermin = .Liefertermin

                Me.FaBelID = .FaBelID
                Me.ReferenzBelId = .ReferenzBelId
                Me.VorgangID = .VorgangID
                Me.LagerJobID = .LagerJobID
                Me.lStatus = .lStatus
                Me.FarbeID = .FarbeID
                Me.FarbeIDHex = .FarbeIDHex

                ' Source messages are appended to this document's Errors rather than replacing
                ' them.
                .Errors().CopyTo(Me.Errors())

                Me.Bearbeiter = .Bearbeiter
                Me.Bestellnummer = .Bestellnummer
                Me.Empfaenger = .Empfaenger
                Me.EmpfaengerILN = .EmpfaengerILN
                Me.Kostenstelle = .Kostenstelle
                Me.Kostentraeger = .Kostentraeger
                Me.MdeErfasser = .MdeErfasser
                Me.ProjektMatchcode = .ProjektMatchcode
                Me.Projektnummer = .Projektnummer
                Me.ReferenzTyp = .ReferenzTyp
                Me.Referenznummer = .Referenznummer
                Me.ReferenzA0Empfaenger = .ReferenzA0Empfaenger
                Me.ReferenzA1AdressNr = .ReferenzA1AdressNr
                Me.A1Anrede = .A1Anrede
                Me.A1Name1 = .A1Name1
                Me.A1Name2 = .A1Name2
                Me.A1Zusatz = .A1Zusatz
                Me.A1Strasse = .A1Strasse
                Me.A1PLZ = .A1PLZ
                Me.A1Ort = .A1Ort
                Me.A1Land = .A1Land
                Me.Versandart = .Versandart
                Me.Lieferbedingung = .Lieferbedingung
                Me.TransportEinheit = .TransportEinheit
                Me.ZielbelegDrucken = .ZielbelegDrucken

                Me.ReferenzMachineID = .ReferenzMachineID
                Me.ReferenzSessionId = .ReferenzSessionId
                Me.ReferenzMdeBelID = .ReferenzMdeBelID

                Me.Statusbearbeiter = .Statusbearbeiter
                Me.Statusdatum = .Statusdatum
                Me.Memo = .Memo
                ' The Friend setter also pushes the revision to the top-level positions.
                Me.AenderungsNummer = .AenderungsNummer
                ' Assigned to the field, so this flag does not mark the document dirty; Save
                ' recomputes it anyway.
                Me._istSammelbeleg = .IstSammelbeleg
                Me.DefaultZiellagerplatzID = .DefaultZiellagerplatzID
                Me.LagerplatzID = .LagerplatzID

                ' UserProperties
                Dim userDefinedField As Renlarex.OfficeLine.Engine.UserDefinedField
                ' Only user fields defined on both sides are copied; both UserProperties
                ' collections must exist, which needs _man.
                For Each userDefinedField In .UserProperties
                    If Me.UserProperties.Contains(userDefinedField.Name) Then
                        Me.UserProperties(userDefinedField.Name).Value = userDefinedField.Value
                    End If
                Next

                ' Both documents now share the same bag instance.
                Me.GarritixProperties = .GarritixProperties

                Me.Eigenschaften.CopyValues(.Eigenschaften)

            End With

            If Not deepCopy Then
                Exit Sub
            End If

            ' Source positions come from MdePositionen, so sub-positions are not added here as
            ' separate entries. Each copy is created through addPosition, which gives it this
            ' document's key and the next PosIndex.
            Dim quellPositionen As MdePositionen = sourceBeleg.MdePositionen
            Dim i As Int32
            Dim mdeBel As MdeBelegPosition
            Dim destMdeBel As MdeBelegPosition
            If Not quellPositionen Is Nothing Then
                For i = 0 To quellPositionen.Count - 1
                    mdeBel = quellPositionen.Item(i)
                    destMdeBel = Me.addPosition()
                    destMdeBel.CopyValues(mdeBel, deepCopy, onlyInfos)
                Next i
            End If

        Catch ex As Exception
            LogError(ex, Me.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Compares header fields, user fields, properties and top-level positions by value. The
    ''' same instance is equal; Nothing is not. RowGuid, Matchcode, Standort, ScanModus,
    ''' AenderungsNummer, InBearbeitung, AutoFreigabe, both storage location ids, GarritixProperties,
    ''' Errors and the capture times are not compared. The comparison stops at the first
    ''' difference.
    ''' </summary>
    Public Function Equal(ByVal beleg As MdeBeleg) As Boolean
        Try

            If beleg Is Nothing Then Return False
            If Me Is beleg Then Return True
            Dim i As Int32
            Dim mdeBel As MdeBelegPosition
            Dim destMdeBel As MdeBelegPosition

            With beleg

                ' Header results are combined with And, so all of these comparisons run before the
                ' first exit check below.
                Equal = (Me.MachineID = .MachineID)
                Equal = Equal And (Me.SessionId = .SessionId)
                Equal = Equal And (Me.MdeBelID = .MdeBelID)

                Equal = Equal And (Me.Belegjahr = .Belegjahr)
                Equal = Equal And (Me.BelIdELBELOR = .BelIdELBELOR)
                Equal = Equal And (Me.BelegnummerELBELOR = .BelegnummerELBELOR)

                Equal = Equal And (Me.MdeBelegArt = .MdeBelegArt)
                Equal = Equal And (Me.MdeBelegKennzeichen = .MdeBelegKennzeichen)

                Equal = Equal And (Me.Belegkennzeichen = .Belegkennzeichen)
                Equal = Equal And (Me.Belegart = .Belegart)

                Equal = Equal And (Me.IstBearbeitet = .IstBearbeitet)
                Equal = Equal And (Me.IstSollBeleg = .IstSollBeleg)
                Equal = Equal And (Me.IstMdeFolgebeleg = .IstMdeFolgebeleg)
                Equal = Equal And (Me.IstVerarbeitet = .IstVerarbeitet)
                Equal = Equal And (Me.TransporteinheitSchliessen = .TransporteinheitSchliessen)

                Equal = Equal And (Me.Belegdatum = .Belegdatum)
                Equal = Equal And (Me.Endtermin = .Endtermin)
                Equal = Equal And (Me.Liefertermin = .Liefertermin)

                Equal = Equal And (Me.FaBelID = .FaBelID)
                Equal = Equal And (Me.ReferenzBelId = .ReferenzBelId)
                Equal = Equal And (Me.VorgangID = .VorgangID)
                Equal = Equal And (Me.LagerJobID = .LagerJobID)
                Equal = Equal And (Me.lStatus = .lStatus)
                Equal = Equal And (Me.FarbeID = .FarbeID)
                Equal = Equal And (Me.FarbeIDHex = .FarbeIDHex)

                Equal = Equal And (Me.Bearbeiter = .Bearbeiter)
                Equal = Equal And (Me.Bestellnummer = .Bestellnummer)
                Equal = Equal And (Me.Empfaenger = .Empfaenger)
                Equal = Equal And (Me.EmpfaengerILN = .EmpfaengerILN)
                Equal = Equal And (Me.Kostenstelle = .Kostenstelle)
                Equal = Equal And (Me.Kostentraeger = .Kostentraeger)
                Equal = Equal And (Me.MdeErfasser = .MdeErfasser)
                Equal = Equal And (Me.ProjektMatchcode = .ProjektMatchcode)
                Equal = Equal And (Me.Projektnummer = .Projektnummer)
                Equal = Equal And (Me.ReferenzTyp = .ReferenzTyp)
                Equal = Equal And (Me.Referenznummer = .Referenznummer)
                Equal = Equal And (Me.ReferenzA0Empfaenger = .ReferenzA0Empfaenger)
                Equal = Equal And (Me.ReferenzA1AdressNr = .ReferenzA1AdressNr)
                Equal = Equal And (Me.A1Anrede = .A1Anrede)
                Equal = Equal And (Me.A1Name1 = .A1Name1)
                Equal = Equal And (Me.A1Name2 = .A1Name2)
                Equal = Equal And (Me.A1Zusatz = .A1Zusatz)
                Equal = Equal And (Me.A1Strasse = .A1Strasse)
                Equal = Equal And (Me.A1PLZ = .A1PLZ)
                Equal = Equal And (Me.A1Ort = .A1Ort)
                Equal = Equal And (Me.A1Land = .A1Land)
                Equal = Equal And (Me.Versandart = .Versandart)
                Equal = Equal And (Me.Lieferbedingung = .Lieferbedingung)
                Equal = Equal And (Me.TransportEinheit = .TransportEinheit)
                Equal = Equal And (Me.IstSammelbeleg = .IstSammelbeleg)
                Equal = Equal And (Me.ZielbelegDrucken = .ZielbelegDrucken)

                Equal = Equal And (Me.ReferenzMachineID = .ReferenzMachineID)
                Equal = Equal And (Me.ReferenzSessionId = .ReferenzSessionId)
                Equal = Equal And (Me.ReferenzMdeBelID = .ReferenzMdeBelID)

                Equal = Equal And (Me.Statusbearbeiter = .Statusbearbeiter)
                Equal = Equal And (Me.Statusdatum = .Statusdatum)
                Equal = Equal And (Me.Memo = .Memo)

                Equal = Equal And (Me.AnzahlGesamtElemente = .AnzahlGesamtElemente)

                ' First early exit: user fields and properties are compared only when the header
                ' matched.
                If Equal = False Then Exit Function
                ' UserProperties
                Dim userDefinedField As Renlarex.OfficeLine.Engine.UserDefinedField
                ' Iterates the argument's user fields and compares their string forms with this
                ' document's field of the same name.
                For Each userDefinedField In .UserProperties
                    Equal = Equal And (ConversionHelper.ToString(Me.UserProperties(userDefinedField.Name).Value) = ConversionHelper.ToString(userDefinedField.Value))
                Next

                Equal = Equal And Me.Eigenschaften.Equals(.Eigenschaften)

                If Equal = False Then Exit Function

            End With

            Dim mdePositionenSource As MdePositionen = beleg.MdePositionen
            Dim mdePositionenDest As MdePositionen = Me.MdePositionen()

            ' Positions are compared pairwise by index in top-level order, so the same positions
            ' in a different order count as different.
            Equal = Equal And (mdePositionenDest.Count = mdePositionenSource.Count)
            If Equal = False Then Exit Function

            For i = 0 To mdePositionenSource.Count - 1
                If Equal = False Then Exit For
                mdeBel = mdePositionenSource.Item(i)
                destMdeBel = mdePositionenDest.Item(i)
                Equal = Equal And destMdeBel.Equal(mdeBel)
            Next i

        Catch ex As Exception
            ' The exception is logged and the result keeps the value reached so far.
            LogError(ex, Me.Errors)
        End Try

    End Function
#End Region 'Equal

#Region "public methods"

    ''' <summary>
    ''' Counts every entry of MdePositionenAll, the Auto, Mde and MdeAb pallets of the container,
    ''' and below each position its references with their batches, serials and pallets, plus batch
    ''' analyses and pallet collis. Example: 2 positions, one reference with 2 batches (one holding
    ''' 3 analyses) and 1 pallet with 2 collis give 2 + 1 + 2 + 1 + 3 + 2 = 11.
    ''' </summary>
    Public Sub RefreshAnzahlGesamtElemente()

        Dim anzahl As Integer = MdePositionenAll.Count

        ' Without a container no pallets are added.
        If Not LadungstraegerContainer Is Nothing Then
            anzahl += LadungstraegerContainer.GetLadungstraegerCol(_man, belnetor.OfficeLine.Integration.Paletten.PalettenEnum.AbfLadungstraegerVerursacher.Auto).Count
            anzahl += LadungstraegerContainer.GetLadungstraegerCol(_man, belnetor.OfficeLine.Integration.Paletten.PalettenEnum.AbfLadungstraegerVerursacher.Mde).Count
            anzahl += LadungstraegerContainer.GetLadungstraegerCol(_man, belnetor.OfficeLine.Integration.Paletten.PalettenEnum.AbfLadungstraegerVerursacher.MdeAb).Count
        End If

        For Each mdePosition As MdeBelegPosition In MdePositionenAll

            anzahl += mdePosition.MdePosReferenzen.Count
            For Each mdePosReferenz As MdePositionReferenz In mdePosition.MdePosReferenzen
                anzahl += mdePosReferenz.MdePosRefChargen.Count
                anzahl += mdePosReferenz.MdePosRefSeriennummern.Count
                anzahl += mdePosReferenz.MdePosRefPaletten.Count

                ' zusätzlich die Chargenanalysen zählen
                For Each mdePosReferenzCh As MdePositionRefCh In mdePosReferenz.MdePosRefChargen
                    ' Collections that are Nothing are skipped instead of being counted.
                    If mdePosReferenzCh.MdePosRefChargenAnalysen Is Nothing Then
                    Else
                        anzahl += mdePosReferenzCh.MdePosRefChargenAnalysen.Count
                    End If
                Next mdePosReferenzCh

                ' zusätzlich die Collis zählen
                For Each mdePosReferenzPal As MdePositionRefPal In mdePosReferenz.MdePosRefPaletten
                    If mdePosReferenzPal.MdePosRefPalCollis Is Nothing Then
                    Else
                        anzahl += mdePosReferenzPal.MdePosRefPalCollis.Count
                    End If
                Next mdePosReferenzPal

            Next mdePosReferenz
        Next mdePosition

        ' Written to the field directly, so refreshing does not mark the document dirty.
        _anzahlGesamtElemente = anzahl
    End Sub

    ''' <summary>
    ''' Moves article positions onto the storage location of their pallets: the location is read
    ''' from abaPaletten by shipping unit and year, all pallets of one position must share it, and
    ''' LagerplatzID and HerkunftsLPKennung change in memory only. Returns True when the class does
    ''' not ask for this, False on a location conflict or a logged exception.
    ''' </summary>
    Public Function PalettenLagerplatzAktualisieren(ByVal modeProgressbar As Int16, ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo) As Boolean
        Try
            ' Classes without IstPalettenLagerplatzAktualisieren need nothing done and report
            ' success.
            If Not MdeBelegarten.MdeBelegArt(_man, Me.MdeBelegKennzeichen).IstPalettenLagerplatzAktualisieren Then
                Return True
            End If
            Dim sql As System.Text.StringBuilder
            Dim abort As Boolean = False
            Dim errMsg As String
            Dim palLagerplatzId As Int32
            Dim gemeinsamerLagerplatzId As Int32

            ' modeProgressbar 1 shows a status text, 2 a meter sized to MdePositionenAll; other
            ' values show nothing.
            If modeProgressbar = 1 Then
                RaiseEvent StatusSet(Me, New Renlarex.OfficeLine.Engine.TaskStatusSetEventArgs(LoadResString(617)))
            ElseIf modeProgressbar = 2 Then
                RaiseEvent MeterInit(Me, New Renlarex.OfficeLine.Engine.TaskMeterInitEventArgs(LoadResString(617), Me.MdePositionenAll.Count))
            End If

            For Each mdeBelPos As MdeBelegPosition In Me.MdePositionenAll
                If abort Then
                    Exit For
                End If
                ' Reset per position: different positions may sit on different locations, only the
                ' pallets within one position must agree.
                gemeinsamerLagerplatzId = -1
                ' Position muss eine Artikelposition sein
                If mdeBelPos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then
                    ' Handel BOM positions are skipped entirely, including their meter update.
                    If mdeBelPos.StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypHandel Then
                        ' Handelsstückliste immer überspringen
                        Continue For
                    End If
                    ' Paletten-Referenz
                    For Each mdePosRef As MdePositionReferenz In mdeBelPos.MdePosReferenzen
                        If abort Then
                            Exit For
                        End If
                        ' Palette
                        For Each mdePosRefPal As MdePositionRefPal In mdePosRef.MdePosRefPaletten
                            If abort Then
                                Exit For
                            End If

                            ' A pallet without shipping unit or without a stored location leaves
                            ' palLagerplatzId at 0 and changes nothing.
                            palLagerplatzId = 0
                            If Not String.IsNullOrEmpty(mdePosRefPal.Versandeinheit) Then
                                sql = New Text.StringBuilder()
                                sql.AppendFormat("(Mandant = {0})", _man.Id)
                                sql.AppendFormat(" AND (Versandeinheit = {0})", SqlStrings.ToSqlString(mdePosRefPal.Versandeinheit))
                                sql.AppendFormat(" AND (BelegJahr = {0})", mdePosRefPal.Belegjahr)
                                palLagerplatzId = _man.MainDevice.GenericConnection.Lookup.GetInt32("LagerplatzID", "abaPaletten", sql.ToString, 0)
                                If palLagerplatzId > 0 Then
                                    ' The first positive location becomes the reference; a later
                                    ' pallet on another location adds error 5616 to the passed
                                    ' container and stops all loops.
                                    If gemeinsamerLagerplatzId = -1 Then gemeinsamerLagerplatzId = palLagerplatzId
                                    If Not palLagerplatzId = gemeinsamerLagerplatzId Then
                                        ' Fehler, wenn Lagerplatz bereits zugeordnet und nicht gleich Lagerplatz von aktueller Palette
                                        errMsg = LoadResString(616) 'Position kann nicht auf Paletten mit verschiedenen Lagerplätzen erfasst werden.
                                        errors.AppendError(5616, errMsg)
                                        abort = True
                                        Exit For
                                    End If
                                End If

                            End If

                            If palLagerplatzId > 0 Then

                                ' Non-zero ids that differ are moved to the pallet location, and
                                ' when both are 0 both take it. Example: LagerplatzID 5,
                                ' HerkunftsLPKennung 0 and a pallet on 17 give LagerplatzID 17 and
                                ' leave HerkunftsLPKennung 0; with both at 0, both become 17.
                                If mdeBelPos.LagerplatzID > 0 And Not mdeBelPos.LagerplatzID = palLagerplatzId Then
                                    mdeBelPos.LagerplatzID = palLagerplatzId
                                End If

                                If mdeBelPos.HerkunftsLPKennung > 0 And Not mdeBelPos.HerkunftsLPKennung = palLagerplatzId Then
                                    mdeBelPos.HerkunftsLPKennung = palLagerplatzId
                                End If

                                If mdeBelPos.LagerplatzID = 0 And mdeBelPos.HerkunftsLPKennung = 0 Then
                                    mdeBelPos.LagerplatzID = palLagerplatzId
                                    mdeBelPos.HerkunftsLPKennung = palLagerplatzId
                                End If

                            End If

                        Next mdePosRefPal
                    Next mdePosRef
                End If
                ' Progress
                If modeProgressbar = 2 Then
                    RaiseEvent MeterUpdate(Me, New Renlarex.OfficeLine.Engine.TaskMeterUpdateEventArgs)
                End If
            Next

            ' Status and meter are reset after a conflict too, but not after an exception.
            If modeProgressbar = 1 Then
                RaiseEvent StatusReset(Me, New EventArgs)
            ElseIf modeProgressbar = 2 Then
                RaiseEvent MeterRemove(Me, New EventArgs)
            End If

            Return Not abort

        Catch ex As Exception
            ' Logged into Errors, not into the passed container; the result is then the default
            ' False.
            LogError(ex, Me.Errors)
        End Try

    End Function


    ''' <summary>
    ''' Seriennummern im 1. Level in die Palette einfügen
    ''' </summary>
    ''' <param name="modeProgressbar">ProgressBar anzeigen (1 = Status, 2 = Meter)</param>
    Public Function SeriennummernInPalettenEinfuegen(ByVal modeProgressbar As Int16) As Boolean
        ' Walks top-level positions, their references and each reference's pallets. Every pallet
        ' without a row in abaPalettenPosSerienNr gets all serial numbers of that reference,
        ' stored under the pallet key of client, shipping unit, year and StID. Example: pallets P1
        ' and P2 with serials S1 and S2, where P1 already has rows, insert S1 and S2 for P2 only.
        Try
            Dim query As String
            Dim filter As String
            Dim insFields As String
            Dim insValues As String
            Dim abort As Boolean = False
            With Me

                If modeProgressbar = 1 Then
                    RaiseEvent StatusSet(Me, New Renlarex.OfficeLine.Engine.TaskStatusSetEventArgs(MdeBasicFunctions.MdeReplaceBezVersandeinheit(_man, LoadResString(619))))
                ElseIf modeProgressbar = 2 Then
                    ' The meter is sized to the top-level positions and advanced once per
                    ' position.
                    RaiseEvent MeterInit(Me, New Renlarex.OfficeLine.Engine.TaskMeterInitEventArgs(MdeBasicFunctions.MdeReplaceBezVersandeinheit(_man, LoadResString(619)), Me.MdePositionen.Count))
                End If

                For Each mdeBelPos As MdeBelegPosition In .MdePositionen
                    If abort Then Exit For
                    For Each mdePosRef As MdePositionReferenz In mdeBelPos.MdePosReferenzen
                        If abort Then Exit For
                        For Each mdePosRefPal As MdePositionRefPal In mdePosRef.MdePosRefPaletten
                            If abort Then Exit For
                            filter = "(Mandant = " & CStr(CType(_man, Renlarex.OfficeLine.Engine.MandantBase).Id) & ")"
                            filter = filter & " AND (Versandeinheit = " & Renlarex.Core.Tools.SqlStrings.ToSqlString(mdePosRefPal.Versandeinheit) & ")"
                            filter = filter & " AND (BelegJahr = " & CStr(mdePosRefPal.Belegjahr) & ")"
                            filter = filter & " AND (StID = " & CStr(mdePosRefPal.StID) & ")"

                            ' The existence check is per pallet, not per serial number, so a
                            ' pallet that already holds some serials gets none added.
                            If Not _man.MainDevice.GenericConnection.Lookup.RowExists("Seriennummer", "abaPalettenPosSerienNr", filter) Then
                                For Each mdePosSn As MdePositionRefSn In mdePosRef.MdePosRefSeriennummern
                                    insFields = "Mandant, Versandeinheit, BelegJahr, StID, Seriennummer"
                                    ' String values are quoted through SqlStrings.ToSqlString;
                                    ' numbers are inserted as text.
                                    insValues = CStr(CType(_man, Renlarex.OfficeLine.Engine.MandantBase).Id) & ", " & Renlarex.Core.Tools.SqlStrings.ToSqlString(mdePosRefPal.Versandeinheit) & ", " & CStr(mdePosRefPal.Belegjahr)
                                    insValues = insValues & ", " & CStr(mdePosRefPal.StID)
                                    insValues = insValues & ", " & Renlarex.Core.Tools.SqlStrings.ToSqlString(mdePosSn.Seriennummer)
                                    query = "INSERT INTO abaPalettenPosSerienNr (" & insFields & ")  VALUES (" & insValues & ")"
                                    _man.MainDevice.GenericConnection.ExecuteNonQuery(query, True, True)
                                Next mdePosSn
                            End If

                        Next mdePosRefPal

                    Next mdePosRef
                    If modeProgressbar = 2 Then
                        RaiseEvent MeterUpdate(Me, New Renlarex.OfficeLine.Engine.TaskMeterUpdateEventArgs)
                    End If
                Next mdeBelPos
            End With
            If modeProgressbar = 1 Then
                RaiseEvent StatusReset(Me, New EventArgs)
            ElseIf modeProgressbar = 2 Then
                RaiseEvent MeterRemove(Me, New EventArgs)
            End If

            ' Returns True unless an exception was logged, which leaves the default False.
            If Not abort Then
                Return True
            End If
        Catch ex As Exception
            LogError(ex, Me.Errors)
        End Try
    End Function

    ''' <summary>
    ''' Creates an article position bound to this document's client and key and appends it to
    ''' MdePositionenAll. PosIndex is one more than the flat count, sub-positions included: with 3
    ''' entries the new one gets 4. Adding does not mark the header dirty, and Nothing is returned
    ''' after a logged exception.
    ''' </summary>
    Public Function addPosition() As MdeBelegPosition

        Try
            Dim mdeBelPos As New MdeBelegPosition
            With mdeBelPos
                .Initialize(_man)

                .Parent = Me

                ' The key is copied at creation; later key changes reach the position only through
                ' the cascading setters, and only while it is top-level.
                .MachineID = _machineID
                .SessionId = _sessionId
                .MdeBelID = _mdeBelID

                .PosIndex = Me.MdePositionenAll.Count + 1
                ' Positionen immer als Artikelpositionen anlegen
                .lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel
            End With
            Me.MdePositionenAll.AddItem(mdeBelPos)
            Return mdeBelPos

        Catch ex As Exception
            LogError(ex, Me.Errors)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Empties Errors, resets the status to OK and, if unterobjekte is set, does the same on each
    ''' top-level position; the document is marked dirty so the status change is saved.
    ''' </summary>
    Public Sub ClearFehler(ByVal unterobjekte As Boolean)
        Me.Errors.Clear()
        _mlStatus = MdeEnum.MDE_BELEG_STATUS.MDE_BELEG_STATUS_OK
        ' Unterobjekte
        If unterobjekte Then
            Dim mdeBelegPositionen As MdePositionen = Me.MdePositionen
            Dim destBel As MdeBelegPosition
            For Each destBel In mdeBelegPositionen
                destBel.ClearFehler(unterobjekte)
            Next
        End If
        Me._dirty = True
    End Sub

    ''' <summary>
    ''' Stores the raw value, then lets CheckEmpfaenger validate it; that check may replace it with
    ''' a converted account or a process recipient. On a False result the raw value stays in place.
    ''' </summary>
    Public Function SetEmpfaenger(ByVal empfaenger As String) As Boolean

        _dirty = True
        _empfaenger = empfaenger
        Return Me.CheckEmpfaenger()

    End Function

    ''' <summary>
    ''' wird auch im Viatrans-Dialogmanager benötigt, darf nicht private sein
    ''' </summary>
    Public Function SetDebKonto(ByVal empfaenger As String) As Boolean
        Return SetKonto(empfaenger, True)
    End Function

    ''' <summary>
    ''' wird auch im Viatrans-Dialogmanager benötigt, darf nicht private sein
    ''' </summary>
    Public Function SetKredKonto(ByVal empfaenger As String) As Boolean
        Return SetKonto(empfaenger, False)
    End Function

    ''' <summary>
    ''' Picks the path by the account's KtoArt: 'K' leads to the creditor path, any other result to
    ''' the debtor path.
    ''' </summary>
    Public Function SetKonto(ByVal empfaenger As String) As Boolean
        Dim ktoArt As String = ""
        Dim filter As New Text.StringBuilder
        filter.AppendFormat("(Mandant = {0})", _man.Id)
        filter.AppendFormat(" AND (Kto = {0})", SqlStrings.ToSqlString(empfaenger))
        ktoArt = _man.MainDevice.Lookup.GetString("KtoArt", "ELBELORKontokorrent WITH (ReadUnCommitted)", filter.ToString)
        If ktoArt = "K" Then
            Return SetKredKonto(empfaenger)
        Else
            Return SetDebKonto(empfaenger)
        End If
    End Function

    ''' <summary>
    ''' Resolves empfaenger to an account of the requested kind and, if found, takes cost centre,
    ''' cost unit, ILN and matchcode from it; the account is stored only on success.
    ''' </summary>
    Public Function SetKonto(ByVal empfaenger As String, ByVal istDebitor As Boolean) As Boolean
        If String.IsNullOrEmpty(empfaenger) Then
            Me.Errors.AppendError(5502, My.Resources.errBelegEmpfaengerFehlt)
            Return False
        End If

        Dim rs As Renlarex.OfficeLine.Data.IGenericRecordset = Nothing
        Try

            ' A numeric value that does not exist as given is converted with
            ' MdeBasicFunctions.KonvertMdeKonto and replaced by the converted number if that one
            ' exists.
            If IsNumeric(empfaenger) Then
                Dim filter As New Text.StringBuilder
                filter.AppendFormat("(Mandant = {0})", _man.Id)
                filter.AppendFormat(" AND (Kto = {0})", SqlStrings.ToSqlString(empfaenger))
                If istDebitor Then
                    filter.Append(" AND (KtoArt = 'D')")
                Else
                    filter.Append(" AND (KtoArt = 'K')")
                End If

                If Not _man.MainDevice.GenericConnection.Lookup.RowExists("Kto", "ELBELORKontokorrent WITH (ReadUnCommitted)", filter.ToString) Then

                    'Konvertierung der Kontonummer MDE-Mandant auf Sage100-Kontonummer
                    Dim konvertKontoNr As String = MdeBasicFunctions.KonvertMdeKonto(_man, empfaenger, False)

                    'Kontonummer konvertieren und über Zuordnungstabelle Kontonummer suchen
                    filter = New Text.StringBuilder
                    filter.AppendFormat("(Mandant = {0})", _man.Id)
                    filter.AppendFormat(" AND (Kto = {0})", SqlStrings.ToSqlString(konvertKontoNr))
                    ' For creditors the KtoArt filter is added only when the class is EK, so
                    ' otherwise the converted number is accepted for any account kind here; the
                    ' final query below checks the kind again.
                    If istDebitor Then
                        filter.Append(" AND (KtoArt = 'D')")
                    ElseIf MdeBelegarten.MdeBelegartIstEK(_man, Me.MdeBelegKennzeichen) Then
                        filter.Append(" AND (KtoArt = 'K')")
                    End If
                    If _man.MainDevice.GenericConnection.Lookup.RowExists("Kto", "ELBELORKontokorrent WITH (ReadUnCommitted)", filter.ToString) Then
                        empfaenger = konvertKontoNr
                    End If

                End If
            End If

            Dim commandtext As New Text.StringBuilder
            commandtext.Append("SELECT * FROM ELBELORKontokorrent WITH (ReadUnCommitted)")
            commandtext.AppendFormat(" WHERE (Mandant = {0})", _man.Id)
            commandtext.AppendFormat(" AND (Kto = {0})", SqlStrings.ToSqlString(empfaenger))
            If istDebitor Then
                commandtext.Append(" AND (KtoArt = 'D')")
            Else
                commandtext.Append(" AND (KtoArt = 'K')")
            End If
            rs = _man.MainDevice.GenericConnection.OpenRecordset(commandtext.ToString)

            ' Not EOF means the account exists with the requested kind.
            If Not rs.EOF Then
                ' KtoArt prüfen. Kreditoren in Debitorbeleg und umgekehrt nicht zulassen
                If Not Me.MdeBelegCheckKontokorrentTyp(empfaenger, istDebitor) Then
                    Return False
                End If

                ' Copied through the setters, which mark the document dirty.
                Me.Kostenstelle = ConversionHelper.ToString(rs.Item("KostenStelle"))
                Me.Kostentraeger = ConversionHelper.ToString(rs.Item("KostenTraeger"))

                'Liefere die ILN des Empfängers (ELBELORAdressen)
                Dim userDefinedFieldCol As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection = _man.UserDefinedFieldManager.GetUserDefinedFields("Adresse")
                ' ILN is copied only if the address user field USER_ILN is defined; the address
                ' row is found through the account's Adresse column.
                If Not userDefinedFieldCol Is Nothing Then
                    If userDefinedFieldCol.Contains("USER_ILN") Then
                        Dim oUDF As Renlarex.OfficeLine.Engine.UserDefinedField = userDefinedFieldCol("USER_ILN")
                        Dim filterKtoAdr As New Text.StringBuilder
                        filterKtoAdr.AppendFormat("(Mandant = {0})", _man.Id)
                        filterKtoAdr.AppendFormat(" AND (Adresse = {0})", ConversionHelper.ToInt32(rs.Item("Adresse")))
                        Me.EmpfaengerILN = ConversionHelper.ToString(_man.MainDevice.GenericConnection.Lookup.GetValue("USER_ILN", "ELBELORAdressen WITH (ReadUnCommitted)", filterKtoAdr.ToString))
                    End If
                End If

                ' _empfaenger and _matchcode are written directly, together with the dirty flag.
                _dirty = True
                _empfaenger = empfaenger
                _matchcode = ConversionHelper.ToString(rs.Item("Matchcode"))
                Return True
            Else
                Me.Errors.AppendError(5410, String.Format(My.Resources.errEmpfaengerNotFound, empfaenger))
                Return False
            End If

        Catch ex As Exception
            LogError(ex, Me.Errors)
            Return False
        Finally
            ' Runs on every exit path, including the early returns inside Try.
            ToolsErrors.DisposeRecordset(rs)
        End Try

    End Function

    ''' <summary>
    ''' Validates Empfaenger as an account or a process (Vorgang) id and normalizes it: the account
    ''' may be converted, or a process id replaced by that process's recipient with VorgangID set.
    ''' Cost centre and cost unit are then read from the resolved account. Returns False with an
    ''' error for an empty value, an ambiguous match, no match or a wrong account kind.
    ''' </summary>
    Public Function CheckEmpfaenger() As Boolean
        Dim strSQL As String = String.Empty
        Dim konto As String = String.Empty
        Dim OK As Boolean
        Dim filter As New Text.StringBuilder
        Dim idVorgang As Int32 = 0
        Dim vorgangOk As Boolean
        Dim vorgangErfuellt As Boolean
        Dim idVorgangTemp As Int32
        Dim empfaengerVorgang As String = String.Empty

        Dim lotexCol As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection = Nothing
        Dim lotexProp As Renlarex.OfficeLine.Engine.UserDefinedField = Nothing

        Try

            CheckEmpfaenger = True


            If Renlarex.Core.Tools.Info.IsNullOrEmpty(Me.Empfaenger) Then
                ' Das Empfänger-Feld muss gefüllt werden.
                Me.Errors.AppendError(5502, My.Resources.errBelegEmpfaengerFehlt)

                Return False
            End If

            ' Default is the VK process table with debtor accounts; IstEingangsbeleg True selects
            ' KtoArt 'D', False selects 'K'.
            Dim tableName As String = "KHKVKVorgaenge"
            Dim IstEingangsbeleg As Boolean = True

            If MdeBelegarten.MdeBelegartIstEK(_man, Me.MdeBelegKennzeichen) Then
                tableName = "KHKEKVorgaenge"
                IstEingangsbeleg = False
            ElseIf MdeBelegarten.MdeBelegartIstVK(_man, Me.MdeBelegKennzeichen) Then
                tableName = "KHKVKVorgaenge"
                IstEingangsbeleg = True
            Else
                ' Classes that are neither EK nor VK decide by Erfassungsart: 4100 selects the EK
                ' table, 4000 the VK table, any other value keeps the default.
                Dim lagerBelegArtHelper As New MdeBelegArtHelper
                lagerBelegArtHelper.Initialize(_man, Me)
                If Not lagerBelegArtHelper.AbfBelegArt Is Nothing Then
                    If lagerBelegArtHelper.AbfBelegArt.Erfassungsart = 4100 Then
                        tableName = "KHKEKVorgaenge"
                        IstEingangsbeleg = False
                    ElseIf lagerBelegArtHelper.AbfBelegArt.Erfassungsart = 4000 Then
                        tableName = "KHKVKVorgaenge"
                        IstEingangsbeleg = True
                    End If
                End If
            End If

            'den Empfänger suchen
            'dazu wird die Kontonummer auf Existens geprüft 
            konto = Me.Empfaenger
            ' One StringBuilder is reused for every filter, so its length is reset before each.
            filter.Length = 0
            filter.AppendFormat("(Mandant = {0})", CType(_man, Renlarex.OfficeLine.Engine.MandantBase).Id)
            filter.AppendFormat(" AND (Kto = {0})", SqlStrings.ToSqlString(konto))
            If IstEingangsbeleg Then
                filter.Append(" AND (KtoArt = 'D')")
            Else
                filter.Append(" AND (KtoArt = 'K')")
            End If
            OK = _man.MainDevice.GenericConnection.Lookup.RowExists("Kto", "ELBELORKontokorrent", filter.ToString)

            ' Only numeric values are converted; a hit replaces konto, not yet Me.Empfaenger.
            If Not OK And IsNumeric(Me.Empfaenger) Then

                'Konvertierung der Kontonummer MDE-Mandant auf Sage100-Kontonummer
                Dim convertKonto As String = MdeBasicFunctions.KonvertMdeKonto(_man, konto, False)

                'Kontonummer konvertieren und über Zuordnungstabelle Kontonummer suchen
                filter.Length = 0
                filter.AppendFormat("(Mandant = {0})", CType(_man, Renlarex.OfficeLine.Engine.MandantBase).Id)
                filter.AppendFormat(" AND (Kto = {0})", SqlStrings.ToSqlString(convertKonto))
                If IstEingangsbeleg Then
                    filter.Append(" AND (KtoArt = 'D')")
                Else
                    filter.Append(" AND (KtoArt = 'K')")
                End If
                If _man.MainDevice.GenericConnection.Lookup.RowExists("Kto", "ELBELORKontokorrent", filter.ToString) Then
                    OK = True
                    konto = convertKonto
                End If

            End If

            ' The same numeric value is also tried as a process id, independent of the account
            ' result, so one number can match both.
            If IsNumeric(Me.Empfaenger) Then
                'dazu wird der Vorgang auf Existens geprüft (nur wenn konto <> Vorgang),
                idVorgangTemp = ConversionHelper.ToInt32(Me.Empfaenger)
                If idVorgangTemp > 0 Then
                    filter.Length = 0
                    filter.AppendFormat("(Mandant = {0})", CType(_man, Renlarex.OfficeLine.Engine.MandantBase).Id)
                    filter.AppendFormat(" AND (VorID = {0})", idVorgangTemp)
                    If _man.MainDevice.GenericConnection.Lookup.RowExists("VorID", tableName, filter.ToString) Then
                        vorgangOk = True
                    Else
                        idVorgangTemp = 0
                        vorgangOk = False
                    End If
                End If
            End If

            'Empfänger über Vorgangsnummer suchen
            If vorgangOk Then
                empfaengerVorgang = String.Empty

                'den Empfänger des Vorgangs suchen
                If vorgangOk Then
                    filter.Length = 0
                    filter.AppendFormat("(Mandant = {0})", CType(_man, Renlarex.OfficeLine.Engine.MandantBase).Id)
                    filter.AppendFormat(" AND (VorID = {0})", idVorgangTemp)
                    empfaengerVorgang = _man.MainDevice.GenericConnection.Lookup.GetString("Empfaenger", tableName, filter.ToString, String.Empty)

                    ' A process without recipient counts as not found.
                    If empfaengerVorgang = String.Empty Then
                        vorgangOk = False
                    Else
                        idVorgang = idVorgangTemp
                    End If
                End If

                'Vorgang erfüllt (Vorgang ist abgeschlossen)
                If vorgangOk Then
                    filter.Length = 0
                    filter.AppendFormat("(Mandant = {0})", CType(_man, Renlarex.OfficeLine.Engine.MandantBase).Id)
                    filter.AppendFormat(" AND (VorID = {0})", idVorgang)
                    ' GGErfuellt is read only for a valid process; it decides the case where both
                    ' an account and a process match.
                    vorgangErfuellt = _man.MainDevice.GenericConnection.Lookup.GetBoolean("GGErfuellt", tableName, filter.ToString, False)
                End If

            End If

            ' Process only takes the process recipient and VorgangID; account only keeps the
            ' possibly converted account; both are accepted only if the process is fulfilled, and
            ' then the account wins, otherwise error 5530; neither gives 5531. Example: '12345'
            ' with no such account but an open process 12345 whose recipient is 'A100' becomes
            ' Empfaenger 'A100' with VorgangID 12345.
            If vorgangOk And Not OK Then
                If Not Me.VorgangID = idVorgang Then
                    Me.VorgangID = idVorgang
                End If

                ' Written to the field directly; in this branch only the VorgangID setter marks
                ' the document dirty.
                _empfaenger = empfaengerVorgang

                Me.VorgangID = idVorgang
            ElseIf Not vorgangOk And OK Then
                If OK And konto <> Me.Empfaenger Then
                    _empfaenger = konto
                End If
            ElseIf vorgangOk And OK Then
                If vorgangErfuellt Then
                    If OK And konto <> Me.Empfaenger Then
                        _empfaenger = konto
                    End If
                Else
                    ' Es existiert ein Empfänger und ein Vorgang
                    Me.Errors.AppendError(5530, String.Format(My.Resources.errEmpfaengerAndVorgangExist, konto))
                    Return False
                End If
            Else
                ' Der Empfänger/Vorgang {0} konnte nicht abgerufen werden.
                Me.Errors.AppendError(5531, String.Format(My.Resources.errVorgangEmpfaengerNotFound, konto))
                Return False
            End If

            ' Reads the cost fields for the now resolved recipient with the same account kind; a
            ' process recipient that is not an account of that kind ends with error 5410.
            strSQL = "SELECT KostenStelle, KostenTraeger FROM ELBELORKontokorrent"
            strSQL = strSQL & " WHERE (Mandant = " & CType(_man, Renlarex.OfficeLine.Engine.MandantBase).Id & ")"
            strSQL = strSQL & " AND (Kto = " & SqlStrings.ToSqlString(Me.Empfaenger) & ")"
            If IstEingangsbeleg Then
                strSQL = strSQL & " AND (KtoArt = 'D')"
            Else
                strSQL = strSQL & " AND (KtoArt = 'K')"
            End If

            Using rs As Renlarex.OfficeLine.Data.IGenericReader = _man.MainDevice.GenericConnection.ExecuteReader(strSQL)
                If rs.Read Then

                    ' KtoArt prüfen. Kreditoren in Debitorbeleg und umgekehrt nicht zulassen
                    If Not Me.MdeBelegCheckKontokorrentTyp(Me._empfaenger, IstEingangsbeleg) Then
                        Return False
                    End If

                    Me.Kostenstelle = rs.GetString("KostenStelle")
                    Me.Kostentraeger = rs.GetString("KostenTraeger")
                    Return True
                Else
                    Me.Errors.AppendError(5410, String.Format(My.Resources.errEmpfaengerNotFound, Me.Empfaenger))
                    Return False
                End If
            End Using

        Catch ex As Exception
            LogError(ex, Me.Errors)
            Return False
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Finds and loads the Soll document belonging to this one and caches it. It first follows the
    ''' stored reference key, then searches abaMdeBelege for a Soll row of a matching class that
    ''' shares a header or position reference and holds a position this document points to through
    ''' SollbelegBelPosId.
    ''' </summary>
    Public Function MdeSollbeleg() As MdeBeleg
        Dim sollBeleg As MdeBeleg = Nothing
        Dim cmd As Renlarex.OfficeLine.Data.IGenericCommand
        Dim referenzExist As Boolean = False
        Try

            If _mdeSollbelegInited Then
                Return _mdeSollbeleg
            End If
            ' The flag is set before any work, so a Nothing result or an exception is cached too,
            ' and later calls do not retry until Clear.
            _mdeSollbelegInited = True
            _mdeSollbeleg = Nothing

            ' Classes that are not Soll classes never have one.
            If Not MdeBelegarten.MdeBelegartIstSollBeleg(_man, Me.MdeBelegKennzeichen) Then
                Return _mdeSollbeleg
            End If

            ' The explicit key in ReferenzMachineID and ReferenzMdeBelID is tried first; a row
            ' that fails to load falls through to the search below.
            If Not String.IsNullOrEmpty(Me.ReferenzMachineID) AndAlso Me.ReferenzMdeBelID > 0 Then

                'Um Behandlung über Command (gelöscht, aktiv usw.) zu behandeln, das Command aufbauen
                cmd = SqlMdeBeleg.MdeSollbelegKeySelectCommand(_man, Me, MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD)

                Using rsMdeBelegSoll As Renlarex.OfficeLine.Data.IGenericReader = Me._man.MainDevice.GenericConnection.ExecuteReader(cmd.DynamicSql)
                    If rsMdeBelegSoll.Read Then
                        sollBeleg = New MdeBeleg
                        sollBeleg.Initialize(_man, _belegjahr)
                        ' A loaded document is cached; a failed load disposes the instance.
                        If sollBeleg.Load(rsMdeBelegSoll.GetString("MachineID"), rsMdeBelegSoll.GetInt32("SessionID"), rsMdeBelegSoll.GetInt64("MdeBelID"), MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, 0) Then
                            _mdeSollbeleg = sollBeleg
                            rsMdeBelegSoll.Close()
                            Return _mdeSollbeleg
                        Else
                            sollBeleg.Dispose()
                        End If
                    End If
                    rsMdeBelegSoll.Close()
                End Using

            End If

            ' Prüfen, ob es überhaupt ein Sollbeleg geben kann
            ' Das ist der Fall, wenn ein Sollbeleg-Command verwendet wurde und die MDE-Belegart für den gleichen Command konfiguriert wurde.
            Dim sollBelegExist As Boolean = False
            Dim command As New System.Text.StringBuilder
            ' Matches classes whose Command contains 'MdeBelegart:=' followed somewhere later by
            ' this code. Example: code 'WE' gives the pattern '%MdeBelegart:=%WE%'.
            command.AppendFormat("(Command LIKE {0})", SqlStrings.ToSqlString("%" & "MdeBelegart:=" & "%" & MdeBelegKennzeichen & "%"))
            If _man.MainDevice.GenericConnection.Lookup.RowExists("Kennzeichen", "abaMdeBelegarten", command.ToString) Then
                command = New System.Text.StringBuilder
                ' If such classes exist, Soll rows of those classes qualify as well as rows of
                ' this document's own class.
                command.AppendFormat("((abaMdeBelege.MdeBelegkennzeichen = {0}) OR (abaMdeBelege.MdeBelegkennzeichen IN (SELECT Kennzeichen FROM abaMdeBelegarten WHERE (Command LIKE {1}))))", SqlStrings.ToSqlString(Me.MdeBelegKennzeichen), SqlStrings.ToSqlString("%" & "MdeBelegart:=" & "%" & Me.MdeBelegKennzeichen & "%"))
            Else
                command = New System.Text.StringBuilder
                command.AppendFormat("(abaMdeBelege.MdeBelegkennzeichen = {0})", SqlStrings.ToSqlString(Me.MdeBelegKennzeichen))
            End If

            If Not Me.IstSammelbeleg Then

                ' Without a Sammelbeleg the header reference decides; a hit only in the second
                ' call, whose fourth argument is True, sets referenzExist, which below also admits
                ' Soll rows whose ReferenzBelID is -1.
                If MdeBasicFunctions.MdeSollbelegExist(_man, Me.ReferenzBelId, Me.ReferenzTyp, False, True, Me, Nothing, command.ToString) Then
                    sollBelegExist = True
                ElseIf MdeBasicFunctions.MdeSollbelegExist(_man, Me.ReferenzBelId, Me.ReferenzTyp, True, True, Me, Nothing, command.ToString) Then
                    sollBelegExist = True
                    referenzExist = True
                Else
                    Return Nothing
                End If

            Else
                ' A Sammelbeleg carries several references, so any top-level position reference
                ' with a positive ReferenzBelPosId that has a Soll counterpart is enough; both
                ' loops stop at the first hit.
                Dim mdePos As MdeBelegPosition
                Dim mdePosRef As MdePositionReferenz
                Dim i As Int32
                Dim j As Int32
                For i = 0 To Me.MdePositionen.Count - 1
                    mdePos = Me.MdePositionen.Item(i)
                    For j = 0 To mdePos.MdePosReferenzen.Count - 1
                        mdePosRef = mdePos.MdePosReferenzen.Item(j)
                        If mdePosRef.ReferenzBelPosId > 0 Then
                            If MdeBasicFunctions.MdeSollbelegPosExist(_man, mdePosRef.ReferenzBelPosId, 0, mdePosRef.ReferenzTyp, True, String.Empty, command.ToString) Then
                                sollBelegExist = True
                            End If
                        End If
                        mdePosRef = Nothing
                        If sollBelegExist Then Exit For
                    Next j
                    mdePos = Nothing
                    If sollBelegExist Then Exit For
                Next i
            End If

            ' Returning here leaves the cache at Nothing.
            If Not sollBelegExist Then Return Nothing


            ' Der Sollbeleg muss gefunden werden, wenn ein Key und ein Sollbeleg im Command existiert !!!
            ' Es hat sich kein Sollbeleg über den Key gefunden

            Dim sSQL As New Text.StringBuilder
            Dim sWhere As New Text.StringBuilder

            sSQL.Append("SELECT TOP 1 abaMdeBelege.* FROM abaMdeBelege")

            ' @Mandant, @ReferenzTyp, @ReferenzBelID, @MachineID and @MdeBelID are bound as
            ' parameters below; the class filter is embedded as text.
            sWhere.Append("(abaMdeBelege.Mandant = @Mandant)")
            sWhere.Append("  AND (abaMdeBelege.IstSollbeleg = -1)")

            If command.Length > 0 Then
                sWhere.AppendFormat("  AND ({0})", command.ToString)
            End If


            Dim sBelegkopf As New Text.StringBuilder
            Dim sBelegPosRef As New Text.StringBuilder
            Dim sBelegPos As New Text.StringBuilder

            ' Header match: an empty ReferenzTyp requires an empty stored type and the same
            ' ReferenzBelID.
            If String.IsNullOrEmpty(Me.ReferenzTyp) Then
                sBelegkopf.Append("(ISNULL(abaMdeBelege.ReferenzTyp, '') = '')")
                sBelegkopf.Append(" AND (abaMdeBelege.ReferenzBelID = @ReferenzBelID)")
            Else
                If referenzExist Then
                    sBelegkopf.Append("((abaMdeBelege.ReferenzTyp = @ReferenzTyp) AND ((abaMdeBelege.ReferenzBelID = @ReferenzBelID) OR (abaMdeBelege.ReferenzBelID = -1)))")
                Else
                    sBelegkopf.Append("((abaMdeBelege.ReferenzTyp = @ReferenzTyp) AND (abaMdeBelege.ReferenzBelID = @ReferenzBelID))")
                End If

            End If

            ' Alternative match through any position reference of the Soll row that carries the
            ' same reference.
            sBelegPosRef.Append(" EXISTS(")
            sBelegPosRef.Append(" SELECT 1 FROM abaMdeBelegePositionenReferenz")
            sBelegPosRef.Append(" WHERE (abaMdeBelegePositionenReferenz.Mandant = abaMdeBelege.Mandant) AND (abaMdeBelegePositionenReferenz.MachineID = abaMdeBelege.MachineID)")
            sBelegPosRef.Append(" AND (abaMdeBelegePositionenReferenz.SessionID = abaMdeBelege.SessionID) AND (abaMdeBelegePositionenReferenz.MdeBelID = abaMdeBelege.MdeBelID)")

            If String.IsNullOrEmpty(Me.ReferenzTyp) Then
                sBelegPosRef.Append(" AND (abaMdeBelegePositionenReferenz.ReferenzBelID = @ReferenzBelID)")
            Else
                sBelegPosRef.Append(" AND ((ISNULL(abaMdeBelegePositionenReferenz.ReferenzTyp, '') = @ReferenzTyp) AND (abaMdeBelegePositionenReferenz.ReferenzBelID = @ReferenzBelID))")
            End If
            sBelegPosRef.Append(" )")

            ' Required in both cases: the Soll row must hold a position whose MdeBelPosID appears
            ' as SollbelegBelPosId among this document's positions, matched by client, machine and
            ' id without the session.
            sBelegPos.Append(" EXISTS(")
            sBelegPos.Append(" SELECT 1 FROM abaMdeBelegePositionen")
            sBelegPos.Append(" WHERE (abaMdeBelegePositionen.Mandant = abaMdeBelege.Mandant) AND (abaMdeBelegePositionen.MachineID = abaMdeBelege.MachineID)")
            sBelegPos.Append(" AND (abaMdeBelegePositionen.SessionID = abaMdeBelege.SessionID) AND (abaMdeBelegePositionen.MdeBelID = abaMdeBelege.MdeBelID)")

            sBelegPos.Append(" AND (abaMdeBelegePositionen.MdeBelPosID IN (")
            sBelegPos.Append("  SELECT mbp.SollbelegBelPosId FROM abaMdeBelegePositionen mbp")
            sBelegPos.Append("  WHERE mbp.Mandant = @Mandant")
            sBelegPos.Append("  AND mbp.MachineID = @MachineID")
            sBelegPos.Append("  AND mbp.MdeBelID = @MdeBelID")
            sBelegPos.Append("  ))")
            sBelegPos.Append(" )")

            sSQL.AppendFormat(" WHERE {0}", sWhere.ToString)
            ' Final shape: base filter AND (header match OR position-reference match) AND position
            ' link.
            sSQL.AppendFormat(" AND (({0}) OR ({1}))", sBelegkopf.ToString, sBelegPosRef.ToString)
            sSQL.AppendFormat(" AND ({0})", sBelegPos.ToString)
            cmd = _man.MainDevice.GenericConnection.CreateSqlStringCommand(sSQL.ToString, True)
            cmd.AppendInParameter("Mandant", GetType(Int16), _man.Id)
            cmd.AppendInParameter("ReferenzTyp", GetType(String), Me.ReferenzTyp)
            cmd.AppendInParameter("ReferenzBelID", GetType(Integer), Me.ReferenzBelId)
            cmd.AppendInParameter("MachineID", GetType(String), Me.MachineID)
            cmd.AppendInParameter("MdeBelID", GetType(Integer), Me.MdeBelID)
            Using rsMdeBelegSoll As Renlarex.OfficeLine.Data.IGenericReader = _man.MainDevice.GenericConnection.ExecuteReader(cmd.DynamicSql)
                If rsMdeBelegSoll.Read Then
                    sollBeleg = New MdeBeleg
                    sollBeleg.Initialize(_man, _belegjahr)
                    If sollBeleg.Load(rsMdeBelegSoll.GetString("MachineID"), rsMdeBelegSoll.GetInt32("SessionID"), rsMdeBelegSoll.GetInt64("MdeBelID"), MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, 0) Then
                        _mdeSollbeleg = sollBeleg
                    Else
                        sollBeleg.Dispose()
                    End If
                End If
                rsMdeBelegSoll.Close()
            End Using
            ' Only the local variable is released; the loaded document stays referenced by the
            ' cache.
            sollBeleg = Nothing

            Return _mdeSollbeleg

        Catch ex As Exception
            LogError(ex, Me.Errors)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first entry of MdePositionenAll whose Stueckliste holds exactly this object, or
    ''' Nothing for top-level and unknown positions; exceptions pass to the caller unchanged.
    ''' </summary>
    Public Function GetStuecklistenParentForItem(ByVal mdePosSt As MdeBelegPosition) As MdeBelegPosition
        Try

            For Each mdePos As MdeBelegPosition In Me.MdePositionenAll
                For Each posSt As MdeBelegPosition In mdePos.Stueckliste
                    If posSt Is mdePosSt Then
                        Return mdePos
                    End If
                Next
            Next
            Return Nothing
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sets the key read by MdeSollbeleg; the MdeSollbeleg cache is not reset, so a call after the
    ''' first MdeSollbeleg read does not change its result until Clear.
    ''' </summary>
    Public Sub SetSollbelegReferenz(ByVal machineID As String, ByVal sessionId As Int32, ByVal mdeBelID As Int64)
        ReferenzMachineID = machineID
        ReferenzSessionId = sessionId
        ReferenzMdeBelID = mdeBelID
    End Sub

    ''' <summary>
    ''' Creates a reference row for stored positions whose base quantity differs from the sum of
    ''' their references, so a position without references gets one covering its whole quantity.
    ''' Works directly on the database rather than on loaded objects, and returns False after a
    ''' logged exception.
    ''' </summary>
    Private Function MdeBelegMakePositionsreferenzen(ByVal machineID As String, ByVal sessionId As Int32, ByVal mdeBelID As Int64) As Boolean
        Dim cmdText As String
        Dim rowCount As Int32
        Dim i As Int32
        Dim rsBelegPosition As Renlarex.OfficeLine.Data.IGenericRecordset = Nothing
        Dim rsBelegPositionReferenz As Renlarex.OfficeLine.Data.IGenericRecordset = Nothing
        Dim inserted As Boolean = False
        Dim isupdateable As Boolean
        Dim mdeMengeBasisSum As Decimal
        Dim mdeMengeSum As Decimal
        Dim mdeBelPosId As Int32
        Dim mdeMenge As Decimal
        Dim mdeMengeBasis As Decimal
        Dim mengenart As Renlarex.OfficeLine.Engine.ArtikelMengenart
        Dim iMenge1Menge2 As Decimal
        Dim iMenge1 As Decimal
        Dim iMenge2 As Decimal
        Dim iNachKomma1 As Short
        Dim iNachKomma2 As Short
        Dim iRundung As Short

        Try

            cmdText = "SELECT MdeBelPosID, Menge, MengeBasis, MengeArt"
            cmdText = cmdText & " FROM abaMdeBelegePositionen WITH(ReadUncommitted)"
            cmdText = cmdText & " WHERE (Mandant = " & CType(_man, Renlarex.OfficeLine.Engine.MandantBase).Id & ")"
            cmdText = cmdText & " AND (MachineID = " & SqlStrings.ToSqlString(machineID) & ")"
            cmdText = cmdText & " AND (SessionId = " & sessionId & ")"
            cmdText = cmdText & " AND (MdeBelID = " & mdeBelID & ")"
            ' ISNULL turns a missing reference sum into 0, so positions without references are
            ' selected whenever their MengeBasis is not 0.
            cmdText = cmdText & " AND MengeBasis <> ISNULL((SELECT SUM(MengeBasis) FROM abaMdeBelegePositionenReferenz bpr"
            cmdText = cmdText & "                           WHERE bpr.Mandant = abaMdeBelegePositionen.Mandant"
            cmdText = cmdText & " 		                   AND bpr.MachineID = abaMdeBelegePositionen.MachineID"
            cmdText = cmdText & " 		                   AND bpr.MdeBelID = abaMdeBelegePositionen.MdeBelID"
            cmdText = cmdText & " 					       AND bpr.SessionID = abaMdeBelegePositionen.SessionID"
            cmdText = cmdText & " 		                   AND bpr.MdeBelPosID = abaMdeBelegePositionen.MdeBelPosID), 0)"

            rsBelegPosition = _man.MainDevice.GenericConnection.OpenRecordset(cmdText, False)

            If Not (rsBelegPosition.BOF Or rsBelegPosition.EOF) Then
                ' MoveLast and MoveFirst make RecordCount available for sizing the meter.
                rsBelegPosition.MoveLast()
                rowCount = rsBelegPosition.RecordCount
                rsBelegPosition.MoveFirst()
                RaiseEvent MeterInit(Me, New Renlarex.OfficeLine.Engine.TaskMeterInitEventArgs("MDE-Positionsreferenzen erzeugen...", rowCount))
            End If

            While Not (rsBelegPosition.BOF Or rsBelegPosition.EOF)

                mdeBelPosId = ConversionHelper.ToInt32(rsBelegPosition.Item("MdeBelPosID"))

                'anhand der Positionsmenge und abhänging der Mengenart wird die BasisMenge berechnet
                mdeMenge = ConversionHelper.ToDecimal(rsBelegPosition.Item("Menge"))
                mdeMengeBasis = ConversionHelper.ToDecimal(rsBelegPosition.Item("MengeBasis"))
                mengenart = CType(rsBelegPosition.GetInt16("MengeArt"), Renlarex.OfficeLine.Engine.ArtikelMengenart)

                ' Fills the missing side of the quantity pair from the other by Mengenart:
                ' Einzelmenge copies the value, the packaging kinds call ArtikelMengen.Transform,
                ' with False when deriving Menge from MengeBasis and True for the reverse.
                If mdeMenge = 0 And mdeMengeBasis <> 0 Then

                    If mengenart = Renlarex.OfficeLine.Engine.ArtikelMengenart.Einzelmenge Then
                        mdeMenge = mdeMengeBasis
                    ElseIf mengenart = Renlarex.OfficeLine.Engine.ArtikelMengenart.Verpackungsmenge Then
                        mdeMenge = Renlarex.OfficeLine.Shared.ArtikelMengen.Transform(mdeMengeBasis, iMenge1, False, iNachKomma1)
                    ElseIf mengenart = Renlarex.OfficeLine.Engine.ArtikelMengenart.Einzelverpackung Then
                        mdeMenge = Renlarex.OfficeLine.Shared.ArtikelMengen.Transform(mdeMengeBasis, iMenge2, False, iNachKomma1)
                    ElseIf mengenart = Renlarex.OfficeLine.Engine.ArtikelMengenart.Doppelverpackung Then
                        mdeMenge = Renlarex.OfficeLine.Shared.ArtikelMengen.Transform(mdeMengeBasis, iMenge2 * iMenge1, False, iNachKomma1)
                    End If

                ElseIf mdeMengeBasis = 0 And mdeMenge <> 0 Then

                    If mengenart = Renlarex.OfficeLine.Engine.ArtikelMengenart.Einzelmenge Then
                        mdeMengeBasis = mdeMenge
                    ElseIf mengenart = Renlarex.OfficeLine.Engine.ArtikelMengenart.Verpackungsmenge Then
                        mdeMengeBasis = Renlarex.OfficeLine.Shared.ArtikelMengen.Transform(mdeMenge, iMenge1, True, iNachKomma1)
                    ElseIf mengenart = Renlarex.OfficeLine.Engine.ArtikelMengenart.Einzelverpackung Then
                        mdeMengeBasis = Renlarex.OfficeLine.Shared.ArtikelMengen.Transform(mdeMenge, iMenge2, True, iNachKomma1)
                    ElseIf mengenart = Renlarex.OfficeLine.Engine.ArtikelMengenart.Doppelverpackung Then
                        mdeMengeBasis = Renlarex.OfficeLine.Shared.ArtikelMengen.Transform(mdeMenge, iMenge2 * iMenge1, True, iNachKomma1)
                    End If

                End If

                mdeMengeSum = 0
                mdeMengeBasisSum = 0

                ' Summe der Referenzmenge der Position ermitteln
                cmdText = "SELECT Sum(Menge) AS MengeSum, Sum(MengeBasis) AS MengeBasisSum"
                cmdText = cmdText & " FROM abaMdeBelegePositionenReferenz WITH(ReadUncommitted)"
                cmdText = cmdText & " WHERE (Mandant = " & CType(_man, Renlarex.OfficeLine.Engine.MandantBase).Id & ")"
                cmdText = cmdText & " AND (MachineID = " & SqlStrings.ToSqlString(machineID) & ")"
                cmdText = cmdText & " AND (SessionId = " & sessionId & ")"
                cmdText = cmdText & " AND (MdeBelID = " & mdeBelID & ")"
                cmdText = cmdText & " AND (MdeBelPosId = " & mdeBelPosId & ")"

                rsBelegPositionReferenz = _man.MainDevice.GenericConnection.OpenRecordset(cmdText)

                If Not (rsBelegPositionReferenz.BOF Or rsBelegPositionReferenz.EOF) Then
                    mdeMengeSum = ConversionHelper.ToDecimal(rsBelegPositionReferenz.Item("MengeSum"))
                    mdeMengeBasisSum = ConversionHelper.ToDecimal(rsBelegPositionReferenz.Item("MengeBasisSum"))
                End If

                rsBelegPositionReferenz.Close()
                rsBelegPositionReferenz.Dispose()

                ' Sind Mengen ungleich, wird ein Positionsreferenzdatensatz in der Differenz angelegt/beziehungsweise angepasst
                If mdeMenge <> mdeMengeSum Or mdeMengeBasis <> mdeMengeBasisSum Then

                    inserted = False

                    cmdText = "SELECT * FROM abaMdeBelegePositionenReferenz WITH(ReadUncommitted)"
                    cmdText = cmdText & " WHERE (Mandant = " & CType(_man, Renlarex.OfficeLine.Engine.MandantBase).Id & ")"
                    cmdText = cmdText & " AND (MachineID = " & SqlStrings.ToSqlString(machineID) & ")"
                    cmdText = cmdText & " AND (SessionId = " & sessionId & ")"
                    cmdText = cmdText & " AND (MdeBelID = " & mdeBelID & ")"
                    cmdText = cmdText & " AND (MdeBelPosId = " & mdeBelPosId & ")"

                    rsBelegPositionReferenz = _man.MainDevice.GenericConnection.OpenRecordset(cmdText, False)

                    ' A new row is added only when the position has no reference row at all;
                    ' positions that already have some but a different sum are left unchanged.
                    If rsBelegPositionReferenz.BOF Or rsBelegPositionReferenz.EOF Then
                        inserted = True
                        rsBelegPositionReferenz.AddNew()

                        rsBelegPositionReferenz.Item("Mandant") = CType(_man, Renlarex.OfficeLine.Engine.MandantBase).Id
                        rsBelegPositionReferenz.Item("MachineID") = machineID
                        rsBelegPositionReferenz.Item("sessionId") = sessionId
                        rsBelegPositionReferenz.Item("MdeBelID") = mdeBelID
                        rsBelegPositionReferenz.Item("MdeBelPosID") = mdeBelPosId
                        rsBelegPositionReferenz.Item("ReferenzBelPosID") = 0
                    End If

                    If inserted Then
                        ' The difference is added to the new row's current values.
                        rsBelegPositionReferenz.Item("Menge") = rsBelegPositionReferenz.GetDecimal("Menge") + (mdeMenge - mdeMengeSum)
                        rsBelegPositionReferenz.Item("MengeBasis") = rsBelegPositionReferenz.GetDecimal("MengeBasis") + (mdeMengeBasis - mdeMengeBasisSum)
                        rsBelegPositionReferenz.Update()
                    End If

                    rsBelegPositionReferenz.Close()
                    rsBelegPositionReferenz.Dispose()

                End If

                RaiseEvent MeterUpdate(Me, New Renlarex.OfficeLine.Engine.TaskMeterUpdateEventArgs)
                rsBelegPosition.MoveNext()
            End While

            rsBelegPosition.Close()
            rsBelegPosition.Dispose()

            RaiseEvent MeterRemove(Me, New EventArgs)

            Return True

        Catch ex As Exception

            ' Recordsets are closed only if still open, then disposed; the result stays at the
            ' default False.
            If Not rsBelegPosition Is Nothing Then
                If rsBelegPosition.State = Renlarex.OfficeLine.Data.GenericRecordsetState.GenericRecordsetOpen Then
                    rsBelegPosition.Close()
                End If
                rsBelegPosition.Dispose()
            End If
            If Not rsBelegPositionReferenz Is Nothing Then
                If rsBelegPositionReferenz.State = Renlarex.OfficeLine.Data.GenericRecordsetState.GenericRecordsetOpen Then
                    rsBelegPositionReferenz.Close()
                End If
                rsBelegPositionReferenz.Dispose()
            End If
            LogError(ex, Me.Errors)
        End Try
    End Function

    ''' <summary>
    ''' Rejects an account whose first character is the creditor identifier in a VK document (vk
    ''' True) or the debtor identifier otherwise, adding error 5408. An empty kto makes Substring
    ''' throw, which is logged and returns False.
    ''' </summary>
    Private Function MdeBelegCheckKontokorrentTyp(ByVal kto As String, ByVal vk As Boolean) As Boolean
        Try
            If vk Then
                If kto.Substring(0, 1) = MdeEnum.MDE_KONTOART_IDENT_KREDITOR_OL(_man) Then
                    Me.Errors.AppendError(5408, My.Resources.errKreditorInVkBeleg)
                    Return False
                End If
            Else
                If kto.Substring(0, 1) = MdeEnum.MDE_KONTOART_IDENT_DEBITOR_OL(_man) Then
                    Me.Errors.AppendError(5408, My.Resources.errDebitorInEkBeleg)
                    Return False
                End If
            End If
            Return True

        Catch ex As Exception
            LogError(ex, Me.Errors)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' The document is a Sammelbeleg as soon as one top-level position reference has a non-zero
    ''' ReferenzBelId different from the header's. Example: header 500 with references 500, 0 and
    ''' 500 gives False; one reference 501 gives True; with header 0 any non-zero reference gives
    ''' True. anzRefId only takes 0 or 2 and ends both loops once set.
    ''' </summary>
    Private Sub RecalcIstSammelbeleg()
        Dim refId As Integer = Me.ReferenzBelId
        Dim anzRefId As Integer = 0
        For Each mdePos As MdeBelegPosition In Me.MdePositionen
            If anzRefId >= 2 Then Exit For
            For Each mdePosRef As MdePositionReferenz In mdePos.MdePosReferenzen
                'Positionsreferenzen werden für den Beleg null-genormt
                If mdePosRef.ReferenzBelId = 0 Then Continue For
                If Not mdePosRef.ReferenzBelId = refId Then
                    anzRefId = 2
                    Exit For
                End If
            Next
        Next
        _istSammelbeleg = (anzRefId >= 2)
    End Sub

#End Region 'public methods

#Region "private methods"

    ''' <summary>
    ''' Releases what the document holds: the relay handlers first, so the type-level provider
    ''' events stop referencing this instance, then positions, user fields, linked documents,
    ''' properties, lock and errors. A repeated call finds the fields already Nothing, and removing
    ''' a handler that is not attached does nothing.
    ''' </summary>
    Private Sub DisposeObjects()
        RemoveHandler MdeBelegDataProvider.MeterInit, AddressOf OnMeterInit
        RemoveHandler MdeBelegDataProvider.MeterUpdate, AddressOf OnMeterUpdate
        RemoveHandler MdeBelegDataProvider.MeterRemove, AddressOf OnMeterRemove
        RemoveHandler MdeBelegDataProvider.StatusSet, AddressOf OnStatusSet
        RemoveHandler MdeBelegDataProvider.StatusReset, AddressOf OnStatusReset

        RemoveHandler MdeBelegPositionDataProvider.MeterInit, AddressOf OnMeterInit
        RemoveHandler MdeBelegPositionDataProvider.MeterUpdate, AddressOf OnMeterUpdate
        RemoveHandler MdeBelegPositionDataProvider.MeterRemove, AddressOf OnMeterRemove
        RemoveHandler MdeBelegPositionDataProvider.StatusSet, AddressOf OnStatusSet
        RemoveHandler MdeBelegPositionDataProvider.StatusReset, AddressOf OnStatusReset

        _man = Nothing

        If Not _mdePositionenAll Is Nothing Then
            ' Only top-level positions are disposed one by one; the flat list is cleared
            ' afterwards.
            For Each mdeBelP As MdeBelegPosition In Me.MdePositionen
                mdeBelP.Dispose()
            Next
            _mdePositionenAll.Clear()
            _mdePositionenAll = Nothing
        End If

        If Not _mcolUserProperties Is Nothing Then
            _mcolUserProperties.Clear()
            _mcolUserProperties = Nothing
        End If

        If Not _ladungstraegerContainer Is Nothing Then
            _ladungstraegerContainer = Nothing
        End If

        ' Linked master and Soll documents are disposed together with this one.
        If Not _mdeMasterbeleg Is Nothing Then
            _mdeMasterbeleg.Dispose()
            _mdeMasterbeleg = Nothing
        End If

        If Not _mdeSollbeleg Is Nothing Then
            _mdeSollbeleg.Dispose()
            _mdeSollbeleg = Nothing
        End If

        If Not _eigenschaften Is Nothing Then
            _eigenschaften.Dispose()
            _eigenschaften = Nothing
        End If

        If Not _semaphore Is Nothing Then
            _semaphore.Dispose()
            _semaphore = Nothing
        End If

        If Not _errors Is Nothing Then
            _errors.Clear()
            _errors = Nothing
        End If
    End Sub

#End Region 'private methods

#Region "IDisposable Member"

    ''' <summary>
    ''' disposing False does nothing, and this class declares no finalizer.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            DisposeObjects()
        End If
    End Sub

    ''' <summary>
    ''' Disposes managed state through Dispose(True) and tells the GC not to finalize this instance.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region 'IDisposable Member

End Class
