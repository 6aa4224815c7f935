' Imports pallets and their positions into master pallets held by the base manager, and queues
' tracking events for each import. ImportPalette and ImportPalettePos each load the master through
' MyBase.GetPalette, copy or merge the incoming data into it, and record the touched pallet in
' PalettenZiel. Execute must run afterwards: unless per-position tracking is on, it queues one
' receipt event per collected pallet and then hands over to the base Execute. Failures inside the
' import methods are logged to both the item's Errors and the manager's Errors instead of being
' thrown. The members ending in 1 cast interface types to the concrete classes and forward to the
' matching methods.
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared

Public Enum TrackingWirkung
  Zugang = 1
  Umbuhung = 0
  Entnahme = -1
End Enum

Public Class PalettenManagerImport
  Inherits PalettenManagerBase
  Implements IPalettenManagerImport

  ' Im Modus zum Palettenposition Tracking alle Vorgänge über die Palettenposition tracken
  ' sonst am Ende nur den Zugang der Palette tracken
  Private _trackingForPalPos As Boolean = False

  Public Sub New(ByVal man As Mandant, ByVal errors As ApplicationStateInfo, silentMode As Boolean)

    MyBase.New(man, New BehaviorConfiguration(), silentMode)
    ' Tags this manager's tracking as PalettenImport and records the local machine name.
    Me.Initialize(man, errors, TrackingEventType.PalettenImport, "", 0L, Environment.MachineName, silentMode)

  End Sub

#Region "Overrides PalettenManagerBase"
  ''' <summary>
  ''' Callers get what Clone returns, never the base's master object, so their edits reach the
  ''' master only through ImportPalette or ImportPalettePos.
  ''' </summary>
  Public Overrides Function GetPalette(versandeinheit As String, belegjahr As Short) As Palette
    Dim vor As Palette = MyBase.GetPalette(versandeinheit, belegjahr)
    If vor Is Nothing Then
      Return Nothing
    End If

    Return vor.Clone()
  End Function

  Public Overrides Function GetNewPalette(versandeinheit As String, belegjahr As Short, machineNummer As Short) As Palette
    Dim vor As Palette = MyBase.GetNewPalette(versandeinheit, belegjahr, machineNummer)
    If vor Is Nothing Then
      Return Nothing
    End If

    Return vor.Clone()
  End Function

  ''' <summary>
  ''' The new position is created with StID 0 before the article and variant are set on it.
  ''' </summary>
  Public Function AddPosition2Palette(palette As Palette, artikelnummer As String, auspraegungId As Integer) As PalettePosition
    If String.IsNullOrEmpty(artikelnummer) Then
      Throw New ArgumentNullException("artikelnummer")
    End If
    If (palette Is Nothing) Then
      Throw New ArgumentNullException("palette")
    End If

    Dim pos As PalettePosition = palette.AddPosition(0)
    PalettePositionDataProvider.SetArtikel(_man, pos, artikelnummer, auspraegungId)

    Return pos
  End Function

  Public Sub ImportPalette(palette As Palette)
    Try
      ' The master is read again from the base, so it is never the clone that GetPalette handed
      ' out.
      Dim stamm As Palette = MyBase.GetPalette(palette.Versandeinheit, palette.Belegjahr)
      If stamm Is Nothing Then
        Throw New OfficeLineException(String.Format(My.Resources.ErrorObjectInit,
                            "Versandeinheit",
                            palette.Versandeinheit))
      End If

      ' A master that is already in stock is refused: error 1000 goes to the manager, and the
      ' exception is then logged again by the Catch block.
      If stamm.IstInBestand Then
        ' Es wurden Paletten nicht umgebucht, weil sie bereits umgebucht wurden
        Me.Errors.AppendError(1000, String.Format(My.Resources.ErrorPaletteInBestand, stamm.ToString()))
        Throw New OfficeLineException(String.Format(My.Resources.ErrorPaletteInBestand, stamm.ToString()))
      End If

      ' Zugang Tracken
      Dim track As New TrackingEvent(False)
      track.EventType = TrackingEventType.PalettenImport
      ' The snapshot is taken before CopyValues, so the event holds the master's state from before
      ' the import; source and target locations are set only when the location changes.
      track.Palette = stamm.Clone()
      track.LagerWirkung = PalettenEnum.PalLagerWirkung.palInAndereMenge
      If stamm.LagerplatzID <> palette.LagerplatzID Then
        track.QuellLagerPlatzId = stamm.LagerplatzID
        track.ZielLagerPlatzId = palette.LagerplatzID
      End If
      ' Platten Werte übernehmen
      palette.CopyValues(stamm)
      ' Load carrier and layer separator are cloned with the master as their parent, or cleared
      ' when the incoming pallet has none.
      If Not palette.Ladungstraeger Is Nothing Then
        stamm.Ladungstraeger = palette.Ladungstraeger.Clone(stamm)
      Else
        stamm.Ladungstraeger = Nothing
      End If
      If Not palette.Lagentrenner Is Nothing Then
        stamm.Lagentrenner = palette.Lagentrenner.Clone(stamm)
      Else
        stamm.Lagentrenner = Nothing
      End If

      TrackingQueue.enqueue(_man, track)
      ' The CollectionKey check keeps each pallet in PalettenZiel once, so Execute tracks it once.
      If Not PalettenZiel.Contains(palette.CollectionKey) Then
        PalettenZiel.Add(palette)
      End If
    Catch ex As Exception
      LogError(ex, palette.Errors)
      LogError(ex, Me.Errors)
    End Try

  End Sub

  Public Sub ImportPalettePos(palettePos As PalettePosition)
    Try
      Dim stamm As Palette = MyBase.GetPalette(palettePos.Versandeinheit, palettePos.Belegjahr)
      If stamm Is Nothing Then
        Throw New OfficeLineException(String.Format(My.Resources.ErrorObjectInit,
                      "Versandeinheit",
                      palettePos.Versandeinheit))
      End If

      ' An existing position with the same StID is reduced by its own quantity and collis, so the
      ' merge in ProcessZugang starts from that reduced position.
      Dim vorPos As PalettePosition = Me.GetPalettePos(palettePos.Versandeinheit, palettePos.Belegjahr, palettePos.StID)
      If (Not vorPos Is Nothing) Then
        vorPos.Substract(vorPos.ToLagerPosition(), vorPos.Collis)
      End If

      ProcessZugang(palettePos, stamm)

      ' The master is marked in stock once the incoming parent pallet is; while it is not,
      ' RemovePaletteFromVater is called for it.
      If (Not stamm.IstInBestand) Then
        If (palettePos.ParentPalette.IstInBestand) Then
          stamm.IstInBestand = True
        End If
      End If
      If (Not stamm.IstInBestand) Then
        RemovePaletteFromVater(stamm)
      End If

    Catch ex As Exception
      LogError(ex, palettePos.Errors)
      LogError(ex, Me.Errors)
    End Try
  End Sub

  Public Overrides Function Execute() As Boolean Implements IPalettenManagerImport.Execute
    Try
      If (_trackingForPalPos) Then
        ' Tracking der Palettenposition. passiert hier nicht

      Else
        ' Tracking der Palette
        ' Für jede Palettenstamm-Object ein Zugangs-Tracking erstellen
        Me.PalettenZiel.ToList().ForEach(AddressOf Me.TrackPaletteImport)
      End If

      Return MyBase.Execute()

    Catch ex As Exception
      LogError(ex, Me.Errors)
      Return False
    End Try
  End Function

  Private Sub TrackPaletteImport(pal As IPalette)
    Dim track As New TrackingEvent(False)
    track.EventType = TrackingEventType.PalettenImport
    ' The event carries the master read from the base at Execute time, and its stock effect is
    ' palInEigeneMenge rather than the palInAndereMenge used by ImportPalette.
    Dim stamm As Palette = MyBase.GetPalette(pal.Versandeinheit, pal.Belegjahr)
    track.Palette = stamm
    track.LagerWirkung = PalettenEnum.PalLagerWirkung.palInEigeneMenge
    Me.TrackingQueue.enqueue(_man, track)
  End Sub


  Private Sub TrackPalettePosImport(palPos As PalettePosition, pal As Palette)
    Dim track As New TrackingEvent(False)
    track.EventType = TrackingEventType.PalettenImport
    ' Each event records the pallet clone, the position, its base quantity and its StID.
    track.Palette = pal.Clone(True)
    track.PalettePos = palPos
    track.LagerWirkung = PalettenEnum.PalLagerWirkung.palInEigeneMenge
    track.MengeBasis = palPos.MengeBasis
    track.StId = palPos.StID
    TrackingQueue.enqueue(_man, track)
  End Sub

  Private Sub ProcessZugang(palPos As PalettePosition, palStamm As Palette)
    ' Without a matching StID, a new position is added under the same StID and filled from the
    ' incoming one; otherwise the incoming quantity and collis are merged in.
    Dim vorPos As PalettePosition = Me.GetPalettePos(palPos.Versandeinheit, palPos.Belegjahr, palPos.StID)
    If vorPos Is Nothing Then
      vorPos = palStamm.AddPosition(palPos.StID)
      palPos.CopyTo(vorPos)

    Else
      vorPos.Merge(palPos.ToLagerPosition(), palPos.Collis)

    End If
    ' Recalc runs after every add or merge so that the pallet totals include the change.
    palStamm.Recalc(True)

    If _trackingForPalPos Then
      ' Tracking der Palettenposition
      TrackPalettePosImport(palPos, palStamm)

    Else
      ' Tracking der Palette passiert nach dem Ablauf

    End If

    ' This registers the position's own parent pallet, not the master.
    If Not PalettenZiel.Contains(palPos.ParentPalette.CollectionKey) Then
      PalettenZiel.Add(palPos.ParentPalette)
    End If
  End Sub

#End Region

#Region "Overrides ImportBase"

  ''' <summary>
  ''' Shadows forwarding to the base lets the interface expose the base's Errors.
  ''' </summary>
  Public Shadows Property Errors() As ApplicationStateInfo Implements IPalettenManagerImport.Errors
    Get
      Return MyBase.Errors
    End Get
    Set(ByVal Value As ApplicationStateInfo)
      MyBase.Errors = Value
    End Set
  End Property
#End Region

#Region "IPalettenManagerImport"

  Public Function GetNewPalette1(versandeinheit As String, belegjahr As Short, machineNummer As Short) As IPalette Implements IPalettenManagerImport.GetNewPalette
    Dim pal As Palette = Me.GetNewPalette(versandeinheit, belegjahr, machineNummer)

    Dim ret As IPalette = Nothing
    If Not pal Is Nothing Then
      ret = pal
    End If

    Return ret
  End Function

  Public Function GetPalette1(versandeinheit As String, belegjahr As Short) As IPalette Implements IPalettenManagerImport.GetPalette
    Dim pal As Palette = Me.GetPalette(versandeinheit, belegjahr)

    Dim ret As IPalette = Nothing
    If Not pal Is Nothing Then
      ret = pal
    End If

    Return ret
  End Function

  Public Sub ImportPalette1(palette As IPalette) Implements IPalettenManagerImport.ImportPalette
    ' CType throws InvalidCastException for an instance that is not a Palette, and that exception
    ' escapes before ImportPalette's Try block.
    Me.ImportPalette(CType(palette, Palette))
  End Sub

  Public Sub ImportPalettePos1(palettePos As IPalettePosition) Implements IPalettenManagerImport.ImportPalettePos
    Me.ImportPalettePos(CType(palettePos, PalettePosition))
  End Sub

  Public Function AddPosition2Palette1(palette As IPalette, artikelnummer As String, auspraegungId As Integer) As IPalettePosition Implements IPalettenManagerImport.AddPosition2Palette
    Return Me.AddPosition2Palette(CType(palette, Palette), artikelnummer, auspraegungId)
  End Function


#End Region

#Region "EigeneFunktionen"
  Public Shadows ReadOnly Property PalettenZiel() As PalettenCollectionBase Implements IPalettenManagerImport.PalettenZiel
    Get
      Return MyBase.PalettenZiel
    End Get
  End Property

  Public Shadows Property SilentMode As Boolean Implements IPalettenManagerImport.SilentMode
    Get
      Return MyBase.SilentMode
    End Get
    Set(value As Boolean)
      MyBase.SilentMode = value
    End Set
  End Property
#End Region

End Class
