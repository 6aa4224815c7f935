' Prepares a working copy of a mobile data entry document for saving, bringing it into line with
' pallets, tolerance bookings, delivery limits and storage locations while leaving the real
' document untouched. Initialize must run first: it stores the client, shares the real document's
' error collection and builds the copy that every later step reads and changes. PrepareMdeBeleg
' then runs the steps in a fixed order, and any failing step ends the run with False, its error
' logged into the shared collection. The pallet manager, main pallets and the booking lists are
' created lazily on first access, so callers can read them before or after preparation.
Imports Renlarex.Core
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.Extension
Imports Renlarex.Core.Tools

Partial Public Class MdeBelegHelper

    Private Const _modulname As String = NameOf(MdeBelegHelper)

    Private Const _TagesauftragMitUnterFA As Boolean = False

    Private _man As Mandant
    ''' <summary>
    ''' The document as passed in; it is only read, for example to restore the print flag of the
    ''' target document.
    ''' </summary>
    Private _realMdeBeleg As MdeBeleg
    ''' <summary>
    ''' Working copy that every preparation step changes; built in Initialize from the real
    ''' document.
    ''' </summary>
    Private _vorbereiteterMdeBeleg As MdeBeleg
    ''' <summary>
    ''' The same collection object as the real document's Errors, so errors logged here show up on
    ''' the real document too.
    ''' </summary>
    Private _errors As ApplicationStateInfo
    Private _mdeBelegartHelper As MdeBelegArtHelper
    Private _palettenManager As IPalettenManager
    Private _hauptPaletten As PalettenCollectionBase
    Private _paletten As PalettenCollectionBase
    Private _mdeOnlineProduktionCollection As List(Of MdeOnlineProduktionItem)
    Private _lagerbuchungen As List(Of belnetorLagerplatzBuchung)
    Private _mdePositionenToRemove As List(Of MdeBelegPosition)

    Public Event MeterInit As EventHandler(Of TaskMeterInitEventArgs)
    Public Event MeterUpdate As EventHandler(Of TaskMeterUpdateEventArgs)
    Public Event MeterRemove As EventHandler(Of EventArgs)

    ''' <summary>
    ''' Must run before any other member, since the pallet manager, the prepare steps and the helper
    ''' all use the client and the copy set up here.
    ''' </summary>
    Public Sub Initialize(mandant As Mandant, mdeBeleg As MdeBeleg, silentMode As Boolean)
        Try
            System.Diagnostics.Debug.Print(Environment.NewLine)
            System.Diagnostics.Debug.Print(Environment.NewLine)
            System.Diagnostics.Debug.Print("--- " + TypeName(Me) + ".Initialize ---")
            System.Diagnostics.Debug.Print(Environment.NewLine)

            _man = mandant
            _errors = mdeBeleg.Errors

            _silentMode = silentMode

            _realMdeBeleg = mdeBeleg

            ' The copy is initialized with the real document's year before its values are copied
            ' in.
            _vorbereiteterMdeBeleg = New MdeBeleg()
            _vorbereiteterMdeBeleg.Initialize(_man, mdeBeleg.Belegjahr)
            _vorbereiteterMdeBeleg.CopyValues(_realMdeBeleg, True, False)

            _mdeBelegartHelper = New MdeBelegArtHelper()
            _mdeBelegartHelper.Initialize(_man, _realMdeBeleg)
            _mdeOnlineProduktionCollection = New List(Of MdeOnlineProduktionItem)()
            _lagerbuchungen = New List(Of belnetorLagerplatzBuchung)()
            _mdePositionenToRemove = New List(Of MdeBelegPosition)()

        Catch ex As Exception
            ' Unlike most members here, the error is logged and then rethrown, so a failed setup
            ' never goes unnoticed by the caller.
            LogError(ex, Errors)
            Throw
        End Try
    End Sub

    Public ReadOnly Property RealMdeBeleg() As MdeBeleg
        Get
            Return _realMdeBeleg
        End Get
    End Property

    Public ReadOnly Property VorbereiteterMdeBeleg() As MdeBeleg
        Get
            Return _vorbereiteterMdeBeleg
        End Get
    End Property

    Public ReadOnly Property Errors() As ApplicationStateInfo
        Get
            ' Creates an empty collection if Initialize has not run yet, so callers never get
            ' Nothing.
            If _errors Is Nothing Then _errors = New ApplicationStateInfo()
            Return _errors
        End Get
    End Property

    Public Property SilentMode() As Boolean
        Get
            Return _silentMode
        End Get
        Set(value As Boolean)
            ' Leaves the pallet manager alone when the value has not changed.
            If Equals(value, _silentMode) Then Return
            _silentMode = value

            ' Only an existing manager is updated; a manager created later gets the current value
            ' through the factory call in PalettenManager.
            If _palettenManager IsNot Nothing Then
                If Not Equals(_palettenManager.SilentMode, _silentMode) Then
                    _palettenManager.SilentMode = _silentMode
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property PalettenManager() As IPalettenManager
        Get
            Try
                ' Created once, on first access; after a failed attempt the field stays Nothing,
                ' so the next access tries again.
                If _palettenManager Is Nothing Then
                    ' Without the pallet feature there is no manager, and QuellPaletten,
                    ' ZielPaletten and PrintPaletten return Nothing as well.
                    If Not MdeBasicFunctions.HatRVB() Then Return Nothing

                    _palettenManager = PalettenIntegrationFactory.CreatePalettenManager(_man, _
                        TrackingEventType.tetMDE, VorbereiteterMdeBeleg.MdeBelegKennzeichen, VorbereiteterMdeBeleg.Belegkennzeichen, Errors, _
                        TrackingEventType.tetMDE, VorbereiteterMdeBeleg.MdeBelegKennzeichen, VorbereiteterMdeBeleg.MdeBelID, VorbereiteterMdeBeleg.MachineID, _silentMode)

                    ' A factory result of Nothing is turned into an exception, which the Catch
                    ' below logs before returning Nothing.
                    If _palettenManager Is Nothing Then Throw New OfficeLineException("PalettenManager initialisieren fehlgeschlagen.")

                    ' Points the manager at the shared error collection, so pallet errors land in
                    ' the same place as this class's errors.
                    _palettenManager.Errors = Errors
                End If

                Return _palettenManager

            Catch ex As Exception
                LogError(ex, Errors)
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property QuellPaletten() As PalettenCollectionBase
        Get
            ' Checks for Nothing first because the getter returns Nothing when the feature is
            ' missing or creation fails.
            If PalettenManager Is Nothing Then Return Nothing
            Return PalettenManager.PalettenQuell
        End Get
    End Property

    Public ReadOnly Property ZielPaletten() As PalettenCollectionBase
        Get
            If PalettenManager Is Nothing Then Return Nothing
            Return PalettenManager.PalettenZiel
        End Get
    End Property

    Public ReadOnly Property PrintPaletten() As PaletteDruckCollectionBase
        Get
            If PalettenManager Is Nothing Then Return Nothing
            Return PalettenManager.PaletteDruckCollection
        End Get
    End Property

    Public ReadOnly Property HauptPaletten() As PalettenCollectionBase
        Get
            ' Unlike the pallet manager, this is created whether or not the pallet feature is
            ' present.
            If _hauptPaletten Is Nothing Then
                _hauptPaletten = ToolsPaletten.CreatePaletten(_man, Errors)
            End If

            Return _hauptPaletten
        End Get
    End Property


    Public ReadOnly Property MdeOnlineProduktionCollection() As List(Of MdeOnlineProduktionItem)
        Get
            If _mdeOnlineProduktionCollection Is Nothing Then _mdeOnlineProduktionCollection = New List(Of MdeOnlineProduktionItem)()
            Return _mdeOnlineProduktionCollection
        End Get
    End Property

    Private _lagerBuchungenBeforeSave As List(Of belnetorLagerplatzBuchung)

    ''' <summary>
    ''' Bookings collected during preparation, such as tolerance bookings; entries are only appended
    ''' here, never cleared.
    ''' </summary>
    Public ReadOnly Property LagerBuchungenBeforeSave As List(Of belnetorLagerplatzBuchung)
        Get
            If _lagerBuchungenBeforeSave Is Nothing Then _lagerBuchungenBeforeSave = New List(Of belnetorLagerplatzBuchung)
            Return _lagerBuchungenBeforeSave
        End Get
    End Property


    Public ReadOnly Property Lagerbuchungen() As List(Of belnetorLagerplatzBuchung)
        Get
            If _lagerbuchungen Is Nothing Then _lagerbuchungen = New List(Of belnetorLagerplatzBuchung)
            Return _lagerbuchungen
        End Get
    End Property

    Public ReadOnly Property MdeBelegArtHelper() As MdeBelegArtHelper
        Get
            Return _mdeBelegartHelper
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when every step succeeds; an early Return or any exception yields False,
    ''' with the reason in Errors. Later steps rely on changes made by earlier ones to the copy.
    ''' </summary>
    Public Function PrepareMdeBeleg() As Boolean
        Dim result = False

        Try
            System.Diagnostics.Debug.Print($"{VorbereiteterMdeBeleg.Errors.ParentErrorPrefix} Methode '{TypeName(Me) & "::PrepareMdeBeleg"}' aufgerufen. ")

            ' Just initialize the PalettenManager object here
            InitializePaletten()

            ' The GARRITIX hook receives the copy, before pallet locations and serial numbers are
            ' synced.
            Dim prepareContext = New GarritixContextMdeBeleg(VorbereiteterMdeBeleg, MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, Errors)
            _man.ExecuteGARRITIX("belnetorMde.PrepareMdeBeleg", prepareContext)

            ' Both pallet steps are skipped without the pallet feature; each runs only when the
            ' document type asks for it.
            If MdeBasicFunctions.HatRVB() Then
                ' LE Anteil zu QU Paletten dazu addieren
                If MdeBelegarten.MdeBelegArt(_man, VorbereiteterMdeBeleg.MdeBelegKennzeichen).IstPalettenLagerplatzAktualisieren Then
                    ' A failure stops preparation at once, before tolerance handling or any
                    ' validation runs.
                    If Not PalettenLagerplatzAktualisieren(VorbereiteterMdeBeleg) Then
                        Errors.AppendError(5400, "Lagerplatz aus Paletten aktualisieren fehlgeschlagen.")
                        result = False
                        Return result
                    End If
                End If

                ' LE in QU Paletten einfügen
                If MdeBelegarten.MdeBelegArt(_man, VorbereiteterMdeBeleg.MdeBelegKennzeichen).IstSeriennummernInPalettenEinfuegen Then
                    If Not VorbereiteterMdeBeleg.SeriennummernInPalettenEinfuegen(1) Then
                        Errors.AppendError(5400, MdeConst.LoadResString(1109))
                        result = False
                        Return result
                    End If
                End If
            End If

            ' The tolerance engine collects its errors in a separate collection; they are copied
            ' into Errors only when there are any, and its bookings are kept in
            ' LagerBuchungenBeforeSave.
            If MdeBelegarten.MdeBelegArt(_man, VorbereiteterMdeBeleg.MdeBelegKennzeichen).ToleranzModus <> MdeEnum.MdeToleranzModus.Keine Then

                Using toleranzEngine = New LagerToleranzEngine(_man, VorbereiteterMdeBeleg, PalettenManager, New ApplicationStateInfo())
                    toleranzEngine.PrepareToleranzBuchungen()
                    toleranzEngine.ReduziereMengenNachToleranz()
                    LagerBuchungenBeforeSave.AddRange(toleranzEngine.ToleranzBuchungen)
                    If toleranzEngine.Errors.Any Then toleranzEngine.Errors.CopyTo(Errors)
                End Using
            End If

            ' When the copy wants the target document printed and the type has a continuation
            ' mode, the copy takes back the real document's print setting.
            If (VorbereiteterMdeBeleg.ZielbelegDrucken <> 0) Then
                If MdeBelegarten.MdeBelegartZielbelegFortsetzenModus(_man, VorbereiteterMdeBeleg.MdeBelegKennzeichen) <> MdeEnum.MdeZielbelegFortsetzenModus.None Then
                    If RealMdeBeleg.ZielbelegDrucken <> VorbereiteterMdeBeleg.ZielbelegDrucken Then
                        VorbereiteterMdeBeleg.ZielbelegDrucken = RealMdeBeleg.ZielbelegDrucken
                    End If
                End If
            End If

            ' Cleanup must come before validation so empty batch and serial entries are not
            ' checked.
            removeEmptyChargenSeriennummern()

            validateUeberlieferung()

            ' The stock list check and the later steps signal failure with an exception, which the
            ' outer Catch turns into a False result.
            If Not validateStuecklisten() Then
                Throw New OfficeLineException(25020, "Stücklistenprüfung fehlgeschlagen.")
            End If

            validatePositionen()

            Try
                ' Interim picking is prepared only when the type has no online picking mode; its
                ' failure is wrapped in a new exception with the original as inner exception.
                If _mdeBelegartHelper.BelegArt.OnlineKommissionierungModus = OnlineKommissionierungModus.None Then
                    prepareZwischenKommissionierung()
                End If
            Catch ex As Exception
                Throw New OfficeLineException(25020, "zwischen Kommissionierung fehlgeschlagen.", ex)
            End Try

            If _mdeBelegartHelper.BelegArt.OnlineProduktionModus <> MdeOnlineProduktionModus.None Then
                If Not prepareOnlineProduktion() Then
                    Debug.Print("Online-Produktion fehlgeschlagen.")
                    Throw New OfficeLineException(25020, "Online-Produktion fehlgeschlagen.")
                End If
            End If

            ' Runs for every document type, unlike online production, which depends on the type's
            ' production mode.
            If Not prepareOnlineKommissionierung() Then
                Debug.Print("Online-Kommissionierung fehlgeschlagen.")
                Throw New OfficeLineException(25020, "Online-Kommissionierung fehlgeschlagen.")
            End If

            PrepareLagerplaetze()

            result = True
            Return result
        Catch ex As Exception
            ' Logs the error into the shared collection, so callers see the cause even though only
            ' False comes back.
            LogError(ex, Errors)
            result = False
            Return result
        Finally
            System.Diagnostics.Debug.Print($"{VorbereiteterMdeBeleg.Errors.ParentErrorPrefix} Methode '{TypeName(Me) & "::PrepareMdeBeleg"}' mit '{result}' beendet. ({Errors.NumberOfErrors} Fehler, {Errors.NumberOfWarnings} Warnungen)")
        End Try
    End Function

    ''' <summary>
    ''' Assigns warehouses only for purchase or sales types whose stock booking effect is 1 and
    ''' whose storage method setting is 10 or 20; the branch for an effect of -1 does nothing.
    ''' </summary>
    Private Sub PrepareLagerplaetze()
        If MdeBelegarten.MdeBelegartIstEK(_man, VorbereiteterMdeBeleg.MdeBelegKennzeichen) Or MdeBelegarten.MdeBelegartIstVK(_man, VorbereiteterMdeBeleg.MdeBelegKennzeichen) Then
            If _mdeBelegartHelper.AbfBelegArt.LagerbuchungWirkung = 1 Then
                'EK
                If _man.PropertyManager.PropertiesAllUsers.LagerwirtschaftEinlagerungsmethode = 10 Or _man.PropertyManager.PropertiesAllUsers.LagerwirtschaftEinlagerungsmethode = 20 Then
                    WarenlagerZuweisen(False)
                End If
            ElseIf _mdeBelegartHelper.AbfBelegArt.LagerbuchungWirkung = -1 Then
                'VK
            End If
        End If
    End Sub


    ''' <summary>
    ''' Strips batch entries without a batch number from positions with no batch obligation, and
    ''' serial entries without a serial number from positions with no serial obligation. Errors are
    ''' logged but not rethrown, so preparation goes on.
    ''' </summary>
    Private Sub removeEmptyChargenSeriennummern()
        Try

            For Each pos In VorbereiteterMdeBeleg.MdePositionenAll
                If pos.Chargenpflicht = 0 Then
                    For Each ref In pos.MdePosReferenzen
                        If ref.MdePosRefChargen.Count > 0 Then
                            ' Counts down so that RemoveAt does not shift entries that have not
                            ' been checked yet.
                            For i = ref.MdePosRefChargen.Count - 1 To 0 Step -1
                                Dim refCh As MdePositionRefCh = ref.MdePosRefChargen(i)
                                If String.IsNullOrEmpty(refCh.Charge) Then
                                    ref.MdePosRefChargen.RemoveAt(i)
                                End If
                            Next
                        End If
                    Next
                End If
                If pos.Nachweispflicht = 0 Then
                    For Each ref In pos.MdePosReferenzen
                        If ref.MdePosRefSeriennummern.Count > 0 Then
                            For i = ref.MdePosRefSeriennummern.Count - 1 To 0 Step -1
                                Dim refSN = ref.MdePosRefSeriennummern(i)
                                If String.IsNullOrEmpty(refSN.Seriennummer) Then
                                    ref.MdePosRefSeriennummern.RemoveAt(i)
                                End If
                            Next
                        End If
                    Next
                End If
            Next

        Catch ex As Exception
            LogError(ex, Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Applies only to sales types whose document type has a positive delivered effect and only
    ''' when the switch setting is on. It throws as soon as one earlier position would be
    ''' over-delivered beyond the allowed percentage.
    ''' </summary>
    Private Sub validateUeberlieferung()
        If Not MdeBelegarten.MdeBelegartIstVK(_man, VorbereiteterMdeBeleg.MdeBelegKennzeichen) Then Return
        Dim filter As String = $"Kennzeichen = {SqlStrings.ToSqlString(VorbereiteterMdeBeleg.Belegkennzeichen)}"
        Dim GGGeliefertWirkung As Short = _man.MainDevice.GenericConnection.Lookup.GetInt16("GGGeliefertWirkung", "KHKVKBelegarten WITH (ReadUnCommitted)", filter)
        If GGGeliefertWirkung <= 0 Then Return

        ' Prüfen ob Pruefung ueberhaupt aktiv ist
        If Not ConversionHelper.ToBoolean(_man.PropertyManager.GetValue(250200469)) Then Return

        ' Pruefung auf ein gewisses Prozent
        Dim ueberlieferungPercent As Decimal = ConversionHelper.ToDecimal(_man.PropertyManager.GetValue(250200470))
        ' A negative allowed percentage turns the check off.
        If ueberlieferungPercent < 0 Then Return

        ' Sums base quantities per earlier position and article, for example key "42::A-100" for
        ' earlier position 42 and article A-100.
        Dim quantities As New Dictionary(Of String, Decimal)
        Dim key As String
        Try
            For Each pos In VorbereiteterMdeBeleg.MdePositionen
                If pos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then
                    For Each ref In pos.MdePosReferenzen
                        ' Only references with a positive quantity that point to an earlier
                        ' position (VorPosId greater than 0) are counted; the sum uses MengeBasis,
                        ' not Menge.
                        If ref.Menge > 0 Then
                            If ref.VorPosId <= 0 Then Continue For
                            key = $"{ref.VorPosId}::{pos.Artikelnummer}"
                            If Not quantities.ContainsKey(key) Then
                                quantities.Add(key, ref.MengeBasis)
                            Else quantities(key) += ref.MengeBasis
                            End If
                        End If
                    Next
                End If
            Next

            For Each quantityKey In quantities.Keys
                Dim mengeBasis As Decimal = quantities.Item(quantityKey)
                ' The first segment of the key gives back the earlier position id; the second
                ' gives the article number used in the error message.
                Dim lPos As Integer = ConversionHelper.ToInt32(Expression.Parse(quantityKey, 1, "::"))
                ' Zuerst braucht man die Geliefert Menge der vorigen Position.

                Const SqlCurrentlyDelivered As String = "Mandant = {0} AND VorPosID = {1}"
                Dim filterGeliefert As String = String.Format(SqlCurrentlyDelivered,
                    _man.Id, lPos)
                Dim GGGeliefert As Decimal = _man.MainDevice.GenericConnection.Lookup.GetDecimal("GGGeliefert", "KHKVKVorgaengePositionen WITH (ReadUnCommitted)", filterGeliefert)
                Dim GGBestellt As Decimal = _man.MainDevice.GenericConnection.Lookup.GetDecimal("GGBestellt", "KHKVKVorgaengePositionen WITH (ReadUnCommitted)", filterGeliefert)
                ' Example: ordered 100, already delivered 90, this document 20 gives 110
                ' delivered, so percentMenge is 100 * 110 / 100 - 100 = 10; with 5 percent allowed
                ' this throws.
                Dim newGGGeliefert As Decimal = GGGeliefert + mengeBasis
                Dim percentMenge As Decimal = ueberlieferungPercent

                ' With nothing ordered, percentMenge stays at the allowed value, so the check
                ' below cannot fail.
                If GGBestellt > 0 Then
                    percentMenge = 100 * newGGGeliefert / GGBestellt - 100
                End If

                If percentMenge > ueberlieferungPercent Then
                    ' Ueberlieferung darf nicht groesser als die erlaubte sein.
                    ' Wenn das der Fall ist, dann sollen wir eine Fehlermeldung anzeigen
                    Throw New OfficeLineException(25020, String.Format(My.Resources.ErrUeberlieferung, lPos, ConversionHelper.ToString(Expression.Parse(quantityKey, 2, "::"))))
                End If
            Next
        Catch
            ' Rethrown unchanged; PrepareMdeBeleg catches it, logs it and returns False.
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Fills a missing storage location or origin location on article positions from their stock
    ''' list; it always returns True, and positions that find nothing keep 0.
    ''' </summary>
    Private Function validatePositionen() As Boolean
        For Each pos In VorbereiteterMdeBeleg.MdePositionen
            If pos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then
                If pos.LagerplatzID <= 0 Then pos.LagerplatzID = getLagerPlatzID(pos)
                If pos.HerkunftsLPKennung <= 0 Then pos.HerkunftsLPKennung = getHerkunftsLagerPlatzID(pos)
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns the position's own location if set; otherwise it follows only the first stock list
    ''' entry, going down recursively, and gives 0 for an empty stock list.
    ''' </summary>
    Private Function getLagerPlatzID(mdePos As MdeBelegPosition) As Integer
        If mdePos.LagerplatzID > 0 Then
            Return mdePos.LagerplatzID
        Else
            For Each pos In mdePos.Stueckliste
                Return getLagerPlatzID(pos)
            Next
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Works like getLagerPlatzID, but for the origin location: only the first stock list entry is
    ''' followed at each level.
    ''' </summary>
    Private Function getHerkunftsLagerPlatzID(mdePos As MdeBelegPosition) As Integer
        If mdePos.HerkunftsLPKennung > 0 Then
            Return mdePos.HerkunftsLPKennung
        Else
            For Each pos In mdePos.Stueckliste
                Return getHerkunftsLagerPlatzID(pos)
            Next
        End If
        Return 0
    End Function

End Class
