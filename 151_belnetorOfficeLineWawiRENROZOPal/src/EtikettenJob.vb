' Holds the state of one pallet label job: article, target and actual quantities in four unit
' kinds, weights, customer and supplier data, and the linked document and stock positions. Unit
' kinds are coded 0 base unit, 1 sales unit (VK), 2 packaging unit (VP) and 3 storage unit (LME),
' and every Nks and conversion property switches on that code. Helper objects (PalettenManager,
' Ladungstraeger, Lagentrenner, LagerPos, Config, UserProperties) are created on first read and
' then cached, most of them using the Mandant in _man. Because Config is cached on first read,
' Kunde, Lieferant, Artikelnummer and AuspraegungId must be set before it is read. Setting
' Mengeart picks the matching unit name and then calls RefreshSollmengen2.
Option Strict Off

Imports System.ComponentModel
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic.RVBConstants
Imports belnetor.OfficeLine.Wawi.RENROZO.Chargen
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten.EtikettenEnum
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.Core.Tools
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten.PalettenEnum
Imports belnetor.OfficeLine.Integration.Paletten.PalettenEnum
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.OfficeLine.Shared
Imports belnetor.OfficeLine.Erweiterungen.Chargen

Partial Public Class EtikettenJob

#Region "Constants"

    Private Const _modulname As String = "abaPalettenEtikettenJob"
    ''' <summary>
    ''' Resource id passed to LoadResString for the error message raised when VarianteProduktion is
    ''' empty.
    ''' </summary>
    Private Const _nls_ErrVarianteProduktion As Short = 2000
    ''' <summary>
    ''' Class key under which UserProperties loads the customer-defined fields from the Mandant's
    ''' UserDefinedFieldManager.
    ''' </summary>
    Private Const CLASS_PALETTEN_ETIKETTEN_JOB As String = "PalettenEtikettenJob"

#End Region

#Region "Privat Klassenmember"

    ''' <summary>
    ''' Passed to the PalettenManager constructor only when that manager is first created, so
    ''' changing SilentMode afterwards does not reach an existing manager.
    ''' </summary>
    Private _silentMode As Boolean

    Friend _artikelnummer As String
    Friend _auspraegungId As Integer

    Private _jobId As Integer
    Private _faId As Integer

    ''' <summary>
    ''' The Vor id in the next field is derived from this position id by the
    ''' PpsVkVerursacherBelPosId setter; writing PpsVkVerursacherVorId directly can leave the two
    ''' out of step.
    ''' </summary>
    Private _ppsVkVerursacherBelPosId As Integer
    Private _ppsVkVerursacherVorId As Integer

    Friend _nachweispflicht As Short
    Friend _chargenpflicht As Short

    Private _periode As Integer
    Private _belegJahr As Short

    ''' <summary>
    ''' Target quantity in the unit named by _sollmengeEinheit; _sollmengeBasis holds the same
    ''' target in base units, and _sollmengeArt is the unit-kind code 0 to 3 read by
    ''' SollmengeUmrechnung and SollmengeNks.
    ''' </summary>
    Friend _sollmenge As Decimal
    Friend _sollmengeBasis As Decimal
    Friend _sollmengeEinheit As String
    Friend _sollmengeArt As Short

    Private _mengenAufteilungManuell As Boolean

    ''' <summary>
    ''' Base unit name and its decimal places; Nks fields are returned by the Nks properties when
    ''' their unit-kind code selects that unit.
    ''' </summary>
    Friend _mengeBasisEinheit As String
    Friend _mengeBasisNks As Short

    ''' <summary>
    ''' LME factor: EinzelGewichtBasis divides an LME weight by it, so it counts base units per
    ''' storage unit.
    ''' </summary>
    Friend _mengeLagerUmrechnung As Decimal
    Friend _mengeLagerEinheit As String
    Friend _mengeLagerNks As Short

    ''' <summary>
    ''' VK factor: base units per sales unit, as used when EinzelGewichtBasis divides a VK weight by
    ''' it.
    ''' </summary>
    Friend _mengeVkUmrechnung As Decimal
    Friend _mengeVkEinheit As String
    Friend _mengeVkNks As Short

    ''' <summary>
    ''' VP factor: sales units per packaging unit, so one packaging unit is VK factor times VP
    ''' factor base units; for example VK 10 and VP 4 give 40 base units.
    ''' </summary>
    Friend _mengeVpUmrechnung As Decimal
    Friend _mengeVpEinheit As String
    Friend _mengeVpNks As Short

    ''' <summary>
    ''' Actual quantity in base units and in the unit currently chosen by Mengeart; MengeLager is
    ''' derived from _mengeBasis.
    ''' </summary>
    Friend _mengeBasis As Decimal
    Friend _menge As Decimal
    Private _mengeArt As Short
    Private _mengeneinheit As String

    Friend _mengeHandelseinheiten As Decimal
    Friend _mengeHandelseinheitUmrechnung As Decimal
    Friend _mengeartHandelseinheit As Short

    Friend _mengeVerbrauchereinheiten As Decimal
    ''' <summary>
    ''' Declared as Double, unlike the other conversion factors, so arithmetic mixing it with the
    ''' Decimal quantities needs conversion.
    ''' </summary>
    Friend _mengeVerbrauchereinheitUmrechnung As Double
    Friend _mengeartVerbrauchereinheit As Short

    Friend _mengeVerbrauchereinheitenJeHandelseinheit As Decimal

    ''' <summary>
    ''' Net and gross weight per unit kind; the EinzelGewichtBasis functions use only the first
    ''' positive value in the order VP, VK, LME, base.
    ''' </summary>
    Friend _gewichtBasisNetto As Decimal
    Friend _gewichtBasisBrutto As Decimal
    Friend _gewichtLmeNetto As Decimal
    Friend _gewichtLmeBrutto As Decimal
    Friend _gewichtVkNetto As Decimal
    Friend _gewichtVkBrutto As Decimal
    Friend _gewichtVpNetto As Decimal
    Friend _gewichtVpBrutto As Decimal


    ' Interne Objekte
    Private _userProperties As UserDefinedFieldCollection
    Private _ladungstraeger As Ladungstraeger
    Private _lagentrenner As LadungstraegerCollection

    ''' <summary>
    ''' Read only through VarianteProduktion, which raises an error while this is null or empty.
    ''' </summary>
    Private _varianteProduktion As String

    Private _beleg As Beleg
    Private _pos As BelegPosition
    Private _lagerPos As LagerPosition

    ''' <summary>
    ''' Cached label configuration, filled once by the Config property.
    ''' </summary>
    Friend _config As belnetor.OfficeLine.Wawi.RENROZO.Basic.EtikettenConfig

    Private _man As Renlarex.OfficeLine.Engine.Mandant
    Private _errors As ApplicationStateInfo
    Private _palettenManager As PalettenManager


#End Region

#Region "Events"

    ' Für die Übergabe zur Fortschritssanzeige an die GUI
    Public Event MeterInit As System.EventHandler(Of Renlarex.OfficeLine.Engine.TaskMeterInitEventArgs)

    ' Für die Übergabe zur Fortschritssanzeige an die GUI
    Public Event MeterUpdate As System.EventHandler(Of Renlarex.OfficeLine.Engine.TaskMeterUpdateEventArgs)

    ' Für die Übergabe zur Fortschritssanzeige an die GUI
    Public Event MeterRemove As System.EventHandler(Of System.EventArgs)

    ' Für die Übergabe zur Fortschritssanzeige an die GUI
    Public Event StatusSet As System.EventHandler(Of Renlarex.OfficeLine.Engine.TaskStatusSetEventArgs)

    ' Für die Übergabe zur Fortschritssanzeige an die GUI
    Public Event StatusReset As System.EventHandler(Of System.EventArgs)

    Public Event PaletteCreated As System.EventHandler(Of PaletteCreatedEventArgs)

#End Region

#Region "Properties"

    Public Property SilentMode() As Boolean
        Get
            Return _silentMode
        End Get
        Set(ByVal value As Boolean)
            ' Skips the assignment when the value is unchanged.
            If Equals(value, _silentMode) Then Return
            _silentMode = value
        End Set
    End Property

    ''' <summary>
    ''' Errechnet das Eingangs Einzelgewicht bezogen auf die Basiseinheit
    ''' </summary>
    Private Function EinzelGewichtBasisBrutto() As Decimal

        ' Picks the gross weight of the highest unit kind that has a positive value and divides it
        ' by that unit's base-unit count; for example VP gross 20 with VK 10 and VP 4 gives 20 /
        ' 40 = 0.5 per base unit. If the chosen level's factor is zero, no lower level is tried
        ' and the result stays 0; if no weight is positive, the result is 0 as well.
        Dim sngGewicht As Decimal
        Dim sngReturn As Decimal

        sngGewicht = 0

        'VP
        If (_gewichtVpBrutto > 0) Then
            sngGewicht = _gewichtVpBrutto
            ' The empty Then branch leaves sngReturn at its default 0 instead of dividing by zero.
            If (MengeVkUmrechnung * MengeVpUmrechnung) = 0 Then
            Else
                sngGewicht = sngGewicht / (MengeVkUmrechnung * MengeVpUmrechnung)
                sngReturn = sngGewicht
            End If
            'VK
        ElseIf (_gewichtVkBrutto > 0) Then
            sngGewicht = _gewichtVkBrutto
            If MengeVkUmrechnung = 0 Then
            Else
                sngGewicht = sngGewicht / MengeVkUmrechnung
                sngReturn = sngGewicht
            End If
            'LME
        ElseIf (_gewichtLmeBrutto > 0) Then
            sngGewicht = _gewichtLmeBrutto
            If MengeLagerUmrechnung = 0 Then
            Else
                sngGewicht = sngGewicht / MengeLagerUmrechnung
                sngReturn = sngGewicht
            End If
            'BME
        ElseIf (_gewichtBasisBrutto > 0) Then
            sngGewicht = _gewichtBasisBrutto
            ' Base-unit weight needs no conversion.
            sngReturn = sngGewicht
        End If

        Return sngReturn

    End Function

    ''' <summary>
    ''' Errechnet das Eingangs Einzelgewicht bezogen auf die Basiseinheit
    ''' </summary>
    Private Function EinzelGewichtBasisNetto() As Decimal

        ' Same selection as the gross variant, on the net weights: VP, then VK, then LME, then
        ' base, first positive wins, and a zero factor at the chosen level yields 0.
        Dim sngGewicht As Decimal
        Dim sngReturn As Decimal

        sngGewicht = 0

        'VP
        If (_gewichtVpNetto > 0) Then
            sngGewicht = _gewichtVpNetto
            If (MengeVkUmrechnung * MengeVpUmrechnung) = 0 Then
            Else
                ' Example: VP net 18 with VK 10 and VP 4 gives 18 / 40 = 0.45 per base unit.
                sngGewicht = sngGewicht / (MengeVkUmrechnung * MengeVpUmrechnung)
                sngReturn = sngGewicht
            End If
            'VK
        ElseIf (_gewichtVkNetto > 0) Then
            sngGewicht = _gewichtVkNetto
            If MengeVkUmrechnung = 0 Then
            Else
                sngGewicht = sngGewicht / MengeVkUmrechnung
                sngReturn = sngGewicht
            End If
            'LME
        ElseIf (_gewichtLmeNetto > 0) Then
            sngGewicht = _gewichtLmeNetto
            If MengeLagerUmrechnung = 0 Then
            Else
                sngGewicht = sngGewicht / MengeLagerUmrechnung
                sngReturn = sngGewicht
            End If
            'BME
        ElseIf (_gewichtBasisNetto > 0) Then
            sngGewicht = _gewichtBasisNetto
            sngReturn = sngGewicht
        End If

        Return sngReturn

    End Function

    ''' <summary>
    '''     Gibt die Tabelle der Fertigungsaufträge zurück
    ''' </summary>
    Private ReadOnly Property TblFa() As String
        Get
            ' Reads VarianteProduktion, so this raises the same error whenever the production
            ' variant is empty.
            Return TableFertigungsauftraege(_man, VarianteProduktion)
        End Get
    End Property


    ''' <summary>
    '''     Gibt die Instanz des WaWi-Mandanten zurück
    ''' </summary>
    Public ReadOnly Property Mandant() As Mandant
        Get
            Return _man
        End Get
    End Property

    ''' <summary>
    ''' Enthält die zuletzt aufgetretenen Fehler
    ''' </summary>
    Public ReadOnly Property Errors() As ApplicationStateInfo
        Get
            ' Created on first read so callers never receive Nothing and can add entries directly.
            If _errors Is Nothing Then _errors = New ApplicationStateInfo
            Return _errors
        End Get
    End Property

    ''' <summary>
    ''' Gibt die Instanz des PalettenManagers zurück...
    ''' </summary>
    Public ReadOnly Property PalettenManager() As PalettenManager
        Get
            If _palettenManager Is Nothing Then
                ' Created once with a fresh BehaviorConfiguration and the SilentMode value in
                ' effect at that moment.
                _palettenManager = New PalettenManager(_man, New belnetor.OfficeLine.Integration.Paletten.BehaviorConfiguration, _silentMode)
            End If
            Return _palettenManager
        End Get
    End Property

    ''' <summary>
    '''     Gibt die Variante Produktion des Mandanten zurück
    ''' </summary>
    Public ReadOnly Property VarianteProduktion() As String
        Get
            Dim variante As String = _varianteProduktion
            ' Raises a COM-style error whose description comes from the resource string; an empty
            ' or missing variant never returns.
            If IsNullOrEmpty(variante) Then
                Err.Raise(-2147216501, "abaPalettenEtikettenJob::sVarianteProduktion ", LoadResString(_nls_ErrVarianteProduktion))
            End If
            Return variante
        End Get
    End Property

    ''' <summary>
    '''     JobId
    ''' </summary>
    Public Property JobId() As Integer
        Get
            Return _jobId
        End Get
        Set(ByVal value As Integer)
            _jobId = value
        End Set
    End Property

    Public Property FaId() As Integer
        Get
            Return _faId
        End Get
        Set(ByVal value As Integer)
            _faId = value
        End Set
    End Property

    Public Property PpsVkVerursacherBelPosId As Integer
        Get
            Return _ppsVkVerursacherBelPosId
        End Get
        Set(value As Integer)
            ' An unchanged value returns early, so the database lookup below runs only on a real
            ' change.
            If Equals(value, _ppsVkVerursacherBelPosId) Then Return
            _ppsVkVerursacherBelPosId = value
            ' A positive position id looks up its Vor id; zero or a negative id clears the Vor id
            ' to 0.
            If _ppsVkVerursacherBelPosId > 0 Then
                _ppsVkVerursacherVorId = LookupPpsVkVerursacherVorID(_man, _ppsVkVerursacherBelPosId)
            Else
                _ppsVkVerursacherVorId = 0
            End If

        End Set
    End Property
    Public Property PpsVkVerursacherVorId As Integer
        Get
            Return _ppsVkVerursacherVorId
        End Get
        Set(value As Integer)
            ' No check or lookup here, so this can overwrite the value derived from
            ' PpsVkVerursacherBelPosId.
            _ppsVkVerursacherVorId = value
        End Set
    End Property


    Public Property Belegjahr As Short
        Get
            Return _belegJahr
        End Get
        Friend Set(ByVal value As Short)
            _belegJahr = value
        End Set
    End Property

    Public Property Periode As Integer
        Get
            Return _periode
        End Get
        Friend Set(ByVal value As Integer)
            _periode = value
        End Set
    End Property

    Public ReadOnly Property Artikelnummer As String
        Get
            Return _artikelnummer
        End Get
    End Property

    Public ReadOnly Property AuspraegungId As Integer
        Get
            Return _auspraegungId
        End Get
    End Property

    Public ReadOnly Property MengenAufteilungManuell As Boolean
        Get
            Return _mengenAufteilungManuell
        End Get
    End Property


    Public ReadOnly Property Ladungstraeger As Ladungstraeger
        Get
            ' Created on first read with the current Mandant and kept afterwards.
            If _ladungstraeger Is Nothing Then
                _ladungstraeger = New Ladungstraeger(_man)
            End If

            Return _ladungstraeger
        End Get
    End Property

    Public ReadOnly Property LadungstraegerKennzeichen As String
        Get
            ' Returns an empty string while no Ladungstraeger exists, instead of creating one just
            ' to read its Kennzeichen.
            If _ladungstraeger Is Nothing Then Return String.Empty

            Return Ladungstraeger.Kennzeichen
        End Get
    End Property

    Public ReadOnly Property Lagentrenner As LadungstraegerCollection
        Get
            ' Created on first read so callers can add separators to it directly.
            If _lagentrenner Is Nothing Then
                _lagentrenner = New LadungstraegerCollection
            End If

            Return _lagentrenner
        End Get
    End Property

    ''' <summary>
    ''' Kundendefinierte Zusatzinfos
    ''' </summary>
    Public ReadOnly Property UserProperties() As UserDefinedFieldCollection
        Get
            ' Loaded only when a Mandant is present; without one the property returns Nothing and
            ' retries on the next read.
            If _userProperties Is Nothing And _man IsNot Nothing Then
                _userProperties = _man.UserDefinedFieldManager.GetUserDefinedFields(CLASS_PALETTEN_ETIKETTEN_JOB)
            End If
            Return _userProperties
        End Get
    End Property

    ''' <summary>
    ''' Kundendefinierte Zusatzinfos als Ableitung des Objekts UserProperties für einfacheren Zugriff
    ''' </summary>
    Default Public Property UserDefinedProperty(name As String) As Object
        Get
            Dim field As UserDefinedField
            ' Any exception, such as an unknown field name or no field collection, is swallowed
            ' and DBNull.Value is returned instead.
            Try
                field = UserProperties(name)
                Return field.Value
            Catch
            End Try

            Return DBNull.Value
        End Get
        Set(value As Object)
            ' Writes to unknown fields or a missing collection are ignored without any error.
            Try
                Dim field As UserDefinedField = UserProperties(name)
                field.Value = value
            Catch
            End Try
        End Set
    End Property

    Public ReadOnly Property Beleg As Beleg
        Get
            Return _beleg
        End Get
    End Property
    Public ReadOnly Property Pos As BelegPosition
        Get
            Return _pos
        End Get
    End Property
    Public ReadOnly Property LagerPos As LagerPosition
        Get
            ' Ensures on every read that the position and both its entry collections exist, even
            ' if a caller has set a collection back to Nothing.
            If _lagerPos Is Nothing Then
                _lagerPos = New LagerPosition
            End If
            If _lagerPos.ChargenCollection Is Nothing Then
                _lagerPos.ChargenCollection = New ChargenEintragCollection
            End If
            If _lagerPos.SeriennummernEintraege Is Nothing Then
                _lagerPos.SeriennummernEintraege = New SeriennummernEintragCollection
            End If
            Return _lagerPos
        End Get
    End Property

    Public ReadOnly Property Config As belnetor.OfficeLine.Wawi.RENROZO.Basic.EtikettenConfig
        Get

            ' Loaded only once; later changes to Kunde, Lieferant, Artikelnummer or AuspraegungId
            ' do not reload the configuration.
            If _config Is Nothing Then

                ' Nothing is returned without caching, so a later read with a Mandant can still
                ' load it.
                If _man Is Nothing Then
                    Return Nothing
                End If

                ' The key partner is the customer if set, otherwise the supplier, otherwise an
                ' empty string; a customer always wins when both are set.
                If (Not String.IsNullOrEmpty(Kunde)) Then
                    _config = EtikettenConfigDataProvider.GetConfig(_man, Artikelnummer, AuspraegungId, Kunde, True, True)
                ElseIf (Not String.IsNullOrEmpty(Lieferant)) Then
                    ' ArtNr, Auspraegung und Kunde, Lieferant als Key
                    _config = EtikettenConfigDataProvider.GetConfig(_man, Artikelnummer, AuspraegungId, Lieferant, True, True)
                Else
                    ' Ohne Kunde/Lieferant nur ArtNr und Auspraegung als Key
                    _config = EtikettenConfigDataProvider.GetConfig(_man, Artikelnummer, AuspraegungId, "", True, True)
                End If

            End If

            Return _config
        End Get
    End Property

    Public ReadOnly Property VaterPalette As Palette
        Get
            Return _vaterPalette
        End Get
    End Property

    Public ReadOnly Property Menge As Decimal
        Get
            Return _menge
        End Get
    End Property
    Public ReadOnly Property MengeBasis As Decimal
        Get
            Return _mengeBasis
        End Get
    End Property
    Public ReadOnly Property MengeLager As Decimal
        Get
            ' Derived on each read from the base quantity, the LME factor and the LME decimal
            ' places, so it follows later changes to _mengeBasis.
            Return ArtikelMengen.Transform(_mengeBasis, MengeLagerUmrechnung, False, _mengeLagerNks)
        End Get
    End Property
    Public Property Mengeneinheit As String
        Get
            Return _mengeneinheit
        End Get
        Set(ByVal value As String)
            ' Comparison ignores case, so "KG" and "kg" count as the same unit and do not
            ' overwrite the field.
            If String.Equals(value, _mengeneinheit, StringComparison.InvariantCultureIgnoreCase) Then Return
            _mengeneinheit = value
        End Set
    End Property
    Public Property Mengeart As Short
        Get
            Return _mengeArt
        End Get
        Set(ByVal value As Short)
            _mengeArt = value
            ' Codes outside 0 to 3 keep the previous unit name, but the code itself is stored
            ' anyway.
            Select Case _mengeArt
                Case 0 ' Basiseinheit
                    Mengeneinheit = _mengeBasisEinheit
                Case 1 ' Verkaufseinheit
                    Mengeneinheit = _mengeVkEinheit
                Case 2 ' Verpackungseinheit
                    Mengeneinheit = _mengeVpEinheit
                Case 3 ' LME
                    Mengeneinheit = _mengeLagerEinheit
            End Select
            ' Runs for every assignment, including codes that did not change the unit name.
            RefreshSollmengen2()
        End Set
    End Property
    Public ReadOnly Property MengeNks As Short
        Get
            ' Default: 4 Nachkommastellen
            MengeNks = 4
            Select Case _mengeArt
                Case 0 ' Basiseinheit
                    MengeNks = _mengeBasisNks
                Case 1 ' Verkaufseinheit
                    MengeNks = _mengeVkNks
                Case 2 ' Verpackungseinheit
                    MengeNks = _mengeVpNks
                Case 3 ' LME
                    MengeNks = _mengeLagerNks
                Case -1 ' ungültig
            End Select
        End Get
    End Property

    Public ReadOnly Property SollMenge As Decimal
        Get
            Return _sollmenge
        End Get
    End Property
    Public ReadOnly Property SollMengeBasis As Decimal
        Get
            Return _sollmengeBasis
        End Get
    End Property
    Public ReadOnly Property SollmengeLager As Decimal
        Get
            Return ArtikelMengen.Transform(_sollmengeBasis, MengeLagerUmrechnung, False, _mengeLagerNks)
        End Get
    End Property
    Public ReadOnly Property SollmengeEinheit As String
        Get
            Return _sollmengeEinheit
        End Get
    End Property
    Public ReadOnly Property SollmengeArt As Short
        Get
            Return _sollmengeArt
        End Get
    End Property


    Public ReadOnly Property SollmengeUmrechnung As Decimal
        Get
            ' Gibt die SollmengeUmrechnung je nach Wahlselektion, von Wawi-Menge Basiseinheit auf die aktuell in
            ' der Externen Bearbeitung gewählte Mengeneinheit. Dient der Darstellung der Werte in der UI-Tabelle
            Select Case SollmengeArt
                Case 0 ' In Basiseinheit umrechnen
                    SollmengeUmrechnung = 1
                Case 3 ' In LME umrechnen
                    SollmengeUmrechnung = MengeLagerUmrechnung
                Case 1 ' In Verkaufseinheit umrechnen
                    SollmengeUmrechnung = MengeVkUmrechnung
                Case 2 ' In Verpackungseinheit umrechnen
                    SollmengeUmrechnung = MengeVkUmrechnung * MengeVpUmrechnung
            End Select

        End Get
    End Property
    Public ReadOnly Property SollmengeNks As Short
        Get
            ' Default: 4 Nachkommastellen
            SollmengeNks = 4
            ' Same mapping as MengeNks but keyed on the target-quantity unit kind; 4 is kept for
            ' -1 and unknown codes.
            Select Case _sollmengeArt
                Case 0 ' Basiseinheit
                    SollmengeNks = _mengeBasisNks
                Case 1 ' Verkaufseinheit
                    SollmengeNks = _mengeVkNks
                Case 2 ' Verpackungseinheit
                    SollmengeNks = _mengeVpNks
                Case 3 ' LME
                    SollmengeNks = _mengeLagerNks
                Case -1 ' ungültig
            End Select
        End Get
    End Property

    Public Property MengeHandelseinheiten As Decimal
        Get
            Return _mengeHandelseinheiten
        End Get
        Set(ByVal value As Decimal)
            ' Stored as given, with no conversion to or from the base quantity.
            _mengeHandelseinheiten = value
        End Set
    End Property

    Public ReadOnly Property MengeartHandelseinheit As Short
        Get
            Return _mengeartHandelseinheit
        End Get
    End Property

    Public ReadOnly Property MengeHandelseinheitUmrechnung As Decimal
        Get
            ' A zero factor is replaced by 1 and written back to the field, so this never returns
            ' 0.
            If _mengeHandelseinheitUmrechnung = 0 Then _mengeHandelseinheitUmrechnung = 1
            Return _mengeHandelseinheitUmrechnung
        End Get
    End Property

    Public ReadOnly Property MengeHandelseinheitNks As Short
        Get
            ' Unlike the other Nks properties, any unlisted code, -1 included, falls to the
            ' explicit default of 4.
            Select Case _mengeartHandelseinheit
                Case 0 ' Basiseinheit
                    MengeHandelseinheitNks = _mengeBasisNks
                Case 1 ' Verkaufseinheit
                    MengeHandelseinheitNks = _mengeVkNks
                Case 2 ' Verpackungseinheit
                    MengeHandelseinheitNks = _mengeVpNks
                Case 3 ' LME
                    MengeHandelseinheitNks = _mengeLagerNks
                Case Else
                    MengeHandelseinheitNks = 4
            End Select
        End Get
    End Property

    Public Property MengeVerbrauchereinheiten As Decimal
        Get
            Return _mengeVerbrauchereinheiten
        End Get
        Set(ByVal value As Decimal)
            ' Stored as given, with no conversion to or from the base quantity.
            _mengeVerbrauchereinheiten = value
        End Set
    End Property

    Public ReadOnly Property MengeartVerbrauchereinheit As Short
        Get
            Return _mengeartVerbrauchereinheit
        End Get
    End Property

    Public ReadOnly Property MengeVerbrauchereinheitUmrechnung As Double
        Get
            Return _mengeVerbrauchereinheitUmrechnung
        End Get
    End Property

    Public ReadOnly Property MengeVerbrauchereinheitNks As Short
        Get
            ' Default of 4 decimal places for -1 and any code outside 0 to 3.
            MengeVerbrauchereinheitNks = 4
            Select Case _mengeartVerbrauchereinheit
                Case 0 ' Basiseinheit
                    MengeVerbrauchereinheitNks = _mengeBasisNks
                Case 1 ' Verkaufseinheit
                    MengeVerbrauchereinheitNks = _mengeVkNks
                Case 2 ' Verpackungseinheit
                    MengeVerbrauchereinheitNks = _mengeVpNks
                Case 3 ' LME
                    MengeVerbrauchereinheitNks = _mengeLagerNks
                Case -1 ' ungültig
            End Select
        End Get
    End Property

    Public ReadOnly Property MengeVerbrauchereinheitenJeHandelseinheit As Decimal
        Get
            Return _mengeVerbrauchereinheitenJeHandelseinheit
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Label and master data held as plain public fields; they are assigned directly without
    ''' validation or change checks.
    ''' </summary>
    Public Bezeichnung1 As String
    Public Bezeichnung2 As String
    Public ReferenzArtikelnummer As String
    Public EANHandelseinheitIndustrie As String
    Public EANHandelseinheit As String
    Public EANVerbrauchereinheit As String
    Public MEHandelseinheit As String
    Public MEVerbrauchereinheit As String
    Public AnzahlIEKartonProLage As Integer
    Public AnzahlLagen As Integer
    Public StatusBearbeiter As String
    Public StatusDatum As Date
    Public MitChargenTmp As Boolean
    Public MitSerienNummerTmp As Boolean
    Public MitLagerfuehrungTmp As Boolean
    ''' <summary>
    ''' Assistant mode stored for the job; the values come from PAL_ETI_ASSIST_MODES.
    ''' </summary>
    Public AdminModeTmp As EtikettenEnum.PAL_ETI_ASSIST_MODES
    Public Arbeitsplatz As String
    Public ArbeitsplatzAktiv As String
    Public Mitarbeiter As String
    Public SchichtId As Integer
    Public ZielLagerplatzId As Integer
    Public Ziellager As String
    Public NveNummernkreis As String
    Public MehrprodZulaessig As Boolean
    Public Restpaletten As String
    Public KundeAdressNummer As Integer
    ''' <summary>
    ''' Kunde and Lieferant decide which key the Config property uses, so they must be set before
    ''' Config is first read.
    ''' </summary>
    Public Kunde As String
    Public KundeAnrede As String
    Public KundeName1 As String
    Public KundeName2 As String
    Public KundeZusatz As String
    Public KundeIln As String
    Public KundeMatchcode As String
    Public KundeStrasse As String
    Public KundeLand As String
    Public KundePlz As String
    Public KundeOrt As String
    Public LieferantAdressNummer As Integer
    Public Lieferant As String
    Public LieferantAnrede As String
    Public LieferantName1 As String
    Public LieferantName2 As String
    Public LieferantZusatz As String
    Public LieferantIln As String
    Public LieferantMatchcode As String
    Public LieferantStrasse As String
    Public LieferantLand As String
    Public LieferantPlz As String
    Public LieferantOrt As String
    ''' <summary>
    ''' Purchase (Ek) and sales (Vk) document references kept side by side; either set may stay 0 or
    ''' empty.
    ''' </summary>
    Public VorIdEk As Integer
    Public BelIdEk As Integer
    Public BelegnummerEk As String
    Public VorIdVk As Integer
    Public BelIdVk As Integer
    Public BelegnummerVk As String
    Public IstFreigegeben As Boolean
    Public Freigabedatum As Date
    Public FreigegebenVon As String
    Public IstBeendet As Boolean
    Public IstTemporaer As Boolean

    ''' <summary>
    ''' Exposed read-only through the VaterPalette property.
    ''' </summary>
    Private _vaterPalette As Palette

End Class
