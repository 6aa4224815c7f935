' Manages pallets for one Mandant. It looks pallets up in a cache (_palettenStamm) under a
' multi-user semaphore that is taken on first lookup, records tracking events in a queue, and
' writes both in one database transaction in Execute. For printing, PreparePrint finds the pallet
' and fills its customer or supplier data from a document, a customer account or a production
' order, then runs GARRITIX hooks. It builds a list of single-label PrintConfig entries based on
' how many positions carry quantity, and saves each label under the shared job id with a rising
' sub id. Construct first and then call Initialize, because the cache, the tracking queue and the
' collections only exist after Initialize.
Imports belnetor.OfficeLine.Integration
Imports Renlarex.OfficeLine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Basic
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Integration.abaEnum
Imports belnetor.OfficeLine.Integration.Print
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports belnetor.OfficeLine.Wawi.RENROZO.Chargen.GARRITIX
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.Core.Tools.ConversionHelper

''' <summary>
''' Derived classes customise the overridable members: Initialize, GetPalette, GetPalettePos,
''' GetNewPalette, Execute, RemovePaletteFromVater, the behaviour stack and the collection
''' PreparePrint.
''' </summary>
Public MustInherit Class PalettenManagerBase
    Implements IDisposable
    Implements IPalettenManagerBase

    Protected _man As Engine.Mandant
    ''' <summary>
    ''' Can be Nothing, because Initialize may pass Nothing. The Errors getter then creates an empty
    ''' ApplicationStateInfo on first access.
    ''' </summary>
    Private _errors As ApplicationStateInfo
    Private _silentMode As Boolean = True
    ''' <summary>
    ''' Stays Nothing until Initialize runs, so GetNewPalette, RemovePaletteFromVater and Execute
    ''' need Initialize first.
    ''' </summary>
    Private _trackingQueue As TrackingQueue
    Private _palettenQuell As PalettenCollection
    Private _palettenZiel As PalettenCollection
    Private _palettenPrint As PalettenCollection
    ''' <summary>
    ''' Holds one PaletteDruck for each label saved by preparePrintSave. Entries are keyed by their
    ''' ToString value, and a second entry with the same key is skipped.
    ''' </summary>
    Private _paletteDruckCollection As PaletteDruckCollection
    Private _druckModus As DruckModusBerichte
    Private _properties As ParameterBag
    ''' <summary>
    ''' Taken lazily by GetPaletteStamm or GetPalettePosStamm. It is released by Execute after
    ''' saving and by Dispose, and it is taken again on the next lookup after that.
    ''' </summary>
    Protected Friend _semaphore As Renlarex.Core.MultiUser.Semaphore = Nothing
    ''' <summary>
    ''' Cache of pallets that were loaded or newly created. Execute saves it and then empties it, so
    ''' later lookups read from the database again.
    ''' </summary>
    Protected Friend _palettenStamm As PalettenCollection
    ''' <summary>
    ''' Fetched once per instance in the constructor. Every label saved by this manager uses this id
    ''' together with a different sub id.
    ''' </summary>
    Private _palettenPrintJobId As Integer
    ''' <summary>
    ''' Counter for sub ids. It starts at 0, so the first label gets sub id 1. Nothing in this class
    ''' resets it.
    ''' </summary>
    Private _palettenPrintJobIdSub As Integer
    Protected _behaviourConfig As BehaviorConfiguration
    ''' <summary>
    ''' Holds earlier configurations while PushBehaviourConfig has replaced _behaviourConfig.
    ''' PopBehaviourConfig restores them in reverse order.
    ''' </summary>
    Protected _behaviourConfigStack As Stack(Of BehaviorConfiguration)

#Region " Ctor Dtor Dispose "

    Public Sub New(mandant As Engine.Mandant,
                   behaviourConfiguration As BehaviorConfiguration,
                   silentMode As Boolean)
        _man = mandant
        _silentMode = silentMode
        _behaviourConfig = behaviourConfiguration
        _behaviourConfigStack = New Stack(Of BehaviorConfiguration)
        ' The report print mode is read once here. PreparePrint later compares it with
        ' DruckModusBerichte.Designer to decide whether report names are remapped.
        _druckModus = CInt(_man.PropertyManager.GetValue(ParameterId.abaBasisDruckmodusBerichte))
        _palettenPrintJobId = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.GetPalettenTan(_man, "abaPalettenPrint", 1)
        _paletteDruckCollection = New PaletteDruckCollection
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean = False ' So ermitteln Sie überflüssige Aufrufe

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Releases the semaphore on every Dispose, so a manager that only looked pallets up and
        ' never ran Execute still returns it.
        DisposeSemaphore(_semaphore)
        GC.SuppressFinalize(Me)
    End Sub


#End Region

#End Region

#Region " Eigenschaften "

    Property Errors As ApplicationStateInfo
        Get
            If _errors Is Nothing Then
                _errors = New ApplicationStateInfo()
            End If
            Return _errors
        End Get
        Set(value As ApplicationStateInfo)
            ' Before the swap, messages already gathered in the old object are copied into the new
            ' one. For example, two errors logged earlier are still present after assigning a new
            ' ApplicationStateInfo.
            If _errors IsNot Nothing Then _errors.CopyTo(value)
            _errors = value
        End Set
    End Property

    Public Property SilentMode As Boolean Implements IPalettenManagerBase.SilentMode
        Get
            Return _silentMode
        End Get
        Set(value As Boolean)
            ' Assigning the current value is a no-op.
            If Equals(value, _silentMode) Then Return
            _silentMode = value
        End Set
    End Property

    Public Property PalettenDruckJobId() As Integer
        Get
            Return _palettenPrintJobId
        End Get
        Friend Set(value As Integer)
            _palettenPrintJobId = value
        End Set
    End Property

    ReadOnly Property PaletteDruckCollection() As PaletteDruckCollection
        Get
            ' Recreated on demand if it is ever Nothing, so callers never receive Nothing.
            If _paletteDruckCollection Is Nothing Then _paletteDruckCollection = New PaletteDruckCollection
            Return _paletteDruckCollection
        End Get
    End Property

    Protected ReadOnly Property TrackingQueue As TrackingQueue
        Get
            Return _trackingQueue
        End Get
    End Property

    ReadOnly Property BehaviorConfig As BehaviorConfiguration
        Get
            Return _behaviourConfig
        End Get
    End Property

    ReadOnly Property PalettenQuell As PalettenCollection
        Get
            Return _palettenQuell
        End Get
    End Property

    ReadOnly Property PalettenZiel As PalettenCollection
        Get
            Return _palettenZiel
        End Get
    End Property

    ReadOnly Property PalettenPrint As PalettenCollection
        Get
            Return _palettenPrint
        End Get
    End Property

    ReadOnly Property Druckmodus As DruckModusBerichte
        Get
            Return _druckModus
        End Get
    End Property

    Public ReadOnly Property Properties As ParameterBag
        Get
            ' Created empty on first access.
            If _properties Is Nothing Then _properties = New ParameterBag
            Return _properties
        End Get
    End Property
#End Region

#Region " Message "

    Public Event MessageBox As EventHandler(Of Renlarex.OfficeLine.Wawi.Basic.MessageBoxEventArgs)
    Public Event Progress As EventHandler(Of belnetor.OfficeLine.Integration.ProgressEventArgs)

    Protected Overridable Sub OnMessageBox(e As Renlarex.OfficeLine.Wawi.Basic.MessageBoxEventArgs)
        RaiseEvent MessageBox(Me, e)
    End Sub

    Protected Overridable Sub OnProgress(e As belnetor.OfficeLine.Integration.ProgressEventArgs)
        RaiseEvent Progress(Me, e)
    End Sub

    ''' <summary>
    ''' Forwards progress from the shared data providers as this manager's own event. Execute
    ''' attaches it and removes it again.
    ''' </summary>
    Private Sub OnExternalProgress(sender As Object, e As belnetor.OfficeLine.Integration.ProgressEventArgs)
        Me.OnProgress(e)
    End Sub

    ''' <summary>
    ''' Forwards message boxes from other sources as this manager's own MessageBox event.
    ''' </summary>
    Private Sub OnExternalMessageBox(sender As Object, e As Renlarex.OfficeLine.Wawi.Basic.MessageBoxEventArgs)
        Me.OnMessageBox(e)
    End Sub

    ''' <summary>
    ''' Methode zur Handhabung der Message Events.
    ''' Per Default werden alle Message Events immer gehandhabt.
    ''' Kann in abgeleiteten Klassen überschrieben werden.
    ''' </summary>
    ''' <param name="sender">Verweis auf das Objekt, das das Event aufgerufen hat.</param>
    ''' <param name="e">Detailierte Informationen zur Eigenschaft _
    ''' <see cref="MessageBoxEventArgs.Handled">Handled</see> und _
    ''' <see cref="MessageBoxEventArgs.Result">Result</see>.</param>
    Public Overridable Sub Message_MessageBox(sender As Object, e As Renlarex.OfficeLine.Wawi.Basic.MessageBoxEventArgs)
        belnetor.OfficeLine.Integration.BasicFunctions.Message_MessageBox(sender, e)
    End Sub

#End Region

#Region " Methoden "

    Public Function GetNextDruckIdSubID() As Integer
        ' Increments before returning, so consecutive calls yield 1, 2, 3 and so on.
        ' preparePrintSave draws one number per saved label.
        _palettenPrintJobIdSub += 1
        Return _palettenPrintJobIdSub
    End Function

    Public Function GetPaletteStamm(versandeinheit As String, belegjahr As Short) As Palette
        ' The semaphore is taken before the cache is read. Later calls reuse the same semaphore
        ' until Execute or Dispose releases it.
        If _semaphore Is Nothing Then _semaphore = MultiUserHelper.AquirePalManagerSema(_man)

        If _palettenStamm.Contains(PalettenCollectionBase.PalettenKey(versandeinheit, belegjahr)) Then
            Return _palettenStamm(PalettenCollectionBase.PalettenKey(versandeinheit, belegjahr))
        Else
            ' On a cache miss, the provider result is returned as is and may be Nothing. The cache
            ' collection is handed to the provider.
            Dim newPalette = PalettenDataProvider.GetPalette(_man, _palettenStamm, versandeinheit, belegjahr)
            Return newPalette
        End If
    End Function

    Public Function GetPalettePosStamm(versandeinheit As String, belegjahr As Short, stId As Integer) As PalettePosition
        ' Redundant with the acquire inside GetPaletteStamm, but it ensures the semaphore is taken
        ' before any position lookup.
        If _semaphore Is Nothing Then _semaphore = MultiUserHelper.AquirePalManagerSema(_man)

        Dim pal = GetPaletteStamm(versandeinheit, belegjahr)
        If pal Is Nothing Then Return Nothing

        ' Position keys combine Versandeinheit, Belegjahr and StId with colons. For example,
        ' "A100:23:17" is for Versandeinheit A100, Belegjahr 23 and StId 17.
        If pal.Positionen.Contains(String.Format("{0}:{1}:{2}", versandeinheit, belegjahr, stId)) Then
            Return pal.Positionen.Item(String.Format("{0}:{1}:{2}", versandeinheit, belegjahr, stId))
        Else
            Return Nothing
        End If
    End Function
    Public Overridable Sub Initialize(man As Engine.Mandant, errors As ApplicationStateInfo, silentMode As Boolean)
        ' A missing Mandant is rejected. A missing errors object is allowed, because the Errors
        ' getter replaces it.
        If man Is Nothing Then Throw New ArgumentNullException("Mandant")
        _man = man
        _errors = errors
        _trackingQueue = New TrackingQueue

        _palettenQuell = New PalettenCollection(_man, Nothing, Nothing)
        _palettenZiel = New PalettenCollection(_man, Nothing, Nothing)
        ' Reading Me.Errors rather than _errors forces the error object to exist. The cache, the
        ' print collection and the manager then share it, while the source and target collections
        ' get Nothing.
        _palettenStamm = New PalettenCollection(_man, Nothing, Me.Errors)
        _palettenPrint = New PalettenCollection(_man, Nothing, Me.Errors)
        _silentMode = silentMode
    End Sub
    Public Overridable Sub Initialize(man As Engine.Mandant, errors As ApplicationStateInfo, verursacherTyp As TrackingEventType, verursacherTypDetaliert As String, verursacherId As Long, machineId As String, silentMode As Boolean)
        ' Calls the base Initialize first, because that is where _trackingQueue is created.
        ' Setting its properties before that would fail on Nothing.
        Me.Initialize(man, errors, silentMode)
        _trackingQueue.VerursacherTyp = verursacherTyp
        _trackingQueue.VerursacherTypDetaliert = verursacherTypDetaliert
        _trackingQueue.VerursacherId = verursacherId
        _trackingQueue.MachineId = machineId
    End Sub

    ''' <summary>
    ''' Default Methode zum Laden einer Palette anhand der Lieferscheinnummer im Stammverzeichnis.
    ''' </summary>
    ''' <param name="Versandeinheit">Versandeinheit</param>
    ''' <param name="Belegjahr">Jahr</param>
    ''' <returns>Palette</returns>
    Public Overridable Function GetPalette(versandeinheit As String, belegjahr As Short) As Palette
        ' PreparePrint and PreparePaletteKontodaten load through this overridable method, so an
        ' override changes where printing gets its pallet.
        Return GetPaletteStamm(versandeinheit, belegjahr)
    End Function


    ''' <summary>
    ''' Default Methode zum Laden einer Palettenposition.
    ''' </summary>
    ''' <param name="versandeinheit">Versandeinheit</param>
    ''' <param name="belegjahr">Jahr</param>
    ''' <param name="stId">StId</param>
    ''' <returns>Palettenposition</returns>
    Public Overridable Function GetPalettePos(versandeinheit As String, belegjahr As Short, stId As Integer) As PalettePosition
        ' Same lookup as GetPalettePosStamm. The semaphore is still taken by the call to
        ' GetPaletteStamm.
        Dim pal = GetPaletteStamm(versandeinheit, belegjahr)
        If pal Is Nothing Then Return Nothing

        If pal.Positionen.Contains(String.Format("{0}:{1}:{2}", versandeinheit, belegjahr, stId)) Then
            Return pal.Positionen.Item(String.Format("{0}:{1}:{2}", versandeinheit, belegjahr, stId))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Default Methode zum neue Laden einer Palettenposition.
    ''' </summary>
    ''' <returns>Palette</returns>
    Public Overridable Function GetNewPalette(versandeinheit As String, belegjahr As Short, machineNummer As Short) As Palette
        ' Unlike GetPaletteStamm, this builds the key with String.Format and does not take the
        ' semaphore itself.
        If _palettenStamm.Contains(String.Format("{0}:{1}", versandeinheit, belegjahr)) Then
            Return _palettenStamm.Item(String.Format("{0}:{1}", versandeinheit, belegjahr))
        Else
            ' A new pallet goes into the cache and gets a PalletteErstellt tracking event, so
            ' Execute writes both in the same transaction.
            Dim newPal = PalettenDataProvider.GetNewPalette(_man, versandeinheit, belegjahr, machineNummer)
            _palettenStamm.Add(newPal)
            Dim trackingEvent = New TrackingEvent(False)
            trackingEvent.Palette = newPal
            trackingEvent.EventType = TrackingEventType.PalletteErstellt
            _trackingQueue.enqueue(_man, trackingEvent)

            Return newPal
        End If
    End Function

    Public Overridable Sub PushBehaviourConfig(behConfig As BehaviorConfiguration)
        ' The current configuration is saved before it is replaced, so PopBehaviourConfig can
        ' restore it.
        _behaviourConfigStack.Push(_behaviourConfig)
        _behaviourConfig = behConfig
    End Sub

    Public Overridable Sub PopBehaviourConfig()
        ' Popping with an empty stack keeps the current configuration rather than throwing.
        If _behaviourConfigStack.Count = 0 Then Return
        _behaviourConfig = _behaviourConfigStack.Pop()
    End Sub

    Public Overridable Function Execute() As Boolean
        Try
            ' Nothing is written if errors were already recorded, for example by PreparePrint.
            If Me.Errors.NumberOfErrors > 0 Then Return False

            ' Pallets and tracking events are saved inside one transaction. Any exception rolls
            ' both back in the Catch block.
            _man.MainDevice.GenericConnection.BeginTransaction()

            AddHandler PalettenDataProvider.Progress, AddressOf Me.OnExternalProgress
            AddHandler TrackingQueueDataProvider.Progress, AddressOf Me.OnExternalProgress

            For Each p As Palette In _palettenStamm
                ' Pallets whose FreigabeStatus is still 0 get an initial status before being
                ' saved.
                If p.FreigabeStatus = 0 Then BasicFunctions.InitFreigabeStatus(p)
            Next

            ' Pallets are saved before the tracking queue.
            PalettenDataProvider.Save(_man, _palettenStamm)
            TrackingQueueDataProvider.Save(_man, _trackingQueue)

            ' The cache is emptied only after both saves succeed. After a rollback the cached
            ' pallets remain, so a retried Execute saves them again.
            _palettenStamm.Clear()

            ' The semaphore is released before the commit. The next cache lookup takes it again.
            DisposeSemaphore(_semaphore)
            _man.MainDevice.GenericConnection.CommitTransaction()
            Return True
        Catch ex As Exception
            _man.MainDevice.GenericConnection.RollbackTransaction()
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
            Return False
        Finally
            ' The Finally block also runs after the early Return False. RemoveHandler on a handler
            ' that was never added does nothing.
            RemoveHandler PalettenDataProvider.Progress, AddressOf Me.OnExternalProgress
            RemoveHandler TrackingQueueDataProvider.Progress, AddressOf Me.OnExternalProgress
        End Try
    End Function

    Public Overridable Sub RemovePaletteFromVater(pal As Palette)
        Dim p As Palette = GetPaletteStamm(pal.Versandeinheit, pal.Belegjahr)
        ' A pallet without a parent produces no events and no change.
        If p.VaterPalette Is Nothing Then Return
        ' Two PalletteAufgeloest events without stock effect are queued: one for the child naming
        ' its parent, and one for the parent naming the child.
        Dim trackingEvent = New TrackingEvent(False)
        trackingEvent.EventType = TrackingEventType.PalletteAufgeloest
        ' Clones are taken before VaterPalette is cleared, so each snapshot still shows the link
        ' that is being removed.
        trackingEvent.Palette = p.Clone(False)
        trackingEvent.LagerWirkung = PalettenEnum.PalLagerWirkung.Keine
        trackingEvent.EventTypDetaliert = String.Format("Vater: {0}", p.VaterPalette.ToString())
        Me.TrackingQueue.enqueue(_man, trackingEvent)

        trackingEvent = New TrackingEvent(False)
        trackingEvent.EventType = TrackingEventType.PalletteAufgeloest
        trackingEvent.Palette = p.VaterPalette.Clone(False)
        trackingEvent.LagerWirkung = PalettenEnum.PalLagerWirkung.Keine
        trackingEvent.EventTypDetaliert = String.Format("Kind: {0}", p.ToString())
        Me.TrackingQueue.enqueue(_man, trackingEvent)

        ' The link is cleared on the cached instance. The passed pal may be a different object, so
        ' it only receives the cached FreigabeStatus.
        p.VaterPalette = Nothing
        pal.FreigabeStatus = p.FreigabeStatus
    End Sub

    Public Function PreparePrint(versandeinheit As String, belegjahr As Short, belid As Integer, erfassungsart As Erfassungsart, bericht As String, drucker As String, anzahlEtiketten As Short, preview As Boolean) As Boolean
        Dim sprache = _man.PropertyManager.PropertiesAllUsers.Sprache
        Dim pal As Palette = Nothing
        Dim stammPal As Palette = GetPalette(versandeinheit, belegjahr)
        ' If belid is 0 or negative, the cached pallet is used. Otherwise the pallet is taken from
        ' the loaded document with its account data filled in.
        If belid <= 0 Then
            pal = stammPal
        Else
            ' sprache is passed ByRef, so a language found on the customer or the document
            ' replaces the all-users language.
            pal = PreparePaletteKontodaten(versandeinheit, belegjahr, belid, erfassungsart, sprache)
        End If
        If pal Is Nothing Then Return False

        Try
            Return PreparePrint(pal, belid, erfassungsart, bericht, drucker, anzahlEtiketten, preview, sprache)
        Catch ex As Exception
            ' Exceptions from the print preparation are logged into Errors, and the method returns
            ' False.
            belnetor.OfficeLine.Integration.BasicFunctions.LogError(ex, Errors)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Druckkonfiguration für die Druckerzeugung pflegen.
    ''' </summary>
    ''' <param name="palette">Palette</param>
    ''' <param name="belId">Belegnummer</param>
    ''' <param name="erfassungsart">Erfassungsart</param>
    ''' <param name="bericht">Berichtnname</param>
    ''' <param name="drucker">Druckername</param>
    ''' <param name="anzahlEtiketten">Anzahl an Etiketten</param>
    ''' <param name="preview">True, falls Preview angezeigt werden soll.</param>
    Public Function PreparePrint(palette As Palette, belId As Integer, erfassungsart As Erfassungsart,
            bericht As String, drucker As String, anzahlEtiketten As Short, preview As Boolean, sprache As String) As Boolean
        ' Account data is prepared again from the pallet's keys, and the local palette is replaced
        ' by the result. Any language found overwrites sprache.
        palette = PreparePaletteKontodaten(palette.Versandeinheit, palette.Belegjahr, belId, erfassungsart, sprache)
        ' An empty language falls back to the all-users setting. The collection overload always
        ' passes "", so it relies on this fallback or on the language found above.
        If String.IsNullOrWhiteSpace(sprache) Then sprache = _man.PropertyManager.PropertiesAllUsers.Sprache
        Try
            ' -----------------------------------------------------------------------------------------------------
            ' DOKUMENT (PRE) VOR DRUCK AHNDHABEN
            ' -----------------------------------------------------------------------------------------------------
            Dim garritixContextBase As GARRITIXContextPalettenManagerPrintPrepare
            Dim garritixErrors As New ApplicationStateInfo
            Dim c As New List(Of PrintConfig)
            Dim misch As Boolean = False

            If palette Is Nothing Then Return False

            ' Resource strings are formatted with the pallet's ToString value to trace each stage.
            TraceLog.Information(String.Format(My.Resources.EtiDruckPaletteDruckInfosStart, palette.ToString()))

            ' -----------------------------------------------------------------------------------------------------
            ' Neuberechnung Verfallsdatum Palette anhand seiner zugewiesenen Materialchargen
            ' -----------------------------------------------------------------------------------------------------
            SonderFunctions.CreateVerfallsdatumMHDausMaterialentnahmen(_man, palette)
            ' -----------------------------------------------------------------------------------------------------
            ' Evt. Berechnung der Verfallsdaten vor dem Drucken durch Kundeneigene Implementierung
            ' -----------------------------------------------------------------------------------------------------
            garritixContextBase = New GARRITIXContextPalettenManagerPrintPrepare(Me, palette, erfassungsart, belId, 0, False, garritixErrors)
            ' The customer GARRITIX hook may change the pallet, add errors or cancel. Errors are
            ' copied, but only Cancel stops printing.
            _man.ExecuteGARRITIX(GetDefinitionListname(abaGarritixListId.PalettenPrint), garritixContextBase)
            ' Hook errors are merged into Errors, so a later Execute refuses to save.
            If garritixContextBase.Errors.Count > 0 Then
                garritixContextBase.Errors.CopyTo(Errors)
            End If
            If garritixContextBase.Cancel Then
                garritixContextBase = Nothing
                Return False
            End If

            garritixContextBase = Nothing

            ' In silent mode no preview is requested, whatever the caller passed.
            If SilentMode And preview Then preview = False

            ' -----------------------------------------------------------------------------------------------------
            ' Drucken der Paletten
            ' Druckquelle
            ' -----------------------------------------------------------------------------------------------------
            Dim etiDrucker As String = String.Empty
            ' Only when the parameter equals 1 is a separate label printer read. If it stays
            ' empty, no copies are added below.
            Dim etiGesondert As Boolean = ToBoolean(ToInt16(_man.PropertyManager.GetValue(ParameterId.abaPaletteEtiDruckerPaletteAndererDrucker)) = 1)
            If etiGesondert Then etiDrucker = Renlarex.Core.Tools.ConversionHelper.ToString(_man.PropertyManager.GetValue(ParameterId.abaPaletteEtiDruckerAndererDrucker))

            ' Anzahl meherer Positionen ermitteln.
            Dim countPositionen As Short = 0
            ' Only positions with a positive MengeBasis are counted, and the first one is kept.
            ' For example, quantities 5, 0 and 3 give a count of 2, which makes a mixed pallet.
            Dim firstPalettePosition As PalettePosition = Nothing
            For Each p As PalettePosition In palette.Positionen
                If p.MengeBasis <= 0 Then Continue For
                countPositionen += 1
                If firstPalettePosition Is Nothing Then firstPalettePosition = p
            Next

            ' ggf. Vater-Etikett drucken, falls keine Positionen gefunden wurden.
            If countPositionen <= 0 And palette.Positionen.Count > 0 And palette.ChildPaletten.Count <= 0 Then
                ' If every position has zero or negative quantity and there are no child pallets,
                ' all positions count. For example, one empty position gives 1, so its article
                ' label is used, while two give a mixed label.
                countPositionen = CType(palette.Positionen.Count, Short)
                If palette.Positionen.Count = 1 Then
                    firstPalettePosition = palette.Positionen.Item(0)
                End If
            End If

            TraceLog.Information(String.Format(My.Resources.EtiDruckPaletteAnzahlPositionen, palette.ToString(), countPositionen))

            ' PrintConfiguration generieren.
            Select Case countPositionen

                ' A count of 0 remains when the pallet has no positions, or when it has child
                ' pallets and no position with quantity. Both cases print the parent label by
                ' Versandeinheit and Belegjahr.
                Case Is <= 0
                    Dim config = BasicFunctions.VaterPaletteReadEtikettData(
                            _man,
                            palette.Versandeinheit, palette.Belegjahr,
                            bericht, drucker, anzahlEtiketten, preview)
                    AddConfigToPrintConfiguration(config, c)
                    misch = False
                    TraceLog.Information(String.Format(My.Resources.EtiDruckPaletteDruckInfos, palette.ToString(), config.Printer, config.Report, config.Quantity, "Vater"))

                ' More than one counted position prints one mixed-pallet configuration, which does
                ' not depend on any article.
                Case Is > 1
                    ' Mischpal. ermitteln
                    Dim config = BasicFunctions.MischPaletteReadEtikettData(
                            _man, bericht, drucker, anzahlEtiketten, preview)
                    AddConfigToPrintConfiguration(config, c)
                    misch = True
                    TraceLog.Information(String.Format(My.Resources.EtiDruckPaletteDruckInfos, palette.ToString(), config.Printer, config.Report, config.Quantity, "Misch"))

                ' Exactly one position prints the article's label configurations, which may be
                ' several.
                Case Else
                    ' sortenrein 1x
                    If firstPalettePosition Is Nothing Then Return False
                    misch = False
                    Dim configs = BasicFunctions.ArtikelPaletteReadEtikettData(_man, firstPalettePosition.Artikelnummer, erfassungsart,
                            bericht, drucker, anzahlEtiketten, preview)

                    For Each config In configs
                        AddConfigToPrintConfiguration(config, c)
                        TraceLog.Information(String.Format(My.Resources.EtiDruckPaletteDruckInfos, palette.ToString(), config.Printer, config.Report, config.Quantity, "Sortenrein"))
                    Next

            End Select

            ' ggf. Kopieren für Labeling
            If Not String.IsNullOrWhiteSpace(etiDrucker) Then
                ' The loop bounds are fixed at the start, so copies appended during the loop are
                ' not visited. For example, three labels get three copies with quantity 1 on the
                ' separate printer, six entries in total.
                For i = c.Count - 1 To 0 Step -1
                    Dim copy = c.Item(i).Clone()
                    copy.Printer = etiDrucker
                    copy.Quantity = 1
                    TraceLog.Information(String.Format(My.Resources.EtiDruckPaletteDruckInfosKopieNotwendig, palette.ToString(), copy.Printer))
                    c.Add(copy)
                Next
            End If

            ' Each entry is exactly one label, so each is saved, tracked and passed to the GARRITIX
            ' hook separately.
            For Each config As PrintConfig In c
                ' The language is set on every entry, including the copies for the separate
                ' printer.
                config.Language = sprache

                ' ggf. Drucker per OL Konfig anpassen.
                If ToInt16(_man.PropertyManager.GetValue(ParameterId.abaPaletteEtiDruckVerwendeNutzerDruckerKonfiguration)) <> 0 Then

                    ' When the parameter is non-zero, the printer configured for the user, this
                    ' computer and the report replaces the entry's printer. An empty result keeps
                    ' the current printer. This also applies to the separate-printer copies.
                    Dim prnName = belnetor.OfficeLine.Integration.Print.BasicFunctions.DruckerByDruckerKonfigOL(_man, _man.Benutzer.Name, My.Computer.Name, config.Report)
                    If Not String.IsNullOrEmpty(prnName) Then
                        config.Printer = prnName
                        TraceLog.Information(String.Format(My.Resources.EtiDruckPaletteDruckInfosChangeDruckerByOLKonfig, palette.ToString(), config.Printer))
                    End If
                End If


                ' In designer mode, a report name without a dot is looked up in the designer label
                ' list. The first ';'-separated element, with quotes removed, becomes the report.
                ' An empty result keeps the original name.
                If Me.Druckmodus = DruckModusBerichte.Designer And Not config.Report.Contains(".") Then
                    Dim sourceReport = Renlarex.Core.Tools.Expression.Parse(belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.EtikettenListeAppDesigner(
                        _man, belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum.abaETIKETT_TYPEN.PalettenEti, "::", config.Report), 1, ";").Replace("""", "")
                    If Not String.IsNullOrWhiteSpace(sourceReport) Then
                        config.Report = sourceReport
                    End If
                End If
                ' DOKUMENT (PRE-SAVE) VOR DRUCK AMHNDHABEN
                ' -----------------------------------------------------------------------------------------------------
                ' Evt. Behandlung für Palette während Vormerken, nachdem alle Daten vorliegen und bevor gespeichert wird.
                ' -----------------------------------------------------------------------------------------------------
                Dim printJobSubID As Integer = 0
                ' Each entry is saved with its own sub id drawn from the shared counter.
                printJobSubID = preparePrintSave(palette, belId, erfassungsart, config, misch)
                ' The working palette may be a separate instance taken from a document, so its
                ' GedrucktDatum is copied onto the cached pallet that Execute saves.
                GetPaletteStamm(palette.Versandeinheit, palette.Belegjahr).GedrucktDatum = palette.GedrucktDatum
                ' -----------------------------------------------------------------------------------------------------
                ' Abruf für evt. Behandlung für Palette während Druck
                ' -----------------------------------------------------------------------------------------------------
                garritixErrors = New ApplicationStateInfo
                ' The hook receives the sub id of the label just saved. Its Cancel flag is not
                ' read here, so hook errors are recorded but the remaining labels are still
                ' processed.
                garritixContextBase = New GARRITIXContextPalettenManagerPrintPrepare(Me, palette, erfassungsart, belId, printJobSubID, False, garritixErrors)
                _man.ExecuteGARRITIX(GetDefinitionListname(abaGarritixListId.PalettenPrintPre), garritixContextBase)
                If garritixContextBase.Errors.Count > 0 Then
                    garritixContextBase.Errors.CopyTo(Errors)
                End If
                garritixContextBase = Nothing
            Next
        ' -----------------------------------------------------------------------------------------------------


        Catch ex As Exception
            ' Any failure while building or saving labels appends error 25020 with the exception
            ' message, and the method returns False.
            TraceLog.Error(ex.Message)
            Errors.AppendError(25020, ex.Message)
            Return False
        End Try


        TraceLog.Information(String.Format(My.Resources.EtiDruckPaletteDruckInfosFertig, palette.ToString()))
        Return True
    End Function

    Private Sub AddConfigToPrintConfiguration(config As PrintConfig, printConfigurations As List(Of PrintConfig))
        ' Expands a quantity of N into N clones with quantity 1, so that each label is handled
        ' separately. For example, a quantity of 3 adds three entries, and a quantity of 0 or less
        ' adds none.
        For i As Integer = 1 To config.Quantity
            Dim cClone As PrintConfig = config.Clone()
            cClone.Quantity = 1
            printConfigurations.Add(cClone)
        Next
    End Sub
    ''' <summary>
    ''' Druckauftrag für Füllmengenetiketten bereitstellen 
    ''' wird beigse von der zentralen Print Funktion gerufen
    ''' </summary>
    ''' <returns>boolean ob die Fülletikettendaten bereitgestellt wurden</returns>
    ''' <remarks>bei String.empty wird kein Bericht angegeben, dass muss dann von der Funktion die aufruft gesetzt werden</remarks>
    Public Overridable Function PreparePrint(paletten As PalettenCollection, belID As Integer,
        erfassungsart As Erfassungsart,
            bericht As String, drucker As String, anzahlEtiketten As Short, preview As Boolean) As Boolean
        ' An empty collection returns True.
        Dim ret As Boolean = True
        For Each palette As Palette In paletten
            ' And, not AndAlso, keeps every pallet processed after a failure. The result is True
            ' only if every pallet succeeds.
            ret = ret And PreparePrint(palette, belID, erfassungsart, bericht, drucker, anzahlEtiketten, preview, "")
        Next
        Return ret
    End Function

    Private Function preparePrintSave(palette As Palette, belID As Integer, erfassungsart As Erfassungsart, printConfig As PrintConfig, istMischpalette As Boolean) As Integer
        ' The sub id is drawn before saving, so a failed save still uses up its number.
        Dim printJobSubID As Integer = GetNextDruckIdSubID()
        Try
            PalettenDataProvider.Save(_man, palette, _palettenPrintJobId, printJobSubID, belID, erfassungsart, printConfig)
            ' The PaletteDruck uses the same job id and sub id as the saved row.
            Dim druck As New PaletteDruck(_man, PalettenDruckJobId, printJobSubID, palette.Versandeinheit, palette.Belegjahr, istMischpalette, printConfig, erfassungsart)
            If Not PaletteDruckCollection.Contains(druck.ToString()) Then
                PaletteDruckCollection.Add(druck)
            End If
        Catch ex As Exception
            ' The exception is rethrown unchanged, and PreparePrint's handler records it.
            Throw
        End Try
        Return printJobSubID
    End Function

    ''' <summary>
    ''' sprache is overwritten only when a customer address, a sales document or the loaded document
    ''' supplies one. Otherwise the caller's value stays as it was.
    ''' </summary>
    Private Function PreparePaletteKontodaten(
        versandeinheit As String,
        belegjahr As Short,
        belid As Integer,
        erfassungsart As Erfassungsart,
        ByRef sprache As String) As Palette

        Dim pal As Palette = Nothing
        Dim stammPal As Palette = GetPalette(versandeinheit, belegjahr)
        ' Without a document id, the cached pallet is used. The language comes from the customer's
        ' address, or the customer data comes from the sales document behind the production order.
        If belid <= 0 Then
            pal = stammPal
            If Not String.IsNullOrWhiteSpace(pal.Kunde) Then

                Dim kokoItem = _man.MainDevice.Entities.Kontokorrent.GetItem(pal.Kunde, _man.Id)
                ' An AdresseValue of 0 or less means there is no address to read a language from.
                If kokoItem IsNot Nothing AndAlso kokoItem.AdresseValue > 0 Then
                    Dim adItem = _man.MainDevice.Entities.Adressen.GetItem(kokoItem.AdresseValue, _man.Id)
                    If adItem IsNot Nothing Then sprache = adItem.SpracheValue
                End If
            ElseIf pal.ProdAuftragNummer > 0 Then
                ' The sales position is looked up only while the id is still 0. Storing it on the
                ' cached pallet lets later calls skip the lookup.
                If pal.PpsVkVerursacherBelPosId = 0 Then
                    pal.PpsVkVerursacherBelPosId = BasicFunctions.LookupPpsVkVerursacherBelPosID(_man, pal.ProdAuftragNummer)
                End If
                If pal.PpsVkVerursacherBelPosId > 0 Then
                    Dim vkpos = _man.MainDevice.Entities.VKBelegePositionen.GetItem(pal.PpsVkVerursacherBelPosId, _man.Id)
                    If vkpos IsNot Nothing Then
                        Dim vkko = _man.MainDevice.Entities.VKBelege.GetItem(vkpos.BelIDValue, _man.Id)
                        If vkko IsNot Nothing Then
                            sprache = vkko.SpracheValue
                            pal.KundeAdressNummer = vkko.A1AdressNrValue
                            pal.Kunde = vkko.A0EmpfaengerValue
                            pal.KundeAnrede = vkko.A1AnredeValue
                            pal.KundeName1 = vkko.A1Name1Value
                            pal.KundeName2 = vkko.A1Name2Value
                            pal.KundeZusatz = vkko.A1ZusatzValue
                            ' The matchcode is filled from Name1 of the sales document.
                            pal.KundeMatchcode = vkko.A1Name1Value
                            pal.KundeStrasse = vkko.A1StrasseValue
                            pal.KundeLand = vkko.A1LandValue
                            pal.KundePlz = vkko.A1PLZValue
                            pal.KundeOrt = vkko.A1OrtValue

                            ' The sales document number is formatted from its Belegjahr and
                            ' Belegnummer by WawiMethods.
                            pal.BelegnummerVk = (New Engine.WawiMethods(_man.MainDevice, _man.Id, _man.PropertyManager)).FormatBelegnummer(vkko.BelegjahrValue, vkko.BelegnummerValue)
                            pal.VorIdVk = vkko.VorID
                            pal.BelIdVk = vkko.BelID
                        End If
                    End If
                End If
            End If
        Else
            Dim beleg As New Beleg(_man, erfassungsart)
            ' A document that fails to load throws error 25020 with the document's error summary,
            ' which the calling PreparePrint logs.
            If Not beleg.Load(belid) Then Throw New OfficeLineException(25020, beleg.Errors.GetDescriptionSummary())
            Dim pals = PalettenDataProvider.GetPaletten(_man, beleg, True)
            ' The document's pallet that matches both Versandeinheit and Belegjahr is selected. If
            ' none matches, the result is Nothing.
            pal = pals.FirstOrDefault(Function(p) p.Versandeinheit = versandeinheit And p.Belegjahr = belegjahr)
            ' CopyValues is called on the cached pallet with the document's pallet as its
            ' argument.
            stammPal.CopyValues(pal)
            If pal IsNot Nothing Then

                ' For Einkauf, supplier fields and purchase references are filled. For Verkauf,
                ' customer fields and sales references are filled. Any other Erfassungsart fills
                ' neither.
                If erfassungsart = Erfassungsart.Einkauf Then
                    pal.Lieferant = beleg.A0Konto
                    pal.LieferantAdressNummer = beleg.EKA0AdressNummer
                    pal.LieferantAnrede = beleg.A0Anrede
                    pal.LieferantName1 = beleg.A0Name1
                    pal.LieferantName2 = beleg.A0Name2
                    pal.LieferantZusatz = beleg.A0Zusatz
                    pal.LieferantMatchcode = beleg.A0Matchcode
                    pal.LieferantStrasse = beleg.A0Strasse
                    pal.LieferantLand = beleg.A0Land
                    pal.LieferantPlz = beleg.A0Postleitzahl
                    pal.LieferantOrt = beleg.A0Ort
                    pal.BelegnummerEk = beleg.BelegnummerFormatiert
                    pal.VorIdEk = beleg.VorgangsHandle
                    pal.BelIdEk = beleg.Handle
                ElseIf erfassungsart = Erfassungsart.Verkauf Then
                    pal.KundeAdressNummer = beleg.A1AdressNummer
                    pal.Kunde = beleg.A0Konto
                    pal.KundeAnrede = beleg.A1Anrede
                    pal.KundeName1 = beleg.A1Name1
                    pal.KundeName2 = beleg.A1Name2
                    pal.KundeZusatz = beleg.A1Zusatz
                    ' As in the production-order branch, the matchcode is filled from Name1.
                    pal.KundeMatchcode = beleg.A1Name1
                    pal.KundeStrasse = beleg.A1Strasse
                    pal.KundeLand = beleg.A1Land
                    pal.KundePlz = beleg.A1Postleitzahl
                    pal.KundeOrt = beleg.A1Ort
                    pal.BelegnummerVk = beleg.BelegnummerFormatiert
                    pal.VorIdVk = beleg.VorgangsHandle
                    pal.BelIdVk = beleg.Handle
                End If
                ' The document's language is used only when both document-type conditions hold.
                ' Otherwise the all-users language is used.
                If (beleg.Belegart.GleichgewichtsStatistikGeliefert And beleg.Belegart.GleichgewichtsStatistikGeliefertWirkung = -1) Then
                    sprache = beleg.Sprache
                Else
                    sprache = _man.PropertyManager.PropertiesAllUsers.Sprache
                End If
            End If
        End If


        ' May return Nothing, either when the cached pallet is Nothing or when the document has no
        ' matching pallet. Both print paths then return False.
        Return pal
    End Function
#End Region
End Class
