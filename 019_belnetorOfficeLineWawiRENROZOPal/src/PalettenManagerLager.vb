' Collects pallets for storage-location bookings and posts them together inside one database
' transaction. AddPalette rejects duplicates and loads the behaviour configuration for the
' movement type. It may split the pallet through the KomBelegManager, queues "IU" correction
' transfers and converts the pallet into storage-location bookings. Execute then runs the
' KomBelege, gives split pallets their numbers, saves the correction transfers and then the main
' bookings, enqueueing tracking events and updating master pallets according to LagerWirkung. It
' runs the base Execute before committing. Any error recorded in Errors makes Execute refuse to
' run, so AddPalette calls must succeed first.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports belnetor.OfficeLine.Integration
Imports Renlarex.OfficeLine.Data
Imports belnetor.OfficeLine.Integration.Paletten
Imports Renlarex.OfficeLine.Shared
Imports belnetor.Shared.DataLayer
Imports Renlarex.OfficeLine.Data.Devices

Public Class PalettenManagerLager
  Inherits PalettenManagerBase

  ''' <summary>
  ''' Main bookings built by PalettenConvertor in AddPalette; Execute reads each one's
  ''' PalettePosition back from the booking's Bag under the key "PalettePosition".
  ''' </summary>
  Private _lagerPlatzBuchungen As New LagerplatzBuchungCollection
  Private _paletten As PalettenCollection
  Private _kombelegManager As KomBelegManager
  ''' <summary>
  ''' Cache keyed by movement type, so each type's configuration is created only once per manager
  ''' instance.
  ''' </summary>
  Private _behaviourCache As Dictionary(Of String, BehaviorConfiguration)
  ''' <summary>
  ''' Correction transfers queued by checkKorrekturUmbuchung; Execute saves them before the main
  ''' bookings.
  ''' </summary>
  Private _lagerplatzBuchungenBeforeSave As LagerplatzBuchungCollection
  Private _lagerplatzBuchungsenAfterSave As LagerplatzBuchungCollection
  ''' <summary>
  ''' 0 makes getJob create and save a new job; any other value is used as an existing job handle.
  ''' </summary>
  Private _lagerJobId As Integer

  ''' <summary>
  ''' Created lazily so Execute can iterate it even when no correction transfer was queued.
  ''' </summary>
  Private ReadOnly Property lagerPlatzBuchungenBeforeSave As LagerplatzBuchungCollection
    Get
      If _lagerplatzBuchungenBeforeSave Is Nothing Then
        _lagerplatzBuchungenBeforeSave = New LagerplatzBuchungCollection
      End If
      Return _lagerplatzBuchungenBeforeSave
    End Get
  End Property

  Private ReadOnly Property lagerplatzBuchungsenAfterSave As LagerplatzBuchungCollection
    Get
      If _lagerplatzBuchungsenAfterSave Is Nothing Then
        _lagerplatzBuchungsenAfterSave = New LagerplatzBuchungCollection
      End If
      Return _lagerplatzBuchungsenAfterSave
    End Get
  End Property

  Public Property LagerJobId As Integer
    Get
      Return _lagerJobId
    End Get
    Set(ByVal value As Integer)
      _lagerJobId = value
    End Set
  End Property

  Private _lagerJob As LagerJob

  ''' <summary>
  ''' For 0 a new job is filled with the current time, the user and the placeholder-replaced
  ''' standard text, then saved, throwing with the error summary if the save fails; otherwise only a
  ''' job object pointing at the given handle is built, without saving. The result is also kept in
  ''' _lagerJob.
  ''' </summary>
  Private Function getJob(ByVal jobId As Integer) As LagerJob
    If jobId = 0 Then
      _lagerJob = New LagerJob(_man, Integration.BasicFunctions.AppDate, Integration.BasicFunctions.ManJahr)
      With _lagerJob
        .JobHandle = 0
        .Erfassungsdatum = Date.Now
        .Benutzer = _man.Benutzer.Name
        .Standardtext = Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(_man, "$PalettenLang$ - Lagerbuchung")
        .Memo = ""
        If Not .SaveJob() Then Throw New OfficeLineException(_lagerJob.Errors.GetDescriptionSummary)
      End With
    Else
      _lagerJob = New LagerJob(_man, Integration.BasicFunctions.AppDate, Integration.BasicFunctions.ManJahr)
      _lagerJob.JobHandle = jobId
    End If
    Return _lagerJob
  End Function

  Public Sub New(ByVal man As Mandant, _
                 ByVal errors As ApplicationStateInfo, _
                 ByVal verursacheTyp As TrackingEventType, _
                 ByVal verursacheTypDetaliert As String, _
                 ByVal verursacheId As Integer, _
                 ByVal mashineId As String, _
                 ByVal silentMode As Boolean)
    MyBase.New(man, New BehaviorConfiguration, silentMode)
    ' In VB, Errors here resolves to the errors parameter, so the collection and the
    ' KomBelegManager report into the caller's ApplicationStateInfo.
    _paletten = New PalettenCollection(_man, Me, Errors)
    _kombelegManager = New KomBelegManager(_man, Me, Errors)
    MyBase.Initialize(man, errors, verursacheTyp, verursacheTypDetaliert, verursacheId, mashineId, silentMode)
  End Sub

  Public Overrides Function GetPalette(ByVal versandeinheit As String, ByVal belegjahr As Short) As Palette
    ' Returns a clone instead of the base's own instance, and Nothing when the base finds no
    ' pallet.
    Dim p As Palette = MyBase.GetPalette(versandeinheit, belegjahr)
    If p Is Nothing Then Return Nothing
    Return p.Clone
  End Function

  Public Sub AddPalette(ByVal palette As Palette, ByVal lagerbewegungsart As String, ByVal zielLagerPlatzID As Integer)
    Try
      ' A duplicate adds error 25020 and returns; because Execute refuses to run while Errors
      ' holds errors, one duplicate blocks the whole batch.
      If _paletten.Contains(palette.CollectionKey) Then
        Errors.AppendError(25020, Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(_man, String.Format(My.Resources.PaletteBereitsVorhanden, palette.CollectionKey)))
        Exit Sub
      End If

      Dim paletteInternal As Palette = MyBase.GetPalette(palette.Versandeinheit, palette.Belegjahr)
      ' Thrown when the pallet is unknown; the catch below records it on the pallet and on the
      ' manager.
      If paletteInternal Is Nothing Then Throw New OfficeLineException(String.Format(My.Resources.ErrorObjectInit, "Versandeinheit", palette.Versandeinheit))
      ' Must precede check4Split and checkKorrekturUmbuchung, since both read the pushed behaviour
      ' configuration.
      PushBehaviourConfig(Me.getBehaviourConfig(lagerbewegungsart))
      ' From here on the split result, not the caller's pallet, is checked, added and converted
      ' into bookings.
      palette = Me.check4Split(palette)

      checkKorrekturUmbuchung(palette, zielLagerPlatzID, "IU", "")

      _paletten.Add(palette)

      PalettenConvertor.ToLagerPlatzBuchungen(_man, _lagerPlatzBuchungen, palette, lagerbewegungsart, "", zielLagerPlatzID, Me.Errors)
    Catch ex As Exception
      ' Exceptions land in the pallet's Errors and in the manager's Errors checked by Execute.
      Integration.Tools.LogError(ex, palette.Errors)
      Integration.Tools.LogError(ex, Errors)
    End Try
  End Sub

  ''' <summary>
  ''' Returns the pallet unchanged when LagerWirkung is nichts, Split is off, or it equals its
  ''' master; otherwise every position goes to a new KomBeleg with no destination pallet, and that
  ''' beleg's result pallet is returned. That pallet gets its Versandeinheit only in Execute.
  ''' </summary>
  Private Function check4Split(ByVal palette As Palette) As Palette
    If Not BehaviorConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.nichts Then
      If Not _behaviourConfig.Split Then Return palette
      Dim stamm As Palette = GetPaletteStamm(palette.Versandeinheit, palette.Belegjahr)
      If stamm.Equals(palette) Then Return palette
      'bis hierhin ist die Pal gleich...
      _kombelegManager.SetDestinationPalette(Nothing)
      For Each pos As PalettePosition In palette.Positionen
        _kombelegManager.AddPosition(pos)
      Next
      Return _kombelegManager.CurrentKomBeleg.ResultPalette
    End If
    Return palette
  End Function

  ''' <summary>
  ''' Queues one "IU" transfer per position with positive base quantity, from the master's location
  ''' to the destination, when the master is in stock elsewhere and the effect is abgang without
  ''' split or ausTerminal. Example: master at location 5, destination 7, positions with MengeBasis
  ''' 10 and 0 give a single 5→7 booking for the first position.
  ''' </summary>
  Private Sub checkKorrekturUmbuchung(ByVal palette As Palette, ByVal lagerPlatzDestination As Integer, ByVal bewegungsart As String, ByVal referenz As String)
    If String.IsNullOrEmpty(palette.Versandeinheit) Then Return
    If _behaviourConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.nichts Then Return
    Dim stamm As Palette = GetPaletteStamm(palette.Versandeinheit, palette.Belegjahr)
    If Not stamm.IstInBestand Then Return
    If stamm.LagerplatzID = lagerPlatzDestination Then Return
    If (_behaviourConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.abgang And Not _behaviourConfig.Split) _
        Or _behaviourConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.ausTerminal Then

      For Each pos As PalettePosition In stamm.Positionen
        If pos.MengeBasis <= 0 Then
          Continue For
        End If
        Dim b As belnetorLagerplatzBuchung = Integration.BasicFunctions.CreateLagerPlatzBuchung(_man, pos.Artikelnummer, pos.AuspraegungID, pos.ToLagerPosition, "IU", "", stamm.LagerplatzID, lagerPlatzDestination)
        b.MeldungsText = referenz
        ' A fresh GUID key lets several bookings of the same article coexist in the collection.
        b.CollectionKey = Guid.NewGuid.ToString
        lagerPlatzBuchungenBeforeSave.Add(b)
      Next
    End If

  End Sub

  Private Function getBehaviourConfig(ByVal key As String) As BehaviorConfiguration
    If _behaviourCache Is Nothing Then
      _behaviourCache = New Dictionary(Of String, BehaviorConfiguration)()
    End If
    ' Unknown keys are created via the data provider; creation errors go to Errors, which later
    ' stops Execute.
    If _behaviourCache.ContainsKey(key) Then
      Return _behaviourCache(key)
    Else
      _behaviourCache.Add(key, BehaviourConfigurationDataProvider.Create(_man, _
                                                                         TrackingEventType.Lagerbuchung, _
                                                                         key, _
                                                                         Me.Errors, ""))
      Return _behaviourCache(key)
    End If
  End Function

  Public Overrides Function Execute() As Boolean
    ' Fails before opening a transaction when AddPalette recorded errors.
    If Errors.NumberOfErrors > 0 Then Return False
    ' Stays True on every early Return False, so Finally rolls back; cleared after commit or after
    ' the catch has rolled back.
    Dim doRollBack As Boolean = True
    Try
      Dim res As Boolean = True
      _man.MainDevice.GenericConnection.BeginTransaction()

      _kombelegManager.Execute(True)
      ' Returning here leaves doRollBack True, so Finally undoes the transaction.
      If _kombelegManager.Errors.NumberOfErrors > 0 Then Return False

      ' Split pallets in _paletten have no Versandeinheit yet. Their number and year are
      ' known only after the KomBelege have been executed, and the master pallet then takes over
      ' their location.
      For Each beleg As KomBeleg In _kombelegManager.KomBelege
        For Each p As Palette In _paletten
          If p.CollectionKey = beleg.CollectionKey Then
            p.Versandeinheit = beleg.ResultPalette.Versandeinheit
            p.Belegjahr = beleg.ResultPalette.Belegjahr
            Dim stampPal As Palette = GetPaletteStamm(p.Versandeinheit, p.Belegjahr)
            stampPal.LagerplatzID = p.LagerplatzID
          End If
        Next
      Next

      Dim job As LagerJob = getJob(_lagerJobId)
      Dim buchungen As New List(Of belnetorLagerplatzBuchung)
      For Each b As belnetorLagerplatzBuchung In lagerPlatzBuchungenBeforeSave
        buchungen.Add(b)
      Next
      If buchungen.Count > 0 Then
        LagerHelper.SaveBuchungen(_man, job, buchungen, Errors, True)
      End If


      Dim palettenSaved As New PalettenCollection(_man, Nothing, Errors)
      For Each b As belnetorLagerplatzBuchung In _lagerPlatzBuchungen
        ' Each booking gets a one-position clone of its parent pallet, registered with that
        ' booking before saving.
        Dim pos As PalettePosition = CType(b.Bag.ObjectValues.Item("PalettePosition"), PalettePosition)
        Dim pal As Palette = pos.ParentPalette.Clone(False)
        pos.CopyTo(pal.AddPosition(pos.StID))
        PalettenDataProvider.GetPaletten(_man, CType(b, LagerplatzBuchung)).Add(pal)
        b.Message = New Renlarex.OfficeLine.Wawi.Basic.Message
        AddHandler b.Message.MessageBox, AddressOf Message_MessageBox
        ' Zeroes the location handle on the side a pure outgoing or incoming movement does not
        ' use.
        If b.Lagerbewegungsart.IstAbgang Then
          b.ZielLagerPlatz.PlatzHandle = 0
        End If
        If b.Lagerbewegungsart.IstZugang Then
          b.HerkunftsLagerPlatz.PlatzHandle = 0
        End If
        ' Links the booking to the job through a custom integer property.
        b.GarritixProperties.IntegerValues("belnetorLagerJobID") = job.JobHandle
        If b.Save(b.HerkunftsLagerPlatz, b.ZielLagerPlatz, job, False, False, True, True, False) Then
          Dim trackEvent As New TrackingEvent(_behaviourConfig.IsReversed)
          trackEvent.LagerBuchung = b
          trackEvent.QuellLagerPlatzId = b.HerkunftsLagerPlatz.PlatzHandle
          trackEvent.ZielLagerPlatzId = b.ZielLagerPlatz.PlatzHandle
          trackEvent.PalettePos = pal.Positionen(0)
          trackEvent.LagerWirkung = _behaviourConfig.LagerWirkung
          Me.TrackingQueue.enqueue(_man, trackEvent)

          ' Only pallets reset by an abgang are recorded, so their ResetMenge runs once even with
          ' several bookings; for pal and ausTerminal the update repeats for every booking.
          If palettenSaved.Contains(String.Format("{0}:{1}", pos.Versandeinheit, pos.Belegjahr)) Then
            Continue For
          End If
          'die Lagerwirkung kann sich pro Abgangsart und Palette theoretisch ändern.
          'Deshalb wird ständig gesetzt.
          PushBehaviourConfig(getBehaviourConfig(b.Lagerbewegungsart.Bewegungsart))
          Dim parentPal As Palette = GetPaletteStamm(pos.Versandeinheit, pos.Belegjahr)
          If BehaviorConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.abgang Then
            parentPal.ResetMenge()
            palettenSaved.Add(parentPal)
          ElseIf BehaviorConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.pal Then
            parentPal.LagerplatzID = b.ZielLagerPlatz.PlatzHandle
          ElseIf BehaviorConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.ausTerminal Then
            parentPal.LagerplatzID = b.ZielLagerPlatz.PlatzHandle
            parentPal.IstInBestand = True
            parentPal.Merge(pos)
          End If

        Else
          ' A failed save copies its errors to the position and records 25020; the loop continues
          ' so all failures are reported, and res blocks the commit.
          b.Errors.CopyTo(pos.Errors)
          Errors.AppendError(25020, String.Format("Position {0}: {1}", pos.CollectionKey, b.Errors.GetDescriptionSummary))
          res = False
        End If
      Next

      'Nacharbeiten
      buchungen = New List(Of belnetorLagerplatzBuchung)
      For Each b As belnetorLagerplatzBuchung In lagerplatzBuchungsenAfterSave
        buchungen.Add(b)
      Next
      If buchungen.Count > 0 Then
        LagerHelper.SaveBuchungen(_man, job, buchungen, Errors, True)
      End If


      ' Errors added by SaveBuchungen or elsewhere also prevent the commit.
      If Errors.NumberOfErrors > 0 Then
        res = False
      End If
      If Not res Then
        Return False
      End If

      ' The base Execute runs inside the same transaction; if it fails, Finally rolls everything
      ' back.
      If Not MyBase.Execute() Then Return False
      If doRollBack Then
        _man.MainDevice.GenericConnection.CommitTransaction()
        doRollBack = False
      End If
      Return True

    Catch ex As Exception
      ' Cleared before rolling back so Finally does not roll back a second time.
      doRollBack = False
      _man.MainDevice.GenericConnection.RollbackTransaction()
      Integration.Tools.LogError(ex, Errors)
      Return False
    Finally
      If doRollBack Then
        _man.MainDevice.GenericConnection.RollbackTransaction()
      End If
    End Try
  End Function
End Class
