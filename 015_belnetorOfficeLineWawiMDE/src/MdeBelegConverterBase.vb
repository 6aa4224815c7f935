' Releases a comma-separated list of source documents into MDE documents. BelegFreigabe runs
' BelegFreigabeIntern once for the current MdeBelegart, then again for each follow-up Belegart,
' and restores the original Belegart and MdeBeleg at the end. Each pass opens one transaction on
' the Mandant's GenericConnection and calls the abstract hooks for every id: load, check, release
' and queue for printing. It then commits or rolls back the whole list and writes protocol entries
' and optional timing lines. Initialize and SetMdeBelegart set the shared state (Mandant,
' Belegart, configuration, Errors), which the pass, the position-merging search and the text
' helpers all read.
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Wawi.MDE.BusinessLogic
Imports belnetor.Sage100.Integration.Data
Imports belnetor.Sage100.Wawi.Mde.Belegfreigabe
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Basic

''' <summary>
''' Abstract base whose derived classes supply the eight MustOverride members. Initialize must run
''' before BelegFreigabe because the pass uses _man's connection and the protocol needs _man.
''' Dispose releases the MdeBeleg, protocol, print list, configuration, filter, tolerance engine and
''' caches, so the instance is not usable afterwards.
''' </summary>
Public MustInherit Class MdeBelegConverterBase
    Implements IDisposable

#Region "Felder"
    Private _man As Mandant
    Private _belegjahr As Short
    ''' <summary>
    ''' Initialize rejects a null message, so after a successful Initialize this field is always
    ''' set; DisposeObjects clears it.
    ''' </summary>
    Public WithEvents _message As Message
    Private WithEvents _mdeBeleg As MdeBeleg
    Private _suppressMessages As Boolean
    Private _mdeBelegart As MdeBelegart
    ''' <summary>
    ''' Decides the protocol type (automatic or manual) and whether an empty position list is
    ''' accepted for a single document in list-box mode.
    ''' </summary>
    Private _modeAutoFreigabe As MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES
    Private _mdeProtokoll As MdeProtokoll
    ''' <summary>
    ''' Colour state: InitPosFarben sets the flag from the Belegart table, and the release loop sets
    ''' the id and hex value per document; PosFarbeId and PosFarbeIdHex hide both while the flag is
    ''' False.
    ''' </summary>
    Private _positionMitFarbe As Boolean
    Private _posFarbeId As Integer
    Private _posFarbeIdHex As String
    ''' <summary>
    ''' Documents queued for printing; created in InitializeObjects, recreated lazily by
    ''' PrintMdeBelege, and each entry is disposed in DisposeObjects.
    ''' </summary>
    Private _printMdeBelege As MdeBelege
    ''' <summary>
    ''' Stays Nothing when InitializeConfig fails, and every timestamp and protocol-file property
    ''' then falls back to False, "" or MDE_TIMESTAMP_LOCATION_NONE.
    ''' </summary>
    Private _mdeConfiguration As MdeConfiguration
    ''' <summary>
    ''' Accumulates one line per SetTimestamp call, separated by line breaks, until SaveTimestamps
    ''' writes it out.
    ''' </summary>
    Private _timestampText As String = String.Empty
    Private _behaviourConfiguration As BelegfreigabeBehaviourConfiguration
    ''' <summary>
    ''' Created in InitializeObjects; PopBehaviourConfig ignores an empty stack, and DisposeObjects
    ''' clears and releases it.
    ''' </summary>
    Protected _behaviourConfigStack As Stack(Of BelegfreigabeBehaviourConfiguration)
    ''' <summary>
    ''' Created lazily by Errors, or replaced by the instance passed to Initialize so that the
    ''' caller sees every error appended during a release.
    ''' </summary>
    Private _errors As ApplicationStateInfo
    'Sammelbeleg frage Freigabemodus von Pps ab; siehe MDE_BELEGFREIGABE_PPS_MODES
    Private ReadOnly _freigabeModusPps As MdeEnum.MDE_BELEGFREIGABE_PPS_MODES = MdeEnum.MDE_BELEGFREIGABE_PPS_MODES.MDE_BELEGFREIGABE_PPS_MODE_OHNE
    Private _toleranzEngine As LagerToleranzEngine
    Private _freigabeEinstellungenPosition As belnetor.Mde.Grundlagen.MdeBelegartenFreigabeEinstellungenPositionenItem
    ''' <summary>
    ''' Kept separate from the value because the lookup may yield Nothing; once the lookup has run,
    ''' the flag stops a second database read even for a Nothing result.
    ''' </summary>
    Private _freigabeEinstellungenPositionInitialized As Boolean = False
    ''' <summary>
    ''' ReadOnly, so the cache object lives as long as the converter; DisposeObjects disposes it but
    ''' keeps the reference.
    ''' </summary>
    Private ReadOnly _lagerplatzCache As LagerplatzCache = New LagerplatzCache()
    ''' <summary>
    ''' Keyed by "artikelnummer:auspraegungId"; created on first use in GetArtikelHelperOl.
    ''' </summary>
    Private _artikelHelperOlCollection As IDictionary(Of String, ArtikelHelperOL)
    Private _mitProtokoll As Boolean
    Private _istSammelbelegFreigabe As Boolean

    ''' <summary>
    ''' The Param fields are overwritten at the start of every BelegFreigabeIntern call with that
    ''' call's arguments; ParamAllBelege is what the loop passes on to CheckBelegFreigaben.
    ''' </summary>
    Public ParamBelIdList As String
    Public ParamPosIdList As String
    Public ParamPosMode As MdeEnum.MDE_BELEGFREIGABE_POS_MODES
    Public ParamAllBelege As Boolean
    Public ParamMdeUser4Beleg As String

    Public ReadOnly LoggerNLog As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()
#End Region

#Region "Abstrakte Methoden"
    ''' <summary>
    ''' Called once per pass after the id list and colours are checked and before the transaction is
    ''' opened.
    ''' </summary>
    Public MustOverride Sub PrepareFreigabe()
    ''' <summary>
    ''' Receives the id as a string; a Nothing result aborts the pass with error 5405 through the
    ''' exception path.
    ''' </summary>
    Public MustOverride Function LoadQuellBeleg(key As String) As Object
    ''' <summary>
    ''' Returning False cancels the pass at this id: later ids are skipped and the transaction is
    ''' rolled back.
    ''' </summary>
    Public MustOverride Function CheckBelegFreigaben(quellBeleg As Object, belId As Integer, posIdList As String, allBelege As Boolean) As Boolean
    ''' <summary>
    ''' saveMdeBeleg is False for every id but the last in a Sammelbeleg release, so the derived
    ''' class gathers all documents before saving once.
    ''' </summary>
    Public MustOverride Function BelegFreigeben(quellBeleg As Object, saveMdeBeleg As Boolean) As Boolean
    Public MustOverride Sub ConvertBelegkopf(quellBeleg As Object)
    Public MustOverride Function GetBelegEmpfaenger(quellBeleg As Object) As String
    Public MustOverride Sub SaveMdeSollbeleg(quellBeleg As Object)
    ''' <summary>
    ''' Called only after BelegFreigeben succeeded; folgeFreigabe is True on the follow-up passes
    ''' started by BelegFreigabe.
    ''' </summary>
    Public MustOverride Sub AddPrintBeleg(quellBeleg As Object, folgeFreigabe As Boolean)
#End Region

    ''' <summary>
    ''' When True, a protocol entry is written after a pass even if it succeeded; failed or
    ''' cancelled passes always get one.
    ''' </summary>
    Public Property MitProtokoll As Boolean
        Get
            Return _mitProtokoll
        End Get
        Set(value As Boolean)
            _mitProtokoll = value
        End Set
    End Property

    'Ist kein MDE-Beleg sondern Sammelbeleg
    Public Property IstSammelbelegFreigabe As Boolean
        Get
            Return _istSammelbelegFreigabe
        End Get
        Set(value As Boolean)
            _istSammelbelegFreigabe = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the same configuration flag as TimestampsEnabled; both are False without a loaded
    ''' configuration.
    ''' </summary>
    Private ReadOnly Property FreigabeProtokollAktiv As Boolean
        Get
            If _mdeConfiguration IsNot Nothing Then
                Return _mdeConfiguration.FreigabeProtokollAktiv
            Else
                Return False
            End If
        End Get
    End Property

    Private ReadOnly Property FreigabeProtokollSpeicherort As String
        Get
            If _mdeConfiguration IsNot Nothing Then
                Return _mdeConfiguration.FreigabeProtokollSpeicherort
            Else
                Return ""
            End If
        End Get
    End Property

    Private ReadOnly Property FreigabeProtokollDateiname As String
        Get
            If _mdeConfiguration IsNot Nothing Then
                Return _mdeConfiguration.FreigabeProtokollDateiname
            Else
                Return ""
            End If
        End Get
    End Property

#Region "Eigenschaften"
    Public ReadOnly Property Man As Mandant
        Get
            Return _man
        End Get
    End Property

    Public Property Belegjahr As Short
        Get
            Return _belegjahr
        End Get
        Set(ByVal Value As Short)
            If Not Object.Equals(Value, _belegjahr) Then _belegjahr = Value
        End Set
    End Property

    Public Property MdeBeleg As MdeBeleg
        Get
            Return _mdeBeleg
        End Get
        Set(value As MdeBeleg)
            _mdeBeleg = value
        End Set
    End Property

    Public Property MdeBelegart As MdeBelegart
        Get
            Return _mdeBelegart
        End Get
        Private Set(ByVal Value As MdeBelegart)
            _mdeBelegart = Value
        End Set
    End Property

    Public ReadOnly Property ModeAutoFreigabe As MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES
        Get
            Return _modeAutoFreigabe
        End Get
    End Property

    Public ReadOnly Property SuppressMessages As Boolean
        Get
            Return _suppressMessages
        End Get
    End Property

    Public ReadOnly Property PositionMitFarbe As Boolean
        Get
            Return _positionMitFarbe
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 while colours are off, so the colour comparison in GetExistingMdePos and the
    ''' positions created by derived code see no colour.
    ''' </summary>
    Public ReadOnly Property PosFarbeId As Integer
        Get
            If _positionMitFarbe Then
                Return _posFarbeId
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Empty string while colours are off, matching PosFarbeId's 0.
    ''' </summary>
    Public ReadOnly Property PosFarbeIdHex As String
        Get
            If _positionMitFarbe Then
                Return _posFarbeIdHex
            Else
                Return String.Empty
            End If
        End Get
    End Property

    'Sammelbeleg frage Freigabemodus von Pps ab; siehe MDE_BELEGFREIGABE_PPS_MODES
    Public ReadOnly Property FreigabeModusPps As MdeEnum.MDE_BELEGFREIGABE_PPS_MODES
        Get
            Return _freigabeModusPps
        End Get
    End Property

    ''' <summary>
    ''' Lazily created so callers never get Nothing, even before Initialize.
    ''' </summary>
    Public Property Errors As ApplicationStateInfo
        Get
            If _errors Is Nothing Then _errors = New ApplicationStateInfo
            Return _errors
        End Get
        Set(value As ApplicationStateInfo)
            _errors = value
        End Set
    End Property

    Private _folgeFreigabeMdeBelegart As Dictionary(Of String, MdeBelegart)
    ''' <summary>
    ''' SetMdeBelegart replaces this dictionary on every call; BelegFreigabe runs one extra release
    ''' pass per entry.
    ''' </summary>
    Public ReadOnly Property FolgeFreigabeMdeBelegart As Dictionary(Of String, MdeBelegart)
        Get
            If _folgeFreigabeMdeBelegart Is Nothing Then _folgeFreigabeMdeBelegart = New Dictionary(Of String, MdeBelegart)
            Return _folgeFreigabeMdeBelegart
        End Get
    End Property

    Private _mdeBelegkennzeichenChangeAllowed As Boolean
    ''' <summary>
    ''' Starts True through InitializeObjects.
    ''' </summary>
    Public Property MdeBelegkennzeichenChangeAllowed As Boolean
        Get
            Return _mdeBelegkennzeichenChangeAllowed
        End Get
        Set(value As Boolean)
            _mdeBelegkennzeichenChangeAllowed = value
        End Set
    End Property

    ''' <summary>
    ''' Recreated when it is read after DisposeObjects has cleared it.
    ''' </summary>
    Public ReadOnly Property PrintMdeBelege As MdeBelege
        Get
            If _printMdeBelege Is Nothing Then _printMdeBelege = New MdeBelege
            Return _printMdeBelege
        End Get
    End Property

    ''' <summary>
    ''' Loaded once, on the first read while Man is set, with the Kennzeichen of the MdeBelegart
    ''' current at that moment; a later SetMdeBelegart does not reload it. Without a Mandant it
    ''' returns Nothing and tries again on the next read.
    ''' </summary>
    Public ReadOnly Property FreigabeEinstellungenPosition As belnetor.Mde.Grundlagen.MdeBelegartenFreigabeEinstellungenPositionenItem
        Get
            If _freigabeEinstellungenPositionInitialized Then Return _freigabeEinstellungenPosition
            If Man IsNot Nothing Then
                ' Reads through the main device's current connection and transaction, so a
                ' MdeBelegart must already be set, or the Kennzeichen access fails.
                _freigabeEinstellungenPosition = belnetor.Mde.Data.MdeBelegartenFreigabeEinstellungenPositionenData.GetPositionenItem(Man.MainDevice.RealConnection(), Man.MainDevice.RealTransaction(), Man.Id, MdeBelegart.Kennzeichen, True)
                _freigabeEinstellungenPositionInitialized = True
            End If
            Return _freigabeEinstellungenPosition
        End Get
    End Property

    Public ReadOnly Property LagerplatzCache As LagerplatzCache
        Get
            Return _lagerplatzCache
        End Get
    End Property


    ''' <summary>
    ''' Created on first read: initialized with _man, given a new job id from the "abaMdeProtokoll"
    ''' number call, and typed by the auto-release mode. Initialize repeats the typing if the
    ''' protocol was created earlier.
    ''' </summary>
    Public ReadOnly Property MdeProtokoll As MdeProtokoll
        Get
            If _mdeProtokoll Is Nothing Then
                _mdeProtokoll = New MdeProtokoll
                _mdeProtokoll.Initialize(_man)
                _mdeProtokoll.JobID = BasicFunctions.GetBelnetorTan(_man, "abaMdeProtokoll", 1)
                If _modeAutoFreigabe = MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE Then
                    _mdeProtokoll.lProtokollTyp = MdeEnum.MDE_PROTOKOLL_TYPEN.MDE_PROTOKOLL_TYP_MDE_BELEG_AUTOVERARBEITEN
                Else
                    _mdeProtokoll.lProtokollTyp = MdeEnum.MDE_PROTOKOLL_TYPEN.MDE_PROTOKOLL_TYP_MDE_BELEG
                End If
            End If
            Return _mdeProtokoll
        End Get
    End Property

    Private _filter As belnetor.OfficeLine.Shared.FilterCollection
    ''' <summary>
    ''' Created in InitializeObjects and disposed in DisposeObjects; this class only exposes it.
    ''' </summary>
    Public ReadOnly Property Filter As belnetor.OfficeLine.Shared.FilterCollection
        Get
            Return _filter
        End Get
    End Property

#End Region

#Region "Timestamps"

    ''' <summary>
    ''' Same flag as FreigabeProtokollAktiv; SetTimestamp and SaveTimestamps do nothing while it is
    ''' False.
    ''' </summary>
    Public ReadOnly Property TimestampsEnabled As Boolean
        Get
            If _mdeConfiguration Is Nothing Then
                Return False
            Else
                Return _mdeConfiguration.FreigabeProtokollAktiv
            End If
        End Get
    End Property

    Public ReadOnly Property TimestampLocation As MdeEnum.MDE_TIMESTAMP_LOCATIONS
        Get
            If _mdeConfiguration Is Nothing Then
                Return MdeEnum.MDE_TIMESTAMP_LOCATIONS.MDE_TIMESTAMP_LOCATION_NONE
            Else
                Return _mdeConfiguration.TimestampLocation
            End If
        End Get
    End Property

    Public ReadOnly Property TimestampDir As String
        Get
            If _mdeConfiguration Is Nothing Then
                Return ""
            Else
                Return _mdeConfiguration.FreigabeProtokollSpeicherort
            End If
        End Get
    End Property

    Public ReadOnly Property TimestampFilename As String
        Get
            If _mdeConfiguration Is Nothing Then
                Return ""
            Else
                Return _mdeConfiguration.FreigabeProtokollDateiname
            End If
        End Get
    End Property

    ''' <summary>
    ''' Public setter lets callers reset or replace the collected text between passes; SetTimestamp
    ''' only appends.
    ''' </summary>
    Public Property TimestampText As String
        Get
            Return _timestampText
        End Get
        Set(ByVal Value As String)
            _timestampText = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Replaced by SetMdeBelegart when reInitBehaviourConfiguration is True, and by
    ''' PushBehaviourConfig and PopBehaviourConfig.
    ''' </summary>
    Public Property BehaviourConfiguration As BelegfreigabeBehaviourConfiguration
        Get
            Return _behaviourConfiguration
        End Get
        Set(ByVal Value As BelegfreigabeBehaviourConfiguration)
            _behaviourConfiguration = Value
        End Set
    End Property

    ''' <summary>
    ''' Set from outside; DisposeObjects disposes whatever engine is assigned here.
    ''' </summary>
    Public Property ToleranzEngine As LagerToleranzEngine
        Get
            Return _toleranzEngine
        End Get
        Set(value As LagerToleranzEngine)
            _toleranzEngine = value
        End Set
    End Property

#Region "Artikelbezeichnung"
    ''' <summary>
    ''' Each overload fills Bezeichnung1 and Bezeichnung2 of an MDE position from the configured
    ''' mode: the article's two texts, the article's Matchcode with an empty second line, or the
    ''' source object's own texts. Only the source differs between overloads. Exceptions are
    ''' rethrown unchanged.
    ''' </summary>
    Public Shared Sub SetArtikelBezeichnung(man As Mandant, mdePos As MdeBelegPosition, artikelHelper As ArtikelHelperOL, posElement As AbfBelegPositionsBaseElement)
        Try
            ' The mode is read from the property manager on every call, so a changed setting takes
            ' effect on the next position.
            Dim mdeFreigabeArtikelbezeichnungModus As MdeEnum.MDE_FREIGABE_ARTIKELBEZEICHNUNG_MODES = ConversionHelper.ToInt32(man.PropertyManager.GetValue(250200490))
            With mdePos
                Select Case mdeFreigabeArtikelbezeichnungModus
                    Case MdeEnum.MDE_FREIGABE_ARTIKELBEZEICHNUNG_MODES.AUS_ARTIKEL_BEZEICHNUNG
                        .Bezeichnung1 = artikelHelper.Bezeichnung1
                        .Bezeichnung2 = artikelHelper.Bezeichnung2
                    Case MdeEnum.MDE_FREIGABE_ARTIKELBEZEICHNUNG_MODES.AUS_ARTIKEL_MATCHCODE
                        .Bezeichnung1 = artikelHelper.Matchcode
                        .Bezeichnung2 = ""
                    ' Any other mode value, including one not listed in the enum, takes the source
                    ' object's texts.
                    Case Else
                        .Bezeichnung1 = posElement.Bezeichnung1
                        .Bezeichnung2 = posElement.Bezeichnung2
                End Select
            End With

            'Ursprung aus Sammelbeleg -> dort stecken interessante Informationen in Bezeichnung2
            If posElement.BelegStueckliste IsNot Nothing AndAlso posElement.BelegStueckliste.Parent IsNot Nothing Then
                mdePos.Bezeichnung2 = posElement.BelegStueckliste.Parent.Artikelnummer & " " & posElement.BelegStueckliste.Parent.Bezeichnung1
                'Mal 50 raus, da 50 der "Standard" is ;-)
                If mdePos.Bezeichnung2.Length > 50 Then mdePos.Bezeichnung2 = mdePos.Bezeichnung2.Left(50)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Resource-list overload: outside the two article modes, the resource position's Matchcode
    ''' becomes Bezeichnung1 and Bezeichnung2 is emptied.
    ''' </summary>
    Public Shared Sub SetArtikelBezeichnung(man As Mandant, mdePos As MdeBelegPosition,
                                            artikelHelper As ArtikelHelperOL, ressPos As Renlarex.OfficeLine.Pps.Ressourcenliste.RessourcenPosition)
        Try
            Dim mdeFreigabeArtikelbezeichnungModus As MdeEnum.MDE_FREIGABE_ARTIKELBEZEICHNUNG_MODES = ConversionHelper.ToInt32(man.PropertyManager.GetValue(250200490))

            With mdePos
                Select Case mdeFreigabeArtikelbezeichnungModus
                    Case MdeEnum.MDE_FREIGABE_ARTIKELBEZEICHNUNG_MODES.AUS_ARTIKEL_BEZEICHNUNG
                        .Bezeichnung1 = artikelHelper.Bezeichnung1
                        .Bezeichnung2 = artikelHelper.Bezeichnung2
                    Case MdeEnum.MDE_FREIGABE_ARTIKELBEZEICHNUNG_MODES.AUS_ARTIKEL_MATCHCODE
                        .Bezeichnung1 = artikelHelper.Matchcode
                        .Bezeichnung2 = ""
                    Case Else
                        .Bezeichnung1 = ressPos.Matchcode
                        .Bezeichnung2 = ""
                End Select
            End With
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Outside the two article modes, both texts come from the passed Fertigungsauftrag.Beleg.
    ''' </summary>
    Public Shared Sub SetArtikelBezeichnung(man As Mandant, mdePos As MdeBelegPosition,
                                            artikelHelper As ArtikelHelperOL, fa As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg)
        Try
            Dim mdeFreigabeArtikelbezeichnungModus As MdeEnum.MDE_FREIGABE_ARTIKELBEZEICHNUNG_MODES = ConversionHelper.ToInt32(man.PropertyManager.GetValue(250200490))
            With mdePos
                Select Case mdeFreigabeArtikelbezeichnungModus
                    Case MdeEnum.MDE_FREIGABE_ARTIKELBEZEICHNUNG_MODES.AUS_ARTIKEL_BEZEICHNUNG
                        .Bezeichnung1 = artikelHelper.Bezeichnung1
                        .Bezeichnung2 = artikelHelper.Bezeichnung2
                    Case MdeEnum.MDE_FREIGABE_ARTIKELBEZEICHNUNG_MODES.AUS_ARTIKEL_MATCHCODE
                        .Bezeichnung1 = artikelHelper.Matchcode
                        .Bezeichnung2 = ""
                    Case Else
                        .Bezeichnung1 = fa.Bezeichnung1
                        .Bezeichnung2 = fa.Bezeichnung2
                End Select
            End With
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Outside the two article modes, the position's Matchcode is used and Dimensionstext is added
    ''' only when it differs. Example: both "Blech 2mm" gives an empty Bezeichnung2, while
    ''' Dimensionstext "2x1000x2000" would be kept.
    ''' </summary>
    Public Shared Sub SetArtikelBezeichnung(man As Mandant, mdePos As MdeBelegPosition,
                                            artikelHelper As ArtikelHelperOL, faPos As Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition)
        Try
            Dim mdeFreigabeArtikelbezeichnungModus As MdeEnum.MDE_FREIGABE_ARTIKELBEZEICHNUNG_MODES = ConversionHelper.ToInt32(man.PropertyManager.GetValue(250200490))
            With mdePos
                Select Case mdeFreigabeArtikelbezeichnungModus
                    Case MdeEnum.MDE_FREIGABE_ARTIKELBEZEICHNUNG_MODES.AUS_ARTIKEL_BEZEICHNUNG
                        .Bezeichnung1 = artikelHelper.Bezeichnung1
                        .Bezeichnung2 = artikelHelper.Bezeichnung2
                    Case MdeEnum.MDE_FREIGABE_ARTIKELBEZEICHNUNG_MODES.AUS_ARTIKEL_MATCHCODE
                        .Bezeichnung1 = artikelHelper.Matchcode
                        .Bezeichnung2 = ""
                    Case Else
                        .Bezeichnung1 = faPos.Matchcode
                        If faPos.Matchcode <> faPos.Dimensionstext Then
                            .Bezeichnung2 = faPos.Dimensionstext
                        Else
                            .Bezeichnung2 = ""
                        End If
                End Select
            End With
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Copies texts between MDE positions; in the article modes it uses mdePos's own ArtikelHelper,
    ''' so that helper must be set, while mdePosSource supplies the texts only in the fallback.
    ''' </summary>
    Public Shared Sub SetArtikelBezeichnung(man As Mandant, mdePos As MdeBelegPosition, mdePosSource As MdeBelegPosition)
        Try
            Dim mdeFreigabeArtikelbezeichnungModus As MdeEnum.MDE_FREIGABE_ARTIKELBEZEICHNUNG_MODES = ConversionHelper.ToInt32(man.PropertyManager.GetValue(250200490))

            With mdePos
                Select Case mdeFreigabeArtikelbezeichnungModus
                    Case MdeEnum.MDE_FREIGABE_ARTIKELBEZEICHNUNG_MODES.AUS_ARTIKEL_BEZEICHNUNG
                        .Bezeichnung1 = mdePos.ArtikelHelper.Bezeichnung1
                        .Bezeichnung2 = mdePos.ArtikelHelper.Bezeichnung2
                    Case MdeEnum.MDE_FREIGABE_ARTIKELBEZEICHNUNG_MODES.AUS_ARTIKEL_MATCHCODE
                        .Bezeichnung1 = mdePos.ArtikelHelper.Matchcode
                        .Bezeichnung2 = ""
                    Case Else
                        .Bezeichnung1 = mdePosSource.Bezeichnung1
                        .Bezeichnung2 = mdePosSource.Bezeichnung2
                End Select
            End With
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Same rules as the position overload for Fertigungsauftrag positions, but returns the texts
    ''' through the ByRef arguments without touching a position and without the try block.
    ''' </summary>
    Friend Shared Sub GetArtikelBezeichnung(man As Mandant, artikelHelper As ArtikelHelperOL,
            faPos As Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition, ByRef bezeichnung1 As String, ByRef bezeichnung2 As String)

        Dim mdeFreigabeArtikelbezeichnungModus As MdeEnum.MDE_FREIGABE_ARTIKELBEZEICHNUNG_MODES = ConversionHelper.ToInt32(man.PropertyManager.GetValue(250200490))

        Select Case mdeFreigabeArtikelbezeichnungModus
            Case MdeEnum.MDE_FREIGABE_ARTIKELBEZEICHNUNG_MODES.AUS_ARTIKEL_BEZEICHNUNG
                bezeichnung1 = artikelHelper.Bezeichnung1
                bezeichnung2 = artikelHelper.Bezeichnung2
            Case MdeEnum.MDE_FREIGABE_ARTIKELBEZEICHNUNG_MODES.AUS_ARTIKEL_MATCHCODE
                bezeichnung1 = artikelHelper.Matchcode
                bezeichnung2 = ""
            Case Else
                bezeichnung1 = faPos.Matchcode
                If faPos.Matchcode <> faPos.Dimensionstext Then
                    bezeichnung2 = faPos.Dimensionstext
                Else
                    bezeichnung2 = ""
                End If
        End Select
    End Sub
#End Region

    ''' <summary>
    ''' Prüfung, ob in einem MDE-Beleg für bestehende MDE-Position gefunden wird, die 
    ''' schon für die die Menge einer vorhandenen Pps-Ressource-Position hinzugefügt werden kann.
    ''' Als Kriterium für die Zusammenführung könnten z.B. die bei der Freigabeeinstellung markierten
    ''' Eigenschaften für die Zusammenfassung von Mde-Positionen benutzt werden.
    ''' </summary>
    ''' <param name="ressPos">PpsRessourcenlistenposition</param>
    ''' <param name="mdePosParent">übergeordnete MdeBelegPosition oder null</param>
    ''' <param name="platzId">Lagerplatz der Pps-Ressource-Position</param>
    ''' <returns>bestehende MdeBelegPosition oder null, wenn keine in Frage kommet</returns>
    ''' <remarks>
    ''' </remarks>
    Public Function GetExistingMdePos(ressPos As Renlarex.OfficeLine.Pps.Ressourcenliste.RessourcenPosition, mdePosParent As MdeBelegPosition, platzId As Integer) As MdeBelegPosition
        Try
            ' Belegarten that do not merge Soll positions never reuse a position, so the caller
            ' always adds a new one.
            If Not MdeBelegart.IstSollPositionenZusammenfassen Then Return Nothing
            Dim existingMdePos As MdeBelegPosition
            ' Each criterion flagged in the position settings adds one equality test; a candidate
            ' is skipped at the first failed test, and the first candidate in list order that
            ' passes all tests is returned.
            Dim belegartenFreigabeEinstellungenPositionenItem As belnetor.Mde.Grundlagen.MdeBelegartenFreigabeEinstellungenPositionenItem = FreigabeEinstellungenPosition

            If belegartenFreigabeEinstellungenPositionenItem Is Nothing Then Return Nothing

            ' Candidates are the top-level positions of MdeBeleg, or only the parts-list children
            ' of mdePosParent when a parent is given; they are copied into a new list.
            Dim alleMdePos As IList(Of MdeBelegPosition) = New List(Of MdeBelegPosition)
            If mdePosParent Is Nothing Then
                alleMdePos.AddRange(MdeBeleg.MdePositionen)
            Else
                alleMdePos.AddRange(mdePosParent.Stueckliste)
            End If

            ' Comes from the shared helper cache; an article whose helper has errors is never
            ' merged.
            Dim artikelHelperRessPos As ArtikelHelperOL = GetArtikelHelperOl(ressPos.RessourceNummer, ressPos.AuspraegungsHandle)
            If artikelHelperRessPos Is Nothing Then Return Nothing

            For i As Integer = 0 To alleMdePos.Count - 1
                existingMdePos = alleMdePos(i)
                If belegartenFreigabeEinstellungenPositionenItem.Artikelnummer AndAlso Not Object.Equals(ressPos.RessourceNummer, existingMdePos.Artikelnummer) Then Continue For
                If belegartenFreigabeEinstellungenPositionenItem.AuspraegungId AndAlso Not Object.Equals(ressPos.AuspraegungsHandle, existingMdePos.AuspraegungID) Then Continue For

                ' Texts are compared with the article's own texts from the helper, not with the
                ' resource position or the configured text mode.
                If belegartenFreigabeEinstellungenPositionenItem.Bezeichnung1 OrElse belegartenFreigabeEinstellungenPositionenItem.Bezeichnung2 Then
                    If Not artikelHelperRessPos.Errors.Any Then
                        Dim ressPosBezeichnung1 As String = artikelHelperRessPos.Bezeichnung1
                        Dim ressPosBezeichnung2 As String = artikelHelperRessPos.Bezeichnung2

                        If belegartenFreigabeEinstellungenPositionenItem.Bezeichnung1 AndAlso Not Object.Equals(ressPosBezeichnung1, existingMdePos.Bezeichnung1) Then Continue For
                        If belegartenFreigabeEinstellungenPositionenItem.Bezeichnung2 AndAlso Not Object.Equals(ressPosBezeichnung2, existingMdePos.Bezeichnung2) Then Continue For
                    End If
                End If

                ' With the unit criterion, unit, MengeArt (compared with the literal 3) and the
                ' helper's LME conversion factor must all match.
                If belegartenFreigabeEinstellungenPositionenItem.Mengeneinheit Then
                    If Not Object.Equals(ressPos.Lagermengeneinheit, existingMdePos.Mengeneinheit) Then Continue For

                    Dim mengenArt As Short = 3
                    If Not Object.Equals(mengenArt, existingMdePos.MengeArt) Then Continue For

                    'in mdePos wird die Umrechnung vom Kopfmandanten geholt und nicht vom Mandanten der Position und damit unberücksichtigt!
                    If Not Object.Equals(artikelHelperRessPos.UmrechnungsfaktorLME, existingMdePos.Umrechnungsfaktor) Then Continue For
                End If

                If belegartenFreigabeEinstellungenPositionenItem.Liefertermin Then
                End If

                ' Prices are compared with Object.Equals, so the boxed values must have the same
                ' type and value.
                If belegartenFreigabeEinstellungenPositionenItem.Einzelpreis AndAlso Not Object.Equals(ressPos.SollEinzelpreis, existingMdePos.Einzelpreis) Then Continue For

                If belegartenFreigabeEinstellungenPositionenItem.Standort OrElse belegartenFreigabeEinstellungenPositionenItem.Lager OrElse belegartenFreigabeEinstellungenPositionenItem.LagerplatzId Then
                    ' Location criteria apply only when a storage place id is given. With 0 or
                    ' less they match every position. The candidate's place is its LagerplatzID,
                    ' or its HerkunftsLPKennung where its kind keeps the place there.
                    If platzId > 0 Then
                        Dim platzIdMdePos As Integer = If(existingMdePos.LagerplatzID = 0, existingMdePos.HerkunftsLPKennung, existingMdePos.LagerplatzID)
                        If belegartenFreigabeEinstellungenPositionenItem.LagerplatzId AndAlso Not Object.Equals(platzIdMdePos, platzId) Then Continue For
                        If belegartenFreigabeEinstellungenPositionenItem.Standort OrElse belegartenFreigabeEinstellungenPositionenItem.Lager Then
                            ' Both places are looked up in or added to the cache; if either lookup
                            ' yields Nothing, the Lager and Standort tests are skipped and the
                            ' candidate still passes them.
                            Dim lagerplatzCacheItemRess As LagerplatzCacheItem = LagerplatzCache.AddNotExistingItem(_man, platzId, LagerplatzCache)
                            Dim lagerplatzCacheItem As LagerplatzCacheItem = LagerplatzCache.AddNotExistingItem(_man, platzIdMdePos, LagerplatzCache)
                            If lagerplatzCacheItemRess IsNot Nothing AndAlso lagerplatzCacheItem IsNot Nothing Then
                                If belegartenFreigabeEinstellungenPositionenItem.Lager AndAlso Not Object.Equals(lagerplatzCacheItemRess.Lagerkennung, lagerplatzCacheItem.Lagerkennung) Then Continue For
                                If belegartenFreigabeEinstellungenPositionenItem.Standort AndAlso Not Object.Equals(lagerplatzCacheItemRess.Standort, lagerplatzCacheItem.Standort) Then Continue For
                            End If
                        End If
                    End If
                End If

                ' Parts-list type must agree with whether the resource position is itself a
                ' resource list, and MengeFaktor must equal Menge divided by Umrechnungsfaktor.
                ' Example: Menge 12 and factor 4 require MengeFaktor 3.
                If belegartenFreigabeEinstellungenPositionenItem.Stueckliste Then
                    If ressPos.IstRessourcenliste() Then
                        If Not Object.Equals(MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypPpsRessourcenliste, existingMdePos.StuecklistenTyp) Then Continue For
                    Else
                        If Not Object.Equals(MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypKeineStueckliste, existingMdePos.StuecklistenTyp) Then Continue For
                    End If
                    If Not Object.Equals(ressPos.Menge / ressPos.Umrechnungsfaktor, existingMdePos.MengeFaktor) Then Continue For
                End If

                'Für Schachtelstücklisten
                If mdePosParent IsNot Nothing Then
                    ' The candidate's parts-list parent, if one is found, must be this same parent
                    ' object, so children of another parent are not merged.
                    Dim posParent As MdeBelegPosition = mdePosParent.Parent.GetStuecklistenParentForItem(existingMdePos)
                    If posParent IsNot Nothing AndAlso posParent IsNot mdePosParent Then Continue For
                End If

                ' The colour check applies only while colours are on, and it uses the colour of
                ' the document currently being released.
                If belegartenFreigabeEinstellungenPositionenItem.Farbe Then
                    If PositionMitFarbe Then
                        If Not Object.Equals(PosFarbeId, existingMdePos.FarbeID) Then Continue For
                        If Not Object.Equals(PosFarbeIdHex, existingMdePos.FarbeIDHex) Then Continue For
                    End If
                End If

                If belegartenFreigabeEinstellungenPositionenItem.Charge Then
                    ' The helper's values are cast to Short to match the types stored on the
                    ' position, because Object.Equals fails on differing boxed types.
                    Dim chargenpflicht As Short = CShort(artikelHelperRessPos.Chargenpflicht)

                    If Not Object.Equals(chargenpflicht, existingMdePos.Chargenpflicht) Then Continue For
                End If
                If belegartenFreigabeEinstellungenPositionenItem.Seriennummer Then
                    Dim nachweispflicht As Short = CShort(artikelHelperRessPos.Nachweispflicht)

                    If Not Object.Equals(nachweispflicht, existingMdePos.Nachweispflicht) Then Continue For
                End If
                If belegartenFreigabeEinstellungenPositionenItem.Versandeinheit Then
                End If

                ' Reached only when no enabled criterion rejected the candidate.
                Return existingMdePos

            Next

            Return Nothing
        Catch ex As Exception
            Throw
        End Try
    End Function

#Region "Init"

    ''' <summary>
    ''' Only creates the internal collections; Initialize must follow before any release.
    ''' </summary>
    Public Sub New()
        InitializeObjects()
    End Sub

    Public Function Initialize(ByVal man As Mandant, ByVal belegjahr As Short, ByVal mdeBelegart As String,
     modeAutoFreigabe As MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES, suppressMessages As Boolean, message As Message, errors As ApplicationStateInfo) As Boolean

        ' Stored before the argument checks, so Errors already returns the caller's instance even
        ' when an ArgumentNullException follows.
        Me._errors = errors

        If man Is Nothing Then Throw New ArgumentNullException("man")
        If message Is Nothing Then Throw New ArgumentNullException("message")

        Try
            _man = man
            _belegjahr = belegjahr
            _message = message
            _modeAutoFreigabe = modeAutoFreigabe
            _suppressMessages = suppressMessages
            _errors = errors

            'Konfiguration, um den Zeitstempel in den Freigabeprozess einzubauen
            _mdeConfiguration = New MdeConfiguration
            ' The configuration is kept only when InitializeConfig succeeds; otherwise it is
            ' disposed and set to Nothing, which turns off timestamps and the protocol file.
            If _mdeConfiguration.InitializeConfig Then

            Else
                _mdeConfiguration.Dispose()
                _mdeConfiguration = Nothing
            End If

            'Protokolltyp anpassen, falls das MDE-Protokoll bereits angelegt ist
            If _mdeProtokoll IsNot Nothing Then
                If _modeAutoFreigabe = MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE Then
                    _mdeProtokoll.lProtokollTyp = MdeEnum.MDE_PROTOKOLL_TYPEN.MDE_PROTOKOLL_TYP_MDE_BELEG_AUTOVERARBEITEN
                Else
                    _mdeProtokoll.lProtokollTyp = MdeEnum.MDE_PROTOKOLL_TYPEN.MDE_PROTOKOLL_TYP_MDE_BELEG
                End If
            End If

            'MdeBelegart
            If Not Info.IsNullOrEmpty(mdeBelegart) Then
                If Not SetMdeBelegart(mdeBelegart, True) Then
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            ' Without an errors object the exception is rethrown; with one it is logged into
            ' errors and Initialize returns False.
            If errors Is Nothing Then Throw
            Tools.LogError(ex, errors)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' BehaviourConfiguration ohne Push neu initialisieren
    ''' </summary>
    ''' <param name="mdeBelegartNeu"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Public Function SetMdeBelegart(ByVal mdeBelegartNeu As String) As Boolean
        ' Always recreates the BehaviourConfiguration for the new Belegart.
        Return SetMdeBelegart(mdeBelegartNeu, True)
    End Function

    ''' <summary>
    ''' MDE-Belegart neu Initialisieren
    ''' </summary>
    ''' <param name="mdeBelegartNeu"></param>
    ''' <param name="reInitBehaviourConfiguration">Behaviour-Configuration neu initialisieren?</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Public Function SetMdeBelegart(mdeBelegartNeu As String, reInitBehaviourConfiguration As Boolean) As Boolean
        ' Empty names throw before anything changes, so the current Belegart survives a bad call.
        If Info.IsNullOrEmpty(mdeBelegartNeu) Then
            Throw New ArgumentNullException("mdeBelegartNeu")
        End If

        ' The Belegart is reloaded only when the Kennzeichen changes; on the first call
        ' _mdeBelegart is Nothing, the comparison fails and it is loaded.
        If Not String.Equals(_mdeBelegart?.Kennzeichen, mdeBelegartNeu) Then
            _mdeBelegart = MdeBelegarten.MdeBelegArt(_man, mdeBelegartNeu)
        End If

        ' Soll details are initialized on every call, including when the existing object was kept.
        If _mdeBelegart IsNot Nothing AndAlso _mdeBelegart.IstSollBeleg Then _mdeBelegart.InitSollbelegDetails(_man)

        ' The check runs after the lookup, so an unknown Kennzeichen leaves _mdeBelegart Nothing
        ' and throws with the name in the message.
        If _mdeBelegart Is Nothing Then
            Throw New OfficeLineException(String.Format(My.Resources.errMdeBelegartNotValid, mdeBelegartNeu))
        End If

        Dim belegArtHelper As New MdeBelegArtHelper
        ' Recomputed for the new Belegart on every call. BelegFreigabe iterates an earlier
        ' dictionary's values, so this replacement does not disturb its loop.
        _folgeFreigabeMdeBelegart = belegArtHelper.GetFolgeFreigabeMdeBelegarten(_man, _mdeBelegart.Kennzeichen)

        'BehaviourConfiguration 
        If reInitBehaviourConfiguration Then _behaviourConfiguration = New BelegfreigabeBehaviourConfiguration(_man, _mdeBelegart.Kennzeichen)

        Return True

    End Function

    ''' <summary>
    ''' BehaviourConfiguration setzen und pushen 
    ''' </summary>
    ''' <param name="behConfig"></param>
    ''' <remarks>
    ''' </remarks>
    Public Overridable Sub PushBehaviourConfig(ByVal behConfig As BelegfreigabeBehaviourConfiguration)
        'BehaviourConfiguration pushen
        _behaviourConfigStack.Push(behConfig)

        'BehaviourConfiguration setzen
        _behaviourConfiguration = behConfig
    End Sub

    ''' <summary>
    ''' alte BehaviourConfiguration aus Stack holen 
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overridable Sub PopBehaviourConfig()
        ' An empty stack leaves the current configuration unchanged; otherwise the top entry is
        ' removed and becomes current.
        If _behaviourConfigStack.Count = 0 Then Return

        _behaviourConfiguration = _behaviourConfigStack.Pop
    End Sub

#End Region

#Region "Freigabe"
    Public Function BelegFreigabe(belIdList As String, posIdList As String, posMode As MdeEnum.MDE_BELEGFREIGABE_POS_MODES, allBelege As Boolean, mdeUser4Beleg As String) As Boolean
        LoggerNLog.Info("Freigabe (BelegFreigabe) Start")
        Dim mdeBelegartOriginal As MdeBelegart
        Dim mdeBelegOriginal As MdeBeleg

        ' The first pass uses the current Belegart with folgeFreigabe False; its failure ends the
        ' call at once.
        If Not BelegFreigabeIntern(belIdList, posIdList, posMode, allBelege, mdeUser4Beleg, False) Then
            Return False
        Else
            ' Saved so the Belegart and MdeBeleg of the first pass can be restored after the
            ' follow-up passes.
            mdeBelegartOriginal = MdeBelegart
            mdeBelegOriginal = MdeBeleg

            If Not FolgeFreigabeMdeBelegart.Any Then
                Return True
            Else
                ' Each follow-up switches the Belegart without recreating the
                ' BehaviourConfiguration. It writes the new Kennzeichen onto whatever object
                ' MdeBeleg holds at that moment, then clears MdeBeleg so the pass starts without
                ' one.
                For Each folgeBelegart As MdeBelegart In FolgeFreigabeMdeBelegart.Values
                    If Not String.Equals(MdeBelegart?.Kennzeichen, folgeBelegart.Kennzeichen) Then
                        SetMdeBelegart(folgeBelegart.Kennzeichen, False)
                        If Not String.Equals(MdeBeleg?.MdeBelegKennzeichen, MdeBelegart.Kennzeichen) Then MdeBeleg.MdeBelegKennzeichen = MdeBelegart.Kennzeichen
                    End If
                    MdeBeleg = Nothing
                    LoggerNLog.Info(String.Format("Freigabe (BelegFreigabe) Folgefreigabe {0}", MdeBelegart.Kennzeichen))
                    ' A failing follow-up returns False at once, leaving the follow-up Belegart
                    ' and that pass's MdeBeleg in place.
                    If Not BelegFreigabeIntern(belIdList, posIdList, posMode, allBelege, mdeUser4Beleg, True) Then Return False
                Next

                ' Restoration runs only after every follow-up pass succeeded.
                If Not String.Equals(MdeBelegart?.Kennzeichen, mdeBelegartOriginal.Kennzeichen) Then SetMdeBelegart(mdeBelegartOriginal.Kennzeichen, False)
                MdeBeleg = mdeBelegOriginal
                LoggerNLog.Info("Freigabe (BelegFreigabe) Ende")
                Return True
            End If
        End If
    End Function

    Private Function BelegFreigabeIntern(belIdList As String, posIdList As String, posMode As MdeEnum.MDE_BELEGFREIGABE_POS_MODES, allBelege As Boolean, mdeUser4Beleg As String, folgeFreigabe As Boolean) As Boolean
        Dim transactionStarted As Boolean = False
        Dim belId As Integer = 0
        Dim quellBeleg As Object
        Dim anzahlBelege As Integer
        Dim cancel As Boolean

        LoggerNLog.Info("MDE-Belegfreigabe Abf: Start (Method: 'BelegFreigabeIntern')")
        Try
            cancel = False
            ' Errors are cleared per pass, so after a follow-up pass they hold only that pass's
            ' messages.
            Errors.Clear()
            SetTimestamp(Me, MdeEnum.MDE_TIMESTAMP.MDE_TIMESTAMP_START)

            ParamBelIdList = belIdList
            ParamPosIdList = posIdList
            ParamPosMode = posMode
            ParamAllBelege = allBelege
            ParamMdeUser4Beleg = mdeUser4Beleg

            anzahlBelege = 0
            ' The count is taken as the number of comma-separated ids. Examples: "17" gives 1 and
            ' belId 17; "17,23" gives 2 and a Sammelbeleg release; an empty list gives 0 and
            ' throws.
            If Len(belIdList) > 0 Then anzahlBelege = Expression.Count(belIdList, ",")
            If anzahlBelege = 1 Then belId = ConversionHelper.ToInt32(Expression.Parse(belIdList, CShort(1), ","))
            ' AndAlso binds tighter than OrElse, so the condition is "no ids, or one id that
            ' parses to 0"; either case throws before any transaction exists.
            If anzahlBelege = 0 OrElse anzahlBelege = 1 AndAlso belId = 0 Then Throw New OfficeLineException(My.Resources.errNoBelegForFreigabe)
            If anzahlBelege > 1 Then IstSammelbelegFreigabe = True

            LoggerNLog.Info(String.Format("Anzahl Abf-Belege {0} ({1})", anzahlBelege, belIdList))

            If Not IstSammelbelegFreigabe Then
                belId = ConversionHelper.ToInt32(Expression.Parse(belIdList, CShort(1), ","))
                ' In list-box mode a single document needs explicit positions, unless the release
                ' is automatic.
                If posMode = MdeEnum.MDE_BELEGFREIGABE_POS_MODES.MDE_BELEGFREIGABE_POS_MODE_LISTBOX_ONLY Then
                    If Info.IsNullOrEmpty(posIdList) AndAlso Not _modeAutoFreigabe = MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE Then
                        Throw New OfficeLineException("Keine Positionen zur Freigabe angegeben.")
                    End If
                End If
            End If

            ' Only multi-document releases check colours; _positionMitFarbe is assigned only here
            ' and in InitializeObjects, so single-document passes keep the previous value.
            If _istSammelbelegFreigabe Then
                If Not InitPosFarben(Expression.Count(belIdList, ",")) Then Throw New OfficeLineException("Farbe zuweisen fehlgeschlagen.")
            End If

            PrepareFreigabe()

            ' One transaction covers every id in the list, so a failure at any id undoes the
            ' release of all earlier ones.
            If Not transactionStarted Then
                _man.MainDevice.GenericConnection.BeginTransaction()
                transactionStarted = True
            End If

            LoggerNLog.Info("Freigabe Abf (BelegFreigabeIntern): Start Schleife über alle ID's der freizugebenden ABF-Belege")
            Dim saveMdeBeleg As Boolean
            ' Ids are numbered from 1, matching Expression.Parse, and the same index selects the
            ' document's colour.
            For index As Integer = 1 To Expression.Count(belIdList, ",")
                If cancel Then Exit For

                belId = ConversionHelper.ToInt32(Expression.Parse(belIdList, CShort(index), ","))
                LoggerNLog.Info(String.Format("Freigabe Abf (BelegFreigabeIntern): BelID {0}", belId))

                ' Colour is reset for each document; with colours on, the third id, for example,
                ' gets the colour stored for index 3.
                _posFarbeId = 0
                _posFarbeIdHex = ""
                If _positionMitFarbe Then
                    _posFarbeId = MdeBasicFunctions.GetMdeFarbeID(_man, CShort(index))
                    _posFarbeIdHex = MdeBasicFunctions.GetMdeFarbeIDHex(_man, CShort(index))
                End If

                quellBeleg = LoadQuellBeleg(belId.ToString)
                If quellBeleg Is Nothing Then Throw New OfficeLineException(5405, My.Resources.errBelegLoadFailed)

                ' Passes the hooks only the position entries that belong to this id.
                Dim belPosIds As String = FilterBelPosIdList(posIdList, belId, ",")
                LoggerNLog.Info(String.Format("Freigabe Abf (BelegFreigabeIntern): BelPosIds: {0}", belPosIds))

                If Not CheckBelegFreigaben(quellBeleg, belId, belPosIds, ParamAllBelege) Then
                    cancel = True
                    Exit For
                End If

                ' With both flags set, only the last index saves. Example: three ids give False,
                ' False, True. Otherwise every document is saved, and the flag is cleared so later
                ' documents also save.
                If _istSammelbelegFreigabe And MdeBelegart.IstSammelbeleg Then
                    saveMdeBeleg = (index = Expression.Count(belIdList, ","))
                Else
                    saveMdeBeleg = True
                    IstSammelbelegFreigabe = False
                End If

                If Not cancel Then
                    If Not BelegFreigeben(quellBeleg, saveMdeBeleg) Then cancel = True
                End If
                ' Only documents released without cancellation are queued for printing.
                If Not cancel Then AddPrintBeleg(quellBeleg, folgeFreigabe)
            Next
            LoggerNLog.Info("Freigabe Abf (BelegFreigabeIntern): Ende Schleife über alle ID's der freizugebenden ABF-Belege")

            ' Errors appended by the hooks cancel the pass even when every hook returned True.
            If cancel Or Errors.NumberOfErrors > 0 Then
                If Not cancel Then cancel = True
                If transactionStarted Then
                    LoggerNLog.Info("Freigabe Abf (BelegFreigabeIntern): Rollback Transaction")
                    _man.MainDevice.GenericConnection.RollbackTransaction()
                    transactionStarted = False
                End If
            End If

            If transactionStarted Then
                LoggerNLog.Info("Freigabe Abf (BelegFreigabeIntern): Commit Transaction")
                _man.MainDevice.GenericConnection.CommitTransaction()
                transactionStarted = False
            End If

            ' A protocol entry is written when protocolling is on or the pass failed; it is added
            ' after commit or rollback.
            If MitProtokoll Or cancel Or Errors.NumberOfErrors > 0 Then
                SetTimestamp(Me, MdeEnum.MDE_TIMESTAMP.MDE_TIMESTAMP_PROTOKOLL_START)
                AddMdeProtokollItem(belIdList, cancel)
            End If

            SetTimestamp(Me, MdeEnum.MDE_TIMESTAMP.MDE_TIMESTAMP_END)
            ' Timing lines are saved only while the protocol setting is active; SaveTimestamps
            ' returns early when it is not.
            If FreigabeProtokollAktiv Then SaveTimestamps()

            Return Not cancel
        Catch ex As Exception
            ' belId holds the last id parsed, which is the document that failed or 0 if parsing
            ' never happened.
            Errors.AppendError(5405, String.Format(My.Resources.errFreigabeForBelegX0FailedX1, belId, ex.Message))
            AddMdeProtokollItem(belIdList, True)
            Return False
        Finally
            ' Rolls back a transaction left open by an exception. It then saves protocol entries
            ' that still have ID 0, after the commit or rollback, on both success and failure.
            If transactionStarted Then _man.MainDevice.GenericConnection.RollbackTransaction()
            If _mdeProtokoll IsNot Nothing Then
                If _mdeProtokoll.Any(Function(p) p.ID = 0) Then
                    _mdeProtokoll.Where(Function(p) p.ID = 0).ToList.ForEach(Sub(x) x.Save())
                End If
            End If
        End Try
    End Function
#End Region

#Region "Protokoll"
    Protected Sub AddMdeProtokollItem(belIdList As String, cancel As Boolean)
        Dim Message As String
        ' With errors present, only the entries of Errors.Errors are copied into a new info
        ' object, so the summary leaves out the other entries of Errors.
        If cancel Or Errors.NumberOfErrors > 0 Then
            If Errors.NumberOfErrors > 0 Then
                Dim errInfo As New ApplicationStateInfo
                Errors.Errors.ToList.ForEach(Sub(x) errInfo.Add(x))
                Message = errInfo.GetDescriptionSummary()
            Else
                ' Cancelled without errors: the summary of the whole info object is used, which
                ' may be empty.
                Message = Errors.GetDescriptionSummary()
            End If
        Else
            ' Successful pass: warnings become the message with a "Warnung: " prefix, otherwise
            ' the message is empty.
            If Errors.NumberOfWarnings > 0 Then
                Message = "Warnung: " + Errors.GetDescriptionSummary()
            Else
                Message = ""
            End If
        End If
        ' Success and failure counts are exclusive. Example: three ids cancelled give 0 released
        ' and 3 failed; three ids released give 3 and 0.
        If MdeBeleg IsNot Nothing Then
            MdeProtokoll.AddItem(MdeBeleg.MachineID, MdeBeleg.SessionId, MdeBeleg.MdeBelID, MdeBeleg.MdeBelegArt, MdeBeleg.MdeBelegKennzeichen,
                "", 0, 0, CInt(IIf(cancel, 0, Expression.Count(belIdList, ","))), CInt(IIf(Not cancel, 0, Expression.Count(belIdList, ","))), MdeBeleg.Empfaenger, MdeBeleg.Matchcode,
                MdeBeleg.Belegjahr, Date.FromOADate(0), MdeBeleg.ReferenzBelId, MdeBeleg.Referenznummer, MdeBeleg.Belegkennzeichen, MdeBeleg.Belegart, Message)
        Else
            ' Without an MdeBeleg, the computer name and the Belegart's texts fill the entry, and
            ' the Matchcode field names the release kind by the auto mode.
            MdeProtokoll.AddItem(SystemInfoApi.ComputerName(), 0, 0, ConversionHelper.ToString(MdeBelegart?.Bezeichnung), ConversionHelper.ToString(MdeBelegart?.Kennzeichen),
                "", 0, 0, CInt(IIf(cancel, 0, Expression.Count(belIdList, ","))), CInt(IIf(Not cancel, 0, Expression.Count(belIdList, ","))), "",
                CStr(IIf(_modeAutoFreigabe = MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE, "Automatische Belegfreigabe", "Belegfreigabe")), 0, Date.FromOADate(0), 0, "", ConversionHelper.ToString(MdeBelegart?.StandardBelegartKennzeichen),
                ConversionHelper.ToString(MdeBelegart?.StandardBelegartBezeichnung), Message)
        End If
    End Sub
#End Region

#Region "MDE-Position-Farben"
    ''' <summary>
    ''' Testen, ob genügend Farben zugewiesen sind. 
    ''' </summary>
    ''' <param name="countBelege">Anzahl der Belege, die freigegeben werden sollen.</param>
    ''' <returns></returns>
    Private Function InitPosFarben(ByVal countBelege As Integer) As Boolean
        Dim ret As Boolean = False

        Try
            'Anzahl der definierten Farben
            LoggerNLog.Info("Freigabe Abf (InitPosFarben): Anzahl der definierten Farben ermitteln")
            Dim where = "Kennzeichen = " & SqlStrings.ToSqlString(MdeBelegart.Kennzeichen)
            ' The flag comes from the abaMdeBelegarten row of the current Belegart; the
            ' Kennzeichen is quoted through SqlStrings.ToSqlString.
            _positionMitFarbe = _man.MainDevice.GenericConnection.Lookup.GetBoolean("PositionMitFarbe", "abaMdeBelegarten", where)
            If _positionMitFarbe Then
                Dim countFarbe As Integer = MdeBasicFunctions.CountMdeFarben(_man)
                ' Too few colours appends an error and makes the method return False. Example:
                ' five documents with four colours fail; four or more colours pass.
                If countFarbe < countBelege Then
                    Errors.AppendError(5405, String.Format(My.Resources.errFreigabeX0BelegeNurX1Farben, countBelege, countFarbe))
                    ret = True
                End If
            End If

            Return Not ret
        Catch ex As Exception
            ' Exceptions are logged into Errors and also reported as False.
            Tools.LogError(ex, Errors)
            Return False
        End Try
    End Function

#End Region

#Region "FilterBelegPosIdList"
    Public Shared Function FilterBelPosIdList(ByVal setOfBelPosId As String, ByVal belIdFilter As Integer, Optional del As String = ",") As String
        ' Null or empty input yields an empty string, which the hooks receive as no positions.
        If Info.IsNullOrEmpty(setOfBelPosId) Then Return String.Empty
        Dim bels As String = String.Empty
        Dim bel As String
        Dim bel2 As String
        Dim belParams As String
        Dim i As Integer    'Zählvariable für Schleife
        Dim delim As String

        ' Two input formats: a list containing "::" is split by commas, and each entry starts with
        ' its id before "::"; any other list is split by ";" and the id is read as the BelID
        ' parameter. Matching entries are joined with del.
        If InStr(1, setOfBelPosId, "::") > 0 Then
            delim = ","
            For i = 1 To Expression.Count(setOfBelPosId, delim)
                bel = Expression.Parse(setOfBelPosId, CShort(i), delim)
                ' Entries without "::" are skipped. Example: "17::3,17::4,23::1" filtered by 17
                ' gives "17::3,17::4".
                If InStr(1, bel, "::") > 0 Then
                    Dim belId As Integer = ConversionHelper.ToInt32(Left(bel, InStr(1, bel, "::") - 1))
                    If belId = belIdFilter Then
                        If Len(bels) > 0 Then bels &= del
                        bels &= bel
                    End If
                End If
            Next i
        Else
            delim = ";"
            For i = 1 To Expression.Count(setOfBelPosId, delim)
                belParams = Expression.Parse(setOfBelPosId, CShort(i), delim)
                bel2 = StringHelper.ReplaceString(belParams, ";", ",")
                ' Entries lacking a BelID parameter take the default "0", so they match only a
                ' filter of 0.
                Dim belId As Integer = ConversionHelper.ToInt32(Expression.GetParameter(bel2, "BelID", "0"))
                If belId = belIdFilter Then
                    If Len(bels) > 0 Then bels &= del
                    bels &= belParams
                End If
            Next
        End If

        Return bels
    End Function
#End Region

#Region "Artikel"
    Public Function GetArtikelHelperOl(artikelnummer As String, auspraegungId As Integer) As ArtikelHelperOL
        ' Created on first use, so the cache needs no setup in InitializeObjects.
        If _artikelHelperOlCollection Is Nothing Then _artikelHelperOlCollection = New Dictionary(Of String, ArtikelHelperOL)
        Try
            ' Example key: article "4711" with AuspraegungId 0 gives "4711:0".
            Dim key As String = String.Format("{0}:{1}", artikelnummer, auspraegungId)
            Dim artikelHelper As ArtikelHelperOL
            If _artikelHelperOlCollection.ContainsKey(key) Then
                artikelHelper = _artikelHelperOlCollection(key)
            Else
                artikelHelper = New ArtikelHelperOL(_man, artikelnummer, auspraegungId, Nothing)
                ' Helpers are cached even when they carry errors, so a failed article is not
                ' reloaded and returns Nothing on every later call.
                _artikelHelperOlCollection.Add(key, artikelHelper)
            End If

            If artikelHelper Is Nothing OrElse artikelHelper.Errors.Any Then Return Nothing
            Return artikelHelper
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Events"
    Public Event MessageBox As EventHandler(Of belnetor.OfficeLine.Integration.MessageBoxEventArgs)
    Public Event MeterInit(sender As Object, e As TaskMeterInitEventArgs)
    Public Event MeterRemove(sender As Object, e As EventArgs)
    Public Event MeterUpdate(sender As Object, e As TaskMeterUpdateEventArgs)
    Public Event StatusReset(sender As Object, e As EventArgs)
    Public Event StatusSet(sender As Object, e As TaskStatusSetEventArgs)
#End Region

#Region " IDisposable Support "
    Private Sub DisposeObjects()
        Try
            'alle Objekt-Referenzen auf Nothing zu setzen
            _man = Nothing
            _mdeBelegart = Nothing
            _message = Nothing

            ' Goes through the MdeBeleg property, which only reads and writes the field.
            If MdeBeleg IsNot Nothing Then
                MdeBeleg.Dispose()
                MdeBeleg = Nothing
            End If

            If _mdeProtokoll IsNot Nothing Then
                _mdeProtokoll.Clear()
                _mdeProtokoll = Nothing
            End If

            If _printMdeBelege IsNot Nothing Then
                For Each printBeleg As MdeBeleg In _printMdeBelege
                    ' Each print document is disposed in its own try, so one failure does not stop
                    ' the others.
                    Try
                        If printBeleg IsNot Nothing Then printBeleg.Dispose()
                    Catch ex As Exception
                    End Try
                Next printBeleg
                _printMdeBelege.Clear()
                _printMdeBelege = Nothing
            End If

            If _mdeConfiguration IsNot Nothing Then
                _mdeConfiguration.Dispose()
                _mdeConfiguration = Nothing
            End If

            If _filter IsNot Nothing Then
                _filter.Dispose()
                _filter = Nothing
            End If

            If _behaviourConfiguration IsNot Nothing Then
                _behaviourConfiguration = Nothing
            End If

            _behaviourConfigStack?.Clear()
            _behaviourConfigStack = Nothing

            _toleranzEngine?.Dispose()
            _toleranzEngine = Nothing

            _freigabeEinstellungenPosition = Nothing

            ' The cache is disposed but not set to Nothing because the field is ReadOnly.
            _lagerplatzCache?.Dispose()

            _artikelHelperOlCollection?.Clear()
            _artikelHelperOlCollection = Nothing

        Catch ex As Exception
            Throw
        End Try
    End Sub

    Private Sub InitializeObjects()
        ' Sets the defaults the rest of the class relies on: empty print list, colours off, empty
        ' filter and stack, and Kennzeichen changes allowed.
        _printMdeBelege = New MdeBelege
        _positionMitFarbe = False
        _posFarbeId = 0
        _posFarbeIdHex = ""
        _filter = New belnetor.OfficeLine.Shared.FilterCollection
        _behaviourConfigStack = New Stack(Of BelegfreigabeBehaviourConfiguration)
        _mdeBelegkennzeichenChangeAllowed = True
    End Sub

    ' IDisposable
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Managed cleanup runs only on the disposing path.
        If disposing Then
            DisposeObjects()
        End If
    End Sub

    Public Overridable Overloads Sub Dispose() _
     Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Follows the standard dispose pattern, so a finalizer in this type or a derived type does
        ' not run again after explicit disposal.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "Timestamps"
    Friend Sub SetTimestamp(ByVal stampObject As Object, ByVal lMode As MdeEnum.MDE_TIMESTAMP)
        ' A missing object throws even while timestamps are off, because this check runs first.
        If stampObject Is Nothing Then Throw New ArgumentNullException("stampObject", "kein Objekt zur Zeitmessung angegeben")

        ' Both this check and the next read the same configuration flag.
        If Not TimestampsEnabled Then Exit Sub

        Try
            If Not FreigabeProtokollAktiv Then Exit Sub

            Dim cMdeBelegpos As MdeBelegPosition
            Dim cBeleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg
            Dim cBelegpos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition
            Dim cStueckliste As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste
            Dim cFaBeleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg
            Dim cFaBelegpos As Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition

            Dim dNow As Date = Now()
            ' Timer gives seconds since midnight with fractions, so lines can be compared more
            ' finely than the date and time value allows.
            Dim dTimer As Double = Timer()

            'Modus als Text
            Dim sLine As String
            Dim sModeText As String
            Select Case lMode
                Case MdeEnum.MDE_TIMESTAMP.MDE_TIMESTAMP_START
                    sModeText = "Start"
                Case MdeEnum.MDE_TIMESTAMP.MDE_TIMESTAMP_END
                    sModeText = "Ende"
                Case MdeEnum.MDE_TIMESTAMP.MDE_TIMESTAMP_PRINT_START
                    sModeText = "Belegdruck - Start"
                Case MdeEnum.MDE_TIMESTAMP.MDE_TIMESTAMP_PROTOKOLL_START
                    sModeText = "Protokoll - Start"
                Case Else
                    sModeText = "<unbekannt>"
            End Select

            Dim objectType As String
            Dim objectInfo As String = ""
            ' Select Case True takes the first TypeOf that matches; objects of any other type,
            ' including other converter types, are named with TypeName and get no info text.
            Select Case True
                Case TypeOf stampObject Is MdeBelegConverterPps
                    objectType = "Beleg-Converter"
                Case TypeOf stampObject Is MdeBeleg
                    objectType = "MDE-Beleg"
                Case TypeOf stampObject Is MdeBelegPosition
                    'Pos vom MDE Beleg, noch nicht im Ziel Beleg!
                    objectType = "MDE-Pos."
                    cMdeBelegpos = CType(stampObject, MdeBelegPosition)
                    objectInfo = cMdeBelegpos.PosIndex
                Case TypeOf stampObject Is Renlarex.OfficeLine.Wawi.BelegEngine.Beleg
                    'Beleg im Ziel OL System
                    cBeleg = CType(stampObject, Renlarex.OfficeLine.Wawi.BelegEngine.Beleg)
                    objectType = "Beleg"
                    objectInfo = cBeleg.Belegnummer
                Case TypeOf stampObject Is Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition
                    'Beleg-Pos im Ziel OL System
                    objectType = "Pos."
                    cBelegpos = CType(stampObject, Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition)
                    objectInfo = cBelegpos.Positionsnummer
                Case TypeOf stampObject Is Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste
                    'Beleg-Stücklisten-Pos. im Ziel OL System
                    objectType = "Stck."
                    cStueckliste = CType(stampObject, Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste)
                    objectInfo = cStueckliste.Sortierung
                Case TypeOf stampObject Is Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg
                    'Beleg im Ziel PPS System
                    cFaBeleg = CType(stampObject, Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg)
                    objectType = "FaBeleg"
                    objectInfo = cFaBeleg.BelegHandle
                Case TypeOf stampObject Is Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition
                    'Beleg-Pos im Ziel PPS System
                    cFaBelegpos = CType(stampObject, Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition)
                    objectType = "FaPos."
                    objectInfo = cFaBelegpos.Position
                Case Else
                    objectType = TypeName(stampObject)
            End Select

            ' Each line is "date time  timer:", a tab, then type, info and mode. Example: an MDE
            ' position with PosIndex 3 at start gives "…: <tab>MDE-Pos. 3 - Start".
            sLine = String.Format("{0}: {1} {2} - {3}", dNow & "  " & dTimer, vbTab & objectType, objectInfo, sModeText)

            ' Lines are separated by line breaks and never precede the first line.
            If Len(_timestampText) > 0 Then _timestampText &= vbNewLine
            _timestampText &= sLine

        Catch ex As Exception
            Throw
        End Try
    End Sub

    Friend Function SaveTimestamps() As Boolean
        Try
            Dim bError As Boolean = False

            ' Returns True without writing when timestamps are off.
            If Not TimestampsEnabled Then Return True

            'Ausgabeort
            If TimestampLocation = MdeEnum.MDE_TIMESTAMP_LOCATIONS.MDE_TIMESTAMP_LOCATION_FILE Then
                'Datei als Ausgabeort

                'Ausgabedatei bestimmen
                Dim sFilename As String = FreigabeProtokollDateiname
                ' $D$ becomes the date as yyyy-MM-dd; names without placeholders stay constant, so
                ' every pass appends to one file.
                sFilename = sFilename.Replace("$D$", Today.ToString("yyyy-MM-dd"))
                ' "HH" is the 24-hour clock in .NET formats, so 14:05:09 becomes "140509".
                sFilename = sFilename.Replace("$T$", TimeOfDay.ToString("HHmmss"))

                'Pfad bestimmen und Ordner anlegen
                Dim sPath As String = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
                If sPath.Contains("\Shared") Then sPath = System.IO.Directory.GetParent(sPath).FullName

                Dim fs As IO.FileStream
                Dim sw As IO.StreamWriter

                ' A configured folder is placed under the base folder. A leading separator is
                ' removed because Path.Combine would otherwise treat "\x" as rooted and drop the
                ' base folder.
                If Len(FreigabeProtokollSpeicherort) > 0 Or InStr(1, FreigabeProtokollSpeicherort, IO.Path.DirectorySeparatorChar) > 0 Then
                    Dim sRelPath As String = FreigabeProtokollSpeicherort
                    If Left(sRelPath, 1) = IO.Path.DirectorySeparatorChar Then sRelPath = Mid(sRelPath, 2)
                    sPath = IO.Path.Combine(sPath, sRelPath)
                End If
                ' Missing folders are created, including intermediate ones.
                If Not IO.Directory.Exists(sPath) Then IO.Directory.CreateDirectory(sPath)
                sFilename = IO.Path.Combine(sPath, sFilename)

                'Kopfdaten an Datei entweder anhängen oder Datei neu anlegen
                If IO.File.Exists(sFilename) Then
                    'Datei schon vorhanden
                    fs = New IO.FileStream(sFilename, IO.FileMode.Append, IO.FileAccess.Write)
                Else
                    'Datei muss noch angelegt werden
                    fs = New IO.FileStream(sFilename, IO.FileMode.OpenOrCreate, IO.FileAccess.Write)
                End If
                ' Written in the platform's default encoding, positioned at the end so an existing
                ' file is extended rather than overwritten.
                sw = New IO.StreamWriter(fs, System.Text.Encoding.Default)
                sw.BaseStream.Seek(0, IO.SeekOrigin.End)

                'Text schreiben
                sw.WriteLine(TimestampText)

                sw.Flush()
                sw.Close()
                fs.Close()

            ElseIf TimestampLocation = MdeEnum.MDE_TIMESTAMP_LOCATIONS.MDE_TIMESTAMP_LOCATION_MEMO Then

                ' Memo mode needs an MdeBeleg; without one nothing is written and False is
                ' returned.
                If MdeBeleg Is Nothing Then Return False

                ' Earlier memo text is kept and separated from the new block by a blank line.
                If Len(MdeBeleg.Memo) > 0 Then MdeBeleg.Memo &= vbNewLine & vbNewLine
                MdeBeleg.Memo &= TimestampText

                Try
                    ' Save failures are swallowed, so the method still returns True when the memo
                    ' could not be stored.
                    MdeBeleg.Save(MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, False)
                Catch
                End Try

            Else
                ' Any other location writes nothing and reports success.
                Return True
            End If

            Return Not bError

        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

End Class
