' Keeps palette master data, stock flags, storage places and tracking history in step with
' documents that move palettes: Belege and their positions, Stücklisten, Lagerplatzbuchungen and
' Rückmeldungen. The AddPalette, ExtractPalette and PrepareDelete paths validate a palette, let
' synchronizePalette pick a handler by the LagerWirkung of the current BehaviorConfiguration,
' queue TrackingEvents and store a palette copy in the document's PalettenDataProvider collection.
' Split removals go through the KomBelegManager, and place mismatches queue correction bookings in
' a before-save or an after-save list. Callers collect first, then run ExecuteBeforeOL and
' ExecuteAfterOL, which run those lists and save masters and tracking queue inside transactions.
Imports System.Text
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Integration.Paletten.PalettenEnum
Imports belnetor.OfficeLine.Integration.abaEnum
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Wawi.Basic

''' <summary>
''' Many members here are Shadows or explicitly named wrappers (GetPalette1, AddPalette1,
''' AddPaletteOffline1 and others). Their only job is to satisfy IPalettenManager with interface
''' types and forward to the concrete overloads or to MyBase.
''' </summary>
Public Class PalettenManager
    Inherits PalettenManagerBase
    Implements IPalettenManager
    ''' <summary>
    ''' Created in each constructor with this manager and its Errors object. It performs the palette
    ''' splits in synchronizeNone and synchronizeEntnahme. Its KomBelege are executed and cleared in
    ''' ExecuteBeforeOL, and its Progress event is relayed through _kombelegManager_Progress.
    ''' </summary>
    Private WithEvents _kombelegManager As KomBelegManager

#Region "Lagerbuchungen abwickeln"
    ''' <summary>
    ''' Holds correction and transfer bookings that must be saved before the documents.
    ''' processKorrekturUmbuchung with before=True and PreparePaletteUmbuchung add to it.
    ''' ExecuteBeforeOL runs it through executeBuchungen, whose Finally empties it whether the
    ''' bookings succeeded or not.
    ''' </summary>
    Private _lagerplatzBuchungenBeforeSave As LagerplatzBuchungCollection
    ''' <summary>
    ''' Holds bookings saved after the documents. processKorrekturUmbuchung with before=False and
    ''' MovePalette add to it, and ExecuteAfterOL runs it through executeBuchungen, which empties it
    ''' in its Finally.
    ''' </summary>
    Private _lagerplatzBuchungsenAfterSave As LagerplatzBuchungCollection

    ''' <summary>
    ''' Creates the list on first use, so callers never see Nothing. The backing field is touched
    ''' only here, and executeBuchungen empties the list rather than replacing it.
    ''' </summary>
    Private ReadOnly Property lagerPlatzBuchungenBeforeSave As LagerplatzBuchungCollection
        Get
            If (_lagerplatzBuchungenBeforeSave Is Nothing) Then
                _lagerplatzBuchungenBeforeSave = New LagerplatzBuchungCollection()
            End If
            Return _lagerplatzBuchungenBeforeSave
        End Get
    End Property

    ''' <summary>
    ''' Created lazily like lagerPlatzBuchungenBeforeSave, so MovePalette and
    ''' processKorrekturUmbuchung can add to it without a null check.
    ''' </summary>
    Private ReadOnly Property lagerplatzBuchungsenAfterSave As LagerplatzBuchungCollection
        Get
            If (_lagerplatzBuchungsenAfterSave Is Nothing) Then
                _lagerplatzBuchungsenAfterSave = New LagerplatzBuchungCollection()
            End If
            Return _lagerplatzBuchungsenAfterSave
        End Get
    End Property
#End Region

    ''' True if no Database operations are needed
    Private _offlineMode As Boolean = False

    ''' <summary>
    ''' Read only by the ExtractPalette overloads for BelegPosition and BelegStueckliste. When True
    ''' they skip the reverse synchronize and the tracking event for the matched position, but still
    ''' remove the palette from the current collection.
    ''' </summary>
    Public Property OfflineMode As Boolean
        Get
            Return _offlineMode
        End Get
        Set(value As Boolean)
            _offlineMode = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the concrete KomBelegManager. The Errors setter also writes through this property,
    ''' so both managers share one ApplicationStateInfo.
    ''' </summary>
    Public ReadOnly Property KommBelegManager As KomBelegManager
        Get
            Return _kombelegManager
        End Get
    End Property

    ''' <summary>
    ''' Explicit implementation, so IPalettenManager.KommBelegManager returns the same instance
    ''' typed as IKomBelegManager.
    ''' </summary>
    Private ReadOnly Property IKommBelegManagerIKommBelegManager As IKomBelegManager Implements IPalettenManager.KommBelegManager
        Get
            Return KommBelegManager
        End Get
    End Property

    Dim _ignoreGARRITIX As Boolean = False

    ''' <summary>
    ''' Within this class only executeBuchungen changes it: it forces True while each booking saves
    ''' and restores the entry value in its Finally. Code that reads it during a booking save
    ''' therefore sees True.
    ''' </summary>
    Public Property IgnoreGARRITIX As Boolean Implements IPalettenManager.IgnoreGARRITIX
        Get
            Return _ignoreGARRITIX
        End Get
        Set(value As Boolean)
            _ignoreGARRITIX = value
        End Set
    End Property

    Dim _ignorePrepareLagerbuchung As Boolean = False

    ''' <summary>
    ''' When True, AddPalette2Palette and PrepareDelete(LagerplatzBuchung) do not call
    ''' PreparePaletteUmbuchung. Attaching a child or reversing a transfer then queues no transfer
    ''' bookings for the child palette.
    ''' </summary>
    Public Property IgnorePrepareLagerbuchung As Boolean Implements IPalettenManager.IgnorePrepareLagerbuchung
        Get
            Return _ignorePrepareLagerbuchung
        End Get
        Set(value As Boolean)
            _ignorePrepareLagerbuchung = value
        End Set
    End Property

    ''' <summary>
    ''' Re-exposes the base print job id so that it can implement the interface member.
    ''' </summary>
    Public Shadows ReadOnly Property PalettenDruckJobId As Integer Implements IPalettenManager.PalettenDruckJobId
        Get
            Return MyBase.PalettenDruckJobId
        End Get
    End Property

    ''' <summary>
    ''' Builds a manager without tracking origin data. The base is constructed and initialised
    ''' first, then the update list and the KomBelegManager are created. Unlike the other
    ''' constructor, this one does not assign _behaviourConfig itself.
    ''' </summary>
    Public Sub New(ByVal mandant As Renlarex.OfficeLine.Engine.Mandant, ByVal behaviourConfiguration As BehaviorConfiguration, ByVal silentMode As Boolean)
        MyBase.New(mandant, behaviourConfiguration, silentMode)
        MyBase.Initialize(mandant, Nothing, silentMode)
        If behaviourConfiguration Is Nothing Then Throw New ArgumentNullException("behaviourConfiguration")
        Me._palettenUpdateOnExecute = New List(Of Palette)
        _kombelegManager = New KomBelegManager(_man, Me, Me.Errors)

    End Sub


    ''' <summary>
    ''' Follows the same sequence as the first constructor. The verursache values and mashineId go
    ''' to both Initialize and the KomBelegManager, so the two are set up with the same origin data,
    ''' and _behaviourConfig is assigned explicitly.
    ''' </summary>
    Public Sub New(ByVal mandant As Renlarex.OfficeLine.Engine.Mandant, ByVal behaviourConfiguration As BehaviorConfiguration, ByVal verursacheTyp As Integration.TrackingEventType, ByVal verursacheTypDetaliert As String, ByVal verursacheId As Long, ByVal mashineId As String, ByVal silentMode As Boolean)
        MyBase.New(mandant, behaviourConfiguration, silentMode)
        MyBase.Initialize(mandant, Nothing, verursacheTyp, verursacheTypDetaliert, verursacheId, mashineId, silentMode)
        If behaviourConfiguration Is Nothing Then
            Throw New ArgumentNullException(NameOf(behaviourConfiguration))
        End If
        Me._palettenUpdateOnExecute = New List(Of Palette)
        _behaviourConfig = behaviourConfiguration
        _kombelegManager = New KomBelegManager(_man, Me, Me.Errors, verursacheTyp, verursacheTypDetaliert, verursacheId, mashineId)

    End Sub

    Public Shadows ReadOnly Property BehaviorConfig As BehaviorConfiguration Implements IPalettenManager.BehaviorConfig
        Get
            Return MyBase.BehaviorConfig
        End Get
    End Property

    ''' <summary>
    ''' Setting Errors replaces the base object and then hands the same instance to
    ''' KommBelegManager, so errors from splits and from this manager land in one list. Setting only
    ''' MyBase.Errors would leave the KomBelegManager writing to the old object.
    ''' </summary>
    Public Shadows Property Errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo Implements IPalettenManager.Errors
        Get
            Return MyBase.Errors
        End Get
        Set(value As Renlarex.OfficeLine.Shared.ApplicationStateInfo)
            MyBase.Errors = value
            KommBelegManager.Errors = Me.Errors
        End Set
    End Property

    ''' <summary>
    ''' PalettenQuell, PalettenZiel and PalettenPrint are the base collections. synchronizeEntnahme
    ''' and synchronizeNone add source palettes to PalettenQuell; those two and synchronizeZugang
    ''' add result palettes to PalettenZiel. ExecuteBeforeOL refreshes the keys in both.
    ''' </summary>
    Public Shadows ReadOnly Property PalettenQuell As PalettenCollectionBase Implements IPalettenManager.PalettenQuell
        Get
            Return MyBase.PalettenQuell
        End Get
    End Property

    Public Shadows ReadOnly Property PalettenZiel As PalettenCollectionBase Implements IPalettenManager.PalettenZiel
        Get
            Return MyBase.PalettenZiel
        End Get
    End Property

    Public Shadows ReadOnly Property PalettenPrint As PalettenCollectionBase Implements IPalettenManager.PalettenPrint
        Get
            Return MyBase.PalettenPrint
        End Get
    End Property

    Public Shadows ReadOnly Property Properties As Renlarex.OfficeLine.Shared.ParameterBag Implements IPalettenManager.Properties
        Get
            Return MyBase.Properties
        End Get
    End Property

    ''' <summary>
    ''' Returns pal.Clone() rather than the instance the base returned. Code in this class that must
    ''' change lasting palette data uses GetPaletteStamm, MyBase.GetPalette or _palettenStamm
    ''' instead. Nothing from the base stays Nothing.
    ''' </summary>
    Public Overrides Function GetPalette(ByVal versandeinheit As String, ByVal belegjahr As Short) As Palette
        Dim pal = MyBase.GetPalette(versandeinheit, belegjahr)
        If pal Is Nothing Then Return Nothing
        Return pal.Clone()
    End Function

    ''' <summary>
    ''' Interface adapter over the cloning GetPalette override.
    ''' </summary>
    Public Function GetPalette1(ByVal versandeinheit As String, ByVal belegjahr As Short) As IPalette Implements IPalettenManager.GetPalette
        Return GetPalette(versandeinheit, belegjahr)
    End Function

    ''' <summary>
    ''' Forwards to MyBase.GetPaletteStamm without the Clone step that GetPalette adds.
    ''' </summary>
    Public Function GetPaletteStamm(ByVal versandeinheit As String, ByVal belegjahr As Short) As IPalette Implements IPalettenManager.GetPaletteStamm
        Return MyBase.GetPaletteStamm(versandeinheit, belegjahr)
    End Function
    ''' <summary>
    ''' Interface-level lookup that always asks for a partial palette (fullpalette False), so a
    ''' palette with several positions comes back trimmed to the requested one.
    ''' </summary>
    Public Overrides Function GetPalettePos(versandeinheit As String, belegjahr As Short, stId As Integer) As PalettePosition
        Return Me.GetPalettePos(versandeinheit, belegjahr, stId, False)
    End Function

    ''' <summary>
    ''' Interface adapter over the partial GetPalettePos.
    ''' </summary>
    Public Function GetPalettePos1(ByVal versandeinheit As String, ByVal belegjahr As Short, ByVal stId As Integer) As IPalettePosition Implements IPalettenManager.GetPalettePos
        Return GetPalettePos(versandeinheit, belegjahr, stId)
    End Function

    ''' <summary>
    ''' Positions are keyed as Versandeinheit:Belegjahr:StID; for example "ABC", 24 and 3 give
    ''' "ABC:24:3". The palette comes from the GetPalette override, so the trimming below acts on
    ''' the object produced by its Clone call. With fullpalette False, the result's ParentPalette
    ''' holds only the requested position.
    ''' </summary>
    Public Overloads Function GetPalettePos(ByVal versandeinheit As String, ByVal belegjahr As Short, ByVal stId As Integer, ByVal fullpalette As Boolean) As PalettePosition
        Dim pal As Palette = Me.GetPalette(versandeinheit, belegjahr)
        If pal Is Nothing Then Return Nothing

        If pal.Positionen.Contains(String.Format("{0}:{1}:{2}", versandeinheit, belegjahr, stId)) Then
            If Not fullpalette Then
                ' A palette with a single position is always returned whole, because trimming
                ' would change nothing.
                fullpalette = (pal.Positionen.Count = 1)
            End If
            If fullpalette Then
                'fullPalette
                Return pal.Positionen(String.Format("{0}:{1}:{2}", versandeinheit, belegjahr, stId))
            Else
                'Partial Palette
                If pal.Positionen.Count = 1 Then
                    Return pal.Positionen(String.Format("{0}:{1}:{2}", versandeinheit, belegjahr, stId))
                Else
                    Dim ret As PalettePosition =
                            pal.Positionen(String.Format("{0}:{1}:{2}", versandeinheit, belegjahr, stId))
                    ' For a partial request on a multi-position palette, every other position is
                    ' removed from this palette object, so callers see a ParentPalette holding
                    ' exactly the requested position. For example, positions 1, 2 and 3 with stId
                    ' 2 leave only 2.
                    pal.Positionen.Clear()
                    pal.Positionen.Add(ret)
                    Return ret
                End If
            End If
        Else
            ' An unknown key appends error 1000 to Errors and returns Nothing. The key-based
            ' AddPalette overloads pass that Nothing on instead of throwing.
            Errors.AppendError(1000, String.Format(My.Resources.Resources.ErrorPalettePosNotExists, String.Format("{0}:{1}:{2}", versandeinheit, belegjahr, stId)))
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Makes pal a child of vaterPalette. Three forms of identity make the call a no-op: the same
    ''' reference, the same Versandeinheit and Belegjahr, or, for palettes without a Versandeinheit,
    ''' the same CollectionKey. A palette without a Versandeinheit must already be in
    ''' _palettenStamm, otherwise ArgumentException is thrown.
    ''' </summary>
    Public Sub AddPalette2Palette(ByVal vaterPalette As Palette, ByVal pal As Palette)
        If pal Is vaterPalette Then Return
        Dim checkPal As Palette
        If Not String.IsNullOrEmpty(pal.Versandeinheit) Then
            If pal.Versandeinheit = vaterPalette.Versandeinheit And pal.Belegjahr = vaterPalette.Belegjahr Then Return
            ' With a Versandeinheit, the GetPaletteStamm entry is changed, not the object the
            ' caller passed.
            checkPal = MyBase.GetPaletteStamm(pal.Versandeinheit, pal.Belegjahr)
        Else
            If pal.CollectionKey = vaterPalette.CollectionKey Then
                Return
            Else
                If Not _palettenStamm.Contains(pal.CollectionKey) Then
                    Throw New ArgumentException(String.Format("Pal:{0} Falsches Argument", pal.CollectionKey))
                End If
                checkPal = _palettenStamm(pal.CollectionKey)
            End If
        End If
        ' The father is also swapped for its GetPaletteStamm entry when it has a Versandeinheit,
        ' so the child's VaterPalette points at that entry rather than at the caller's object.
        Dim updatePal As Palette = vaterPalette
        If Not String.IsNullOrEmpty(updatePal.Versandeinheit) Then
            updatePal = MyBase.GetPaletteStamm(updatePal.Versandeinheit, updatePal.Belegjahr)
        End If
        ' Only children with a Versandeinheit get transfer bookings. The target place is read from
        ' the vaterPalette argument, not from updatePal, and PreparePaletteUmbuchung also walks
        ' the child's own children.
        If Not String.IsNullOrEmpty(checkPal.Versandeinheit) Then
            'Bei lager gibt es bereitz umbuchungen im am ende eine Korektur umbuchung
            If Not IgnorePrepareLagerbuchung Then Me.PreparePaletteUmbuchung(checkPal, vaterPalette.LagerplatzID, "IU", "")
        End If
        ' Order matters: RemovePaletteFromVater runs while checkPal still carries its old
        ' VaterPalette.
        RemovePaletteFromVater(checkPal)
        'Parentreferenz setzen
        checkPal.VaterPalette = updatePal
        'Tracking erzeugen
        Dim evt As New TrackingEvent(False)
        evt.EventType = TrackingEventType.Modify
        evt.Palette = checkPal.Clone(False)
        evt.LagerWirkung = PalLagerWirkung.keine
        evt.EventTypDetaliert = String.Format("Vater: {0}", checkPal.VaterPalette.ToString())
        Me.TrackingQueue.enqueue(_man, evt)

        evt = New TrackingEvent(False)
        evt.EventType = TrackingEventType.Modify
        evt.Palette = checkPal.VaterPalette.Clone(False)
        evt.LagerWirkung = PalLagerWirkung.keine
        evt.EventTypDetaliert = String.Format("Kind: {0}", checkPal.ToString())
        Me.TrackingQueue.enqueue(_man, evt)
    End Sub

    ''' <summary>
    ''' Kept public so that IPalettenManager can reach the base implementation.
    ''' </summary>
    Public Sub RemovePaletteFromVater(ByVal pal As IPalette) Implements IPalettenManager.RemovePaletteFromVater
        MyBase.RemovePaletteFromVater(pal)
    End Sub

    ''' <summary>
    ''' Re-attaches children to fathers that appear in the same Beleg, and runs only when
    ''' LagerWirkung is Bestand. PrepareDelete(Beleg) calls it after reversing the configuration, so
    ''' there it is the reversed LagerWirkung that is tested.
    ''' </summary>
    Public Sub RestoreParentReferences(ByVal beleg As Beleg)
        If _behaviourConfig.LagerWirkung <> PalLagerWirkung.Bestand Then Return
        ' Beleg-level palettes are keyed as Versandeinheit:Belegjahr, for example "P1:24". Each
        ' position palette whose VaterVersandeinheit and VaterBelegJahr form a key found here is
        ' linked to that father through AddPalette2Palette, using GetPaletteStamm entries for
        ' both.
        Dim palletten = PalettenDataProvider.GetPaletten(_man, beleg, False)
        For Each bp In beleg.Positionen
            Dim palletten1 = PalettenDataProvider.GetPaletten(_man, bp)
            For Each pal As Palette In palletten1
                If String.IsNullOrEmpty(pal.VaterVersandeinheit) Then Continue For
                If palletten.Contains(String.Format("{0}:{1}", pal.VaterVersandeinheit, pal.VaterBelegJahr)) Then
                    'Beleg enthält vaterpalette --> position wird gefunden und als merge gesetzt
                    Dim pal1 = MyBase.GetPaletteStamm(pal.Versandeinheit, pal.Belegjahr)
                    Dim pal2 = MyBase.GetPaletteStamm(pal.VaterVersandeinheit, pal.VaterBelegJahr)
                    AddPalette2Palette(pal2, pal1)
                End If
            Next
            ' Baugruppe positions also carry palettes in their Stücklisten. Those are searched
            ' recursively against the same Beleg-level collection.
            If bp.Stuecklistentyp = Stuecklistentyp.Baugruppe Then
                For Each stl In bp.Stueckliste
                    RestoreParentReferences(stl, palletten)
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Goes depth-first: nested Baugruppe Stücklisten are handled before this one's own palettes.
    ''' Unlike the Beleg overload, it has no LagerWirkung check of its own.
    ''' </summary>
    Public Sub RestoreParentReferences(ByVal stueckliste As BelegStueckliste, paletten As PalettenCollection)
        If stueckliste.Stuecklistentyp = Stuecklistentyp.Baugruppe Then
            For Each stl In stueckliste.Stuecklisten
                RestoreParentReferences(stl, paletten)
            Next
        End If
        Dim palletten1 = PalettenDataProvider.GetPaletten(_man, stueckliste)
        For Each pal As Palette In palletten1
            If String.IsNullOrEmpty(pal.VaterVersandeinheit) Then Continue For
            If paletten.Contains(String.Format("{0}:{1}", pal.VaterVersandeinheit, pal.VaterBelegJahr)) Then
                'Beleg enthält vaterpalette --> position wird gefunden und als merge gesetzt
                Dim pal1 = MyBase.GetPaletteStamm(pal.Versandeinheit, pal.Belegjahr)
                Dim pal2 = MyBase.GetPaletteStamm(pal.VaterVersandeinheit, pal.VaterBelegJahr)
                AddPalette2Palette(pal2, pal1)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies a palette into a Beleg without stock checks, synchronize or tracking. An empty
    ''' palette is added once at Beleg level, and a CollectionKey already present is skipped. For a
    ''' palette with positions, each position is added to the Beleg through AbfBelegIntegration, the
    ''' created Belegposition is looked up by Artikelnummer, AuspraegungID and LagerplatzID, and the
    ''' position is attached with AddPaletteOffline.
    ''' </summary>
    Public Sub AddPalette2Beleg(ByVal pal As Palette, ByVal olBeleg As Beleg)
        If pal.Positionen.Count = 0 Then
            If PalettenDataProvider.GetPaletten(_man, olBeleg, False).Contains(pal.CollectionKey) Then
                'Paletter bereits in Beleg enthalten 
            Else
                PalettenDataProvider.GetPaletten(_man, olBeleg, False).Add(pal.Clone())
            End If

        Else
            For Each bp1 In pal.Positionen
                Dim bp = CType(bp1, PalettePosition)
                AbfBelegIntegration.Add2Beleg(_man, olBeleg, PalettenConvertor.ToLagerPositionWithArtikelnummer(bp))
                Dim belegPosOriginal = AbfBelegIntegration.GetAbfBelegPosition(_man, olBeleg, bp.Artikelnummer, bp.AuspraegungID, pal.LagerplatzID)
                AddPaletteOffline(bp, bp.ToLagerPosition(), bp.Collis, belegPosOriginal)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Attaches an empty palette to a Beleg. validatePalette runs with a required quantity of 0, so
    ''' the configuration is not reversed, and a failed check returns Nothing with the reason in
    ''' Errors. The return value is the Clone(False) that went into the Beleg collection, not the
    ''' argument.
    ''' </summary>
    Public Function AddPalette(ByVal pal As Palette, ByVal olBeleg As Beleg) As Palette
        Try
            If pal.Positionen.Count > 0 Then Throw New NotImplementedException("Not implemented for palette with positions")
            If Not validatePalette(pal, 0D) Then Return Nothing
            Dim viewPal As Palette = pal.Clone(False)
            PalettenDataProvider.GetPaletten(_man, olBeleg, False).Add(viewPal)
            Return viewPal
        Catch ex As Exception
            ' Every exception, including the NotImplementedException for palettes with positions,
            ' is rethrown as OfficeLineException 25020. The message names the Versandeinheit or,
            ' if that is empty, the CollectionKey.
            Throw New Renlarex.OfficeLine.Shared.OfficeLineException(25020, String.Format("Palette '{0}' hinzufügen fehlgeschlagen. Grund {1}", If(String.IsNullOrEmpty(pal.Versandeinheit), pal.CollectionKey, pal.Versandeinheit), ex.Message))
        End Try
    End Function


    ''' <summary>
    ''' Interface adapter for attaching an empty palette to a Beleg.
    ''' </summary>
    Public Function AddPalette1(ByVal pal1 As IPalette, ByVal olBeleg As Beleg) As IPalette Implements IPalettenManager.AddPalette
        Return AddPalette(pal1, olBeleg)
    End Function
#Region "AddPalette Strung/ GO"



    ''' <summary>
    ''' Resolves the position by key through GetPalettePos, which yields a palette trimmed to that
    ''' position, and hands it to the PalettePosition overload. Nothing from the lookup, with the
    ''' error already in Errors, is returned as it is.
    ''' </summary>
    Public Function AddPalette(ByVal versandeinheit As String, ByVal belegjahr As Short, stId As Integer, ByVal lagerPosition As LagerPosition, ByVal collis As Integration.ColliCollection, ByVal destinationPalette As Palette, ByVal belegPosition As BelegPosition) As PalettePosition
        If String.IsNullOrEmpty(versandeinheit) Then Throw New ArgumentNullException("versandeinheit")
        If belegPosition Is Nothing Then Throw New ArgumentNullException("belegPosition")
        Dim pal As PalettePosition = Me.GetPalettePos(versandeinheit, belegjahr, stId)
        If pal Is Nothing Then Return Nothing
        Return AddPalette(pal, lagerPosition, collis, destinationPalette, belegPosition)
    End Function


    Public Function AddPalette1(ByVal versandeinheit As String, ByVal belegjahr As Short, ByVal stId As Integer, ByVal lagerPosition As LagerPosition, ByVal collis As ColliCollection, ByVal destinationPalette As IPalette, ByVal belegPosition As BelegPosition) As IPalettePosition Implements IPalettenManager.AddPalette
        Return AddPalette(versandeinheit, belegjahr, stId, lagerPosition, collis, destinationPalette, belegPosition)
    End Function
#End Region
    ''' <summary>
    ''' Books a palette position onto a Belegposition in this order: optional already-in-stock
    ''' check, validation against the booked quantity, synchronize by LagerWirkung, one tracking
    ''' event, place update, Bruttowert refresh, and merge into the palettes stored on the
    ''' Belegposition. The returned position is the one synchronizePalette produced, not the
    ''' argument.
    ''' </summary>
    Public Function AddPalette(ByVal palettePos As PalettePosition, ByVal lagerPosition As LagerPosition, ByVal collis As ColliCollection, ByVal destinationPalette As Palette, ByVal belegPosition As BelegPosition) As PalettePosition

        'ParentPalette suchen (nur stammdaten)
        'position anhängen (alte referens kopieren)
        'ParentDaten setzen
        If palettePos Is Nothing Then Throw New ArgumentNullException("PalettePosition")
        ' Only positions with the user property USER_MengeKg, under LagerWirkung Bestand and with
        ' a Versandeinheit, get this lookup of IstInBestand in abaPaletten. It sits outside the
        ' Try, so its OfficeLineException reaches the caller unwrapped rather than as 25020.
        If palettePos.UserProperties.Contains("USER_MengeKg") Then
            If _behaviourConfig.LagerWirkung = PalLagerWirkung.Bestand And Not String.IsNullOrEmpty(palettePos.Versandeinheit) Then
                ' Single quotes in the Versandeinheit are doubled for the SQL literal; for
                ' example, O'K becomes O''K.
                Dim query As String = String.Format("Mandant = {0} And versandeinheit = '{1}' and BelegJahr = {2}", _man.Id, palettePos.Versandeinheit.Replace("'", "''"), palettePos.Belegjahr)
                If _man.MainDevice.GenericConnection.Lookup.GetBoolean("IstInBestand", "abaPaletten", query) Then
                    Throw New Renlarex.OfficeLine.Shared.OfficeLineException(String.Format("Palette {0} bereits in bestand", palettePos.ParentPalette.ToString()))
                End If
            End If
        End If

        Try
            'Bei reversen Buchungen muss der bestand auf Ja gesetzt werden
            If Not validatePalette(palettePos.ParentPalette, lagerPosition.MengeBasis) Then Return Nothing

            ' From here on palettePos is the synchronized position, which sits on a palette copy.
            ' The event, the place update and the merge below all use it.
            palettePos = synchronizePalette(palettePos, lagerPosition, collis, Nothing)

            Dim evnt As New TrackingEvent(_behaviourConfig.IsReversed)
            evnt.BelegPosition = belegPosition
            evnt.PalettePos = palettePos
            evnt.LagerPos = lagerPosition
            evnt.LagerWirkung = _behaviourConfig.LagerWirkung
            Me.TrackingQueue.enqueue(_man, evnt)

            ' Only Bestand and keine store the booking's PlatzHandle on the palette here. Under
            ' Jahreszugang and jahresZugangMitBestand this method changes no place.
            If Me._behaviourConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.Bestand Then
                Me.GetPalette(palettePos.Versandeinheit, palettePos.Belegjahr).LagerplatzID = lagerPosition.PlatzHandle
                palettePos.ParentPalette.LagerplatzID = lagerPosition.PlatzHandle
            End If
            If Me._behaviourConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.keine Then
                palettePos.ParentPalette.LagerplatzID = lagerPosition.PlatzHandle
            End If
            ' Recomputes the Bruttowert only for Erfassungsart 4000 documents that have a
            ' Nachnahme payment condition; see refreshBruttoBetrag.
            Me.refreshBruttoBetrag(palettePos, belegPosition)
            ' This code keeps one entry per palette CollectionKey on the Belegposition: a second
            ' booking of the same palette is merged into the existing entry instead of being
            ' added.
            If PalettenDataProvider.GetPaletten(_man, belegPosition).Contains(palettePos.ParentPalette.CollectionKey) Then
                PalettenDataProvider.GetPaletten(_man, belegPosition)(palettePos.ParentPalette.CollectionKey).Merge(palettePos)
            Else
                PalettenDataProvider.GetPaletten(_man, belegPosition).Add(palettePos.ParentPalette)
            End If

            Return palettePos
        Catch ex As Exception
            ' Any failure inside the Try, including one from validatePalette or synchronize, is
            ' rethrown as OfficeLineException 25020 with the palette name and the original
            ' message.
            Throw New Renlarex.OfficeLine.Shared.OfficeLineException(25020, String.Format("Palette '{0}' hinzufügen fehlgeschlagen. Grund {1}", If(String.IsNullOrEmpty(palettePos.Versandeinheit), palettePos.ParentPalette.CollectionKey, palettePos.Versandeinheit), ex.Message))
        End Try
    End Function


    ''' <summary>
    ''' Stückliste variant of the BelegPosition overload, with the same steps. The event carries
    ''' stueckliste.Parent as BelegPosition plus the Stückliste itself, the Bruttowert uses the
    ''' parent Belegposition, and palettes are merged into the Stückliste's collection.
    ''' </summary>
    Public Function AddPalette(ByVal palettePos As PalettePosition, ByVal lagerPosition As LagerPosition, ByVal collis As ColliCollection, ByVal destinationPalette As Palette, ByVal stueckliste As BelegStueckliste) As PalettePosition

        'ParentPalette suchen (nur stammdaten)
        'position anhängen (alte referens kopieren)
        'ParentDaten setzen
        If palettePos Is Nothing Then Throw New ArgumentNullException("PalettePosition")
        If palettePos.UserProperties.Contains("USER_MengeKg") Then
            If _behaviourConfig.LagerWirkung = PalLagerWirkung.Bestand And Not String.IsNullOrEmpty(palettePos.Versandeinheit) Then
                Dim query As String = String.Format("Mandant = {0} And versandeinheit = '{1}' and BelegJahr = {2}", _man.Id, palettePos.Versandeinheit.Replace("'", "''"), palettePos.Belegjahr)
                If _man.MainDevice.GenericConnection.Lookup.GetBoolean("IstInBestand", "abaPaletten", query) Then
                    Throw New Renlarex.OfficeLine.Shared.OfficeLineException(String.Format("Palette {0} bereits in bestand", palettePos.ParentPalette.ToString()))
                End If
            End If
        End If

        Try
            'Bei reversen Buchungen muss der bestand auf Ja gesetzt werden
            If Not validatePalette(palettePos.ParentPalette, lagerPosition.MengeBasis) Then Return Nothing

            palettePos = synchronizePalette(palettePos, lagerPosition, collis, Nothing)

            Dim evnt As New TrackingEvent(_behaviourConfig.IsReversed)
            evnt.BelegPosition = stueckliste.Parent 'BelegPosX für die Speichherung der PalettePos wichtig.
            evnt.Stueckliste = stueckliste
            evnt.PalettePos = palettePos
            evnt.LagerPos = lagerPosition
            evnt.LagerWirkung = _behaviourConfig.LagerWirkung
            Me.TrackingQueue.enqueue(_man, evnt)

            If Me._behaviourConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.Bestand Then
                Me.GetPalette(palettePos.Versandeinheit, palettePos.Belegjahr).LagerplatzID = lagerPosition.PlatzHandle
                palettePos.ParentPalette.LagerplatzID = lagerPosition.PlatzHandle
            End If
            If Me._behaviourConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.keine Then
                palettePos.ParentPalette.LagerplatzID = lagerPosition.PlatzHandle
            End If
            Me.refreshBruttoBetrag(palettePos, stueckliste.Parent)
            If PalettenDataProvider.GetPaletten(_man, stueckliste).Contains(palettePos.ParentPalette.CollectionKey) Then
                PalettenDataProvider.GetPaletten(_man, stueckliste)(palettePos.ParentPalette.CollectionKey).Merge(palettePos)
            Else
                PalettenDataProvider.GetPaletten(_man, stueckliste).Add(palettePos.ParentPalette)
            End If

            Return palettePos
        Catch ex As Exception
            Throw New Renlarex.OfficeLine.Shared.OfficeLineException(25020, String.Format("Palette '{0}' hinzufügen fehlgeschlagen. Grund {1}", If(String.IsNullOrEmpty(palettePos.Versandeinheit), palettePos.ParentPalette.CollectionKey, palettePos.Versandeinheit), ex.Message))
        End Try
    End Function


    Public Function AddPalette1(ByVal palettePos As IPalettePosition, ByVal lagerPosition As LagerPosition, ByVal collis As ColliCollection, ByVal destinationPalette As IPalette, ByVal belegPosition As BelegPosition) As IPalettePosition Implements IPalettenManager.AddPalette
        ' Adapter that forwards to the BelegPosition overload.
        Return AddPalette(palettePos, lagerPosition, collis, destinationPalette, belegPosition)
    End Function

    ''' <summary>
    ''' Attaches a position to a Belegposition without validation, synchronize or tracking. The
    ''' quantity from lagerPosition and collis is set on a one-position copy of the palette, which
    ''' is recalculated and registered in _palettenUpdateOnExecute so that ExecuteBeforeOL can pass
    ''' its LagerplatzID to matching KomBelege.
    ''' </summary>
    Public Function AddPaletteOffline(ByVal palettePos As PalettePosition, ByVal lagerPosition As LagerPosition, ByVal collis As Integration.ColliCollection, ByVal belegPosition As BelegPosition) As PalettePosition
        If palettePos Is Nothing Then Throw New ArgumentNullException("PalettePosition")
        Try
            ' A palette still marked EntityStateNew is registered in its original form as well, in
            ' addition to the copy added below.
            If palettePos.ParentPalette.EntityStateNew Then Me._palettenUpdateOnExecute.Add(palettePos.ParentPalette)

            If palettePos.ParentPalette.Positionen.Count > 1 Then
                ' The palette copy gets a position with the same StID, takes all values through
                ' CopyTo, and then takes the booked quantity through SetMenge before Recalc(True).
                Dim tmppal As Palette = palettePos.ParentPalette.Clone(False)
                Dim tmpPPos As PalettePosition = tmppal.AddPosition(palettePos.StID)
                palettePos.CopyTo(tmpPPos)
                tmpPPos.SetMenge(lagerPosition, collis)
                tmpPPos.ParentPalette.Recalc(True)
                Me._palettenUpdateOnExecute.Add(tmpPPos.ParentPalette)
                palettePos = tmpPPos
            Else
                Dim tmppal As Palette = palettePos.ParentPalette.Clone(False)
                Dim tmpPPos As PalettePosition = tmppal.AddPosition(palettePos.StID)
                palettePos.CopyTo(tmpPPos)
                tmpPPos.SetMenge(lagerPosition, collis)
                tmpPPos.ParentPalette.Recalc(True)
                Me._palettenUpdateOnExecute.Add(tmpPPos.ParentPalette)
                palettePos = tmpPPos
            End If
            ' An existing entry for the same palette on the Belegposition is merged instead of
            ' duplicated.
            If PalettenDataProvider.GetPaletten(_man, belegPosition).Contains(palettePos.ParentPalette.CollectionKey) Then
                'sollte schon eine Position vorhanden sein wird das Merge auf der RV und Lager Ebene gemacht
                PalettenDataProvider.GetPaletten(_man, belegPosition)(palettePos.ParentPalette.CollectionKey).Merge(palettePos)
            Else
                PalettenDataProvider.GetPaletten(_man, belegPosition).Add(palettePos.ParentPalette)
            End If
            Return palettePos

        Catch ex As Exception
            Throw New Renlarex.OfficeLine.Shared.OfficeLineException(25020, String.Format("Palette '{0}' hinzufügen fehlgeschlagen. Grund {1}", If(String.IsNullOrEmpty(palettePos.Versandeinheit), palettePos.ParentPalette.CollectionKey, palettePos.Versandeinheit), ex.Message))
        End Try
    End Function


    ''' <summary>
    ''' Stückliste variant of AddPaletteOffline, with the same copy-and-register steps, merged into
    ''' the Stückliste's palette collection.
    ''' </summary>
    Public Function AddPaletteOffline(ByVal palettePos As PalettePosition, ByVal lagerPosition As LagerPosition, ByVal collis As ColliCollection, ByVal stueckliste As BelegStueckliste) As PalettePosition
        If palettePos Is Nothing Then Throw New ArgumentNullException("PalettePosition")
        Try
            If palettePos.ParentPalette.EntityStateNew Then Me._palettenUpdateOnExecute.Add(palettePos.ParentPalette)

            If palettePos.ParentPalette.Positionen.Count > 1 Then
                Dim tmppal As Palette = palettePos.ParentPalette.Clone(False)
                Dim tmpPPos As PalettePosition = tmppal.AddPosition(palettePos.StID)
                palettePos.CopyTo(tmpPPos)
                tmpPPos.SetMenge(lagerPosition, collis)
                tmpPPos.ParentPalette.Recalc(True)
                Me._palettenUpdateOnExecute.Add(tmpPPos.ParentPalette)
                palettePos = tmpPPos
            Else
                Dim tmppal As Palette = palettePos.ParentPalette.Clone(False)
                Dim tmpPPos As PalettePosition = tmppal.AddPosition(palettePos.StID)
                palettePos.CopyTo(tmpPPos)
                tmpPPos.SetMenge(lagerPosition, collis)
                tmpPPos.ParentPalette.Recalc(True)
                Me._palettenUpdateOnExecute.Add(tmpPPos.ParentPalette)
                palettePos = tmpPPos
            End If
            If PalettenDataProvider.GetPaletten(_man, stueckliste).Contains(palettePos.ParentPalette.CollectionKey) Then
                'sollte schon eine Position vorhanden sein wird das Merge auf der RV und Lager Ebene gemacht
                PalettenDataProvider.GetPaletten(_man, stueckliste)(palettePos.ParentPalette.CollectionKey).Merge(palettePos)
            Else
                PalettenDataProvider.GetPaletten(_man, stueckliste).Add(palettePos.ParentPalette)
            End If
            Return palettePos

        Catch ex As Exception
            Throw New Renlarex.OfficeLine.Shared.OfficeLineException(25020, String.Format("Palette '{0}' hinzufügen fehlgeschlagen. Grund {1}", If(String.IsNullOrEmpty(palettePos.Versandeinheit), palettePos.ParentPalette.CollectionKey, palettePos.Versandeinheit), ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Interface overload without collis; it passes Nothing for them.
    ''' </summary>
    Public Function AddPaletteOffline(ByVal palettePos As IPalettePosition, ByVal lagerPosition As LagerPosition, ByVal belegPosition As BelegPosition) As IPalettePosition Implements IPalettenManager.AddPaletteOffline
        Return AddPaletteOffline(palettePos, lagerPosition, Nothing, belegPosition)
    End Function

    Public Function AddPaletteOffline1(ByVal palettePos As IPalettePosition, ByVal lagerPosition As LagerPosition, ByVal collis As ColliCollection, ByVal belegPosition As BelegPosition) As IPalettePosition Implements IPalettenManager.AddPaletteOffline
        Return AddPaletteOffline(palettePos, lagerPosition, collis, belegPosition)
    End Function

#Region "AddPalette Lagerplatzumbuchung"


    ''' <summary>
    ''' Key-based entry for Lagerplatzbuchungen. Both the Versandeinheit and the booking must be
    ''' given, and an unknown key yields Nothing from GetPalettePos.
    ''' </summary>
    Public Function AddPalette(ByVal versandeinheit As String, ByVal belegjahr As Short, stId As Integer, ByVal lagerPosition As LagerPosition, ByVal collis As Integration.ColliCollection, ByVal destinationPalette As Palette, ByVal lagerbuchung As belnetorLagerplatzBuchung, ByVal zielLagerPlatz As Integer) As PalettePosition
        If String.IsNullOrEmpty(versandeinheit) Then Throw New ArgumentNullException("versandeinheit")
        If lagerbuchung Is Nothing Then Throw New ArgumentNullException("lagerbuchung")
        Dim pal As PalettePosition = Me.GetPalettePos(versandeinheit, belegjahr, stId)
        If pal Is Nothing Then Return Nothing Else Return Me.AddPalette(pal, lagerPosition, collis, destinationPalette, lagerbuchung, zielLagerPlatz)
    End Function


    Public Function AddPalette1(ByVal versandeinheit As String, ByVal belegjahr As Short, ByVal stId As Integer, ByVal lagerPosition As LagerPosition, ByVal collis As Integration.ColliCollection, ByVal destinationPalette As IPalette, ByVal lagerbuchung As Integration.belnetorLagerplatzBuchung, ByVal zielLagerPlatz As Integer) As IPalettePosition Implements IPalettenManager.AddPalette
        Return AddPalette(versandeinheit, belegjahr, stId, lagerPosition, collis, destinationPalette, lagerbuchung, zielLagerPlatz)
    End Function

#End Region

    ''' <summary>
    ''' Books a palette position onto a Lagerplatzbuchung that moves it to zielLagerPlatz.
    ''' Validation runs before the Try, so a rejected palette returns Nothing with the reason in
    ''' Errors instead of an exception. The event records the palette's current place as source and
    ''' zielLagerPlatz as target.
    ''' </summary>
    Public Function AddPalette(ByVal palettePos As PalettePosition, ByVal lagerPosition As LagerPosition, ByVal collis As Integration.ColliCollection, ByVal destinationPalette As Palette, ByVal lagerbuchung As LagerplatzBuchung, ByVal zielLagerPlatz As Integer) As PalettePosition
        If palettePos Is Nothing Then Throw New ArgumentNullException("PalettePosition")
        'ParentPalette suchen (nur stammdaten)
        'position anhängen (alte referens kopieren)
        'ParentDaten setzen
        If Not validatePalette(palettePos.ParentPalette, lagerPosition.MengeBasis) Then Return Nothing
        Try
            ' bMengeGleich decides whether the master palette moves too. It is True when the whole
            ' position quantity is booked, or for any Zugang movement. For example, a position of
            ' 10 with a booking of 10 gives True; a booking of 4 on a non-Zugang movement gives
            ' False.
            Dim bMengeGleich As Boolean = palettePos.MengeBasis = lagerPosition.MengeBasis

            'Lagerplatz hinterlegen
            If Not bMengeGleich Then
                bMengeGleich = lagerbuchung.Lagerbewegungsart.IstZugang
            End If

            Dim ret As PalettePosition = synchronizePalette(palettePos, lagerPosition, collis, Nothing)

            'Tracking erzeugen
            Dim evnt As New TrackingEvent(_behaviourConfig.IsReversed)
            evnt.LagerBuchung = lagerbuchung
            ' The source place is read from the argument's palette. synchronizePalette does not
            ' replace that palette here, because its result goes into ret.
            evnt.QuellLagerPlatzId = palettePos.ParentPalette.LagerplatzID
            evnt.ZielLagerPlatzId = zielLagerPlatz
            evnt.PalettePos = ret
            evnt.LagerPos = lagerPosition
            evnt.LagerWirkung = _behaviourConfig.LagerWirkung
            Me.TrackingQueue.enqueue(_man, evnt)

            ' Abgang bookings leave all places untouched. Otherwise the synchronized copy always
            ' gets the target place, while the master position's palette gets it only when
            ' bMengeGleich holds, so a partial transfer does not relocate the master palette.
            If Not lagerbuchung.Lagerbewegungsart.IstAbgang Then
                'Umbuchungen von bestandspaletten abweichungen bei abgängen werden von der lagerbuchung angepasst
                ret.ParentPalette.LagerplatzID = zielLagerPlatz
                If bMengeGleich Then
                    'wenn menge gleich wird immer der quell Lagerplatz gesetzt
                    'Paletten Stamdaten ändern
                    Me.GetPalettePosStamm(palettePos.Versandeinheit, palettePos.Belegjahr, palettePos.StID).ParentPalette.LagerplatzID = zielLagerPlatz
                End If
            End If

            ' Entries on the booking are merged per CollectionKey, as they are on Belegpositionen.
            If PalettenDataProvider.GetPaletten(_man, lagerbuchung).Contains(ret.ParentPalette.CollectionKey) Then
                PalettenDataProvider.GetPaletten(_man, lagerbuchung)(ret.ParentPalette.CollectionKey).Merge(ret)
            Else
                'Hier vorsicht weil klon
                PalettenDataProvider.GetPaletten(_man, lagerbuchung).Add(ret.ParentPalette)
            End If

            Return ret
        Catch ex As Exception
            Throw New Renlarex.OfficeLine.Shared.OfficeLineException(25020, String.Format("Palette '{0}' hinzufügen fehlgeschlagen. Grund {1}", If(String.IsNullOrEmpty(palettePos.Versandeinheit), palettePos.ParentPalette.CollectionKey, palettePos.Versandeinheit), ex.Message))
        End Try

    End Function


    Public Function AddPalette1(ByVal palettePos As IPalettePosition, ByVal lagerPosition As LagerPosition, ByVal collis As Integration.ColliCollection, ByVal destinationPalette As IPalette, ByVal lagerbuchung As Integration.belnetorLagerplatzBuchung, ByVal zielLagerPlatz As Integer) As IPalettePosition Implements IPalettenManager.AddPalette
        Return AddPalette(palettePos, lagerPosition, collis, destinationPalette, lagerbuchung, zielLagerPlatz)
    End Function

#Region "Addpalette Rueckmeldung"
    ''' <summary>
    ''' Key-based entry for Rückmeldungen; an unknown key returns Nothing.
    ''' </summary>
    Public Function AddPalette(ByVal versandeinheit As String, ByVal belegjahr As Short, stId As Integer, ByVal lagerPosition As LagerPosition, ByVal collis As Integration.ColliCollection, ByVal destinationPalette As Palette, ByVal rueckmeldung As Rueckmeldung) As PalettePosition

        Dim pal As PalettePosition = Me.GetPalettePos(versandeinheit, belegjahr, stId)
        If pal Is Nothing Then Return Nothing Else Return Me.AddPalette(pal, lagerPosition, collis, destinationPalette, rueckmeldung)
    End Function


    Public Function AddPalette1(ByVal versandeinheit As String, ByVal belegjahr As Short, stId As Integer, ByVal lagerPosition As LagerPosition, ByVal collis As Integration.ColliCollection, ByVal destinationPalette As IPalette, ByVal rueckmeldung As Rueckmeldung) As IPalettePosition Implements IPalettenManager.AddPalette
        Return AddPalette(versandeinheit, belegjahr, stId, lagerPosition, collis, destinationPalette, rueckmeldung)
    End Function

#End Region
    ''' <summary>
    ''' Books a palette position onto a production Rückmeldung. Validation uses the GetPaletteStamm
    ''' entry instead of the position's ParentPalette. destinationPalette is passed on to
    ''' synchronizePalette, which hands it to the KomBelegManager when it splits.
    ''' </summary>
    Public Function AddPalette(ByVal palettePos As PalettePosition, ByVal lagerPosition As LagerPosition, ByVal collis As ColliCollection, ByVal destinationPalette As Palette, ByVal rueckmeldung As Rueckmeldung) As PalettePosition
        'im fall einer rückmeldung geht die Menge immer von der pps aus
        'Som menge gleich der pps rückmeldung ist ist nie Menge abweichung
        If palettePos Is Nothing Then Throw New ArgumentNullException("PalettePosition")
        If rueckmeldung Is Nothing Then Throw New ArgumentNullException(NameOf(rueckmeldung))
        'ParentPalette suchen (nur stammdaten)
        'position anhängen (alte referens kopieren)
        'ParentDaten setzen

        '###Rückmeldungspalette
        If Not validatePalette(MyBase.GetPaletteStamm(palettePos.Versandeinheit, palettePos.Belegjahr), lagerPosition.MengeBasis) Then Return Nothing
        Try
            ' IstAutoNVE is saved before synchronize and written back on the result when it
            ' differs, so the result palette keeps the flag that the original position's palette
            ' had.
            Dim ipaletteAutoNVE As Boolean = palettePos.ParentPalette.IstAutoNVE
            palettePos = synchronizePalette(palettePos, lagerPosition, collis, destinationPalette)
            If Not palettePos.ParentPalette.IstAutoNVE = ipaletteAutoNVE Then palettePos.ParentPalette.IstAutoNVE = ipaletteAutoNVE
            Dim evnt As New TrackingEvent(_behaviourConfig.IsReversed)
            evnt.RueckMeldung = rueckmeldung
            ' The result palette always gets the Rückmeldung's place, whatever the LagerWirkung.
            palettePos.ParentPalette.LagerplatzID = lagerPosition.PlatzHandle
            ' The tracking event receives its own palette copy, with a cloned Ladungstraeger and a
            ' new position filled by CopyTo. It does not get the position returned to the caller.
            Dim paletten = palettePos.ParentPalette.Clone(False)
            If palettePos.ParentPalette.Ladungstraeger IsNot Nothing Then
                paletten.Ladungstraeger = palettePos.ParentPalette.Ladungstraeger.Clone(paletten)
            End If
            Dim pos As PalettePosition = paletten.AddPosition(palettePos.StID)
            palettePos.CopyTo(pos)
            evnt.PalettePos = pos
            evnt.LagerPos = lagerPosition
            evnt.LagerWirkung = _behaviourConfig.LagerWirkung
            ' Jahreszugang records the place as source and Bestand records it as target. Other
            ' LagerWirkung values set neither place id on the event.
            Select Case evnt.LagerWirkung
                Case PalettenEnum.PalLagerWirkung.Jahreszugang
                    evnt.QuellLagerPlatzId = lagerPosition.PlatzHandle
                'Meldet einen neuen bestand an 
                Case PalettenEnum.PalLagerWirkung.Bestand
                    evnt.ZielLagerPlatzId = lagerPosition.PlatzHandle
            End Select
            Me.TrackingQueue.enqueue(_man, evnt)

            If PalettenDataProvider.GetPaletten(_man, rueckmeldung).Contains(palettePos.ParentPalette.CollectionKey) Then
                PalettenDataProvider.GetPaletten(_man, rueckmeldung)(palettePos.ParentPalette.CollectionKey).Merge(palettePos)
            Else
                PalettenDataProvider.GetPaletten(_man, rueckmeldung).Add(palettePos.ParentPalette)
            End If

            Return palettePos
        Catch ex As Exception
            Throw New Renlarex.OfficeLine.Shared.OfficeLineException(25020, String.Format("Palette '{0}' hinzufügen fehlgeschlagen. Grund {1}", If(String.IsNullOrEmpty(palettePos.Versandeinheit), palettePos.ParentPalette.CollectionKey, palettePos.Versandeinheit), ex.Message))
        End Try

    End Function


    Public Function AddPalette1(ByVal palettePos As IPalettePosition, ByVal lagerPosition As LagerPosition, ByVal collis As ColliCollection, ByVal destinationPalette As IPalette, ByVal rueckmeldung As Rueckmeldung) As IPalettePosition Implements IPalettenManager.AddPalette
        Return AddPalette(palettePos, lagerPosition, collis, destinationPalette, rueckmeldung)
    End Function

    ''' <summary>
    ''' Convenience overload that resets by the palette's Versandeinheit and Belegjahr.
    ''' </summary>
    Public Sub ResetPaletteMenge(ByVal pal As Palette, ByVal beleg As Beleg)
        Me.ResetPaletteMenge(pal.Versandeinheit, pal.Belegjahr, beleg)
    End Sub

    ''' <summary>
    ''' Empties a master palette that is in stock and logs it first. A palette not in stock is left
    ''' alone, and no event is queued.
    ''' </summary>
    Public Sub ResetPaletteMenge(ByVal versandeinheit As String, ByVal belegjahr As Short, ByVal beleg As Beleg)
        Dim pal = MyBase.GetPaletteStamm(versandeinheit, belegjahr)
        If pal.IstInBestand Then
            ' The event takes pal.Clone() before ResetMenge runs and carries the Beleg.
            ' Erfassungsart 4100 types it as Inventur and any other value as Abg, always with
            ' LagerWirkung Jahreszugang.
            Dim evnt As New TrackingEvent(_behaviourConfig.IsReversed)
            'Korrektur für die Inventur wird nicht angewandt 
            If beleg.Erfassungsart = 4100 Then
                evnt.EventType = TrackingEventType.Inventur
            Else
                evnt.EventType = TrackingEventType.Abg
            End If
            evnt.LagerWirkung = PalLagerWirkung.Jahreszugang
            evnt.Beleg = beleg
            evnt.Palette = pal.Clone()
            Me.TrackingQueue.enqueue(_man, evnt)
            pal.ResetMenge()
        End If


    End Sub

    ''' <summary>
    ''' Undoes a palette's booking on a Rückmeldung. The Rückmeldung's copy is found by
    ''' CollectionKey; each of its positions is taken out through PPSIntegration, logged with a
    ''' reversed tracking event and synchronized with the reversed configuration, and the copy is
    ''' then removed. It returns True also when there is no such copy, and False after logging any
    ''' exception to Errors.
    ''' </summary>
    Public Function ExtractPalette(ByVal versandeinheit As String, ByVal belegJahr As Int16, ByVal rueckmeldung As Rueckmeldung) As Boolean Implements IPalettenManager.ExtractPalette
        'Reversbuchungen werden bereits im Abfbeleg gebucht
        'hier wird nur aufgeräumt
        ' pal von rueckmeldung verlinken, reference hochsetzen 
        'bei reversbuchung methoden rumdrehen
        'benötigt werden alle Positionen welche einen tracking eintrag benötigen
        '###Rückmeldungspalette
        Dim reversed As Boolean = False
        Try

            ' If GetPalette yields Nothing, reading CollectionKey throws and the Catch returns
            ' False.
            Dim pal = Me.GetPalette(versandeinheit, belegJahr)
            Dim rmPaletten = PalettenDataProvider.GetPaletten(_man, rueckmeldung)
            Dim rueckpalette = rmPaletten(pal.CollectionKey)
            If rueckpalette Is Nothing Then Return True
            ' reversed records that Reverce was called, so the Finally calls it a second time only
            ' in that case. An early return before this point leaves the configuration as it was.
            _behaviourConfig.Reverce()
            reversed = True
            For Each pos1 In rueckpalette.Positionen
                Dim pos = CType(pos1, PalettePosition)
                PPSIntegration.ExtractLagerPos(rueckmeldung, PalettenConvertor.ToLagerPosition(pos))
                Dim evnt As New TrackingEvent(_behaviourConfig.IsReversed)
                evnt.RueckMeldung = rueckmeldung
                evnt.PalettePos = pos
                evnt.LagerPos = PalettenConvertor.ToLagerPosition(pos)
                evnt.LagerWirkung = _behaviourConfig.LagerWirkung
                Me.TrackingQueue.enqueue(_man, evnt)
                ' Synchronize runs after the event is queued, using the position's own quantity as
                ' the LagerPosition.
                synchronizePalette(pos, PalettenConvertor.ToLagerPosition(pos), pos.Collis)
            Next
            rmPaletten.Remove(rueckpalette.CollectionKey)
            Return True
        Catch ex As Exception
            Integration.Tools.LogError(ex, Me.Errors)
            Return False
        Finally
            If reversed Then _behaviourConfig.Reverce()
        End Try
    End Function

    ''' <summary>
    ''' Undoes the booking of one palette position on a Belegposition. The position is looked up in
    ''' GetPalettenOld, the collection as it was before editing, and the palette is then dropped
    ''' from the current collection. Reverce is called once before the loop and once in the Finally.
    ''' </summary>
    Public Function ExtractPalette(ByVal versandeinheit As String, ByVal belegJahr As Int16, ByVal stId As Integer, ByVal belPos As BelegPosition) As Boolean
        Try
            Dim orgPals = PalettenDataProvider.GetPalettenOld(_man, belPos)
            Dim pals = PalettenDataProvider.GetPaletten(_man, belPos)
            _behaviourConfig.Reverce()

            Dim bPal As Palette = Nothing
            For Each pal As Palette In orgPals
                ' Only the first position with the given StID in each matching palette is
                ' processed. In OfflineMode it is only found, without synchronize or event.
                If pal.Versandeinheit = versandeinheit And pal.Belegjahr = belegJahr Then
                    bPal = pal
                    For Each bp1 In pal.Positionen
                        Dim bp = CType(bp1, PalettePosition)

                        If bp.StID = stId Then
                            If Me._offlineMode Then
                                Exit For
                            Else
                                Me.synchronizePalette(bp, bp.ToLagerPosition(), bp.Collis)
                                Dim evnt As New TrackingEvent(_behaviourConfig.IsReversed)
                                evnt.BelegPosition = belPos
                                evnt.PalettePos = bp
                                evnt.LagerPos = PalettenConvertor.ToLagerPosition(bp)
                                evnt.LagerWirkung = _behaviourConfig.LagerWirkung
                                Me.TrackingQueue.enqueue(_man, evnt)
                                Exit For
                            End If
                        End If
                    Next
                End If
            Next
            ' bPal is the last palette in the old collection that matched. It is removed from the
            ' current collection by CollectionKey, also in OfflineMode.
            If bPal IsNot Nothing Then
                If pals.Contains(bPal.CollectionKey) Then
                    pals.Remove(bPal.CollectionKey)
                End If
            End If
            Return True
        Catch ex As Exception
            Integration.Tools.LogError(ex, Me.Errors)
            Return False
        Finally
            _behaviourConfig.Reverce()
        End Try
    End Function


    ''' <summary>
    ''' Stückliste variant, with the same lookup in the old collection; its events carry the
    ''' Stückliste and its parent Belegposition.
    ''' </summary>
    Public Function ExtractPalette(ByVal versandeinheit As String, ByVal belegJahr As Int16, ByVal stId As Integer, ByVal stueckliste As BelegStueckliste) As Boolean
        Try
            Dim orgPals = PalettenDataProvider.GetPalettenOld(_man, stueckliste)
            Dim pals = PalettenDataProvider.GetPaletten(_man, stueckliste)
            _behaviourConfig.Reverce()

            Dim bPal As Palette = Nothing
            For Each pal As Palette In orgPals
                If pal.Versandeinheit = versandeinheit And pal.Belegjahr = belegJahr Then
                    bPal = pal
                    For Each bp1 In pal.Positionen
                        Dim bp = CType(bp1, PalettePosition)

                        If bp.StID = stId Then
                            If Me._offlineMode Then
                                Exit For
                            Else
                                Me.synchronizePalette(bp, bp.ToLagerPosition(), bp.Collis)
                                Dim evnt As New TrackingEvent(_behaviourConfig.IsReversed)
                                evnt.BelegPosition = stueckliste.Parent
                                evnt.Stueckliste = stueckliste
                                evnt.PalettePos = bp
                                evnt.LagerPos = PalettenConvertor.ToLagerPosition(bp)
                                evnt.LagerWirkung = _behaviourConfig.LagerWirkung
                                Me.TrackingQueue.enqueue(_man, evnt)
                                Exit For
                            End If
                        End If
                    Next
                End If
            Next
            If bPal IsNot Nothing Then
                If pals.Contains(bPal.CollectionKey) Then
                    pals.Remove(bPal.CollectionKey)
                End If
            End If
            Return True
        Catch ex As Exception
            Integration.Tools.LogError(ex, Me.Errors)
            Return False
        Finally
            _behaviourConfig.Reverce()
        End Try
    End Function

    ''' <summary>
    ''' Prepares a Beleg's palettes for deletion by replaying them in reverse. Beleg-level palettes
    ''' are restored to their fathers and synchronized while the configuration is reversed, and each
    ''' Belegposition then reverses on its own in PrepareDelete(BelegPosition). The position loop
    ''' runs after the second Reverce because the position overload reverses again itself.
    ''' </summary>
    Public Sub PrepareDelete(ByVal beleg As Beleg)

        _behaviourConfig.Reverce()
        RestoreParentReferences(beleg)
        Dim palletten = PalettenDataProvider.GetPaletten(_man, beleg, False)
        For Each pal As Palette In palletten
            ' synchronizePalette(Palette) throws NotImplementedException for palettes with
            ' positions, so this loop expects only position-less Beleg-level palettes.
            Me.synchronizePalette(pal)
        Next
        _behaviourConfig.Reverce()
        For Each bp In beleg.Positionen
            Me.PrepareDelete(bp)
        Next

    End Sub


    ''' <summary>
    ''' For each stored palette position, the current position is fetched by key, takes the stored
    ''' palette's values through CopyValues, and is synchronized with the stored quantity while the
    ''' configuration is reversed. The queued event carries the stored position, not the fetched
    ''' one. Stücklisten of Baugruppe positions are handled after the configuration is reversed
    ''' back.
    ''' </summary>
    Public Sub PrepareDelete(ByVal belegPos As BelegPosition)
        'Reversbuchung simulieren
        _behaviourConfig.Reverce()

        Dim palletten = PalettenDataProvider.GetPaletten(_man, belegPos)
        For Each pal As Palette In palletten
            For Each ppos1 In pal.Positionen
                Dim ppos = CType(ppos1, PalettePosition)
                Dim tmpPPos = Me.GetPalettePos(ppos.Versandeinheit, ppos.Belegjahr, ppos.StID)
                tmpPPos.ParentPalette.CopyValues(ppos.ParentPalette)
                'numerischen Felder expl. set
                ppos.ParentPalette.Recalc(True)
                Me.synchronizePalette(tmpPPos, PalettenConvertor.ToLagerPosition(ppos), ppos.Collis, Nothing)
                'Tracking erzeugen
                Dim evnt As New TrackingEvent(_behaviourConfig.IsReversed)
                evnt.BelegPosition = belegPos
                evnt.PalettePos = ppos
                evnt.LagerPos = PalettenConvertor.ToLagerPosition(ppos)
                evnt.LagerWirkung = _behaviourConfig.LagerWirkung
                Me.TrackingQueue.enqueue(_man, evnt)
            Next
        Next
        _behaviourConfig.Reverce()

        'beleg positionen in Stücklisten löschen
        If belegPos.Stuecklistentyp = Stuecklistentyp.Baugruppe Then
            For Each st In belegPos.Stueckliste
                Me.PrepareDelete(st)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Handles nested Stücklisten first. It then reverses the configuration around this
    ''' Stückliste's own palettes, exactly as PrepareDelete(BelegPosition) does for a position.
    ''' </summary>
    Public Sub PrepareDelete(ByVal stueckliste As BelegStueckliste)
        Dim pals As PalettenCollection

        If stueckliste.Stuecklistentyp = Stuecklistentyp.Baugruppe Then
            For Each st In stueckliste.Stuecklisten
                Me.PrepareDelete(st)
            Next
        End If
        _behaviourConfig.Reverce()

        pals = PalettenDataProvider.GetPaletten(_man, stueckliste)
        For Each pal As Palette In pals
            For Each ppos1 In pal.Positionen
                Dim ppos = CType(ppos1, PalettePosition)
                Dim tmpPPos = Me.GetPalettePos(ppos.Versandeinheit, ppos.Belegjahr, ppos.StID)
                tmpPPos.ParentPalette.CopyValues(ppos.ParentPalette)
                'numerischen Felder expl. set
                ppos.ParentPalette.Recalc(True)
                Me.synchronizePalette(tmpPPos, PalettenConvertor.ToLagerPosition(ppos), ppos.Collis, Nothing)
                'Tracking erzeugen
                Dim evnt As New TrackingEvent(_behaviourConfig.IsReversed)
                evnt.BelegPosition = stueckliste.Parent
                evnt.Stueckliste = stueckliste
                evnt.PalettePos = ppos
                evnt.LagerPos = PalettenConvertor.ToLagerPosition(ppos)
                evnt.LagerWirkung = _behaviourConfig.LagerWirkung
                Me.TrackingQueue.enqueue(_man, evnt)
            Next
        Next
        _behaviourConfig.Reverce()


    End Sub

    ''' <summary>
    ''' Reverses a saved Lagerplatzbuchung. The booking's Bewegungsart and places are read from
    ''' ELBELORLagerplatzbuchungen by BuchungsHandle. A LgrGo configuration for that Bewegungsart is
    ''' pushed, reversed for the whole method, and popped at the end.
    ''' </summary>
    Public Sub PrepareDelete(ByVal lagerBuchung As LagerplatzBuchung)
        ' A fresh belnetorLagerplatzBuchung with the same BuchungsHandle serves only to fetch the
        ' palettes stored for that booking.
        Dim pLagerBuchung As New belnetorLagerplatzBuchung(_man, Integration.BasicFunctions.AppDate, Integration.BasicFunctions.ManJahr)
        pLagerBuchung.BuchungsHandle = lagerBuchung.BuchungsHandle
        Dim bewegungsart As String = Renlarex.Core.Tools.ConversionHelper.ToString(_man.MainDevice.GenericConnection.Lookup.GetValue("Bewegungsart", "ELBELORLagerplatzbuchungen", String.Format("Mandant = {0} AND BuchungsId = {1}", _man.Id, lagerBuchung.BuchungsHandle)))
        Dim palletten = PalettenDataProvider.GetPaletten(_man, pLagerBuchung)
        PushBehaviorConfig(BehaviourConfigurationDataProvider.Create(_man, TrackingEventType.LgrGo, bewegungsart, Errors, ""))
        BehaviorConfig.Reverce()
        ' Under jahresZugangMitBestand, RemoveFromVater is switched off during the loop. It is set
        ' to True again after the loop, not to the value it had before.
        If BehaviorConfig.LagerWirkung = PalLagerWirkung.jahresZugangMitBestand Then
            'Falsches Behaviro config v. LagerGo 
            BehaviorConfig.RemoveFromVater = False
        End If

        For Each pal As Palette In palletten

            Dim ZielLPKennung As Integer = _man.MainDevice.GenericConnection.Lookup.GetInt32("ZielLPKennung", "ELBELORLagerplatzbuchungen", String.Format("Mandant = {0} AND BuchungsID = {1}", _man.Id, pLagerBuchung.BuchungsHandle))
            Dim HerkunftsLPKennung As Integer = _man.MainDevice.GenericConnection.Lookup.GetInt32("HerkunftsLPKennung", "ELBELORLagerplatzbuchungen", String.Format("Mandant = {0} AND BuchungsID = {1}", _man.Id, pLagerBuchung.BuchungsHandle))

            For Each ppos As PalettePosition In pal.Positionen
                Dim lagerPos As LagerPosition = PalettenConvertor.ToLagerPosition(ppos)
                Dim tmpPPos = Me.synchronizePalette(ppos, PalettenConvertor.ToLagerPosition(ppos), ppos.Collis, Nothing)
                ' Events are always created reversed, with source and target swapped: the
                ' booking's target place becomes the source and its origin place the target. For
                ' example, a move from 3 to 8 is logged as 8 to 3.
                Dim evnt As New TrackingEvent(True)
                evnt.LagerBuchung = lagerBuchung
                evnt.QuellLagerPlatzId = ZielLPKennung
                evnt.ZielLagerPlatzId = HerkunftsLPKennung
                evnt.PalettePos = ppos
                evnt.LagerPos = PalettenConvertor.ToLagerPosition(ppos)
                evnt.LagerWirkung = _behaviourConfig.LagerWirkung
                Me.TrackingQueue.enqueue(_man, evnt)
            Next

            ' For Bestand and jahresZugangMitBestand, the master palette goes back to the origin
            ' place, and a palette that had a father is re-attached to it. If that father is in
            ' stock at another place, a transfer of the child to the father's place is queued
            ' unless IgnorePrepareLagerbuchung is set.
            If BehaviorConfig.LagerWirkung = PalLagerWirkung.jahresZugangMitBestand Or BehaviorConfig.LagerWirkung = PalLagerWirkung.Bestand Then

                Dim tmpPal As Palette = MyBase.GetPaletteStamm(pal.Versandeinheit, pal.Belegjahr)
                tmpPal.LagerplatzID = HerkunftsLPKennung

                If Not String.IsNullOrEmpty(pal.VaterVersandeinheit) Then
                    Dim tmpVPal = MyBase.GetPaletteStamm(pal.VaterVersandeinheit, pal.VaterBelegJahr)
                    'Die Bewegung zwischen Lagerplätzen werden bereits Berechnet.
                    'Beim Parent die Lagerbestände erhöhen
                    'Umbuchung der Paletten
                    If tmpVPal.IstInBestand And Not tmpVPal.LagerplatzID = HerkunftsLPKennung Then
                        If IgnorePrepareLagerbuchung = False Then
                            PreparePaletteUmbuchung(tmpPal, tmpVPal.LagerplatzID, "IU", "")
                        End If
                    End If
                    tmpPal.VaterPalette = tmpVPal
                End If
            End If
        Next

        If BehaviorConfig.LagerWirkung = PalLagerWirkung.jahresZugangMitBestand Then
            BehaviorConfig.RemoveFromVater = True
        End If
        ' This Reverce pairs with the one before the loop, and runs before the pushed
        ' configuration is popped.
        BehaviorConfig.Reverce()
        'lagerbuchung wird bereits in einer Liste abgelegt


        PopBehaviorConfig()

    End Sub

    ''' <summary>
    ''' Wird für Kinder synchronisierung benötigt
    ''' </summary>
    ''' <param name="palette">Palette welche bearbeitet werden soll</param>
    ''' <remarks>Funktion braucht noch konstrukt bei bestand 
    ''' siehe Parent synchronosation copy sync </remarks>
    Private Function synchronizePalette(ByVal palette As Palette) As Palette
        ' Used only by PrepareDelete(Beleg) for Beleg-level palettes, and changes just the
        ' master's stock flag. Jahreszugang clears IstInBestand, Bestand sets it, and keine and
        ' jahresZugangMitBestand leave it. The returned Clone(False) is registered in
        ' _palettenUpdateOnExecute when it is new.
        If palette.Positionen.Count > 0 Then Throw New NotImplementedException("Not for Palette with positionen")
        Dim pal = MyBase.GetPaletteStamm(palette.Versandeinheit, palette.Belegjahr)
        If _behaviourConfig.LagerWirkung = PalLagerWirkung.keine Then
            'do nothing 
        ElseIf _behaviourConfig.LagerWirkung = PalLagerWirkung.Jahreszugang Then
            pal.IstInBestand = False
        ElseIf _behaviourConfig.LagerWirkung = PalLagerWirkung.Bestand Then
            pal.IstInBestand = True
        ElseIf _behaviourConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.jahresZugangMitBestand Then

        End If
        Dim ret = palette.Clone(False)
        If ret.EntityStateNew Then
            'New Palettes won been created in the fromd end 
            _palettenUpdateOnExecute.Add(ret)
        End If
        Return ret
    End Function

    Private Function synchronizePalette(ByVal palettePos As PalettePosition, ByVal lagerPosition As LagerPosition, ByVal collis As ColliCollection) As PalettePosition
        Return synchronizePalette(palettePos, lagerPosition, collis, Nothing)
    End Function

    ''' <summary>
    ''' Shared by the positional AddPalette, ExtractPalette and PrepareDelete paths. Jahreszugang
    ''' and jahresZugangMitBestand go to synchronizeEntnahme, Bestand to synchronizeZugang, and
    ''' keine to synchronizeNone. The result is recalculated, and a result palette still marked new
    ''' is registered for ExecuteBeforeOL.
    ''' </summary>
    Private Function synchronizePalette(ByVal palettePos As PalettePosition, ByVal lagerPosition As LagerPosition, ByVal collis As ColliCollection, ByVal destinationPalette As Palette) As PalettePosition
        Dim ret As PalettePosition = Nothing
        ' The correction check runs first, so it sees the master palette's place before a handler
        ' such as synchronizeZugang changes it. It queues a transfer only when the master is in
        ' stock at a place other than the booking's PlatzHandle.
        checkKorrekturUmbuchung(palettePos, lagerPosition, lagerPosition.PlatzHandle, "IU", String.Format(My.Resources.Resources.MsgPaletteUmbuchungKorrektur, palettePos.ParentPalette.ToString()))
        If Me._behaviourConfig.LagerWirkung = PalLagerWirkung.Jahreszugang Then
            ret = synchronizeEntnahme(palettePos, lagerPosition, collis, destinationPalette)
        ElseIf Me._behaviourConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.jahresZugangMitBestand Then
            ret = synchronizeEntnahme(palettePos, lagerPosition, collis, destinationPalette)
        ElseIf Me._behaviourConfig.LagerWirkung = PalLagerWirkung.Bestand Then
            ret = synchronizeZugang(palettePos, lagerPosition, collis)
        ElseIf Me._behaviourConfig.LagerWirkung = PalLagerWirkung.keine Then
            ret = synchronizeNone(palettePos, lagerPosition, collis, destinationPalette)
        End If
        If Not ret Is Nothing Then ret.ParentPalette.Recalc(True)

        If ret.ParentPalette.EntityStateNew Then
            'New Palettes won been created in the fromd end 
            _palettenUpdateOnExecute.Add(ret.ParentPalette)
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Handler for LagerWirkung keine. When Split is on and the booked quantity differs from the
    ''' master position, the KomBelegManager splits the position into its current result palette.
    ''' Otherwise a one-position copy of the caller's palette with the booked quantity is returned,
    ''' and the master is untouched.
    ''' </summary>
    Private Function synchronizeNone(ByVal palettePos As PalettePosition, ByVal lagerPosition As LagerPosition, ByVal collis As ColliCollection, ByVal destinationPalette As Palette) As PalettePosition
        ' curPos is read through MyBase.GetPalettePos, bypassing this class's overloads.
        Dim curPos = MyBase.GetPalettePos(palettePos.Versandeinheit, palettePos.Belegjahr, palettePos.StID)
        If Me._behaviourConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.keine And Me._behaviourConfig.Split AndAlso Not curPos.MengeBasis = lagerPosition.MengeBasis Then

            ' The destination palette is set before SplitPalette, and
            ' CurrentKomBeleg.ResultPalette is read after it.
            _kombelegManager.SetDestinationPalette(destinationPalette)
            Dim ret = Me._kombelegManager.SplitPalette(curPos, lagerPosition, False)

            Me._palettenUpdateOnExecute.Add(ret.ParentPalette)
            Dim ppos As PalettePosition
            ' The returned position sits on a Clone(False) of the result palette, with the split
            ' position's StID. The result palette itself goes into PalettenZiel once, flagged
            ' IsReserved = -1 on reversed bookings, and the source palette goes into PalettenQuell
            ' once.
            Dim tmppal As Palette = _kombelegManager.CurrentKomBeleg.ResultPalette.Clone(False)
            ppos = tmppal.AddPosition(ret.StID)
            ret.CopyTo(ppos)
            If Not Me.PalettenZiel.Contains(Me._kombelegManager.CurrentKomBeleg.ResultPalette.CollectionKey) Then
                If Me._behaviourConfig.IsReversed Then
                    _kombelegManager.CurrentKomBeleg.ResultPalette.GarritixProperties.ShortValues("IsReserved") = -1
                End If
                Me.PalettenZiel.Add(Me._kombelegManager.CurrentKomBeleg.ResultPalette)
            End If

            If Not PalettenQuell.Contains(curPos.ParentPalette.CollectionKey) Then
                PalettenQuell.Add(curPos.ParentPalette)
            End If

            Return ppos
        Else
            ' Unsplit case: a copy of the caller's palette with a cloned Ladungstraeger and one
            ' position carrying the booked quantity and collis.
            Dim tmppal As Palette = palettePos.ParentPalette.Clone(False)
            If palettePos.ParentPalette.Ladungstraeger IsNot Nothing Then
                tmppal.Ladungstraeger = palettePos.ParentPalette.Ladungstraeger.Clone(tmppal)
            End If

            Dim tmpPPos As PalettePosition = tmppal.AddPosition(palettePos.StID)
            palettePos.CopyTo(tmpPPos)
            tmpPPos.SetMenge(lagerPosition, collis)
            Return tmpPPos
        End If

    End Function

    ''' <summary>
    ''' Removal handler for Jahreszugang and jahresZugangMitBestand. Equal MengeBasis on the master
    ''' position and the booking means the whole position is taken. Different amounts mean a partial
    ''' removal, done either by a KomBelegManager split or by subtracting from the master. Every
    ''' branch returns a position on a Clone(False) palette, never the master position.
    ''' </summary>
    Private Function synchronizeEntnahme(ByVal palettePos As PalettePosition, ByVal lagerPosition As LagerPosition, ByVal collis As ColliCollection, ByVal destinationPalette As Palette) As PalettePosition
        Dim tmppal As Palette
        Dim tmpPPos As PalettePosition
        Dim curPos = MyBase.GetPalettePos(palettePos.Versandeinheit, palettePos.Belegjahr, palettePos.StID)
        ' Full removal, for example master 10 and booking 10. The returned copy keeps the master's
        ' values, but its collis are replaced by the ones passed in.
        If curPos.MengeBasis = lagerPosition.MengeBasis Then
            tmppal = curPos.ParentPalette.Clone(False)
            If curPos.ParentPalette.Ladungstraeger IsNot Nothing Then
                tmppal.Ladungstraeger = curPos.ParentPalette.Ladungstraeger.Clone(tmppal)
            End If
            tmpPPos = tmppal.AddPosition(curPos.StID)
            curPos.CopyTo(tmpPPos)
            tmpPPos.Collis.Clear()
            tmpPPos.Collis.Merge(collis)
            ' Under Jahreszugang, the master position gets ResetMenge after the copy was taken.
            ' The palette is detached from its father first when RemoveFromVater is set.
            If Me._behaviourConfig.LagerWirkung = PalLagerWirkung.Jahreszugang Then
                If _behaviourConfig.RemoveFromVater Then
                    RemovePaletteFromVater(curPos.ParentPalette)
                End If
                curPos.ResetMenge()
            ElseIf Me._behaviourConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.jahresZugangMitBestand Then
                If _behaviourConfig.RemoveFromVater Then
                    RemovePaletteFromVater(curPos.ParentPalette)
                End If

                ' Under jahresZugangMitBestand, the master keeps its quantity and is marked in
                ' stock. On reversed bookings, a master without a father gets one back from the
                ' position's VaterVersandeinheit and VaterBelegJahr.
                If _behaviourConfig.IsReversed Then
                    ' Reverse buchung --> setzen parent 
                    If curPos.ParentPalette.VaterPalette Is Nothing And Not String.IsNullOrEmpty(palettePos.ParentPalette.VaterVersandeinheit) Then
                        Dim p = MyBase.GetPaletteStamm(palettePos.ParentPalette.VaterVersandeinheit, palettePos.ParentPalette.VaterBelegJahr)
                        curPos.ParentPalette.VaterPalette = p
                    End If
                End If

                If curPos.ParentPalette.IstInBestand = False Then
                    curPos.ParentPalette.IstInBestand = True
                End If

            End If

            Return tmpPPos
        Else
            ' Partial removal, for example master 10 and booking 4. With Split, the
            ' KomBelegManager handles it, and a failed SetLieferant only appends error 5215 while
            ' the split still runs. The third SplitPalette argument is True only for Jahreszugang.
            If Me._behaviourConfig.Split Then
                _kombelegManager.SetDestinationPalette(destinationPalette)

                If Not (PalettenDataProvider.SetLieferant(_man, _kombelegManager.CurrentKomBeleg.ResultPalette, curPos.ParentPalette.Lieferant)) Then
                    Errors.AppendError(5215, Constants.LoadResString(5215))
                End If

                Dim ret = _kombelegManager.SplitPalette(curPos, lagerPosition, Me._behaviourConfig.LagerWirkung = PalLagerWirkung.Jahreszugang)
                ' A production order number on the split position is copied to the result palette
                ' and to its KomBeleg as FaBelID, but only while the result palette has none, so
                ' the first split with an order sets it.
                If ret.ParentPalette.ProdAuftragNummer > 0 And _kombelegManager.CurrentKomBeleg.ResultPalette.ProdAuftragNummer = 0 Then
                    _kombelegManager.CurrentKomBeleg.ResultPalette.ProdAuftragNummer = ret.ParentPalette.ProdAuftragNummer
                    _kombelegManager.CurrentKomBeleg.FaBelID = ret.ParentPalette.ProdAuftragNummer
                End If
                tmppal = _kombelegManager.CurrentKomBeleg.ResultPalette.Clone(False)

                tmpPPos = tmppal.AddPosition(ret.StID)
                ret.CopyTo(tmpPPos)
                ' Each result palette goes into PalettenZiel only once. On reverse bookings it
                ' is flagged with GarritixProperties "IsReserved" = -1 before it is added.
                If Not Me.PalettenZiel.Contains(Me._kombelegManager.CurrentKomBeleg.ResultPalette.CollectionKey) Then
                    If Me._behaviourConfig.IsReversed Then
                        _kombelegManager.CurrentKomBeleg.ResultPalette.GarritixProperties.ShortValues("IsReserved") = -1
                    End If

                    Me.PalettenZiel.Add(Me._kombelegManager.CurrentKomBeleg.ResultPalette)
                End If

                If Not PalettenQuell.Contains(curPos.ParentPalette.CollectionKey) Then
                    PalettenQuell.Add(curPos.ParentPalette)
                End If
                Return tmpPPos
            Else
                ' Without Split, the copy gets the booked amount through SetMenge, and Substract
                ' is applied to the master with the same lagerPosition and collis. The master is
                ' then marked in stock.
                tmppal = curPos.ParentPalette.Clone(False)
                tmpPPos = tmppal.AddPosition(curPos.StID)
                curPos.CopyTo(tmpPPos)
                tmpPPos.SetMenge(lagerPosition, collis)
                curPos.Substract(lagerPosition, collis)
                If curPos.ParentPalette.IstInBestand = False Then
                    curPos.ParentPalette.IstInBestand = True
                End If
                'Quellpalette übernehmen
                If Not PalettenQuell.Contains(curPos.ParentPalette.CollectionKey) Then
                    PalettenQuell.Add(curPos.ParentPalette)
                End If
                Return tmpPPos
            End If
        End If
    End Function

    ''' <summary>
    ''' Receipt handler for Bestand. A position missing on the palette is first added with the same
    ''' StID, filled by CopyTo(…, False), and reset. A master already in stock, or any palette when
    ''' IgnoreResetMenge is set, has the booking merged in. Otherwise its Chargen, Seriennummern and
    ''' collis are reset, the place is set, and SetMenge replaces the quantity before the palette is
    ''' marked in stock.
    ''' </summary>
    Private Function synchronizeZugang(ByVal palettePos As PalettePosition, ByVal lagerPosition As LagerPosition, ByVal collis As ColliCollection) As PalettePosition
        Dim curPos = MyBase.GetPalettePos(palettePos.Versandeinheit, palettePos.Belegjahr, palettePos.StID)
        If curPos Is Nothing Then
            curPos = MyBase.GetPalette(palettePos.Versandeinheit, palettePos.Belegjahr).AddPosition(palettePos.StID)
            palettePos.CopyTo(curPos, False)
            curPos.ResetMenge() ' Charge, Seriennummern, Menge, MengeBase 
        End If
        ' The copy returned to the caller is built from palettePos and then given exactly the
        ' booked quantity, whatever happened on the master.
        Dim queuePal As Palette = curPos.ParentPalette.Clone(False)
        Dim queuePPos As PalettePosition = queuePal.AddPosition(palettePos.StID)
        palettePos.CopyTo(queuePPos)
        If curPos.ParentPalette.IstInBestand Or _behaviourConfig.IgnoreResetMenge Then
            curPos.Merge(lagerPosition, collis)
        Else
            curPos.Chargen.ResetMenge()
            curPos.Seriennummern.Clear()
            curPos.Collis.ResetMenge() 'alle colli auf -1 GM
            curPos.ParentPalette.LagerplatzID = lagerPosition.PlatzHandle

            curPos.SetMenge(lagerPosition, collis)
            curPos.ParentPalette.IstInBestand = True
        End If

        'anpassen der Menge 
        queuePPos.SetMenge(lagerPosition, collis)

        ' The copy's palette goes into PalettenZiel once per CollectionKey, flagged IsReserved =
        ' -1 on reversed bookings.
        If Not PalettenZiel.Contains(queuePPos.ParentPalette.CollectionKey) Then
            If Me._behaviourConfig.IsReversed Then
                queuePPos.ParentPalette.GarritixProperties.ShortValues("IsReserved") = -1
            End If
            PalettenZiel.Add(queuePPos.ParentPalette)
        End If

        Return queuePPos
    End Function

    Private Sub addToBeleg(ByVal beleg As Beleg)
        If beleg.GarritixProperties Is Nothing Then
            beleg.GarritixProperties = New Renlarex.OfficeLine.Shared.ParameterBag()
        End If
        If Not beleg.GarritixProperties.ExistParameter("belnetorPalettenManager") Then
            beleg.GarritixProperties.ObjectValues("belnetorPalettenManager") = Me
        End If
    End Sub

    ''' <summary>
    ''' Adds a position with StID 0 to the given palette and sets its article through
    ''' PalettePositionDataProvider.SetArtikel, changing the palette in place. An exception during
    ''' that is logged to Errors, and Nothing is returned instead.
    ''' </summary>
    Public Function AddPosition2Palette(ByVal palette As Palette, ByVal artikelnummer As String, ByVal auspraegungID As Integer, ByVal lagerpos As LagerPosition) As PalettePosition
        If String.IsNullOrEmpty(artikelnummer) Then Throw New ArgumentNullException("artikelnummer")
        If palette Is Nothing Then Throw New ArgumentNullException("palette")
        Dim ret As PalettePosition

        Try
            Dim pos As PalettePosition = palette.AddPosition(0)
            If Not String.IsNullOrEmpty(artikelnummer) Then
                PalettePositionDataProvider.SetArtikel(_man, pos, artikelnummer, auspraegungID, Nothing, Nothing, Nothing, Nothing)
            End If
            ret = pos
        Catch ex As Exception
            Integration.Tools.LogError(ex, Me.Errors)
            ret = Nothing
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Saves a list of Lagerplatzbuchungen under one LagerJob, creating and saving a job when none
    ''' is passed. Bookings are saved in list order, and the first failed Save stops the run with
    ''' error 25020. An empty list returns True at once. On an exception, the message goes to Errors
    ''' (with the stack trace in debug mode) and the function ends with its default value False.
    ''' </summary>
    Private Function executeBuchungen(ByVal lagerJob As LagerJob, ByVal lagerplatzBuchungen As LagerplatzBuchungCollection) As Boolean
        Dim lPlatzBuchung As belnetorLagerplatzBuchung
        Dim buchungsID As Integer
        Dim index As Integer
        Dim meldungsText As String
        Dim lagerFect As LagerFunctions
        Dim memo As New StringBuilder
        Dim bIgnoreGarritix As Boolean = IgnoreGARRITIX
        Try
            If lagerplatzBuchungen.Count = 0 Then Return True
            lagerFect = New LagerFunctions(_man, Now, Integration.BasicFunctions.ManJahr)
            If lagerJob Is Nothing Then
                lagerJob = New LagerJob(_man, Integration.BasicFunctions.AppDate, Integration.BasicFunctions.ManJahr)
                With lagerJob
                    ' A job handle is drawn from the ELBELORLagerplatzbuchungenJobs counter only
                    ' when the job has neither a JobHandle nor a JobHandleNew.
                    If .JobHandle = 0 And .JobHandleNew = 0 Then .JobHandleNew = _man.MainDevice.GetTan("ELBELORLagerplatzbuchungenJobs", _man.Id)
                    .Erfassungsdatum = Today
                    .Benutzer = _man.Benutzer.Name
                    .Standardtext = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(_man, "$PalettenLang$ - Lagerbuchung")
                    .Memo = memo.ToString()
                    .SaveJob()
                End With
            End If

            For index = 0 To lagerplatzBuchungen.Count - 1
                lPlatzBuchung = CType(lagerplatzBuchungen(index), belnetorLagerplatzBuchung)
                ' IgnoreGARRITIX stays True while the bookings save, and the Finally restores the
                ' value it had on entry.
                IgnoreGARRITIX = True
                ' Before Save, each booking gets this manager attached, a new Message whose
                ' prompts _message_MessageBox answers, and the job id in GarritixProperties.
                BasicFunctions.SetPalettenManager2Lagerbuchung(Me, lPlatzBuchung)
                lPlatzBuchung.Message = New Message()
                AddHandler lPlatzBuchung.Message.MessageBox, AddressOf _message_MessageBox
                lPlatzBuchung.GarritixProperties.IntegerValues("belnetorLagerJobID") = lagerJob.JobHandle
                If lPlatzBuchung.Save(lPlatzBuchung.HerkunftsLagerPlatz, lPlatzBuchung.ZielLagerPlatz, lagerJob, False, False, True, True, False) = True Then
                    buchungsID = lPlatzBuchung.BuchungsHandle
                Else
                    meldungsText = String.Empty
                    If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(lPlatzBuchung.MeldungsText) Then meldungsText = meldungsText + lPlatzBuchung.MeldungsText
                    If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(lPlatzBuchung.Errors.GetDescriptionSummary()) Then
                        ' MeldungsText and the error summary are joined with a line break only
                        ' when both are present. For example, "A" and "B" give "A", a newline and
                        ' "B", while an empty MeldungsText gives just "B".
                        If Len(meldungsText) > 0 Then
                            meldungsText = meldungsText + vbNewLine
                        End If
                        meldungsText = meldungsText + lPlatzBuchung.Errors.GetDescriptionSummary()
                    End If
                    Errors.AppendError(25020, meldungsText)
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            Dim message As String
            If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then
                message = String.Format("Message: {0} | StackTrace: {1}", ex.Message, ex.StackTrace)
            Else
                message = ex.Message
            End If
            Errors.AppendError(25020, message)
        Finally
            ' The list is emptied on every exit path (success, failure or exception), so failed
            ' bookings are not retried by a later call.
            lagerplatzBuchungen.Clear()
            IgnoreGARRITIX = bIgnoreGarritix
        End Try
    End Function


    ''' <summary>
    ''' Runs before the Sage documents are saved: the GARRITIX hook, the palette splits, the
    ''' stock-place updates and the BeforeSave stock bookings, all in one transaction. Every
    ''' Return False inside the Try leaves tan set, so the Finally rolls back everything done so
    ''' far.
    ''' </summary>
    Public Function ExecuteBeforeOL() As Boolean Implements IPalettenManager.ExecuteBeforeOL
        'Es wird keine Palette betreffende lagerPosition von bestand auf kein 
        Dim ret As Boolean
        ' tan is True only while this method owns an open transaction. Whoever ends the
        ' transaction sets tan back to False, so the Finally does not roll back a second time.
        Dim tan As Boolean = False
        Try
            ' Errors already present stop the run before any transaction is opened.
            If Errors.NumberOfErrors > 0 Then Return False
            _man.MainDevice.GenericConnection.BeginTransaction()
            tan = True
            Dim garritixContext As GARRITIXContextPalettenManager = New GARRITIXContextPalettenManager(Me, Nothing)
            _man.ExecuteGARRITIX(belnetor.OfficeLine.Wawi.RENROZO.Basic.RueckverfolgbarkeitGarritixHelper.GetDefinitionListname(abaGarritixListId.RueckverfolgbarkeitBeforeDirectExecuteBeleg), garritixContext)
            If garritixContext.Errors.Count > 0 Then garritixContext.Errors.CopyTo(Errors)
            ' A GARRITIX handler can cancel, and the Finally then rolls the transaction back.
            If garritixContext.Cancel Then Return False

            'Split pals and create Komplet belege
            _kombelegManager.Execute(True)

            'in ParentPaletteCollection eintragen
            If _kombelegManager.Errors.NumberOfErrors > 0 Then Return False


            '********************************************************************************************
            'Paletten aktualisieren vor ausführung. Positionen anpassen 
            '********************************************************************************************
            For Each rp As KomBeleg In _kombelegManager.KomBelege
                ' For every KomBeleg, a palette in _palettenUpdateOnExecute with the same
                ' CollectionKey passes its LagerplatzID to the master entry. The entry is taken
                ' from _palettenStamm under that key, or else from GetPaletteStamm by
                ' Versandeinheit and Belegjahr. After the place change, keys are refreshed in
                ' _palettenStamm, PalettenZiel and PalettenQuell.
                For Each pal In _palettenUpdateOnExecute
                    If pal.CollectionKey = rp.CollectionKey Then
                        If _palettenStamm.Contains(rp.CollectionKey) Then
                            _palettenStamm(rp.CollectionKey).LagerplatzID = pal.LagerplatzID
                            _palettenStamm.RefreshCollectionKey(_palettenStamm(rp.CollectionKey))
                        Else
                            'bei example kein Pallet in Bestand
                            'falsches Collection Key für vatersache
                            MyBase.GetPaletteStamm(pal.Versandeinheit, pal.Belegjahr).LagerplatzID = pal.LagerplatzID
                        End If
                        PalettenZiel.RefreshCollectionKey(pal)
                        PalettenQuell.RefreshCollectionKey(pal)
                    End If
                Next
            Next

            ' Both lists are cleared here so that a later ExecuteBeforeOL does not apply the same
            ' KomBelege and place updates again.
            _kombelegManager.KomBelege.Clear()
            _palettenUpdateOnExecute.Clear()

            'Lagerplatzbuchungen
            If Not executeBuchungen(Nothing, lagerPlatzBuchungenBeforeSave) Then
                Return False
            End If

            ' A second GARRITIX hook runs after the splits and bookings, still inside the
            ' transaction, so a Cancel from it also rolls them back.
            garritixContext = New GARRITIXContextPalettenManager(Me, Nothing)
            _man.ExecuteGARRITIX(belnetor.OfficeLine.Wawi.RENROZO.Basic.RueckverfolgbarkeitGarritixHelper.GetDefinitionListname(abaGarritixListId.RueckverfolgbarkeitAfterGenerateKommVorgang), garritixContext)
            If garritixContext.Errors.Count > 0 Then garritixContext.Errors.CopyTo(Errors)
            If garritixContext.Cancel Then Return False
            If tan Then
                _man.MainDevice.GenericConnection.CommitTransaction()
                tan = False
            End If
            ret = True
        Catch ex As Exception
            ' The rollback happens in the Catch and tan is cleared, so the Finally skips its own
            ' rollback.
            _man.MainDevice.GenericConnection.RollbackTransaction()
            tan = False
            Integration.Tools.LogError(ex, Me.Errors)
            ret = False
        Finally
            If tan Then _man.MainDevice.GenericConnection.RollbackTransaction()
        End Try
        Return ret
    End Function


    ''' <summary>
    ''' Saves everything collected, in one transaction. After a GARRITIX hook, it sets a missing
    ''' FreigabeStatus and the movement id on each master palette, saves the masters and the
    ''' tracking queue, and clears the masters. It then runs the after-save bookings and a last
    ''' GARRITIX hook. The data providers' progress is relayed meanwhile, and the handlers are
    ''' detached in the Finally on every path.
    ''' </summary>
    Public Function ExecuteAfterOL() As Boolean Implements IPalettenManager.ExecuteAfterOL

        Dim tan As Boolean = False
        Try
            ' As in ExecuteBeforeOL, existing errors return False before a transaction is opened.
            If Errors.NumberOfErrors > 0 Then Return False

            _man.MainDevice.GenericConnection.BeginTransaction()
            tan = True
            Dim garritixContext As GARRITIXContextPalettenManager = New GARRITIXContextPalettenManager(Me, Nothing)
            _man.ExecuteGARRITIX(belnetor.OfficeLine.Wawi.RENROZO.Basic.RueckverfolgbarkeitGarritixHelper.GetDefinitionListname(abaGarritixListId.RueckverfolgbarkeitBeforeSaveBelege), garritixContext)
            If garritixContext.Errors.Count > 0 Then garritixContext.Errors.CopyTo(Errors)
            If garritixContext.Cancel Then Return False


            AddHandler PalettenDataProvider.Progress, AddressOf _kombelegManager_Progress
            AddHandler TrackingQueueDataProvider.Progress, AddressOf _kombelegManager_Progress
            'Pallet update (Menge, Bestand, Lagerplatz...)

            For Each pal As Palette In _palettenStamm
                ' Masters still at FreigabeStatus None get their initial status before saving.
                If pal.FreigabeStatus = abaFREIGABE_STATUS.None Then
                    BasicFunctions.InitFreigabeStatus(pal)
                End If
                ' updateBewegungId runs for every master before the whole collection is saved in
                ' one call.
                PalettenDataProvider.updateBewegungId(_man, pal)
            Next

            PalettenDataProvider.Save(_man, _palettenStamm)
            'handle Tracking queue 
            TrackingQueueDataProvider.Save(_man, TrackingQueue)

            ' From here on _palettenStamm is empty, also if a later step returns False and the
            ' transaction is rolled back. PalettenUsed then reports 0.
            _palettenStamm.Clear()
            Tools.DisposeSemaphore(_semaphore)

            If Not executeBuchungen(Nothing, lagerplatzBuchungsenAfterSave) Then
                Return False
            End If

            garritixContext = New GARRITIXContextPalettenManager(Me, Nothing)
            _man.ExecuteGARRITIX(belnetor.OfficeLine.Wawi.RENROZO.Basic.RueckverfolgbarkeitGarritixHelper.GetDefinitionListname(abaGarritixListId.RueckverfolgbarkeitAfterSavePalettenManager), garritixContext)
            If garritixContext.Errors.Count > 0 Then garritixContext.Errors.CopyTo(Errors)
            If garritixContext.Cancel Then Return False
            If tan Then
                _man.MainDevice.GenericConnection.CommitTransaction()
                tan = False
            End If
            Return True
        Catch ex As Exception
            If tan Then
                _man.MainDevice.GenericConnection.RollbackTransaction()
                tan = False
            End If
            Integration.Tools.LogError(ex, Errors)
            Return False
        Finally
            RemoveHandler PalettenDataProvider.Progress, AddressOf _kombelegManager_Progress
            RemoveHandler TrackingQueueDataProvider.Progress, AddressOf _kombelegManager_Progress
            If tan Then
                _man.MainDevice.GenericConnection.RollbackTransaction()
                tan = False
            End If
        End Try

    End Function

    ''' <summary>
    ''' Moves a palette to another place without booking now, and does nothing when it is already
    ''' there. A palette not in stock, or a call with mitLagerBuchung False, only gets the new
    ''' LagerplatzID on its master. Otherwise IU bookings are built, the palette is detached from
    ''' its father, and each booking goes into the after-save list with a LgrGo event from the old
    ''' place to the new one.
    ''' </summary>
    Public Function MovePalette(ByVal palette As Palette, ByVal zielLagerplatzID As Integer, Optional ByVal memo As String = "", Optional ByVal mitLagerBuchung As Boolean = True, Optional ByVal lagerjobID As Integer = 0) As Boolean
        'Lagerplatzumbuchung ohne Lagereffekt
        Dim pal As Palette = MyBase.GetPaletteStamm(palette.Versandeinheit, palette.Belegjahr)
        If pal.LagerplatzID = zielLagerplatzID Then Return True
        If Not pal.IstInBestand Or Not mitLagerBuchung Then
            pal.LagerplatzID = zielLagerplatzID
            Return True
        End If

        Dim lagerplatzBuchungen = New LagerplatzBuchungCollection()
        PalettenConvertor.ToLagerPlatzBuchungen(_man, lagerplatzBuchungen, palette, "IU", "", zielLagerplatzID, Errors)
        If Not pal.VaterPalette Is Nothing Then
            RemovePaletteFromVater(pal)
        End If
        ' The source place is captured before the loop, because the loop sets the master's
        ' LagerplatzID to the target on its first pass.
        Dim quellLagerplatzID As Integer = pal.LagerplatzID
        For Each lBuchung As belnetorLagerplatzBuchung In lagerplatzBuchungen
            lagerplatzBuchungsenAfterSave.Add(lBuchung)
            Dim evt As New TrackingEvent(False)
            evt.PalettePos = CType(lBuchung.Bag.ObjectValues.Item("PalettePosition"), PalettePosition)
            evt.EventType = TrackingEventType.LgrGo
            evt.LagerWirkung = PalLagerWirkung.jahresZugangMitBestand
            evt.QuellLagerPlatzId = quellLagerplatzID
            evt.ZielLagerPlatzId = zielLagerplatzID
            evt.LagerBuchung = lBuchung
            Me.TrackingQueue.enqueue(_man, evt)
            pal.LagerplatzID = zielLagerplatzID
        Next

        'Die Ziele anhand der Tracking Liste abschliessen.
        Return True

    End Function


    ''' <summary>
    ''' Moves a palette and saves the stock bookings immediately rather than through the after-save
    ''' list. With mitLagerBuchung False, it only logs a LgrGo event from the current place to the
    ''' target and sets the place on the passed palette and on its master. With bookings, it returns
    ''' True only when bookings were built, at least one exists, and every one saved.
    ''' </summary>
    Public Function Move2Lager(ByVal palette As Palette, ByVal zielLagerplatzID As Integer, Optional ByVal memo As String = "", Optional ByVal mitLagerBuchung As Boolean = True, Optional ByVal lagerjobID As Integer = 0) As Boolean
        'Tan mitgeben 
        'Lagerplatz buchung ohne Effekt auf Analyse Views
        Dim ret As Boolean = False
        Dim lagerJob As LagerJob

        Dim lagerplatzBuchungen As LagerplatzBuchungCollection = New LagerplatzBuchungCollection()
        Dim memoBuilder As New StringBuilder()

        Try

            Dim lagerFect As LagerFunctions = New LagerFunctions(_man, Now, Integration.BasicFunctions.ManJahr)
            If Not mitLagerBuchung Then
                ' Without a Versandeinheit, the passed palette itself stands in for the master.
                Dim pal As Palette = Nothing
                If Not String.IsNullOrEmpty(palette.Versandeinheit) Then
                    pal = MyBase.GetPaletteStamm(palette.Versandeinheit, palette.Belegjahr)
                End If
                If pal Is Nothing Then
                    pal = palette
                End If
                Dim evt As New TrackingEvent(False)
                evt.Palette = pal
                evt.EventType = TrackingEventType.LgrGo
                evt.EventTypDetaliert = "Lagerplatz ändern"
                evt.LagerWirkung = PalLagerWirkung.jahresZugangMitBestand

                evt.QuellLagerPlatzId = pal.LagerplatzID
                evt.ZielLagerPlatzId = zielLagerplatzID

                Me.TrackingQueue.enqueue(_man, evt)
                palette.LagerplatzID = zielLagerplatzID
                pal.LagerplatzID = zielLagerplatzID
                Return True
            Else
                ' Without a memo, a default text with the palette's Versandeinheit and Belegjahr
                ' is used; a given memo is taken as it is.
                If Renlarex.Core.Tools.Info.IsNullOrEmpty(memo) And mitLagerBuchung Then
                    memoBuilder.Append(belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(_man, "Umbuchung der $PaletteLang$"))
                    memoBuilder.Append(Environment.NewLine)
                    memoBuilder.AppendFormat("Versandeinheit:={0}", palette.Versandeinheit)
                    memoBuilder.AppendFormat("Belegjahr:={0}", palette.Belegjahr.ToString())
                Else
                    memoBuilder.Append(memo)
                End If
                lagerJob = New LagerJob(_man, Integration.BasicFunctions.AppDate, Integration.BasicFunctions.ManJahr)
                ' A positive lagerjobID reuses that job by handle; otherwise a new job is created
                ' and saved, and its handle is kept.
                If Not lagerjobID > 0 Then
                    With lagerJob
                        If .JobHandle = 0 And .JobHandleNew = 0 Then .JobHandleNew = _man.MainDevice.GetTan("ELBELORLagerplatzbuchungenJobs", _man.Id)
                        .Erfassungsdatum = Today
                        .Benutzer = _man.Benutzer.Name
                        .Standardtext = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(_man, "$PalettenLang$ - Lagerbuchung")
                        .Memo = memoBuilder.ToString()
                        .SaveJob()
                        lagerjobID = .JobHandle
                    End With
                Else
                    lagerJob.JobHandle = lagerjobID
                End If


                If PalettenConvertor.ToLagerPlatzBuchungen(_man, lagerplatzBuchungen, palette, "IU", "", zielLagerplatzID, Errors) Then
                    'Lagerplatzumbuchung aller Versandeinheiten

                    Dim lPlatzBuchung As belnetorLagerplatzBuchung
                    Dim buchungsID As Integer
                    Dim index As Integer
                    Dim herkunftsLagerplatz As Lagerplatz
                    Dim zielLagerplatz As Lagerplatz
                    For index = 0 To lagerplatzBuchungen.Count - 1
                        lPlatzBuchung = CType(lagerplatzBuchungen(index), belnetorLagerplatzBuchung)
                        herkunftsLagerplatz = New Lagerplatz(_man, Integration.BasicFunctions.AppDate)
                        zielLagerplatz = New Lagerplatz(_man, Integration.BasicFunctions.AppDate)

                        ' The places for each booking are read back from the parameters
                        ' Herkunftslagerplatz and Ziellagerplatz stored in its MeldungsText.
                        herkunftsLagerplatz.PlatzHandle = Renlarex.Core.Tools.ConversionHelper.ToInt32(Renlarex.Core.Tools.Expression.GetParameter(lPlatzBuchung.MeldungsText, "Herkunftslagerplatz"))
                        zielLagerplatz.PlatzHandle = Renlarex.Core.Tools.ConversionHelper.ToInt32(Renlarex.Core.Tools.Expression.GetParameter(lPlatzBuchung.MeldungsText, "Ziellagerplatz"))


                        lPlatzBuchung.Message = New Message()
                        AddHandler lPlatzBuchung.Message.MessageBox, AddressOf Message_MessageBox
                        lPlatzBuchung.GarritixProperties.IntegerValues("belnetorLagerJobID") = lagerJob.JobHandle
                        If lPlatzBuchung.Save(herkunftsLagerplatz, zielLagerplatz, lagerJob, False, False, True, True, False) = True Then
                            If lagerjobID = 0 Then lagerjobID = lagerJob.JobHandle
                            buchungsID = lPlatzBuchung.BuchungsHandle
                            ' After each successful save, the passed palette, not its master, is
                            ' detached from its father, moved to the target and marked in stock.
                            If Not palette.VaterPalette Is Nothing Then
                                RemovePaletteFromVater(palette)
                            End If
                            palette.LagerplatzID = zielLagerplatzID
                            palette.IstInBestand = True
                            ret = True
                        Else
                            Dim meldungsText As String = String.Empty
                            If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(lPlatzBuchung.MeldungsText) Then meldungsText = meldungsText + lPlatzBuchung.MeldungsText
                            If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(lPlatzBuchung.Errors.GetDescriptionSummary()) Then
                                If Len(meldungsText) > 0 Then
                                    meldungsText = meldungsText + vbNewLine
                                End If
                                meldungsText = meldungsText + lPlatzBuchung.Errors.GetDescriptionSummary()
                            End If
                            ' The first failed save stops the loop and reports error 25020 with
                            ' the palette number and the booking's messages.
                            meldungsText = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(_man, String.Format(My.Resources.Resources.MessagePalette, BasicFunctions.Versandeinheit2Palettennummer(_man, palette.Versandeinheit), meldungsText))
                            Errors.AppendError(25020, meldungsText)
                            ret = False
                            Exit For
                        End If
                    Next
                Else
                    Dim meldungsText As String
                    meldungsText = "Lagerplatzbuchung vorbereiten fehlgeschlagen"

                    meldungsText = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(_man, String.Format(My.Resources.Resources.MessagePalette, BasicFunctions.Versandeinheit2Palettennummer(_man, palette.Versandeinheit), meldungsText))
                    Errors.AppendError(25020, meldungsText)
                End If
            End If


        Catch ex As Exception
            Dim message As String
            If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then
                message = String.Format("Message: {0} | StackTrace: {1}", ex.Message, ex.StackTrace)
            Else
                message = ex.Message
            End If
            Errors.AppendError(25020, message)
        End Try
        Return ret

    End Function

    ''' <summary>
    ''' Deactivates a palette found by guid; an empty guid or an already inactive palette returns at
    ''' once. For a palette in stock, a question first decides whether a matching production
    ''' Rückmeldung is deleted, or else a second question decides whether the stock is booked out
    ''' with Bewegungsart EM. Everything after the questions runs in one transaction, committed only
    ''' if every step succeeds.
    ''' </summary>
    Public Sub PaletteInaktivSetzen(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal guid As String)
        Dim cancel As Boolean = False
        Dim sendMessages As Boolean = False

        Dim ret As Boolean
        Dim pal As Palette
        Dim ownTan As Boolean
        Dim msgvalue As String
        Dim rueckmeldungId As Integer = 0
        Dim batchId As Integer = 0
        Try
            'palette laden
            If String.IsNullOrEmpty(guid) Then Return

            ' The palette is loaded into _palettenStamm through PalettenDataProvider.GetPalette.
            pal = PalettenDataProvider.GetPalette(man, _palettenStamm, guid)

            If Not pal.Aktiv Then Return
            'Fremdproduktion prüfen 
            'Dynamisch check wie Produktion Palette ist / Batchid
            If pal.IstInBestand Then
                ' Only single-position palettes with a production order are matched to a
                ' Rueckmeldung, and only for variant VAR_PROD_BRARARIX and an order not yet
                ' finished.
                If pal.ProdAuftragNummer > 0 AndAlso pal.Positionen.Count = 1 Then
                    ' The Rückmeldung search applies only for the production variant
                    ' VAR_PROD_BRARARIX and an order whose IstBeendet flag is not set.
                    Dim variante As String = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.GetVarianteProduktion(man)
                    If variante = belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum.VAR_PROD_BRARARIX Then
                        'Produktionsauftrag-Belegnummer
                        Dim bAbgeschlossen As Boolean
                        Dim query As String = String.Format("Mandant = {0} AND BelID = {1}", man.Id, pal.ProdAuftragNummer)
                        ' The READUNCOMMITTED table hint reads the order row without waiting for
                        ' locks held by other transactions.
                        bAbgeschlossen = man.MainDevice.Lookup.GetBoolean("IstBeendet", "ELBELORPpsFaBelege WITH (ReadUnCommitted)", query)
                        If Not bAbgeschlossen Then
                            Dim palPos = CType(pal.Positionen.Item(0), PalettePosition)
                            Using rm = SqlPaletten.PalettePositionRueckmeldungenSelectCommand(man, palPos, 6, pal.ProdAuftragNummer).ExecuteReader()
                                While rm.Read()
                                    'schaue ob menge stimmt 
                                    If palPos.MengeCalculator.GetMenge(palPos.MengeBasis, Renlarex.OfficeLine.Engine.ArtikelMengenart.Artikelmengenart_Stueckzahl) <= rm.GetDecimal("MengeGut") Then
                                        rueckmeldungId = rm.GetInt32("RueckmeldungID")
                                        batchId = rm.GetInt32("BatchID")
                                        Exit While

                                    End If
                                End While
                            End Using
                        End If
                    End If

                    ' With a matching Rückmeldung, the question is asked with Yes preset. A
                    ' handler that leaves or answers Yes chooses to delete that Rückmeldung.
                    If rueckmeldungId > 0 Then
                        Dim evtSendMessage = New Renlarex.OfficeLine.Wawi.Basic.MessageBoxEventArgs(MessageId.Target_PraeInventur, pal.Versandeinheit)
                        evtSendMessage.Result = vbYes
                        Me.OnMessageBox(evtSendMessage)
                        sendMessages = evtSendMessage.Result = vbYes
                    End If
                End If


                If Not sendMessages Then
                    'Berstandsfrage stellen 
                    Dim evtInBestand As New Renlarex.OfficeLine.Wawi.Basic.MessageBoxEventArgs(MessageId.Echt_Paletten_Abgang, pal.Versandeinheit + " in Lager '" + LagerIntegration.Lagerplatz2Lagerkennung(man, pal.LagerplatzID) + "'")
                    ' Asked only when no Rückmeldung deletion was chosen. With Yes preset, the EM
                    ' booking runs unless a handler answers otherwise.
                    evtInBestand.Result = vbYes
                    Me.OnMessageBox(evtInBestand)
                    cancel = evtInBestand.Result = vbYes
                End If
            End If


            man.MainDevice.GenericConnection.BeginTransaction()
            ownTan = True
            '
            '****** Target Rueckmeldung loeschen Start ************************************************************** 
            '
            If sendMessages Then
                ' The Rückmeldung is deleted only if it loads. A failed Delete appends an error
                ' and leaves through Exit Sub, so the Finally rolls the transaction back.
                Dim rueck As New Rueckmeldung()
                rueck.Init(man)

                If rueck.Load(rueckmeldungId, batchId) Then
                    If rueck.Delete(False, False) Then
                    Else
                        msgvalue = ("Fehler")
                        Errors.AppendError(25020, msgvalue)
                        Exit Sub
                    End If
                End If
                rueck = Nothing
            ElseIf (cancel = True) Then
                'Rueckgaengig 
                'Korrektur Umbuchung um Palette zu erstellen 
                Dim lagerFect = New LagerFunctions(man, Integration.BasicFunctions.AppDate, Integration.BasicFunctions.ManJahr)

                ' This path saves its own LagerJob, with the palette's Versandeinheit, Belegjahr,
                ' shift and Sperrgrund as memo parameters. It then books the palette out under a
                ' temporary LgrGo configuration for EM.
                Dim plBuchungen = New LagerplatzBuchungCollection()
                Dim lagerJob = New LagerJob(man, Integration.BasicFunctions.AppDate, Integration.BasicFunctions.ManJahr)
                With lagerJob
                    .Erfassungsdatum = Date.Now
                    .Benutzer = man.Benutzer.Name
                    .Standardtext = "Palette Inaktiv setzen"
                    .Memo = "Vorgang:=Palette inaktiv setzen"
                    .Memo = Renlarex.Core.Tools.Expression.SetParameter(.Memo, "Versandeinheit", pal.Versandeinheit)
                    .Memo = Renlarex.Core.Tools.Expression.SetParameter(.Memo, "Belegjahr", CStr(pal.Belegjahr))
                    .Memo = Renlarex.Core.Tools.Expression.SetParameter(.Memo, "Palette", BasicFunctions.FormatVersandeinheit(man, pal.Versandeinheit))
                    .Memo = Renlarex.Core.Tools.Expression.SetParameter(.Memo, "SchichtID", CStr(pal.SchichtId))
                    .Memo = Renlarex.Core.Tools.Expression.SetParameter(.Memo, "SchichtNummer", CStr(pal.Schichtnummer))
                    .Memo = Renlarex.Core.Tools.Expression.SetParameter(.Memo, "IstSperrgrund", CStr(pal.SperrGrund))
                    If Not lagerJob.SaveJob() Then
                        .Errors.CopyTo(Errors)
                        Exit Sub
                    End If
                End With

                Dim behCFG As BehaviorConfiguration
                behCFG = _behaviourConfig
                ' _behaviourConfig is swapped directly instead of pushed. It is restored from
                ' behCFG both on the failure exit and on the normal path.
                Me._behaviourConfig = BehaviourConfigurationDataProvider.Create(man, TrackingEventType.LgrGo, "EM", Errors, "")
                If PalettenConvertor.ToLagerPlatzBuchungen(man, plBuchungen, pal, "EM", "", 0, Errors) Then
                    For Each lBuchung As belnetorLagerplatzBuchung In plBuchungen
                        Dim palPos = CType(lBuchung.Bag.ObjectValues.Item("PalettePosition"), PalettePosition)
                        ' AddPalette with the booking synchronizes the palette and queues its
                        ' tracking event, with target place 0. The booking is then saved right
                        ' away, not through the before-save or after-save lists.
                        Me.AddPalette(palPos, PalettenConvertor.ToLagerPosition(palPos), Nothing, Nothing, lBuchung, 0)

                        lBuchung.Message = New Message()
                        AddHandler lBuchung.Message.MessageBox, AddressOf Message_MessageBox
                        lBuchung.GarritixProperties.IntegerValues("belnetorLagerJobID") = lagerJob.JobHandle
                        If lBuchung.Save(lBuchung.HerkunftsLagerPlatz, lBuchung.ZielLagerPlatz, lagerJob, False, False, True, True, False) Then

                        Else
                            lBuchung.Errors.CopyTo(Errors)
                            _behaviourConfig = behCFG
                            Exit Sub
                        End If
                    Next
                End If
                _behaviourConfig = behCFG
                ' ExecuteAfterOL then saves the masters, the tracking queue and any after-save
                ' bookings. A failure leaves through Exit Sub, and the Finally rolls back.
                If Not ExecuteAfterOL() Then Exit Sub
            End If
            '
            '****** Target Rueckmeldung loeschen Ende   ************************************************************** 
            '

            '****** Target Lagerbuchungen vorbereitung START ************************************************************** 

            ret = belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.PaletteInaktivSetzen(man, pal.Versandeinheit, pal.Belegjahr, "", False, 0, Errors)
            ' ChargenFunctions.PaletteInaktivSetzen runs on every path that got this far, whether
            ' or not a question was asked.
            If Not ret Then
                Exit Sub
            End If
            '****** Target Lagerbuchungen vorbereitung ENDE    ************************************************************** 

            If ownTan Then
                man.MainDevice.GenericConnection.CommitTransaction()
                ownTan = False
            End If

        Catch ex As Exception
            Integration.Tools.LogError(ex, Me.Errors)
        Finally
            If ownTan Then
                man.MainDevice.GenericConnection.RollbackTransaction()
                ownTan = False
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether a palette may be booked out. It first copies IstInBestand from GetPalette
    ''' onto the argument, so the caller's palette object changes. Bestand and keine always pass, as
    ''' do a palette in stock and one without positions. Otherwise PalettePruefBestand decides:
    ''' Ignorieren passes, Warnung passes with warning 1000, Immer fails with error 1000, and any
    ''' other value yields the Boolean default False.
    ''' </summary>
    Private Function checkBestand(ByVal palette As Palette) As Boolean
        palette.IstInBestand = Me.GetPalette(palette.Versandeinheit, palette.Belegjahr).IstInBestand
        If Me._behaviourConfig.LagerWirkung = PalLagerWirkung.Bestand Or Me._behaviourConfig.LagerWirkung = PalLagerWirkung.keine Then
            Return True
        ElseIf palette.IstInBestand Then
            Return True
        ElseIf palette.Positionen.Count > 0 Then

            If Me._behaviourConfig.PalettePruefBestand = PalettenEnum.PalettenBestandCheck.Ignorieren Then
                Return True
            ElseIf Me._behaviourConfig.PalettePruefBestand = PalettenEnum.PalettenBestandCheck.Warnung Then
                Errors.AppendWarning(1000, String.Format(My.Resources.Resources.ErrorPaletteNotInBestand, palette.ToString()))
                Return True
            ElseIf Me._behaviourConfig.PalettePruefBestand = PalettenEnum.PalettenBestandCheck.Immer Then
                Errors.AppendError(1000, String.Format(My.Resources.Resources.ErrorPaletteNotInBestand, palette.ToString()))
                Return False
            End If

        Else
            Return True
        End If
    End Function

    Private Function checkFreigabeStatus(ByVal pal As Palette) As Boolean
        If Me._behaviourConfig.GesperrtePalettenZulaessig Then
            Return True
        ElseIf pal.FreigabeStatus = abaFREIGABE_STATUS.Gesperrt Then
            Errors.AppendError(1000, String.Format(My.Resources.Resources.ErrorPaletteGespert, pal.ToString))
            Return False
        End If

    End Function


    ''' <summary>
    ''' Runs the stock check and then the lock check. A negative required quantity runs the stock
    ''' check with the configuration reversed, and the second Reverce restores it right after; for
    ''' example, -5 reverses, while 0 or 5 do not. A locked palette fails with error 1000 unless
    ''' GesperrtePalettenZulaessig is set.
    ''' </summary>
    Private Function validatePalette(ByVal palette As Palette, ByVal mengeBasisRequired As Decimal) As Boolean

        If mengeBasisRequired < 0D Then Me._behaviourConfig.Reverce()

        Dim inBestand = checkBestand(palette)
        If mengeBasisRequired < 0D Then
            Me._behaviourConfig.Reverce()
        End If
        If Not inBestand Then Return False
        If Not _behaviourConfig.GesperrtePalettenZulaessig And palette.FreigabeStatus = abaFREIGABE_STATUS.Gesperrt Then
            Errors.AppendError(1000, String.Format(My.Resources.Resources.ErrorPaletteGespert, palette.ToString))
            Return False
        End If
        Return True

    End Function

    ''' <summary>
    ''' Relays progress to OnProgress: from the KomBelegManager always, and from
    ''' PalettenDataProvider and TrackingQueueDataProvider while ExecuteAfterOL runs.
    ''' </summary>
    Private Sub _kombelegManager_Progress(ByVal sender As Object, ByVal e As Integration.ProgressEventArgs) Handles _kombelegManager.Progress
        Me.OnProgress(e)
    End Sub


    ''' <summary>
    ''' Must match an earlier PushBehaviorConfig. PreparePaletteUmbuchung tracks a pushed flag, so
    ''' it pops only after a successful push.
    ''' </summary>
    Public Sub PopBehaviorConfig() Implements IPalettenManager.PopBehaviorConfig
        MyBase.PopBehaviourConfig()
    End Sub

    ''' Adds a new BehaviorConfiguration to the collection and set a reference 
    Public Sub PushBehaviorConfig(ByVal behConfig As BehaviorConfiguration) Implements IPalettenManager.PushBehaviorConfig
        ' PrepareDelete(LagerplatzBuchung) and PreparePaletteUmbuchung push a LgrGo configuration
        ' here and pop it before returning.
        MyBase.PushBehaviourConfig(behConfig)
    End Sub

    ''' <summary>
    ''' Queues a correction transfer when a master palette in stock sits at a place other than the
    ''' booking's. Nothing is queued without a Versandeinheit, for a palette not in stock, for one
    ''' already at the destination, or under keine. A negative quantity reverses the configuration
    ''' for the decision, and the booking uses absolute amounts.
    ''' </summary>
    Private Sub checkKorrekturUmbuchung(ByVal palettePos As PalettePosition, ByVal lagerPos As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition, ByVal lagerPlatzDestination As Integer, ByVal bewegungsart As String, ByVal referenz As String)
        If String.IsNullOrEmpty(palettePos.Versandeinheit) Then Exit Sub
        Dim pal = MyBase.GetPaletteStamm(palettePos.Versandeinheit, palettePos.Belegjahr)

        If Not pal.IstInBestand Then Exit Sub
        If pal.LagerplatzID = lagerPlatzDestination Then Exit Sub
        ' Every exit after this point reverses again when the quantity is negative, so the
        ' configuration leaves the method as it came in.
        If lagerPos.MengeBasis < 0D Then Me._behaviourConfig.Reverce()
        Dim tmpPos = LagerPositionExtensions.Clone(lagerPos)
        tmpPos.Menge = Math.Abs(tmpPos.Menge)
        tmpPos.MengeBasis = Math.Abs(tmpPos.MengeBasis)

        If Me._behaviourConfig.LagerWirkung = PalLagerWirkung.keine Then
            If lagerPos.MengeBasis < 0D Then Me._behaviourConfig.Reverce()
            Exit Sub
        End If
        ' For example, with the master at place 7 and a booking at 9 for 3 units, Jahreszugang
        ' without Split queues an IU transfer of 3 from 7 to 9 in the before-save list. Bestand
        ' queues 3 from 9 back to 7 in the after-save list.
        If Me._behaviourConfig.LagerWirkung = PalLagerWirkung.Jahreszugang And Not Me._behaviourConfig.Split Then
            processKorrekturUmbuchung(palettePos.Artikelnummer, palettePos.AuspraegungID, tmpPos, pal.LagerplatzID, lagerPlatzDestination, bewegungsart, referenz, True)
        End If
        If Me._behaviourConfig.LagerWirkung = PalLagerWirkung.Bestand Then
            processKorrekturUmbuchung(palettePos.Artikelnummer, palettePos.AuspraegungID, tmpPos, lagerPlatzDestination, pal.LagerplatzID, bewegungsart, referenz, False)
        End If
        If lagerPos.MengeBasis < 0D Then Me._behaviourConfig.Reverce()
    End Sub


    Private Sub processKorrekturUmbuchung(ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal lagerPos As LagerPosition, ByVal lagerPlatzIdSource As Integer, ByVal lagerPlatzDestination As Integer, ByVal bewegungsart As String, ByVal referenz As String, ByVal before As Boolean)

        ' The new booking gets the reference as its MeldungsText and a fresh Guid as its
        ' CollectionKey, so every correction booking has its own key even for the same article and
        ' places.
        Dim lPlatzBuchung = Integration.BasicFunctions.CreateLagerPlatzBuchung(_man, artikelnummer, auspraegungId, lagerPos, bewegungsart, "", lagerPlatzIdSource, lagerPlatzDestination)
        lPlatzBuchung.MeldungsText = referenz
        lPlatzBuchung.CollectionKey = Guid.NewGuid.ToString()
        If before Then
            lagerPlatzBuchungenBeforeSave.Add(lPlatzBuchung)
        Else
            lagerplatzBuchungsenAfterSave.Add(lPlatzBuchung)
        End If
    End Sub
    ''' <summary>
    ''' Der Bruttobetrag der Palette ändert sich mobilisierung wenn Zahlungsbedingung 'Nachnahme' ist.
    ''' </summary>
    ''' <param name="palettePos"></param>
    ''' <param name="belegPosition"></param>
    ''' <remarks>Wird vollzugriff gestzt wird fehler geworfen. da Bruttowert persist wird und aus der analyseview raus geloesht wurde</remarks>
    Private Sub refreshBruttoBetrag(ByVal palettePos As PalettePosition, ByVal belegPosition As BelegPosition)
        ' Only Erfassungsart 4000 documents with a positive position Menge are priced. The Menge
        ' check also keeps the division below from dividing by zero.
        If belegPosition.Parent.Erfassungsart <> 4000 Then Return
        If belegPosition.Menge <= 0D Then Return

        For Each zkd In belegPosition.Parent.ZKDs
            ' Only the first ZKD matching the Nachnahme condition text is applied. The Exit For
            ' after the Try ends the loop even when the block failed.
            If zkd.Zkd <> My.Resources.Resources.ZahlungskondNachnahme Then Continue For
            Try
                ' The Bruttowert is the palette's share of price minus discount. For example,
                ' Einzelpreis 12, RabattBetrag 20, Menge 10 and palette Menge 4 give a discount
                ' share of 20 / 10 × 4 = 8 and a Bruttowert of 12 × 4 − 8 = 40.
                Dim rabattAnteil As Decimal = belegPosition.RabattBetrag / belegPosition.Menge * palettePos.Menge
                palettePos.ParentPalette.UserDefinedProperty(My.Resources.Resources.UserFieldPaletteBruttowert) = belegPosition.Einzelpreis * palettePos.Menge - rabattAnteil
                palettePos.ParentPalette.UserDefinedProperty(My.Resources.Resources.UserFieldPaletteBruttowertWkz) = belegPosition.Parent.Wkz
                ' The values are written both to the position's palette and to the _palettenStamm
                ' entry under the same CollectionKey, so ExecuteAfterOL saves them. Any exception
                ' here is swallowed.
                Dim nonCloned = _palettenStamm(palettePos.ParentPalette.CollectionKey)
                nonCloned.UserDefinedProperty(My.Resources.Resources.UserFieldPaletteBruttowert) = Renlarex.Core.Tools.ConversionHelper.ToDecimal(palettePos.ParentPalette.UserDefinedProperty(My.Resources.Resources.UserFieldPaletteBruttowert))
                nonCloned.UserDefinedProperty(My.Resources.Resources.UserFieldPaletteBruttowertWkz) = belegPosition.Parent.Wkz
            Catch ex As Exception

            End Try
            Exit For
        Next

    End Sub

#Region "Reaktivierung TicketNummer: 1-6MZ34Ready"
    ''' <summary>
    ''' Prepare Umbuchung für die Palette. Standart Umbuchung sind gpppelt für die Palette der grösste Teil der Daten stehen in der Vater Kind referenz
    ''' </summary>
    ''' <param name="palette">Palette wo die Umbuchung ausgelöst werden soll</param>
    ''' <remarks>Die funktion ist rekursiv. Umbuchung werden auch für die Kind paletten vorbereitet.</remarks>
    Public Sub PreparePaletteUmbuchung(ByVal palette As Palette, ByVal zielLagerPlatzId As Integer, ByVal bewegungsArt As String, ByVal reference As String)
        ' Works on the GetPaletteStamm entry when the palette has a Versandeinheit, and otherwise
        ' on the object passed in.
        Dim tmpPal As Palette
        If String.IsNullOrEmpty(palette.Versandeinheit) Then
            tmpPal = palette
        Else
            tmpPal = MyBase.GetPaletteStamm(palette.Versandeinheit, palette.Belegjahr)
        End If
        ' The entry value of RemoveFromVater is kept, so that it can be restored before this
        ' palette's own step.
        Dim bRemoveVater As Boolean = Me._behaviourConfig.RemoveFromVater
        If bRemoveVater Then
            'Umhängen für die Kinder sonst werden vaterverweise überschrieben
            Me._behaviourConfig.RemoveFromVater = False
        End If
        For Each pall As Palette In palette.ChildPaletten
            Me.PreparePaletteUmbuchung(pall, zielLagerPlatzId, bewegungsArt, reference)
        Next
        Me._behaviourConfig.RemoveFromVater = bRemoveVater
        ' A palette not in stock, or an empty palette in stock, only gets the new place on its
        ' record; no booking is built.
        If Not tmpPal.IstInBestand Then
            'Offene Lagerumbuchung auf neuen lagerplatz (final)
            tmpPal.LagerplatzID = zielLagerPlatzId
        Else
            'Im Bestand sind umbuchungen nur bei leeren paletten häufig
            'Paletten sind nicht mit einem lagerpatz verlinkt oder sind in ein Kommiauftrag inb verbindung auf A einem Lagerplatz 
            If tmpPal.Positionen.Count = 0 Then
                tmpPal.LagerplatzID = zielLagerPlatzId
            Else
                'Leere Pallete wird wird verschoben
                If palette.LagerplatzID = zielLagerPlatzId Then Exit Sub
                'Lagerumbuchung erstellen
                'Bei reversbuchungen soll Palette wieder  verlinkt werden mit der UserOberfläcche nicht 
                'siehe addRueckmeldung 
                Dim pushed As Boolean = False
                ' For a palette in stock with positions, bookings are built for all positions and
                ' added to the before-save list. Each is run through the Lagerplatzumbuchung
                ' overload of AddPalette, under a pushed LgrGo configuration for bewegungsArt that
                ' inherits the current RemoveFromVater value. Failures go to Errors as 25020 and
                ' are not rethrown.
                Try
                    Dim lagerFect As LagerFunctions = New LagerFunctions(_man, Integration.BasicFunctions.AppDate, Integration.BasicFunctions.ManJahr)
                    Dim lPlatzBuchungen = New LagerplatzBuchungCollection()
                    If Not PalettenConvertor.ToLagerPlatzBuchungen(_man, lPlatzBuchungen, palette, bewegungsArt, reference, zielLagerPlatzId, Errors) Then
                        Throw New Renlarex.OfficeLine.Shared.OfficeLineException(25020, Errors.GetDescriptionSummary())
                    End If
                    Dim removeVater As Boolean = Me.BehaviorConfig.RemoveFromVater
                    Me.PushBehaviourConfig(BehaviourConfigurationDataProvider.Create(Me._man, TrackingEventType.LgrGo, bewegungsArt, Me.Errors, ""))
                    pushed = True
                    Me.BehaviorConfig.RemoveFromVater = removeVater
                    For index As Integer = 0 To lPlatzBuchungen.Count - 1
                        Dim lBuchung1 As belnetorLagerplatzBuchung = CType(lPlatzBuchungen(index), belnetorLagerplatzBuchung)
                        lBuchung1.Memo = String.Format("{0}: {1}", belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(_man, "$PaletteLang$"), palette.ToString())
                        BasicFunctions.SetPalettenManager2Lagerbuchung(Me, lBuchung1)
                        Dim ppos As PalettePosition = CType(lBuchung1.Bag.ObjectValues.Item("PalettePosition"), PalettePosition)
                        Me.lagerPlatzBuchungenBeforeSave.Add(lBuchung1)
                        Me.AddPalette(ppos, ppos.ToLagerPosition(), Nothing, Nothing, lBuchung1, zielLagerPlatzId)
                    Next

                Catch ex As Exception
                    Dim message As String
                    If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then
                        message = String.Format("Message: {0} | StackTrace: {1}", ex.Message, ex.StackTrace)
                    Else
                        message = ex.Message
                    End If
                    Errors.AppendError(25020, message)
                Finally
                    If pushed Then Me.PopBehaviorConfig()
                End Try

            End If
        End If

    End Sub

#End Region


    ''' <summary>
    ''' Number of master palettes currently held. ExecuteAfterOL clears them, so it drops to 0 after
    ''' a save run.
    ''' </summary>
    Public ReadOnly Property PalettenUsed As Integer
        Get
            Return _palettenStamm.Count
        End Get
    End Property

    ''' <summary>
    ''' Forwards to the GetNewPalette overload with 0 as the third argument.
    ''' </summary>
    Public Overloads Function GetNewPalette(ByVal versandeinheit As String, ByVal belegjahr As Short) As IPalette Implements IPalettenManager.GetNewPalette
        Return GetNewPalette(versandeinheit, belegjahr, 0)
    End Function

    Public Sub AddPalette2Palette1(vaterPalette As IPalette, pal As IPalette) Implements IPalettenManager.AddPalette2Palette
        AddPalette2Palette(vaterPalette, pal)
    End Sub

    ''' <summary>
    ''' Preset answers for prompts raised while bookings save in executeBuchungen: Yes to the
    ''' job-memo and booking delete checks and to Check_Target_Charge_Chargen_must_be, No to the two
    ''' Belegeditierung checks. Other messages keep the Result they arrived with.
    ''' </summary>
    Private Sub _message_MessageBox(sender As Object, e As Renlarex.OfficeLine.Wawi.Basic.MessageBoxEventArgs)
        Select Case e.MessageNumber
            Case MessageId.Delete_JobMemo_Lagerplatz
                e.Result = vbYes
            Case MessageId.Delete_Lagerplatzbuchung_Check
                e.Result = vbYes
            Case MessageId.Check_Target_Charge_Belegeditierung_Lagerbuchungsgrund
                e.Result = vbNo
            Case MessageId.Check_Target_Charge_Belegeditierung_historische_Lagerbuchung
                e.Result = vbNo
            Case MessageId.Check_Target_Charge_Chargen_must_be
                e.Result = vbYes

        End Select
    End Sub

    ''' <summary>
    ''' Interface adapter. The IPalette must be a Palette, otherwise the CType cast throws.
    ''' </summary>
    Public Sub PreparePaletteUmbuchung1(palette As IPalette, zielLagerPlatzId As Integer, bewegungsArt As String, reference As String) Implements IPalettenManager.PreparePaletteUmbuchung
        Call Me.PreparePaletteUmbuchung(CType(palette, Palette), zielLagerPlatzId, bewegungsArt, reference)
    End Sub

    ''' <summary>
    ''' Reads and writes the base SilentMode so the interface can reach it.
    ''' </summary>
    Public Shadows Property SilentMode As Boolean Implements IPalettenManager.SilentMode
        Get
            Return MyBase.SilentMode
        End Get
        Set(value As Boolean)
            MyBase.SilentMode = value
        End Set
    End Property

    ''' <summary>
    ''' Overwrites a master position's quantity with the values of palPos and logs two Korrektur
    ''' events with LagerWirkung Jahreszugang and source equal to target. The first records the old
    ''' state, only if the palette is in stock with a positive MengeBasis. The second records the
    ''' new state, if the new MengeBasis is positive. For example, 10 in stock set to 6 yields both;
    ''' set to 0 yields only the first.
    ''' </summary>
    Public Sub SetStammdatenPalettePos(ByVal palPos As IPalettePosition) Implements IPalettenManager.SetStammdatenPalettePos
        Dim stammPos As PalettePosition = GetPalettePosStamm(palPos.Versandeinheit, palPos.Belegjahr, palPos.StID)
        ' The first event's palette copy is built before SetMenge and the second one after it.
        Dim tmpPal As Palette = stammPos.ParentPalette.Clone(False)
        Dim tmpPPos As PalettePosition = tmpPal.AddPosition(stammPos.StID)
        stammPos.CopyTo(tmpPPos, False)
        If stammPos.ParentPalette.IstInBestand And stammPos.MengeBasis > 0D Then
            Dim evntAbgang As New TrackingEvent(False)
            evntAbgang.EventType = TrackingEventType.Korrektur
            evntAbgang.Palette = tmpPal
            evntAbgang.LagerWirkung = PalLagerWirkung.Jahreszugang
            evntAbgang.QuellLagerPlatzId = tmpPal.LagerplatzID
            evntAbgang.ZielLagerPlatzId = tmpPal.LagerplatzID
            Me.TrackingQueue.enqueue(_man, evntAbgang)
        End If
        stammPos.SetMenge(palPos.ToLagerPosition(), palPos.Collis)
        If palPos.MengeBasis > 0D Then
            tmpPal = stammPos.ParentPalette.Clone(False)
            tmpPPos = tmpPal.AddPosition(palPos.StID)
            stammPos.CopyTo(tmpPPos, False)
            Dim evntZugang As New TrackingEvent(False)
            evntZugang.EventType = TrackingEventType.Korrektur
            evntZugang.Palette = tmpPal
            evntZugang.LagerWirkung = PalLagerWirkung.Jahreszugang
            evntZugang.QuellLagerPlatzId = tmpPal.LagerplatzID
            evntZugang.ZielLagerPlatzId = tmpPal.LagerplatzID
            Me.TrackingQueue.enqueue(_man, evntZugang)
        End If
    End Sub

    ''' <summary>
    ''' Single-palette print without a document, using belID 0 and Erfassungsart 0.
    ''' </summary>
    Public Overloads Function PreparePrint(ByVal palette As IPalette, ByVal bericht As String, ByVal drucker As String, ByVal anzahlEtiketten As Short, ByVal preview As Boolean) As Boolean Implements IPalettenManager.PreparePrint
        Return PreparePrint(CType(palette, Palette), 0, CType(0, Erfassungsart), bericht, drucker, anzahlEtiketten, preview)
    End Function

    Public Overloads Function PreparePrint(ByVal palette As IPalette, ByVal belID As Integer, ByVal erfassungsart As Erfassungsart, ByVal bericht As String, ByVal drucker As String, ByVal anzahlEtiketten As Short, ByVal preview As Boolean) As Boolean Implements IPalettenManager.PreparePrint
        Return PreparePrint(CType(palette, Palette), belID, erfassungsart, bericht, drucker, anzahlEtiketten, preview, "")
    End Function

    ''' <summary>
    ''' The collection variants cast to PalettenCollection and go straight to the base PreparePrint.
    ''' </summary>
    Public Overloads Function PreparePrint(ByVal paletten As PalettenCollectionBase, ByVal bericht As String, ByVal drucker As String, ByVal anzahlEtiketten As Short, ByVal preview As Boolean) As Boolean Implements IPalettenManager.PreparePrint
        Return MyBase.PreparePrint(CType(paletten, PalettenCollection), 0, CType(0, Erfassungsart), bericht, drucker, anzahlEtiketten, preview)
    End Function

    Public Overloads Function PreparePrint(ByVal paletten As PalettenCollectionBase, ByVal belID As Integer, ByVal erfassungsart As Erfassungsart, ByVal bericht As String, ByVal drucker As String, ByVal anzahlEtiketten As Short, ByVal preview As Boolean) As Boolean Implements IPalettenManager.PreparePrint
        Return MyBase.PreparePrint(CType(paletten, PalettenCollection), belID, erfassungsart, bericht, drucker, anzahlEtiketten, preview)
    End Function

    Public Overloads Function PreparePrint(ByVal versandeinheit As String, ByVal belegjahr As Short, ByVal belid As Integer, ByVal erfassungsart As Erfassungsart, ByVal bericht As String, ByVal drucker As String, ByVal anzahlEtiketten As Short, ByVal preview As Boolean) As Boolean
        Return MyBase.PreparePrint(versandeinheit, belegjahr, belid, erfassungsart, bericht, drucker, anzahlEtiketten, preview)
    End Function

    Public ReadOnly Property Druckmodus As abaEnum.DruckModusBerichte Implements IPalettenManager.Druckmodus
        Get
            Return MyBase.Druckmodus
        End Get
    End Property


    Public ReadOnly Property PaletteDruckCollection As PaletteDruckCollectionBase Implements IPalettenManager.PaletteDruckCollection
        Get
            Return MyBase.PaletteDruckCollection
        End Get
    End Property

    ''' <summary>
    ''' Creates a new palette and registers it as master. Any exception from the base lookup is
    ''' ignored, so a failing lookup counts as absent, while an existing palette raises
    ''' ApplicationException. The new palette is logged as Create, or as Intermandanten when
    ''' intermandanten is True, with LagerWirkung keine. It is then added to _palettenStamm so that
    ''' ExecuteAfterOL saves it.
    ''' </summary>
    Public Function AddNewPalette(versandeinheit As String, belegJahr As Int16, intermandanten As Boolean) As Palette
        Dim palette As Palette = Nothing
        Try
            palette = MyBase.GetPalette(versandeinheit, belegJahr)
        Catch ex As Exception
        End Try

        If palette IsNot Nothing Then
            Throw New ApplicationException($"Palette {versandeinheit}:{belegJahr} bereits vorhanden")
        End If
        palette = PalettenDataProvider.GetNewPalette(_man, versandeinheit, belegJahr, 0)

        Dim evnt As New TrackingEvent(False)
        evnt.EventType = TrackingEventType.Create
        If intermandanten Then
            evnt.EventType = TrackingEventType.Intermandanten
        End If


        evnt.Palette = palette.Clone(False)
        evnt.LagerWirkung = PalettenEnum.PalLagerWirkung.keine
        Me.TrackingQueue.enqueue(_man, evnt)
        _palettenStamm.Add(palette)
        Return palette
    End Function


End Class
