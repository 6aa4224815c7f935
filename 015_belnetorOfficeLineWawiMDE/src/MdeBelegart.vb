' Holds the settings of one MDE document type, copied from a single recordset row and exposed
' read-only to the rest of the program. Init fills almost every field from that row by column
' name, and Clear puts the fields back to fixed starting values. SetStandardBelegartKennzeichen
' can later replace the standard document type pair, and Clone hands out a copy.
' InitSollbelegDetails must run after Init: it depends on IstSollBeleg and the upper-cased
' Kennzeichen that Init stores, and it loads the article filter rules for target documents from
' the database into SollbelegArtikelFilter.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Shared
Imports belnetor.Sage100.Integration.Data

Public Class MdeBelegart
    Private Const _modulname As String = "quateLixBelegart"

    Private _kennzeichen As String = String.Empty
    Private _bezeichnung As String = String.Empty
    ''' <summary>
    ''' Starts as the standard scan mode; no method shown here assigns it, so ScanModus returns this
    ''' starting value.
    ''' </summary>
    Private _scanModus As MdeEnum.MDE_BELEG_SCAN_MODE = MdeEnum.MDE_BELEG_SCAN_MODE.MDE_SCAN_MODE_STANDARD
    ''' <summary>
    ''' These flags are plain Booleans that start as False. Init sets all eight from columns of the
    ''' same name, except _istPpsZeiterfassung, which comes from the column IstZeitErfassung.
    ''' </summary>
    Private _istVkBeleg, _istEkBeleg, _istBestellDispo, _istLagerbewegung, _istInventur, _istKommissionierung, _istPps, _istPpsZeiterfassung As Boolean
    Private _onlineProduktionModus As MdeEnum.MdeOnlineProduktionModus
    Private _losgroesseModus As MdeEnum.MdeLosgroesseModus
    Private _referenzfeld As String = String.Empty
    Private _standardtext As String = String.Empty
    Private _istMultibeleg As Boolean
    Private _istOhneEmpfaenger As Boolean
    Private _mitNachweispflicht As Boolean
    Private _istLagerumbuchung As Boolean
    ''' <summary>
    ''' Holds the raw Int16 from column Bestandswirkung; this class does not check its range or
    ''' sign.
    ''' </summary>
    Private _bestandswirkung As Short
    Private _standardBelegartKennzeichen As String = String.Empty
    Private _standardBelegartBezeichnung As String = String.Empty
    Private _istSammelbeleg As Boolean
    Private _istAutoverarbeiten As Boolean
    Private _mbMitTransporteinheit As String = String.Empty
    ''' <summary>
    ''' An Int32 read from column maxAnzahlPositionen; Clear sets it back to 0, and no check here
    ''' stops a negative value.
    ''' </summary>
    Private _maxAnzahlPositionen As Int32
    Private _mengePalettenAenderbarModus As MdeEnum.MdeMengePalettenAenderbarModus
    Private _istSonderBeleg As Boolean
    Private _istPpsRueckmeldung As Boolean
    Private _istNeuePaletteAnlegenZulaessig As Boolean
    Private _istSollBeleg As Boolean
    Private _istDruckQuellPalettenetikett, _istDruckZielPalettenetikett, _istDruckPalettenProtokoll As Boolean
    Private _sollbelegSperrModus As MdeEnum.MdeSollbelegSperrModus
    Private _zielbelegFortsetzenModus As MdeEnum.MdeZielbelegFortsetzenModus
    Private _onlineKommissionierungModus As belnetor.OfficeLine.Integration.OnlineKommissionierungModus
    Private _mitUserFields As Boolean
    Private _mitPositionsReferenzen As Boolean
    Private _istPalettenLagerplatzAktualisieren As Boolean
    Private _istVerteiltePalettenZusammenfassen As Boolean
    Private _istSeriennummernInPalettenEinfuegen As Boolean
    Private _istPpsVerladungVk As Boolean
    Private _istVerarbeitungNoOperation As Boolean
    Private _mdeFolgeBelegart As String = String.Empty
    ''' <summary>
    ''' Filled from column PruefPalInBest, not from a column named like the field, and kept as a
    ''' plain Integer rather than an enum.
    ''' </summary>
    Private _mdePruefModePalInBest As Integer = 0
    ''' <summary>
    ''' Read from column ExportDefinitionId, whose spelling differs from the field and property
    ''' names; a missing or empty column value depends on ConversionHelper.ToInt32.
    ''' </summary>
    Private _exportDefinitioId As Integer
    ''' <summary>
    ''' The Soll*Modus fields and _mitPreis, _mitChargenAnalysen and _reservierung are raw Int16
    ''' codes, not enums, so callers compare them against numbers themselves.
    ''' </summary>
    Private _sollChargenModus As Short
    Private _sollSeriennummernModus As Short
    Private _sollVersandeinheitenModus As Short
    Private _palInPalWirkung As MdeEnum.MDE_MODES_PAL_IN_PAL_WIRKUNG
    Private _command As String = String.Empty
    Private _mitPalettenSplit As Boolean
    Private _mitPreis As Short
    Private _istSpezEtikettenDruck As Boolean
    Private _mitChargenAnalysen As Short
    Private _aktiv As Boolean
    ''' <summary>
    ''' Clear sets this to MDE_MENGEART_ALL rather than to the enum's zero value, so a cleared
    ''' object and a new one agree only if that member is zero.
    ''' </summary>
    Private _mengeArt As MdeEnum.MDE_MENGEART
    Private _defaultZiellagerplatzId As Int32
    Private _stuecklistenModusPSL As MdeEnum.MdeStuecklistenModes
    Private _stuecklistenModusHSL As MdeEnum.MdeStuecklistenModes
    Private _stuecklistenModusRL As MdeEnum.MdeStuecklistenModes
    Private _istSollPositionenZusammenfassen As Boolean
    Private _reservierung As Short
    Private _istVersandVk As Boolean
    Private _ppsLagerplatzFestlegen As MdeEnum.MdePpsLagerplatzFestlegenModes
    ''' <summary>
    ''' Only read when the row has a ToleranzPruefung column, so with an older table layout it keeps
    ''' its previous value; Clear sets that value to NoAktion.
    ''' </summary>
    Private _toleranzPruefung As MdeEnum.NoActionWarningError
    ''' <summary>
    ''' Like _toleranzPruefung, this is optional in the row; without a ToleranzModus column it stays
    ''' at Keine after Clear, or at the enum default on a new object.
    ''' </summary>
    Private _toleranzModus As MdeEnum.MdeToleranzModus

#Region "Properties"

    Public ReadOnly Property MengeArt As MdeEnum.MDE_MENGEART
        Get
            Return _mengeArt
        End Get
    End Property

    Public ReadOnly Property Kennzeichen As String
        Get
            Return _kennzeichen
        End Get
    End Property

    Public ReadOnly Property Bezeichnung As String
        Get
            Return _bezeichnung
        End Get
    End Property

    Public ReadOnly Property ScanModus As MdeEnum.MDE_BELEG_SCAN_MODE
        Get
            Return _scanModus
        End Get
    End Property

    Public ReadOnly Property IstVKBeleg As Boolean
        Get
            Return _istVkBeleg
        End Get
    End Property

    Public ReadOnly Property IstEKBeleg As Boolean
        Get
            Return _istEkBeleg
        End Get
    End Property

    Public ReadOnly Property IstBestellDispo As Boolean
        Get
            Return _istBestellDispo
        End Get
    End Property

    Public ReadOnly Property IstLagerbewegung As Boolean
        Get
            Return _istLagerbewegung
        End Get
    End Property

    Public ReadOnly Property IstInventur As Boolean
        Get
            Return _istInventur
        End Get
    End Property

    Public ReadOnly Property IstPPS As Boolean
        Get
            Return _istPps
        End Get
    End Property

    Public ReadOnly Property IstPpsZeiterfassung As Boolean
        Get
            Return _istPpsZeiterfassung
        End Get
    End Property

    Public ReadOnly Property Aktiv As Boolean
        Get
            Return _aktiv
        End Get
    End Property

    Public ReadOnly Property Referenzfeld As String
        Get
            Return _referenzfeld
        End Get
    End Property

    Public ReadOnly Property Standardtext As String
        Get
            Return _standardtext
        End Get
    End Property

    Public ReadOnly Property IstMultibeleg As Boolean
        Get
            Return _istMultibeleg
        End Get
    End Property

    Public ReadOnly Property IstOhneEmpfaenger As Boolean
        Get
            Return _istOhneEmpfaenger
        End Get
    End Property

    Public ReadOnly Property MitNachweispflicht As Boolean
        Get
            Return _mitNachweispflicht
        End Get
    End Property

    Public ReadOnly Property IstLagerumbuchung As Boolean
        Get
            Return _istLagerumbuchung
        End Get
    End Property

    Public ReadOnly Property BestandsWirkung As Short
        Get
            Return _bestandswirkung
        End Get
    End Property

    Public ReadOnly Property StandardBelegartKennzeichen As String
        Get
            Return _standardBelegartKennzeichen
        End Get
    End Property

    Public ReadOnly Property StandardBelegartBezeichnung As String
        Get
            Return _standardBelegartBezeichnung
        End Get
    End Property

    Public ReadOnly Property IstSammelbeleg As Boolean
        Get
            Return _istSammelbeleg
        End Get
    End Property

    Public ReadOnly Property IstAutoverarbeiten As Boolean
        Get
            Return _istAutoverarbeiten
        End Get
    End Property

    Public ReadOnly Property bMitTransporteinheit As String
        Get
            Return _mbMitTransporteinheit
        End Get
    End Property

    Public ReadOnly Property MaxAnzahlPositionen As Int32
        Get
            Return _maxAnzahlPositionen
        End Get
    End Property

    Public ReadOnly Property MengePalettenAenderbarModus As MdeEnum.MdeMengePalettenAenderbarModus
        Get
            Return _mengePalettenAenderbarModus
        End Get
    End Property

    Public ReadOnly Property IstDruckQuellPalettenetikett As Boolean
        Get
            Return _istDruckQuellPalettenetikett
        End Get
    End Property

    Public ReadOnly Property IstDruckZielPalettenetikett As Boolean
        Get
            Return _istDruckZielPalettenetikett
        End Get
    End Property

    Public ReadOnly Property IstDruckPalettenProtokoll As Boolean
        Get
            Return _istDruckPalettenProtokoll
        End Get
    End Property

    Public ReadOnly Property MitChargenAnalysen As Short
        Get
            Return _mitChargenAnalysen
        End Get
    End Property

    Public ReadOnly Property IstSonderBeleg As Boolean
        Get
            Return _istSonderBeleg
        End Get
    End Property

    Public ReadOnly Property IstKommissionierung As Boolean
        Get
            Return _istKommissionierung
        End Get
    End Property

    Public ReadOnly Property IstPpsRueckmeldung As Boolean
        Get
            Return _istPpsRueckmeldung
        End Get
    End Property

    Public ReadOnly Property OnlineProduktionModus As MdeEnum.MdeOnlineProduktionModus
        Get
            Return _onlineProduktionModus
        End Get
    End Property
    Public ReadOnly Property LosgroesseModus As MdeEnum.MdeLosgroesseModus
        Get
            Return _losgroesseModus
        End Get
    End Property

    Public ReadOnly Property IstNeuePaletteAnlegenZulaessig As Boolean
        Get
            Return _istNeuePaletteAnlegenZulaessig
        End Get
    End Property

    Public ReadOnly Property IstSollBeleg As Boolean
        Get
            Return _istSollBeleg
        End Get
    End Property

    Public ReadOnly Property SollbelegSperrModus As MdeEnum.MdeSollbelegSperrModus
        Get
            Return _sollbelegSperrModus
        End Get
    End Property

    Public ReadOnly Property ZielbelegFortsetzenModus As MdeEnum.MdeZielbelegFortsetzenModus
        Get
            Return _zielbelegFortsetzenModus
        End Get
    End Property

    Public ReadOnly Property OnlineKommissionierungModus As belnetor.OfficeLine.Integration.OnlineKommissionierungModus
        Get
            Return _onlineKommissionierungModus
        End Get
    End Property

    Public ReadOnly Property MitPositionsReferenzen As Boolean
        Get
            Return _mitPositionsReferenzen
        End Get
    End Property

    Public ReadOnly Property IstPalettenLagerplatzAktualisieren As Boolean
        Get
            Return _istPalettenLagerplatzAktualisieren
        End Get
    End Property

    Public ReadOnly Property IstVerteiltePalettenZusammenfassen As Boolean
        Get
            Return _istVerteiltePalettenZusammenfassen
        End Get
    End Property

    Public ReadOnly Property IstSeriennummernInPalettenEinfuegen As Boolean
        Get
            Return _istSeriennummernInPalettenEinfuegen
        End Get
    End Property

    Public ReadOnly Property MitUserFields As Boolean
        Get
            Return _mitUserFields
        End Get
    End Property

    Public ReadOnly Property IstPpsVerladungVK As Boolean
        Get
            Return _istPpsVerladungVk
        End Get
    End Property

    Public ReadOnly Property IstVerarbeitungNoOperation As Boolean
        Get
            Return _istVerarbeitungNoOperation
        End Get
    End Property

    Public ReadOnly Property MdeFolgeBelegart As String
        Get
            Return _mdeFolgeBelegart
        End Get
    End Property

    Public ReadOnly Property MdePruefModePalInBest As Integer
        Get
            Return _mdePruefModePalInBest
        End Get
    End Property

    Public ReadOnly Property ExportDefinitioId As Integer
        Get
            Return _exportDefinitioId
        End Get
    End Property

    Public ReadOnly Property SollChargenModus As Short
        Get
            Return _sollChargenModus
        End Get
    End Property

    Public ReadOnly Property SollVersandeinheitenModus As Short
        Get
            Return _sollVersandeinheitenModus
        End Get
    End Property

    Public ReadOnly Property SollSeriennummernModus As Short
        Get
            Return _sollSeriennummernModus
        End Get
    End Property

#Region "Änderungspaket 180 MDE Erweiterungen"
    Public ReadOnly Property PalInPalWirkung As MdeEnum.MDE_MODES_PAL_IN_PAL_WIRKUNG
        Get
            Return _palInPalWirkung
        End Get
    End Property
#End Region

    Public ReadOnly Property Command As String
        Get
            Return _command
        End Get
    End Property

    Public ReadOnly Property MitPalettenSplit As Boolean
        Get
            Return _mitPalettenSplit
        End Get
    End Property

    Public ReadOnly Property DefaultZiellagerplatzID As Int32
        Get
            Return _defaultZiellagerplatzId
        End Get
    End Property

    Public ReadOnly Property MitPreis As Short
        Get
            Return _mitPreis
        End Get
    End Property

    Public ReadOnly Property IstSpezEtikettenDruck As Boolean
        Get
            Return _istSpezEtikettenDruck
        End Get
    End Property

    Public ReadOnly Property StuecklistenModusPSL As MdeEnum.MdeStuecklistenModes
        Get
            Return _stuecklistenModusPSL
        End Get
    End Property

    Public ReadOnly Property StuecklistenModusHSL As MdeEnum.MdeStuecklistenModes
        Get
            Return _stuecklistenModusHSL
        End Get
    End Property

    Public ReadOnly Property StuecklistenModusRL As MdeEnum.MdeStuecklistenModes
        Get
            Return _stuecklistenModusRL
        End Get
    End Property

    Public ReadOnly Property IstSollPositionenZusammenfassen As Boolean
        Get
            Return _istSollPositionenZusammenfassen
        End Get
    End Property

    Public ReadOnly Property Reservierung As Short
        Get
            Return _reservierung
        End Get
    End Property

    Public ReadOnly Property IstVersandVK As Boolean
        Get
            Return _istVersandVk
        End Get
    End Property

    Public ReadOnly Property PpsLagerplatzFestlegen As MdeEnum.MdePpsLagerplatzFestlegenModes
        Get
            Return _ppsLagerplatzFestlegen
        End Get
    End Property

    ''' <summary>
    ''' Starts as an empty list so that callers can read the filter before InitSollbelegDetails has
    ''' run. The list is mutable and handed out by reference, so a caller that changes it changes
    ''' this object's filter.
    ''' </summary>
    Private _sollbelegArtikelFilter As List(Of MdeFreigabeEinstellungenArtikel) = New List(Of MdeFreigabeEinstellungenArtikel)

    Public ReadOnly Property SollbelegArtikelFilter As List(Of MdeFreigabeEinstellungenArtikel)
        Get
            ' Makes sure the getter returns a list and not Nothing, even though the fields shown
            ' here are only ever set to new lists.
            If _sollbelegArtikelFilter Is Nothing Then
                _sollbelegArtikelFilter = New List(Of MdeFreigabeEinstellungenArtikel)
            End If

            Return _sollbelegArtikelFilter
        End Get
    End Property

    Public ReadOnly Property ToleranzPruefung As MdeEnum.NoActionWarningError
        Get
            Return _toleranzPruefung
        End Get
    End Property

    Public ReadOnly Property ToleranzModus As MdeEnum.MdeToleranzModus
        Get
            Return _toleranzModus
        End Get
    End Property

#End Region ' Properties

    ''' <summary>
    ''' Puts the settings back to empty strings, False, zero or named starting modes. Assigning
    ''' Nothing to a value-type field gives that type's zero, so _mitChargenAnalysen becomes 0,
    ''' _aktiv becomes False and _onlineKommissionierungModus becomes the enum's zero value. Fields
    ''' it does not list keep whatever Init last put in them.
    ''' </summary>
    Friend Sub Clear()
        _kennzeichen = String.Empty
        _bezeichnung = String.Empty
        _istVkBeleg = False
        _istEkBeleg = False
        _istBestellDispo = False
        _istLagerbewegung = False
        _istInventur = False
        _standardBelegartKennzeichen = String.Empty
        _standardBelegartBezeichnung = String.Empty
        _referenzfeld = String.Empty
        _standardtext = String.Empty
        _istMultibeleg = False
        _istOhneEmpfaenger = False
        _mitNachweispflicht = False
        _istLagerumbuchung = False
        _onlineProduktionModus = MdeEnum.MdeOnlineProduktionModus.None
        _losgroesseModus = MdeEnum.MdeLosgroesseModus.None
        _bestandswirkung = 0
        _istAutoverarbeiten = False
        _istSammelbeleg = False
        _mbMitTransporteinheit = False
        _maxAnzahlPositionen = 0
        _mengePalettenAenderbarModus = MdeEnum.MdeMengePalettenAenderbarModus.None
        _mdeFolgeBelegart = String.Empty
        _sollbelegSperrModus = MdeEnum.MdeSollbelegSperrModus.None
        _zielbelegFortsetzenModus = MdeEnum.MdeZielbelegFortsetzenModus.None
        _onlineKommissionierungModus = Nothing
        _mitPositionsReferenzen = False
        _mitChargenAnalysen = Nothing
        _istPalettenLagerplatzAktualisieren = False
        _istVerteiltePalettenZusammenfassen = False
        _istSeriennummernInPalettenEinfuegen = False
        _istVerarbeitungNoOperation = False
        _mitUserFields = False
        _istPpsVerladungVk = False
        _exportDefinitioId = Nothing
        _mdePruefModePalInBest = 0
        _sollChargenModus = Nothing
        _sollSeriennummernModus = Nothing
        _sollVersandeinheitenModus = Nothing
        ' Uses the named mode MDE_MODE_PAL_IN_PAL_NICHT_AUFLOESEN rather than Nothing, so the
        ' cleared value is whatever number that member has, not necessarily 0.
        _palInPalWirkung = MdeEnum.MDE_MODES_PAL_IN_PAL_WIRKUNG.MDE_MODE_PAL_IN_PAL_NICHT_AUFLOESEN
        _defaultZiellagerplatzId = Nothing
        _command = String.Empty
        _mitPalettenSplit = Nothing
        _mitPreis = Nothing
        _istSpezEtikettenDruck = False
        _mengeArt = MdeEnum.MDE_MENGEART.MDE_MENGEART_ALL
        _stuecklistenModusPSL = MdeEnum.MdeStuecklistenModes.MdeStuecklistenModeKeineStueckliste
        _stuecklistenModusHSL = MdeEnum.MdeStuecklistenModes.MdeStuecklistenModeKeineStueckliste
        _stuecklistenModusRL = MdeEnum.MdeStuecklistenModes.MdeStuecklistenModeKeineStueckliste
        _istSollPositionenZusammenfassen = False
        _reservierung = Nothing
        _istVersandVk = False
        ' The stueckliste, PPS storage and tolerance modes are reset to named members here, not to
        ' Nothing; these names act as the "off" values that later Init calls overwrite.
        _ppsLagerplatzFestlegen = MdeEnum.MdePpsLagerplatzFestlegenModes.MdePpsLagerplatzFestlegenNone
        _toleranzPruefung = MdeEnum.NoActionWarningError.NoAktion
        _toleranzModus = MdeEnum.MdeToleranzModus.Keine
        ' Replaces the list instead of emptying it, so a clone made earlier keeps its own rule
        ' list and is not changed by this reset.
        _sollbelegArtikelFilter = New List(Of MdeFreigabeEinstellungenArtikel)
        _aktiv = Nothing
    End Sub

    ''' <summary>
    ''' Overrides the standard document type code and its description as a pair, but only when the
    ''' new code has text. For example, ("", "X") or (Nothing, "X") changes nothing, while ("AB",
    ''' Nothing) sets the code to "AB" and the description to Nothing.
    ''' </summary>
    Friend Sub SetStandardBelegartKennzeichen(standardBelegartKennzeichenNew As String, standardBelegartBezeichnungNew As String)
        If (String.IsNullOrEmpty(standardBelegartKennzeichenNew)) Then
            Return
        End If

        _standardBelegartKennzeichen = standardBelegartKennzeichenNew
        _standardBelegartBezeichnung = standardBelegartBezeichnungNew
    End Sub

    ''' <summary>
    ''' Copies one row of document type settings into the fields, looking up each column by name.
    ''' Most columns are required; a missing column or a failed conversion ends the method with an
    ''' OfficeLineException. Fields assigned before the failing column keep their new values, so the
    ''' object can be left half-filled.
    ''' </summary>
    Friend Sub Init(rs As Renlarex.OfficeLine.Data.IGenericRecordset)

        Try
            ' Upper-cases the code with the invariant culture, so a stored "ls" becomes "LS".
            ' InitSollbelegDetails passes this upper-case value as @Kennzeichen.
            _kennzeichen = ConversionHelper.ToString(rs("Kennzeichen")).ToUpperInvariant()
            _bezeichnung = ConversionHelper.ToString(rs("Bezeichnung"))
            _referenzfeld = ConversionHelper.ToString(rs("Referenzfeld"))
            _standardtext = ConversionHelper.ToString(rs("Standardtext"))
            _istEkBeleg = ConversionHelper.ToBoolean(rs("IstEKBeleg"))
            _istVkBeleg = ConversionHelper.ToBoolean(rs("IstVKBeleg"))
            _istBestellDispo = ConversionHelper.ToBoolean(rs("IstBestellDispo"))
            _istLagerbewegung = ConversionHelper.ToBoolean(rs("IstLagerbewegung"))
            _istInventur = ConversionHelper.ToBoolean(rs("IstInventur"))
            _istKommissionierung = ConversionHelper.ToBoolean(rs("IstKommissionierung"))
            _istPps = ConversionHelper.ToBoolean(rs("IstPPS"))
            _istPpsZeiterfassung = ConversionHelper.ToBoolean(rs("IstZeitErfassung"))
            _istMultibeleg = ConversionHelper.ToBoolean(rs("IstMultibeleg"))
            _istOhneEmpfaenger = ConversionHelper.ToBoolean(rs("IstOhneEmpfaenger"))
            _mitNachweispflicht = ConversionHelper.ToBoolean(rs("MitNachweisPflicht"))
            _istAutoverarbeiten = ConversionHelper.ToBoolean(rs("IstAutoverarbeiten"))
            _istLagerumbuchung = ConversionHelper.ToBoolean(rs("IstLagerumbuchung"))
            _bestandswirkung = ConversionHelper.ToInt16(rs("Bestandswirkung"))
            _standardBelegartKennzeichen = ConversionHelper.ToString(rs("StandardBelegartKennzeichen"))
            _standardBelegartBezeichnung = ConversionHelper.ToString(rs("StandardBelegartBezeichnung"))
            _istSammelbeleg = ConversionHelper.ToBoolean(rs("IstSammelbeleg"))
            _mbMitTransporteinheit = ConversionHelper.ToBoolean(rs("MitTransporteinheit"))
            _maxAnzahlPositionen = ConversionHelper.ToInt32(rs("maxAnzahlPositionen"))
            ' CType to an enum does not check the number, so a stored value with no matching
            ' member still gives an enum value, just one without a name. The same holds for every
            ' enum cast in this method.
            _mengePalettenAenderbarModus = CType(ConversionHelper.ToInt16(rs("MengePalettenAenderbarModus")), MdeEnum.MdeMengePalettenAenderbarModus)
            _istDruckQuellPalettenetikett = ConversionHelper.ToBoolean(rs("IstDruckQuellPalettenetikett"))
            _istDruckZielPalettenetikett = ConversionHelper.ToBoolean(rs("IstDruckZielPalettenetikett"))
            _istDruckPalettenProtokoll = ConversionHelper.ToBoolean(rs("IstDruckPalettenProtokoll"))
            _aktiv = ConversionHelper.ToBoolean(rs("Aktiv"))
            _istSonderBeleg = ConversionHelper.ToBoolean(rs("IstSonderBeleg"))
            _istNeuePaletteAnlegenZulaessig = ConversionHelper.ToBoolean(rs("IstNeuePaletteAnlegenZulaessig"))
            _istSollBeleg = ConversionHelper.ToBoolean(rs("IstSollBeleg"))
            _sollbelegSperrModus = CType(ConversionHelper.ToInt16(rs("SollbelegSperrModus")), MdeEnum.MdeSollbelegSperrModus)
            _zielbelegFortsetzenModus = CType(ConversionHelper.ToInt16(rs("ZielbelegFortsetzenModus")), MdeEnum.MdeZielbelegFortsetzenModus)
            ' The code is read as Int16 and cast to an enum from the
            ' belnetor.OfficeLine.Integration namespace, not to a member of MdeEnum.
            _onlineKommissionierungModus = CType(ConversionHelper.ToInt16(rs("OnlineKommissionierungModus")), belnetor.OfficeLine.Integration.OnlineKommissionierungModus)
            _mitPositionsReferenzen = ConversionHelper.ToBoolean(rs("MitPositionsReferenzen"))
            _istPalettenLagerplatzAktualisieren = ConversionHelper.ToBoolean(rs("IstPalettenLagerplatzAktualisieren"))
            _istVerteiltePalettenZusammenfassen = ConversionHelper.ToBoolean(rs("IstVerteiltePalettenZusammenfassen"))
            _istSeriennummernInPalettenEinfuegen = ConversionHelper.ToBoolean(rs("IstSeriennummernInPalettenEinfuegen"))
            _mitUserFields = ConversionHelper.ToBoolean(rs("MitUserFields"))
            _istPpsVerladungVk = ConversionHelper.ToBoolean(rs("IstPpsVerladungVK"))
            _mdeFolgeBelegart = ConversionHelper.ToString(rs("MdeFolgeBelegart"))
            _exportDefinitioId = ConversionHelper.ToInt32(rs("ExportDefinitionId"))
            _istPpsRueckmeldung = ConversionHelper.ToBoolean(rs("IstPpsRueckmeldung"))
            ' The column here is istVerarbeitenNOP, while the field and property use
            ' "VerarbeitungNoOperation"; a column rename must change only this string.
            _istVerarbeitungNoOperation = ConversionHelper.ToBoolean(rs("istVerarbeitenNOP"))
            _mdePruefModePalInBest = ConversionHelper.ToInt32(rs("PruefPalInBest"))
            _sollChargenModus = ConversionHelper.ToInt16(rs("SollChargenModus"))
            _sollSeriennummernModus = ConversionHelper.ToInt16(rs("SollSeriennummernModus"))
            _sollVersandeinheitenModus = ConversionHelper.ToInt16(rs("SollVersandeinheitenModus"))
            _mitChargenAnalysen = ConversionHelper.ToInt16(rs("MitChargenAnalysen"))
            _palInPalWirkung = CType(ConversionHelper.ToInt16(rs("PalInPalWirkung")), MdeEnum.MDE_MODES_PAL_IN_PAL_WIRKUNG)
            _command = ConversionHelper.ToString(rs("Command"))
            _mengeArt = CType(ConversionHelper.ToInt16(rs("MengeArt")), MdeEnum.MDE_MENGEART)
            _mitPalettenSplit = ConversionHelper.ToBoolean(rs("MitPalettenSplit"))
            ' The cast to Int16 leaves the value unchanged, since ToInt16 already gives that type.
            _mitPreis = CType(ConversionHelper.ToInt16(rs("MitPreis")), Int16)
            _defaultZiellagerplatzId = ConversionHelper.ToInt32(rs("DefaultZiellagerplatzID"))
            _onlineProduktionModus = CType(ConversionHelper.ToInt16(rs("OnlineProduktionModus")), MdeEnum.MdeOnlineProduktionModus)
            _losgroesseModus = CType(ConversionHelper.ToInt16(rs("LosgroesseModus")), MdeEnum.MdeLosgroesseModus)
            _stuecklistenModusPSL = CType(ConversionHelper.ToInt16(rs("StuecklistenModusPSL")), MdeEnum.MdeStuecklistenModes)
            _stuecklistenModusHSL = CType(ConversionHelper.ToInt16(rs("StuecklistenModusHSL")), MdeEnum.MdeStuecklistenModes)
            _stuecklistenModusRL = CType(ConversionHelper.ToInt16(rs("StuecklistenModusRL")), MdeEnum.MdeStuecklistenModes)
            _istSollPositionenZusammenfassen = ConversionHelper.ToBoolean(rs("IstSollPositionenZusammenfassen"))
            _reservierung = ConversionHelper.ToInt16(rs("Reservierung"))
            _istVersandVk = ConversionHelper.ToBoolean(rs("IstVersandVK"))
            _ppsLagerplatzFestlegen = CType(ConversionHelper.ToInt16(rs("PpsLagerplatzFestlegen")), MdeEnum.MdePpsLagerplatzFestlegenModes)
            ' IstSpezEtikettenDruck is optional, and any error while reading it is swallowed by
            ' the empty Catch. If the column is absent or fails to convert, the field keeps its
            ' previous value, and Init does not fail because of it.
            Try
                If rs.Contains("IstSpezEtikettenDruck") Then
                    _istSpezEtikettenDruck = ConversionHelper.ToBoolean(rs("IstSpezEtikettenDruck"))
                End If
            Catch
            End Try

            ' ToleranzPruefung and ToleranzModus are also optional, but they are only guarded by
            ' Contains. If the column exists and the conversion fails, the error reaches the outer
            ' Catch and is wrapped like any other column error.
            If (rs.Contains("ToleranzPruefung")) Then
                _toleranzPruefung = CType(ConversionHelper.ToInt16(rs("ToleranzPruefung")), MdeEnum.NoActionWarningError)
            End If


            If (rs.Contains("ToleranzModus")) Then
                _toleranzModus = CType(ConversionHelper.ToInt16(rs("ToleranzModus")), MdeEnum.MdeToleranzModus)
            End If

        Catch exp As Exception
            ' Only the inner exception's message is put into the localized resource text; the
            ' thrown OfficeLineException does not carry the original exception as its inner
            ' exception.
            Throw New OfficeLineException(String.Format(My.Resources.Resources.errMdeBelegartInitialisierenFehlgeschlagenX0, exp.Message))
        End Try
    End Sub

    ''' <summary>
    ''' 03.04.2025
    ''' Neuer Code
    ''' Initialisierung der Filter für Sollbelegartikel
    ''' </summary>
    Friend Sub InitSollbelegDetails(ByVal man As Renlarex.OfficeLine.Engine.Mandant)
        ' Loads the article filter rules, but only for target documents. For other types it
        ' returns at once and leaves any existing filter list as it is. If Init has not run,
        ' IstSollBeleg is False and nothing is loaded. That is why Init must come first.
        If Not Me.IstSollBeleg Then
            Exit Sub
        End If

        ' A new list is assigned before the query, so calling this method again replaces the rules
        ' instead of adding duplicates. Clones made earlier keep the previous list.
        _sollbelegArtikelFilter = New List(Of MdeFreigabeEinstellungenArtikel)

        ' Article filter rules apply to this document type when their Kennzeichen is '*' or equals
        ' it exactly. Rules with a null Kennzeichen never match the IN list, and only rows whose
        ' Aktiv is -1 (true in Sage storage) are read; null Aktiv counts as inactive. Null
        ' Artikelnummer and Kennzeichen come back as '*'. The article group is the rule's own,
        ' else the group of the joined article, else '*'. The left join keeps rules whose article
        ' number has no ELBELORArtikel row. readuncommitted reads without shared locks and can return
        ' uncommitted rows.
        Const sqlBKArtikel As String = "select " & _
                                       "" & _
                                       "m.Aktiv, " & _
                                       "isnull(isnull(m.Artikelgruppe, a.Artikelgruppe), '*') as Artikelgruppe, " & _
                                       "isnull(m.Artikelnummer, '*') as Artikelnummer, " & _
                                       "m.AuspraegungId, " & _
                                       "m.ID, " & _
                                       "isnull(m.Kennzeichen, '*') as Kennzeichen, " & _
                                       "m.Kommentar, " & _
                                       "m.Mandant, " & _
                                       "m.Modus " & _
                                       "from abaMdeBelegartenFreigabeEinstellungenArtikel m with(readuncommitted) " & _
                                       "left join ELBELORArtikel a with(readuncommitted) on " & _
                                       "a.Mandant = m.Mandant and " & _
                                       "a.Artikelnummer = m.Artikelnummer " & _
                                       "where m.Mandant = @Mandant and " & _
                                       "m.Kennzeichen IN('*', @Kennzeichen) and " & _
                                       "isnull(m.Aktiv, 0) = -1"

        ' The anonymous object supplies @Mandant from man.Id and @Kennzeichen from the code Init
        ' stored, and the query runs on man.MainDevice. Result columns are mapped onto
        ' MdeFreigabeEinstellungenArtikel by name, so renaming a select alias in sqlBKArtikel
        ' breaks that mapping. For example, with code "LS", the rules stored under '*' or 'LS' for
        ' the client are returned.
        Dim resultBKA As List(Of MdeFreigabeEinstellungenArtikel) = GenericDeviceDapper.Query(Of MdeFreigabeEinstellungenArtikel)(man.MainDevice, sqlBKArtikel, New With {.Mandant = man.Id, .Kennzeichen = Me.Kennzeichen}, True, Nothing, Nothing).ToList()
        ' With no matching rows the list stays empty. The method does not tell apart "no rules
        ' configured" and "all rules inactive".
        If resultBKA.Any Then
            _sollbelegArtikelFilter.AddRange(resultBKA)
        End If
    End Sub
#Region "ICloneable"

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy. Strings, Booleans, numbers and enums end up
    ''' independent in practice, because none can be changed in place. The article filter list is
    ''' the same instance in both objects until Clear or InitSollbelegDetails gives one of them a
    ''' new list, so adding items through one object's SollbelegArtikelFilter shows up in the other.
    ''' </summary>
    Public Function Clone() As MdeBelegart
        Return CType(MemberwiseClone(), MdeBelegart)
    End Function

#End Region



End Class
