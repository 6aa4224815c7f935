' Converts production orders (FA) into MDE target documents. Initialize must run first; it stores
' tenant, year, MDE type, capture kind and auto-release mode in fields that every later step
' reads. A release parses a comma-separated FA list, refuses FAs already covered by target
' documents, and passes each FA to ConvertPpsBeleg2MdeBeleg, which builds the head, adds article
' positions with FA references, batches and tolerance limits, and saves on the last FA. State
' carried across FAs includes the collective document, pending lot-size splits that become extra
' documents at save time, and batch quantities already taken. Errors, MdeProtokoll and the
' timestamp text collect the results.
Imports System.IO
Imports System.Reflection
Imports belnetor.Mde.Data
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Chargen
Imports belnetor.OfficeLine.Integration.Tools
Imports belnetor.OfficeLine.Wawi.MDE.DataAccess
Imports belnetor.OfficeLine.Wawi.MDE.Entity
Imports belnetor.Sage100.Integration.Data
Imports belnetor.Sage100.Integration.Pps
Imports belnetor.Shared
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.Tools

Namespace BusinessLogic
Partial Public Class MdeBelegConverterPps

    ''' <summary>
    ''' Tenant object set by Initialize. Nearly every lookup, setting read and database command
    ''' below goes through it, so conversion and delete methods need Initialize to have run first.
    ''' </summary>
    Private _man As Mandant
    ''' <summary>
    ''' Year passed to MdeBeleg.Initialize for every new head document and for every print copy made
    ''' by AddPrintBeleg.
    ''' </summary>
    Private _belegjahr As Short

    ''' <summary>
    ''' Progress events for a host. The methods here raise only StatusSet and StatusReset, around
    ''' head creation, position insertion and saving; StatusReset is also raised from Finally
    ''' blocks, so a host sees it after failures too.
    ''' </summary>
    Public Event MessageBox As EventHandler(Of belnetor.OfficeLine.Integration.MessageBoxEventArgs)
    Public Event MeterInit(ByVal sender As Object, ByVal e As Renlarex.OfficeLine.Engine.TaskMeterInitEventArgs)
    Public Event MeterRemove(ByVal sender As Object, ByVal e As EventArgs)
    Public Event MeterUpdate(ByVal sender As Object, ByVal e As Renlarex.OfficeLine.Engine.TaskMeterUpdateEventArgs)
    Public Event StatusReset(ByVal sender As Object, ByVal e As EventArgs)
    Public Event StatusSet(ByVal sender As Object, ByVal e As Renlarex.OfficeLine.Engine.TaskStatusSetEventArgs)

    Private WithEvents _message As Renlarex.OfficeLine.Wawi.Basic.Message

    ''' <summary>
    ''' Document under construction. In a collective release the same instance collects every FA
    ''' until the last one saves; BelegFreigabePps2 clears and restores it around each follow-up
    ''' type.
    ''' </summary>
    Private WithEvents _mdeBeleg As MdeBeleg

    Private _suppressMessages As Boolean

    Private _erfassungsart As Erfassungsart
    Private _mdeBelegart As MdeBelegart
    Private _modeAutoFreigabe As MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES
    Private _mdeProtokoll As MdeProtokoll
    ''' <summary>
    ''' Colour state for collective releases. InitPosFarben sets the flag once per list run; while
    ''' it is set, _posFarbeId and _posFarbeIdHex hold the colour of the FA currently being
    ''' converted, and NewMdePosPps stamps it on new positions.
    ''' </summary>
    Private _positionMitFarbe As Boolean
    Private _posFarbeId As Integer
    Private _posFarbeIdHex As String

    Private _msgResultKreditlimit As Dictionary(Of String, Short)
    Private _msgResultLiefersperre As Dictionary(Of String, Short)

    ''' <summary>
    ''' Detached copies of saved target documents, keyed by their MdeBelID text, for a host to
    ''' print; Dispose disposes each copy before clearing the collection.
    ''' </summary>
    Private _printMdeBelege As MdeBelege
    Private _printAbfBelege As AbfBelege

    ''' <summary>
    ''' Nothing when InitializeConfig failed. Every property derived from it then falls back to off,
    ''' empty text or MDE_TIMESTAMP_LOCATION_NONE instead of reading a half-loaded object.
    ''' </summary>
    Private _mdeConfiguration As MdeConfiguration
    ''' <summary>
    ''' SetTimestamp appends one CRLF-separated line per stamp here; SaveTimestamps writes the whole
    ''' text in one go at the end of a list run.
    ''' </summary>
    Private _timestampText As String = String.Empty
    Private _errors As ApplicationStateInfo
    ''' <summary>
    ''' Gate for both collecting and writing timestamps; False whenever the configuration could not
    ''' be loaded.
    ''' </summary>
    Private ReadOnly Property FreigabeProtokollAktiv As Boolean
        Get
            If _mdeConfiguration IsNot Nothing Then
                Return _mdeConfiguration.FreigabeProtokollAktiv
            End If
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Folder below the assembly folder for the timestamp file; empty text means the assembly
    ''' folder itself is used by SaveTimestamps.
    ''' </summary>
    Private ReadOnly Property FreigabeProtokollSpeicherort As String
        Get
            If _mdeConfiguration IsNot Nothing Then
                Return _mdeConfiguration.FreigabeProtokollSpeicherort
            End If
            Return ""
        End Get
    End Property
    ''' <summary>
    ''' File name pattern for the timestamp file; SaveTimestamps replaces the $D$ and $T$
    ''' placeholders in it.
    ''' </summary>
    Private ReadOnly Property FreigabeProtokollDateiname As String
        Get
            If _mdeConfiguration IsNot Nothing Then
                Return _mdeConfiguration.FreigabeProtokollDateiname
            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Set at the start of every list release and narrowed from PPS_ALLE to PPS_TO_EINKAUF for
    ''' purchase types. The duplicate checks, the external-production validation and the position
    ''' filter all read it through FreigabeModusPps.
    ''' </summary>
    Private _freigabeModusPps As MdeEnum.MDE_BELEGFREIGABE_PPS_MODES = MdeEnum.MDE_BELEGFREIGABE_PPS_MODES.MDE_BELEGFREIGABE_PPS_MODE_OHNE
    ''' <summary>
    ''' Chooses whether remaining quantities are Fertigungsmenge or Sollmenge, each minus IstMenge.
    ''' It is refreshed from a tenant setting on every list release and applies to the FA head
    ''' quantity and to every FA line.
    ''' </summary>
    Private _verwendungMengePps As MdeEnum.MDE_BELEGFREIGABE_PPS_VERWENDUNG_MENGE = MdeEnum.MDE_BELEGFREIGABE_PPS_VERWENDUNG_MENGE.Fertigungsmenge
    ''' <summary>
    ''' Batch quantities this converter has already assigned to FA references, keyed by
    ''' GetArtikelVarianteKey. A later FA line of the same article in the same run deducts them, so
    ''' the same stock is not handed out twice.
    ''' </summary>
    Private _sollchargenBestandVerwendet As IDictionary(Of String, MengePositionItemCollection)
    ''' <summary>
    ''' Batch quantities already held by stored target documents. They are read from the database
    ''' once per article and variant and then reused for the converter's lifetime.
    ''' </summary>
    Private _mdeSollbelegeChargen As IDictionary(Of String, MengePositionItemCollection)
    ''' <summary>
    ''' Lot-size split records collected while FAs are converted. ConvertPpsBeleg2MdeBeleg consumes
    ''' and clears them when it saves a document.
    ''' </summary>
    Private _mdeLosgroessenSplit As IList(Of MdeLosgroessenSplit)
    Private _debugOutput As Boolean = False
    ''' <summary>
    ''' Created on the first tolerance lookup with the document current at that moment, then reused
    ''' for all later positions.
    ''' </summary>
    Private _toleranzEngine As LagerToleranzEngine
    ''' <summary>
    ''' Position release settings of the MDE type, cached together with the flag below: loaded on
    ''' the first read after _man has been set.
    ''' </summary>
    Private _freigabeEinstellungenPosition As belnetor.Mde.Grundlagen.MdeBelegartenFreigabeEinstellungenPositionenItem
    Private _freigabeEinstellungenPositionInitialized As Boolean = False

    ''' <summary>
    ''' Readonly, so Dispose can dispose the cache but cannot replace or clear the reference.
    ''' </summary>
    Private ReadOnly _lagerplatzCache As New LagerplatzCache()
    ''' <summary>
    ''' Article helpers keyed as 'artikelnummer:auspraegungId'. Helpers that reported errors are
    ''' kept as well, see GetArtikelHelperOl.
    ''' </summary>
    Private _artikelHelperOlCollection As IDictionary(Of String, ArtikelHelperOL)

    Public ReadOnly LoggerNLog As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

#Region "Constructor"
    ''' <summary>
    ''' Collections are created here rather than in Initialize, so they already exist before any
    ''' conversion call.
    ''' </summary>
    Public Sub New()
        InitializeObjects()
    End Sub
#End Region

#Region "Properties"
    Public Property Belegjahr() As Short
        Get
            Return _belegjahr
        End Get
        Set(ByVal value As Short)
            If Not Equals(value, _belegjahr) Then
                _belegjahr = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Hosts may set the document directly; ConvertPpsBeleg2MdeBelegKopf reuses it in collective
    ''' mode instead of creating a new head.
    ''' </summary>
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
            Return Me._mdeBelegart
        End Get
        Private Set(value As MdeBelegart)
            Me._mdeBelegart = value
        End Set
    End Property

    Public ReadOnly Property Erfassungsart As Erfassungsart
        Get
            Return Me._erfassungsart
        End Get
    End Property

    Public ReadOnly Property ModeAutoFreigabe As MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES
        Get
            Return Me._modeAutoFreigabe
        End Get
    End Property

    Public ReadOnly Property SuppressMessages As Boolean
        Get
            Return Me._suppressMessages
        End Get
    End Property

    Public ReadOnly Property PositionMitFarbe As Boolean
        Get
            Return Me._positionMitFarbe
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 rather than the stored colour when colours are off, so positions created outside a
    ''' coloured collective release carry no colour.
    ''' </summary>
    Public ReadOnly Property PosFarbeId As Integer
        Get
            If _positionMitFarbe Then Return _posFarbeId
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Same rule as PosFarbeId for the hex text: empty unless colours are enabled.
    ''' </summary>
    Public ReadOnly Property PosFarbeIdHex As String
        Get
            If _positionMitFarbe Then Return _posFarbeIdHex
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property FreigabeModusPps As MdeEnum.MDE_BELEGFREIGABE_PPS_MODES
        Get
            Return Me._freigabeModusPps
        End Get
    End Property

    ''' <summary>
    ''' Created on demand so callers can append messages even when Initialize received Nothing for
    ''' errors0.
    ''' </summary>
    Public Property Errors As ApplicationStateInfo
        Get
            If _errors Is Nothing Then
                _errors = New ApplicationStateInfo()
            End If

            Return _errors
        End Get
        Set(ByVal value As ApplicationStateInfo)
            _errors = value
        End Set
    End Property

    ''' <summary>
    ''' Created on demand, so the collection is available again after Dispose has set the field to
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property PrintMdeBelege() As MdeBelege
        Get
            If _printMdeBelege Is Nothing Then _printMdeBelege = New MdeBelege
            Return _printMdeBelege
        End Get
    End Property

    Private _folgeFreigabeMdeBelegart As Dictionary(Of String, MdeBelegart)

    ''' <summary>
    ''' Follow-up release types as last computed by SetMdeBelegart; BelegFreigabePps2 repeats the
    ''' release once per value.
    ''' </summary>
    Public ReadOnly Property FolgeFreigabeMdeBelegart As Dictionary(Of String, MdeBelegart)
        Get
            If _folgeFreigabeMdeBelegart Is Nothing Then _folgeFreigabeMdeBelegart = New Dictionary(Of String, MdeBelegart)
            Return _folgeFreigabeMdeBelegart
        End Get
    End Property

    ''' <summary>
    ''' The host may hand in an engine; otherwise ToleranzmengenHinzufuegen creates one on first
    ''' use.
    ''' </summary>
    Public Property ToleranzEngine As LagerToleranzEngine
        Get
            Return _toleranzEngine
        End Get
        Set(value As LagerToleranzEngine)
            _toleranzEngine = value
        End Set
    End Property

    ''' <summary>
    ''' Loaded on the first read after _man has been set, using the Kennzeichen of the current
    ''' MdeBelegart; before that the property returns Nothing without marking itself loaded.
    ''' </summary>
    Public ReadOnly Property FreigabeEinstellungenPosition As belnetor.Mde.Grundlagen.MdeBelegartenFreigabeEinstellungenPositionenItem
        Get
            If Not _freigabeEinstellungenPositionInitialized Then

                If Not _man Is Nothing Then
                    _freigabeEinstellungenPosition = MdeBelegartenFreigabeEinstellungenPositionenData.GetPositionenItem(
                _man.MainDevice.RealConnection(), _man.MainDevice.RealTransaction(), _man.Id, MdeBelegart.Kennzeichen, True)
                    _freigabeEinstellungenPositionInitialized = True
                End If
            End If

            Return _freigabeEinstellungenPosition
        End Get
    End Property

    Public ReadOnly Property LagerplatzCache As LagerplatzCache
        Get
            Return Me._lagerplatzCache
        End Get
    End Property

    ''' <summary>
    ''' Created on first use: initialized for the tenant, given a job id from GetBelnetorTan, and
    ''' typed as an auto-processing log in auto-release mode or as an ordinary document log
    ''' otherwise.
    ''' </summary>
    Public ReadOnly Property MdeProtokoll As MdeProtokoll
        Get
            If Me._mdeProtokoll Is Nothing Then
                Me._mdeProtokoll = New MdeProtokoll
                Me._mdeProtokoll.Initialize(Me._man)
                Me._mdeProtokoll.JobID = BasicFunctions.GetBelnetorTan(Me._man, "abaMdeProtokoll", 1)
                If _modeAutoFreigabe = MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE Then
                    Me._mdeProtokoll.lProtokollTyp = MdeEnum.MDE_PROTOKOLL_TYPEN.MDE_PROTOKOLL_TYP_MDE_BELEG_AUTOVERARBEITEN
                Else
                    Me._mdeProtokoll.lProtokollTyp = MdeEnum.MDE_PROTOKOLL_TYPEN.MDE_PROTOKOLL_TYP_MDE_BELEG
                End If
            End If

            Return Me._mdeProtokoll
        End Get
    End Property

    ''' <summary>
    ''' Reads the same configuration flag as FreigabeProtokollAktiv, so both names gate timestamping
    ''' together.
    ''' </summary>
    Public ReadOnly Property TimestampsEnabled As Boolean
        Get
            If _mdeConfiguration Is Nothing Then Return False
            Return _mdeConfiguration.FreigabeProtokollAktiv
        End Get
    End Property

    ''' <summary>
    ''' MDE_TIMESTAMP_LOCATION_FILE or _MEMO decide where SaveTimestamps writes. Without a
    ''' configuration the value is NONE, and nothing is written.
    ''' </summary>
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
    ''' A host may prefill or read the text; SetTimestamp appends to the same backing field.
    ''' </summary>
    Public Property TimestampText As String
        Get
            Return _timestampText
        End Get
        Set(ByVal value As String)
            _timestampText = value
        End Set
    End Property

    Public Property DebugOutput As Boolean
        Get
            Return Me._debugOutput
        End Get
        Set(ByVal value As Boolean)
            Me._debugOutput = value
        End Set
    End Property

#End Region


#Region "Public-Methods"

    ''' <summary>
    ''' Hauptinitialisierungs-Methode zur Initialisierung des Converters.
    ''' </summary>
    ''' <param name="man">Belnetor-Mandant-Objekt</param>
    ''' <param name="belegjahr0">Belegjahr</param>
    ''' <param name="mdeBelegart0">Mde-Belegart-Kennzeichen</param>
    ''' <param name="erfassungsart0">Erfassungsart des Vorgängerbelegs</param>
    ''' <param name="modeAutoFreigabe0">AutoFreigabe-Modus der Funktion (Freigabe, Freigabe mit automatischer Belegverarbeitung, ...)</param>
    ''' <param name="suppressMessages0">Unterdrückung von Meldungen, Abfragen, ...</param>
    ''' <param name="message"></param>
    ''' <param name="errors0">Objekt zur Sammlung von Fehlermeldungen</param>
    ''' <returns>Erfolgsmeldung (True/False)</returns>
    ''' <remarks>In dieser Funktion werden die Daten des Belnetor-Mandanten eingetragen.
    ''' Ausserdem werden die Werte der werksseitigen MDE-Konfiguration in die Eigenschaften des Convertor-Objekts übernommen.</remarks>
    Public Function Initialize(ByVal man As Mandant, ByVal belegjahr0 As Short, ByVal mdeBelegart0 As String, ByVal erfassungsart0 As Erfassungsart,
                               ByVal modeAutoFreigabe0 As MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES, ByVal suppressMessages0 As Boolean, ByVal message As Renlarex.OfficeLine.Wawi.Basic.Message,
                               ByVal errors0 As ApplicationStateInfo) As Boolean

        ' The message object is mandatory. All other arguments are stored without checks,
        ' including a Nothing errors0, which the Errors property later replaces with a new
        ' ApplicationStateInfo.
        If message Is Nothing Then
            Throw New ArgumentNullException("message")
        End If

        Dim err As Boolean = False

        'Variablen belegen
        _man = man
        _belegjahr = belegjahr0
        _message = message
        _erfassungsart = erfassungsart0
        _modeAutoFreigabe = modeAutoFreigabe0
        _suppressMessages = suppressMessages0
        _errors = errors0

        ' A failed configuration load is disposed and dropped, so every configuration-backed
        ' property falls back to its default instead of reading a partly initialized object.
        _mdeConfiguration = New MdeConfiguration
        If _mdeConfiguration.InitializeConfig() Then
            'Konfiguration erfolgreich geladen
        Else
            _mdeConfiguration.Dispose()
            _mdeConfiguration = Nothing
        End If

        ' Only an already created log is retyped here, because the auto-release mode may differ
        ' from the previous Initialize. A log created later takes its type from _modeAutoFreigabe
        ' in the MdeProtokoll property.
        If Me._mdeProtokoll IsNot Nothing Then
            If _modeAutoFreigabe = MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE Then
                _mdeProtokoll.lProtokollTyp = MdeEnum.MDE_PROTOKOLL_TYPEN.MDE_PROTOKOLL_TYP_MDE_BELEG_AUTOVERARBEITEN
            Else
                _mdeProtokoll.lProtokollTyp = MdeEnum.MDE_PROTOKOLL_TYPEN.MDE_PROTOKOLL_TYP_MDE_BELEG
            End If
        End If

        ' SetMdeBelegart in this class returns True or throws. An unknown type therefore reaches
        ' the caller as OfficeLineException rather than as a False result.
        If Not SetMdeBelegart(mdeBelegart0,
                              True) Then
            err = True
        End If

        ' A purchase type forces capture kind Einkauf, whatever was passed in.
        ' BelegFreigabePps2Intern repeats the check on every run because SetMdeBelegart may have
        ' switched the type since.
        If (_mdeBelegart IsNot Nothing AndAlso _mdeBelegart.IstEKBeleg) = True Then
            If _erfassungsart <> Erfassungsart.Einkauf Then
                _erfassungsart = Erfassungsart.Einkauf
            End If
        End If

        Return Not err
    End Function

    ''' <summary>
    ''' Setzt das Belegart-Objekt (fehlertolerant)
    ''' </summary>
    ''' <param name="mdeBelegartNeu">Kennzeichen der neuen Belegart</param>
    ''' <returns></returns>
    ''' <remarks>(fehlertolerant) bedeutet, dass bei Problemen der Convertor-Belegart-Initialisierung, die Meldung unterdrückt wird und stattdessen False zurückgegeben wird. In diesem Fall darf die Convertor-Instanz dann nicht mehr genutzt werden. Insbesondere die Funktion NewMdeBelegConvert() muß neu aufgerufen werden.</remarks>
    Public Function SetMdeBelegart(ByVal mdeBelegartNeu As String) As Boolean
        ' Delegates with reInitBehaviourConfiguration set to True.
        Return SetMdeBelegart(mdeBelegartNeu, True)
    End Function

    ''' <summary>
    ''' An empty kennzeichen leaves the type and the follow-up list unchanged and still returns
    ''' True. Otherwise the type is loaded only when its kennzeichen differs from the current one
    ''' (or no type is loaded yet), target-type details are initialized on every call, and the
    ''' follow-up release types are looked up again. Any load failure becomes OfficeLineException
    ''' with the kennzeichen in the message.
    ''' </summary>
    Public Function SetMdeBelegart(ByVal mdeBelegartNeu As String, ByVal reInitBehaviourConfiguration As Boolean) As Boolean
        If Not Info.IsNullOrEmpty(mdeBelegartNeu) Then
            Try
                If Not String.Equals(_mdeBelegart?.Kennzeichen, mdeBelegartNeu) Then
                    _mdeBelegart = MdeBelegarten.MdeBelegArt(_man, mdeBelegartNeu)
                End If

                If _mdeBelegart.IstSollBeleg = True Then
                    _mdeBelegart.InitSollbelegDetails(_man)
                End If
            Catch ex As Exception
                Throw New OfficeLineException(String.Format(My.Resources.errMdeBelegartNotValid, mdeBelegartNeu) & " " & ex.Message)
            End Try

            If _mdeBelegart Is Nothing Then
                Throw New OfficeLineException(String.Format(My.Resources.errMdeBelegartNotValid, mdeBelegartNeu))
            End If

            ' Follow-up types are recomputed for the active type, which BelegFreigabePps2 relies
            ' on when it switches back after the follow-up runs.
            Dim mbah As New MdeBelegArtHelper()
            _folgeFreigabeMdeBelegart = mbah.GetFolgeFreigabeMdeBelegarten(_man, _mdeBelegart.Kennzeichen)
        End If

        Return True
    End Function

    Public Sub Dispose()
        ' Releases everything the converter holds: the current document and every print copy are
        ' disposed, and collections are emptied and set to Nothing. A failing print copy is
        ' skipped so the rest are still released; any other exception is rethrown. After this
        ' call, conversions that use the lot-size or batch collections fail.
        Try
            'Variablen freigeben
            _man = Nothing
            _mdeBelegart = Nothing
            _message = Nothing
            If Me.MdeBeleg IsNot Nothing Then
                Me.MdeBeleg.Dispose()
                Me.MdeBeleg = Nothing
            End If
            If _mdeProtokoll IsNot Nothing Then
                _mdeProtokoll.Clear()
                _mdeProtokoll = Nothing
            End If

            If _msgResultKreditlimit IsNot Nothing Then
                _msgResultKreditlimit.Clear()
                _msgResultKreditlimit = Nothing
            End If

            If _msgResultLiefersperre IsNot Nothing Then
                _msgResultLiefersperre.Clear()
                _msgResultLiefersperre = Nothing
            End If

            If _printMdeBelege IsNot Nothing Then
                For Each printBeleg As MdeBeleg In _printMdeBelege
                    'Mde-Beleg jetzt erst schließen (Lock freigeben)
                    Try
                        If Not printBeleg Is Nothing Then printBeleg.Dispose()
                    Catch eex As Exception
                        'kein Fehler
                    End Try
                Next
                _printMdeBelege.Clear()
                _printMdeBelege = Nothing
            End If

            If _printAbfBelege IsNot Nothing Then
                _printAbfBelege.Clear()
                _printAbfBelege = Nothing
            End If

            If _mdeConfiguration IsNot Nothing Then
                _mdeConfiguration.Dispose()
                _mdeConfiguration = Nothing
            End If

            If _sollchargenBestandVerwendet IsNot Nothing Then
                _sollchargenBestandVerwendet.Clear()
                _sollchargenBestandVerwendet = Nothing
            End If
            If _mdeSollbelegeChargen IsNot Nothing Then
                _mdeSollbelegeChargen.Clear()
                _mdeSollbelegeChargen = Nothing
            End If
            If _mdeLosgroessenSplit IsNot Nothing Then
                _mdeLosgroessenSplit.Clear()
                _mdeLosgroessenSplit = Nothing
            End If
            _toleranzEngine?.Dispose()
            _toleranzEngine = Nothing
            _freigabeEinstellungenPosition = Nothing
            _lagerplatzCache?.Dispose()
            _artikelHelperOlCollection?.Clear()
            _artikelHelperOlCollection = Nothing

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Löscht die für die angegebene FA-Positionen vorhandenen Sollbelege. Die Sollbelege müssen im 
    ''' Status 'Unbearbeitet/Angelegt' sein. Was bearbeitet/in Bearbeitung/verarbeitet ist, wird also
    ''' bereits nicht mehr akzeptiert.
    ''' </summary>
    ''' <param name="referenzBelId">FA-Belid</param>
    ''' <param name="freigabeModePps">PPS-Freigabemodus</param>
    ''' <param name="statusAll">Neben Status 'Unbearbeitet/Angelegt' können auch gleich die bereits
    ''' verarbeiteten, bearbeiteten Belege entfernt werden.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BelegFreigabePpsDelete(ByVal referenzBelId As Integer, ByVal freigabeModePps As MdeEnum.MDE_BELEGFREIGABE_PPS_MODES, ByVal statusAll As Boolean) As Boolean
        ' Deletes the target documents of FA referenzBelId in two statements built from one
        ' condition. First a SELECT 1 under ReadUncommitted must find at least one matching row,
        ' otherwise the method fails with 'MDE-Beleg nicht vorhanden'; then the DELETE runs. Every
        ' failure, including the mode check, is logged to Errors and reported as False.
        Dim sbsSbRestDelete As New System.Text.StringBuilder()
        Try
            ' MODE_OHNE names no set of MDE types and is rejected before any SQL is built.
            If freigabeModePps = MdeEnum.MDE_BELEGFREIGABE_PPS_MODES.MDE_BELEGFREIGABE_PPS_MODE_OHNE Then
                Throw New Renlarex.OfficeLine.Shared.OfficeLineException(25020, "falscher Freigabe-Modus")
            End If

            '1. Einschränkung auf die MDE-Belegarten des Freigabe-Modus
            Dim sbMdeBelegart As New System.Text.StringBuilder
            ' PPS_ALLE adds no type restriction. Every other mode limits the deletion to the type
            ' clause that GetMdeBelegartenClausePps returns for it.
            If Not freigabeModePps = MdeEnum.MDE_BELEGFREIGABE_PPS_MODES.MDE_BELEGFREIGABE_PPS_MODE_PPS_ALLE Then
                Dim sMdeBelegartCaluse As String = MdeBasicFunctions.GetMdeBelegartenClausePps(freigabeModePps)

                sbMdeBelegart.Append(sMdeBelegartCaluse)
            End If

            '2. Bestimme, weche Sollbelege zu löschen sind
            Dim sbWhere As New System.Text.StringBuilder

            ' Candidates are target documents of this tenant. Without statusAll, documents that
            ' someone holds open (InBearbeitung set), has edited or has processed are left in
            ' place.
            sbWhere.Append("(abaMdeBelege.Mandant = @Mandant)")
            sbWhere.Append("  AND (abaMdeBelege.IstSollbeleg = -1)")

            If Not statusAll Then
                'Nur Sollbelege im Status unbearbeitet/angelegt löschen. Was bereits bearbeitet, verarbeitet wurde entsteht nicht erneut 
                sbWhere.Append("  AND ((abaMdeBelege.InBearbeitung IS NULL) OR (abaMdeBelege.InBearbeitung = ''))")
                sbWhere.Append("  AND (abaMdeBelege.IstBearbeitet = 0)")
                sbWhere.Append("  AND (abaMdeBelege.IstVerarbeitet = 0)")
            End If

            If sbMdeBelegart.ToString.Length > 0 Then
                sbWhere.AppendFormat(" AND ({0})", sbMdeBelegart)
            End If

            Dim sbSBKopfWhere As New System.Text.StringBuilder
            Dim sbSBPosWhere As New System.Text.StringBuilder

            ' Head match: the document itself refers to the FA. Position match: an EXISTS over
            ' abaMdeBelegePositionenReferenz, joined on Mandant, MachineID, SessionID and
            ' MdeBelID, finds any position reference to the FA. The two are ORed below, so
            ' collective documents that reach the FA only through positions are found too.
            sbSBKopfWhere.Append("(abaMdeBelege.ReferenzTyp = @ReferenzTyp) AND (abaMdeBelege.ReferenzBelID = @ReferenzBelID)")

            sbSBPosWhere.Append(" EXISTS(")
            sbSBPosWhere.Append(" SELECT 1 FROM abaMdeBelegePositionenReferenz")
            sbSBPosWhere.Append(" WHERE (abaMdeBelegePositionenReferenz.Mandant = abaMdeBelege.Mandant) And (abaMdeBelegePositionenReferenz.MachineID = abaMdeBelege.MachineID) And (abaMdeBelegePositionenReferenz.SessionID = abaMdeBelege.SessionID) And (abaMdeBelegePositionenReferenz.MdeBelID = abaMdeBelege.MdeBelID)")
            sbSBPosWhere.Append(" AND ((abaMdeBelegePositionenReferenz.ReferenzTyp = @ReferenzTyp) AND (abaMdeBelegePositionenReferenz.ReferenzBelID = @ReferenzBelID))")
            sbSBPosWhere.Append(" )")

            '2.1 Sicherstellen, dass auch mal was gelöscht werden könnte
            sbsSbRestDelete.Append("SELECT 1 FROM abaMdeBelege WITH(ReadUncommitted)")
            sbsSbRestDelete.AppendFormat(" WHERE {0}", sbWhere.ToString)
            sbsSbRestDelete.AppendFormat(" AND (({0}) OR ({1}))", sbSBKopfWhere.ToString, sbSBPosWhere.ToString)

            ' Tenant, reference type 'FA' and FA id are bound as parameters; the type clause is
            ' inserted into the statement as text.
            Dim sqlCmd3 As IGenericCommand = _man.MainDevice.GenericConnection.CreateSqlStringCommand(sbsSbRestDelete.ToString, True)
            sqlCmd3.AppendInParameter("Mandant", GetType(Short), _man.Id)
            sqlCmd3.AppendInParameter("ReferenzTyp", GetType(String), "FA")
            sqlCmd3.AppendInParameter("ReferenzBelID", GetType(Integer), referenzBelId)

            ' An empty result throws 25020 inside the Try, so the caller only sees False and the
            ' message in Errors.
            Using sbRestReader As IGenericReader = _man.MainDevice.GenericConnection.ExecuteReader(sqlCmd3.DynamicSql)
                If Not sbRestReader.HasRows Then
                    sbRestReader.Close()
                    Throw New Renlarex.OfficeLine.Shared.OfficeLineException(25020, "MDE-Beleg nicht vorhanden")
                End If
            End Using

            '2.2 Dann löschen
            sbWhere = New System.Text.StringBuilder
            sbWhere.Append("(abaMdeBelege.Mandant = @Mandant)")
            sbWhere.Append("  AND (abaMdeBelege.IstSollbeleg = -1)")

            If Not statusAll Then
                sbWhere.Append("  AND ((abaMdeBelege.InBearbeitung IS NULL) OR (abaMdeBelege.InBearbeitung = ''))")
                sbWhere.Append("  AND (abaMdeBelege.IstBearbeitet = 0)")
                sbWhere.Append("  AND (abaMdeBelege.IstVerarbeitet = 0)")
            End If

            If sbMdeBelegart.ToString.Length > 0 Then
                sbWhere.AppendFormat(" AND ({0})", sbMdeBelegart)
            End If

            '3. Kopf- und Posittionsreferenzen löschen.
            sbsSbRestDelete = New System.Text.StringBuilder
            sbsSbRestDelete.Append("DELETE FROM abaMdeBelege")
            sbsSbRestDelete.AppendFormat(" WHERE {0}", sbWhere.ToString)
            sbsSbRestDelete.AppendFormat(" AND (({0}) OR ({1}))", sbSBKopfWhere.ToString, sbSBPosWhere.ToString)

            Dim sqlCmd As IGenericCommand = _man.MainDevice.GenericConnection.CreateSqlStringCommand(sbsSbRestDelete.ToString, True)
            sqlCmd.AppendInParameter("Mandant", GetType(Short), _man.Id)
            sqlCmd.AppendInParameter("ReferenzTyp", GetType(String), "FA")
            sqlCmd.AppendInParameter("ReferenzBelID", GetType(Integer), referenzBelId)

            sqlCmd.ExecuteNonQuery()

            Return True
        Catch ex As Exception
            LogError(ex, Errors)
            Return False
        End Try
    End Function

    Public Function BelegFreigabePpsDelete(ByVal referenzBelId As Integer, ByVal mdeBelegkennzeichen As String, ByVal statusAll As Boolean) As Boolean
        Try
            ' Variant keyed by a single MDE type kennzeichen instead of a release mode. The
            ' kennzeichen is quoted into the statement text through SqlStrings.ToSqlString, and a
            ' RowExists lookup on abaMdeBelegen must find a row first; otherwise 25020
            ' 'MDE-Sollbeleg nicht vorhanden' is logged and False returned. Only the head column
            ' ReferenzBelID is compared, so position references are not consulted here.
            If String.IsNullOrEmpty(mdeBelegkennzeichen) Then
                Throw New ArgumentNullException("mdeBelegkennzeichen")
            End If

            Dim sb As New System.Text.StringBuilder
            sb.AppendFormat("MdeBelegkennzeichen = {0}", SqlStrings.ToSqlString(mdeBelegkennzeichen))

            Dim sbSql As New System.Text.StringBuilder
            sbSql.AppendFormat("(Mandant = {0})", _man.Id)
            sbSql.AppendFormat("  AND (ReferenzBelID = {0})", referenzBelId)
            sbSql.Append("  AND (IstSollbeleg = -1)")
            If Not statusAll Then
                'Nur Sollbelege löschen, die noch nicht bearbeitet sind. Was bereits bearbeitet, verarbeitet wurde entsteht nicht erneut 
                sbSql.Append("  AND ((InBearbeitung IS NULL) OR (InBearbeitung = ''))")
                sbSql.Append("  AND (IstBearbeitet = 0)")
                sbSql.Append("  AND (IstVerarbeitet = 0)")
            End If

            If sb.ToString.Length > 0 Then
                sbSql.AppendFormat(" AND {0}", sb)
            End If

            If _man.MainDevice.GenericConnection _
                .Lookup.RowExists("MdeBelID", "abaMdeBelege", sbSql.ToString) = False Then

                Throw New OfficeLineException(25020, "MDE-Sollbeleg nicht vorhanden")
            End If

            '2. Löschen
            sbSql = New System.Text.StringBuilder
            sbSql.Append("DELETE FROM abaMdeBelege")
            sbSql.Append(" WHERE Mandant = @Mandant")
            sbSql.Append("  AND ReferenzBelID = @ReferenzBelID")
            sbSql.Append("  AND IstSollbeleg = -1")
            If sb.ToString.Length > 0 Then
                sbSql.AppendFormat(" AND {0}", sb)
            End If

            Dim sqlCmd As IGenericCommand = _man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString, True)
            sqlCmd.AppendInParameter("Mandant", GetType(Short), _man.Id)
            sqlCmd.AppendInParameter("ReferenzBelID", GetType(Integer), referenzBelId)

            sqlCmd.ExecuteNonQuery()

            Return True
        Catch ex As Exception
            LogError(ex, Errors)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Freigabe für mehrere Fertigungsaufträge inklusive der Folgefreigaben der MDE-Belegart.
    ''' </summary>
    ''' <param name="belIdList">Durch Komma separierte Fertigungsauftrags-IDs.</param>
    ''' <param name="freigabeModus">PPS-Freigabemodus</param>
    ''' <param name="posMode"></param>
    ''' <param name="posIdList"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BelegFreigabePps2(ByVal belIdList As String,
                                      ByVal freigabeModus As MdeEnum.MDE_BELEGFREIGABE_PPS_MODES, ByVal posMode As MdeEnum.MDE_BELEGFREIGABE_POS_MODES,
                                      ByVal posIdList As String, ByVal allBelege As Boolean, ByVal mdeUser4Beleg As String) As Boolean


        ' Runs the release for the active type first; a failure there ends the method before any
        ' follow-up type is touched.
        If Not BelegFreigabePps2Intern(belIdList, freigabeModus, posMode, posIdList, allBelege, mdeUser4Beleg) Then
            Return False
        End If

        ' Type and document of the first run are kept so they can be restored after the follow-up
        ' runs.
        Dim currentMdeBelegart As MdeBelegart = Me.MdeBelegart
        Dim currentMdeBeleg As MdeBeleg = Me.MdeBeleg

        If Not Me.FolgeFreigabeMdeBelegart.Any() Then
            Return True
        End If

        ' For Each evaluates FolgeFreigabeMdeBelegart.Values once, so SetMdeBelegart assigning a
        ' new dictionary to the field inside the loop does not change the sequence walked here.
        For Each folgeBelegart In Me.FolgeFreigabeMdeBelegart.Values
            If Not String.Equals(Me.MdeBelegart?.Kennzeichen, folgeBelegart.Kennzeichen) Then
                SetMdeBelegart(folgeBelegart.Kennzeichen, False)

                If Not String.Equals(Me.MdeBeleg?.MdeBelegKennzeichen, Me.MdeBelegart.Kennzeichen) Then
                    Me.MdeBeleg.MdeBelegKennzeichen = Me.MdeBelegart.Kennzeichen
                End If
            End If

            ' Clearing the document makes ConvertPpsBeleg2MdeBelegKopf create a fresh head for the
            ' follow-up type, even in collective mode, where it would otherwise keep adding to the
            ' existing head.
            Me.MdeBeleg = Nothing

            LoggerNLog.Info($"Freigabe (BelegFreigabe) Folgefreigabe {Me.MdeBelegart.Kennzeichen}")

            If Not BelegFreigabePps2Intern(belIdList, freigabeModus, posMode, posIdList, allBelege, mdeUser4Beleg) Then
                Return False
            End If
        Next

        ' After all follow-ups the original type is made active again, which also recomputes its
        ' follow-up list, and the document of the first run becomes current again.
        If Not String.Equals(Me.MdeBelegart?.Kennzeichen, currentMdeBelegart.Kennzeichen) Then
            SetMdeBelegart(currentMdeBelegart.Kennzeichen, False)
        End If

        Me.MdeBeleg = currentMdeBeleg

        LoggerNLog.Info("Freigabe (BelegFreigabe) Ende")

        Return True
    End Function
    Public Function BelegFreigabePps2Intern(ByVal belIdList As String,
                                      ByVal freigabeModus As MdeEnum.MDE_BELEGFREIGABE_PPS_MODES, ByVal posMode As MdeEnum.MDE_BELEGFREIGABE_POS_MODES,
                                      ByVal posIdList As String, ByVal allBelege As Boolean, ByVal mdeUser4Beleg As String) As Boolean
        ' Entry point for a comma-separated FA list. It reads release mode, quantity basis and
        ' deletion setting, validates the list, and chooses between one collective document
        ' (several FAs and a collective type) and one document per FA. Each FA then goes through
        ' the per-FA overload, stopping at the first failure. Afterwards one log item for the
        ' whole list and the timestamps may be written. The Finally block saves every log item
        ' whose ID is 0, also after exceptions.
        Dim belId As Integer
        Dim multiBelege As Boolean
        Dim processSbRestliste As Boolean

        ' MODE_OHNE is rejected with ArgumentNullException naming the parameter.
        If freigabeModus = MdeEnum.MDE_BELEGFREIGABE_PPS_MODES.MDE_BELEGFREIGABE_PPS_MODE_OHNE Then
            Throw New ArgumentNullException("freigabeModus")
        End If

        Dim deffMessageOutput As String = String.Empty

        If _debugOutput Then
            Debug.Print(String.Format("Methode {0}: Freigabe für FA-Liste '{1}'; posIdList: {2}",
                                      MethodBase.GetCurrentMethod().Name, belIdList, posIdList))
        End If

        _freigabeModusPps = freigabeModus
        ' Tenant setting read by its numeric id and cast to the quantity-basis enum; it applies to
        ' every FA of this run.
        _verwendungMengePps = CType(ConversionHelper.ToInt16(_man.PropertyManager.GetValue(250200479)), MdeEnum.MDE_BELEGFREIGABE_PPS_VERWENDUNG_MENGE)

        Try
            Dim breakBelegvearbeitung As Boolean = False
            Dim doErrorProtocol As Boolean = False

            Errors.Clear()

            SetTimestamp(Me, MdeEnum.MDE_TIMESTAMP.MDE_TIMESTAMP_START)

            'Sbrestliste nach Belegfreigabe löschen (Einkauf | Verkauf)
            Dim deleteBelege = MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE.MDE_BELEGFREIGABE_DELETE_BELEGE_KEINE

            ' Only auto-release reads the deletion setting, chosen by capture kind. Other capture
            ' kinds and manual release keep KEINE.
            If _modeAutoFreigabe = MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE Then
                If _erfassungsart = Erfassungsart.Einkauf Then
                    deleteBelege = CType(ConversionHelper.ToInt32(_man.PropertyManager.GetValue(250200433)), MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE)
                ElseIf _erfassungsart = Erfassungsart.Verkauf Then
                    deleteBelege = CType(ConversionHelper.ToInt32(_man.PropertyManager.GetValue(250200436)), MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE)
                End If
            End If

            ' With auto-release and no deletion configured, log items are written per FA and for
            ' the whole list. Otherwise the list-level item is only written when something failed.
            If _modeAutoFreigabe = MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE Then
                If deleteBelege = MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE.MDE_BELEGFREIGABE_DELETE_BELEGE_KEINE Then
                    doErrorProtocol = True
                End If
            End If

            '***
            'Prüfung: Einkaufssollbeleg?
            '***
            If _mdeBelegart.IstEKBeleg = True Then
                If _erfassungsart <> Erfassungsart.Einkauf Then
                    _erfassungsart = Erfassungsart.Einkauf
                End If

                ' A purchase type turns PPS_ALLE into PPS_TO_EINKAUF. This later limits positions
                ' to active BT lines and triggers ValidateFremdFertigungsBeleg for FF orders.
                If _freigabeModusPps = MdeEnum.MDE_BELEGFREIGABE_PPS_MODES.MDE_BELEGFREIGABE_PPS_MODE_PPS_ALLE Then
                    _freigabeModusPps = MdeEnum.MDE_BELEGFREIGABE_PPS_MODES.MDE_BELEGFREIGABE_PPS_MODE_PPS_TO_EINKAUF
                End If
            End If

            Dim posCount As Integer = 0

            ' posCount is the number of list entries as Expression.Count and Expression.Parse
            ' treat them. Len guards the Nothing and empty case, which leaves 0.
            If Len(belIdList) > 0 Then
                posCount = Expression.Count(belIdList, ",")
            End If

            If posCount = 1 Then
                belId = ConversionHelper.ToInt32(Expression.Parse(belIdList, 1, ","))
            End If

            ' An empty list, or a single entry that does not parse to a non-zero id, ends the run
            ' through the Catch below before anything is written.
            If posCount = 0 Or (posCount = 1 AndAlso belId = 0) Then
                Throw New OfficeLineException(My.Resources.errNoBelegForFreigabe)
            End If

            ' A collective document only results from more than one FA combined with a collective
            ' type. Several FAs with a non-collective type still go through the loop below, but
            ' each gets its own head and is saved on its own, because isLast is True for every
            ' one.
            If posCount > 1 And _mdeBelegart.IstSammelbeleg Then
                multiBelege = True
            End If

            If Not multiBelege Then
                belId = ConversionHelper.ToInt32(Expression.Parse(belIdList, 1, ","))

                ' In list-box mode a manual release must name positions. Auto-release may pass
                ' none and then takes all positions of the FA.
                If posMode = MdeEnum.MDE_BELEGFREIGABE_POS_MODES.MDE_BELEGFREIGABE_POS_MODE_LISTBOX_ONLY Then
                    If Info.IsNullOrEmpty(posIdList) AndAlso Not _modeAutoFreigabe = MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE Then
                        Throw New OfficeLineException("Keine Positionen zur Freigabe angegeben.")
                    End If
                End If
            End If


            Dim verursacherEmpfaengerAnzahl As Integer

            ' processSbRestliste becomes the istSammelempfaenger flag of every FA. When
            ' FaGetVerursacherEmpfaengerAnzahl reports more than one recipient for the list, the
            ' head gets the collective customer or supplier account from the tenant settings.
            If multiBelege Then
                verursacherEmpfaengerAnzahl = MdeBasicFunctions.FaGetVerursacherEmpfaengerAnzahl(_man, belIdList, "VK")
                If (verursacherEmpfaengerAnzahl > 1) Then processSbRestliste = True
            End If

            ' Colours are only prepared for collective releases. InitPosFarben fails when the
            ' tenant has fewer colours than there are FAs, since each FA index takes one colour.
            If multiBelege Then
                If Not InitPosFarben(Expression.Count(belIdList, ",")) Then

                    Throw New OfficeLineException("Farbe zuweisen fehlgeschlagen.")
                End If
            End If

            ' Entries are 1-based. For FA index n, GetMdeFarbeID(n) supplies the colour, so the
            ' third FA of a coloured collective release gets colour 3.
            For fertigungsAuftragIndex As Integer = 1 To Expression.Count(belIdList, ",")
                If breakBelegvearbeitung Then
                    Exit For
                End If

                belId = ConversionHelper.ToInt32(Expression.Parse(belIdList, CShort(fertigungsAuftragIndex), ","))

                ' Colour is reset before each FA so that nothing carries over from the previous FA
                ' when colours are off.
                _posFarbeId = 0
                _posFarbeIdHex = ""

                If _positionMitFarbe Then
                    _posFarbeId = MdeBasicFunctions.GetMdeFarbeID(_man, CShort(fertigungsAuftragIndex))
                    _posFarbeIdHex = MdeBasicFunctions.GetMdeFarbeIDHex(_man, CShort(fertigungsAuftragIndex))
                End If

                ' Only the position entries of this FA are passed on; an empty result makes the
                ' conversion take all of its positions.
                Dim newPosIdList = FilterBelPosIdList(posIdList, belId)

                Dim fa As New Beleg(Me._man)
                If Not fa.Load(belId, True) Then
                    Throw New OfficeLineException(5405,
                                                  My.Resources.ErrLoadFa)
                End If

                Dim isLast As Boolean

                ' In a collective release only the last FA saves, so all earlier FAs collect into
                ' the same head. With three entries, only the third gets isLast True and saves the
                ' document holding all three.
                If multiBelege Then
                    isLast = (fertigungsAuftragIndex = Expression.Count(belIdList, ","))
                Else
                    isLast = True
                End If

                If Not BelegFreigabePps2Intern(fa,
                                               newPosIdList,
                                               isLast,
                                               multiBelege,
                                               processSbRestliste,
                                               mdeUser4Beleg, allBelege, doErrorProtocol) Then
                    ' A failed FA stops the loop at the next iteration. In per-FA mode, FAs
                    ' already saved stay saved.
                    breakBelegvearbeitung = True
                End If

            Next

            ' Errors appended by the FAs also count as a break, so the return value is False
            ' whenever Errors holds an error.
            If breakBelegvearbeitung Or Errors.NumberOfErrors > 0 Then
                If Not breakBelegvearbeitung Then breakBelegvearbeitung = True
            End If
            ' The list-level log item carries the error summary, a warning summary prefixed with
            ' 'Warnung: ', or empty text.
            If doErrorProtocol Or breakBelegvearbeitung Or Errors.NumberOfErrors > 0 Then
                SetTimestamp(Me, MdeEnum.MDE_TIMESTAMP.MDE_TIMESTAMP_PROTOKOLL_START)

                If breakBelegvearbeitung Or Errors.NumberOfErrors > 0 Then
                    deffMessageOutput = Errors.GetDescriptionSummary()
                ElseIf Errors.NumberOfWarnings > 0 Then
                    deffMessageOutput = "Warnung: " & Errors.GetDescriptionSummary()
                Else
                    deffMessageOutput = ""
                End If
                If Me.MdeBeleg IsNot Nothing Then
                    ' The first of the two counts is the number of list entries when nothing
                    ' failed and 0 otherwise; the second is the reverse. Three FAs with one
                    ' failure give 0 and 3.
                    Me.MdeProtokoll.AddItem(Me.MdeBeleg.MachineID, Me.MdeBeleg.SessionId, Me.MdeBeleg.MdeBelID,
                                            Me.MdeBeleg.MdeBelegArt, Me.MdeBeleg.MdeBelegKennzeichen,
                                            "", 0D, 0D,
                                            CInt(IIf(breakBelegvearbeitung, 0, Expression.Count(belIdList, ","))),
                                            CInt(IIf(Not breakBelegvearbeitung, 0, Expression.Count(belIdList, ","))),
                                            Me.MdeBeleg.Empfaenger, Me.MdeBeleg.Matchcode, Me.MdeBeleg.Belegjahr,
                                            Date.FromOADate(0), Me.MdeBeleg.ReferenzBelId,
                                            Me.MdeBeleg.Referenznummer, Me.MdeBeleg.Belegkennzeichen, Me.MdeBeleg.Belegart,
                                            deffMessageOutput)
                Else
                    ' Without a document, the log item is built from the type, the computer name
                    ' and a text naming automatic or manual release.
                    Dim mdeBelegkennzeichen As String = ConversionHelper.ToString(MdeBelegart?.StandardBelegartKennzeichen)
                    Dim mdeBelegbezeichnung As String = ConversionHelper.ToString(MdeBelegart?.StandardBelegartBezeichnung)

                    Me.MdeProtokoll.AddItem(SystemInfoApi.ComputerName(), 0, 0L,
                                            ConversionHelper.ToString(Me.MdeBelegart?.Bezeichnung),
                                            ConversionHelper.ToString(Me.MdeBelegart?.Kennzeichen),
                                            "", 0D, 0D,
                                            CInt(IIf(breakBelegvearbeitung, 0, Expression.Count(belIdList, ","))),
                                            CInt(IIf(Not breakBelegvearbeitung, 0, Expression.Count(belIdList, ","))),
                                            "", CStr(IIf(_modeAutoFreigabe = MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE, "Automatische Belegfreigabe", "Belegfreigabe")),
                                            CShort(0), Date.FromOADate(0), 0,
                                            "", mdeBelegkennzeichen, mdeBelegbezeichnung,
                                            deffMessageOutput)
                End If

            End If

            SetTimestamp(Me, MdeEnum.MDE_TIMESTAMP.MDE_TIMESTAMP_END)

            ' Timestamps are written even after a failed FA, as long as the protocol is enabled in
            ' the configuration.
            If FreigabeProtokollAktiv = True Then SaveTimestamps()

            If _debugOutput Then
                Debug.Print(String.Format("Methode {0}: Freigabe für FA-Liste '{1}' beendet.",
                                          MethodBase.GetCurrentMethod().Name, belIdList))
            End If

            Return Not breakBelegvearbeitung

        Catch ex As Exception
            ' The message names belId, which holds the last id parsed before the exception.
            Errors.AppendError(5405,
                               String.Format(My.Resources.errFreigabeForBelegX0FailedX1, belId, ex.Message))
            Return False
        Finally
            ' Log items with ID 0 are saved here so they persist even when an exception ended the
            ' run.
            If _mdeProtokoll IsNot Nothing Then
                If _mdeProtokoll.Any(Function(p) p.ID = 0) Then
                    Dim listToSave As List(Of MdeProtokollItem) = _mdeProtokoll.Where(Function(p) p.ID = 0).ToList()
                    listToSave.ForEach(Sub(x) x.Save())
                End If
            End If
        End Try
    End Function

    ''' <summary>
    ''' Freigabe für Fertigungsauftrag.
    ''' </summary>
    ''' <param name="fa">PPS-Fertigungsauftrag</param>
    ''' <param name="posIdListBeleg">Liste der freizugebenden FA-Positionen</param>
    ''' <param name="saveMdeBeleg">MDE-Beleg speichern (letzter Fertigungsauftrag)</param>
    ''' <param name="istSammelbeleg">Freigabe in einen Sammelbeleg</param>
    ''' <param name="istSammelempfaenger"></param>
    ''' <param name="mdeUser4Beleg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function BelegFreigabePps2Intern(ByVal fa As Beleg, ByVal posIdListBeleg As String,
                                     ByVal saveMdeBeleg As Boolean, ByVal istSammelbeleg As Boolean, ByVal istSammelempfaenger As Boolean,
                                     ByVal mdeUser4Beleg As String, ByVal allBelege As Boolean, ByVal mitProtokoll As Boolean) As Boolean
        ' Per-FA release. It refuses an FA whose selected positions, or the FA as a whole, already
        ' appear in a target document of the relevant types, and validates FF orders in purchase
        ' mode. It then converts the FA via ConvertPpsBeleg2MdeBeleg and optionally writes one log
        ' item. Any exception is logged to Errors and reported as False.
        Dim breakBelegvearbeitung As Boolean
        Dim deffMessageOutput As String = String.Empty

        If _debugOutput Then
            Debug.Print(String.Format("Methode {0}: Freigabe für FA '{1}' {2}; posIdListBeleg: {3}",
                                      MethodBase.GetCurrentMethod().Name, fa.BelegHandle, fa.Matchcode, posIdListBeleg))
        End If

        Try
            breakBelegvearbeitung = False
            Dim ignoreNullMengen As Boolean = False

            Dim errorsBelegFreigabePps As New ApplicationStateInfo

            '***
            'Sind die ausgewählten Positionen bereits in einem Sollbeleg freigegeben?
            If Len(posIdListBeleg) > 0 Then
                Dim listOfMdePosAvailable As IList(Of Integer) = New List(Of Integer)
                Dim posIdList As String = BelegfreigabeHelper.GetBelPosIdList(posIdListBeleg, ";")
                If Len(posIdList) > 0 Then
                    Dim sPositionsanzahl As Integer = Expression.Count(posIdList)
                    For sIndex As Integer = 1 To sPositionsanzahl
                        Dim mdeSelSbPosId As Integer = CInt(Expression.Parse(posIdList, CType(sIndex, Short)))
                        ' Ids of 0 or below are skipped rather than checked.
                        If mdeSelSbPosId > 0 Then
                            Dim _selectedFilters As String = ""
                            Dim _selectedMdeBelegarten As String = Me.MdeBelegart.Kennzeichen

                            'Kopfdaten
                            If Not FreigabeModusPps = MdeEnum.MDE_BELEGFREIGABE_PPS_MODES.MDE_BELEGFREIGABE_PPS_MODE_PPS_ALLE Then
                                _selectedFilters = MdeBasicFunctions.GetMdeBelegartenClausePps(FreigabeModusPps)
                                _selectedMdeBelegarten = ""
                            End If

                            If MdeBelegFreigabeDataProvider.MdeSollbelegPosExist(Me._man, "FA", 0, mdeSelSbPosId, 0, False, False, _selectedMdeBelegarten, _selectedFilters) Then
                                If Not listOfMdePosAvailable.Contains(mdeSelSbPosId) Then listOfMdePosAvailable.Add(mdeSelSbPosId)
                            End If
                        End If
                    Next

                    If listOfMdePosAvailable.Any Then
                        Throw New OfficeLineException(String.Format(My.Resources.errBelegPosBereitsFreigegeben, listOfMdePosAvailable.Count, fa.BelegHandle.ToString))
                    End If
                End If
            Else
                ' Without positions the whole FA is checked, with the same mode-dependent scope as
                ' the position check.
                If Not FreigabeModusPps = MdeEnum.MDE_BELEGFREIGABE_PPS_MODES.MDE_BELEGFREIGABE_PPS_MODE_PPS_ALLE Then
                    Dim sMdeBelegartCaluse As String = MdeBasicFunctions.GetMdeBelegartenClausePps(FreigabeModusPps)
                    Dim existsAMdeSbBeleg As Boolean = MdeBasicFunctions.MdeSollbelegExist(_man, fa.BelegHandle, "FA", True, True, "", sMdeBelegartCaluse)

                    If existsAMdeSbBeleg Then
                        Throw New OfficeLineException(String.Format(My.Resources.errBelegX0BereitsFreigegeben, fa.BelegHandle.ToString))
                    End If
                Else
                    Dim existsAMdeSbBeleg As Boolean = MdeBasicFunctions.MdeSollbelegExist(_man, fa.BelegHandle, "FA", True, True, Me.MdeBelegart.Kennzeichen, "")

                    If existsAMdeSbBeleg Then
                        Throw New OfficeLineException(String.Format(My.Resources.errBelegX0BereitsFreigegeben, fa.BelegHandle.ToString))
                    End If
                End If
            End If


            ' FF orders in purchase mode need active BT material lines and at least one
            ' external-production order. ValidateFremdFertigungsBeleg throws otherwise, which ends
            ' this FA through the Catch.
            If FreigabeModusPps = MdeEnum.MDE_BELEGFREIGABE_PPS_MODES.MDE_BELEGFREIGABE_PPS_MODE_PPS_TO_EINKAUF AndAlso fa.Fertigungsart = "FF" Then
                ValidateFremdFertigungsBeleg(fa)
            End If

            If Not breakBelegvearbeitung Then
                ' ignoreMdeBelegKopf is False, so a head is built or reused; saveMdeBeleg decides
                ' whether this FA saves the document.
                If ConvertPpsBeleg2MdeBeleg(fa, posIdListBeleg, istSammelbeleg, istSammelempfaenger, True,
                                            saveMdeBeleg, ignoreNullMengen, False, mdeUser4Beleg) = False Then
                    breakBelegvearbeitung = True
                End If
            End If

            If breakBelegvearbeitung Or errorsBelegFreigabePps.NumberOfErrors > 0 Then
                deffMessageOutput = errorsBelegFreigabePps.GetDescriptionSummary()

                Errors.AppendError(5405,
                                   String.Format(My.Resources.errFreigabeForBelegX0FailedX1, fa.BelegHandle, deffMessageOutput))
            Else
                errorsBelegFreigabePps.CopyTo(Errors)

            End If

            ' The log item refers to the document and the FA when both exist. Otherwise a
            ' placeholder item with type name and computer name is written.
            If mitProtokoll Then
                If Me.MdeBeleg IsNot Nothing And fa IsNot Nothing Then
                    Me.MdeProtokoll.AddItem(Me.MdeBeleg, "", 0D, 0D, 0, 0,
                                            fa.Belegjahr, Date.FromOADate(0), fa.BelegHandle, fa.BelegHandle.ToString, deffMessageOutput)
                Else
                    Me.MdeProtokoll.AddItem(SystemInfoApi.ComputerName(), 0, 0L,
                                            Me.MdeBelegart.Bezeichnung,
                                            Me.MdeBelegart.Kennzeichen, "", 0D, 0D,
                                            0, 0, "",
                                            CStr(IIf(_modeAutoFreigabe = MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE, "Automatische Belegfreigabe", "Belegfreigabe")),
                                            CShort(0), Date.FromOADate(0), 0, "",
                                            "", "",
                                            deffMessageOutput)
                End If
            End If

            ' The local error list is cleared before returning; results reach the caller through
            ' Errors.
            errorsBelegFreigabePps.Clear()
            Return Not breakBelegvearbeitung

        Catch ex As Exception
            LogError(ex, Errors)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Liefert einen minimalen ArtikelHelper für den Artikel.
    ''' Beispiel der Verwendung: ermitteln der Dezimalstellen für Import-Umrechnung von Fremdwert-Mengen 
    ''' </summary>
    ''' <param name="artikelnummer"></param>
    ''' <param name="auspraegungId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetArtikelHelperOl(ByVal artikelnummer As String, ByVal auspraegungId As Integer) As ArtikelHelperOL
        ' Lookup by the key 'artikelnummer:auspraegungId'. A helper is created once per key and
        ' kept even when it reports errors, so every later call for that key also returns Nothing
        ' without loading again. For example, ('A-100', 0) uses 'A-100:0'. This key is not
        ' upper-cased, unlike GetArtikelVarianteKey.
        If _artikelHelperOlCollection Is Nothing Then _artikelHelperOlCollection = New Dictionary(Of String, ArtikelHelperOL)
        Try
            Dim key As String = $"{artikelnummer}:{auspraegungId}"
            Dim artikelHelper As ArtikelHelperOL

            If _artikelHelperOlCollection.ContainsKey(key) Then
                artikelHelper = _artikelHelperOlCollection(key)
            Else
                artikelHelper = New ArtikelHelperOL(_man, artikelnummer, auspraegungId, Nothing)
                _artikelHelperOlCollection.Add(key, artikelHelper)
            End If

            If artikelHelper Is Nothing OrElse (artikelHelper.Errors.Any) Then Return Nothing
            Return artikelHelper

        Catch ex As Exception
            Throw
        End Try
    End Function


#End Region

#Region "Diverse Private Methoden"

    Private Sub InitializeObjects()

        ' Called from the constructor only. Dispose sets these to Nothing, and nothing here
        ' recreates them.
        _msgResultKreditlimit = New Dictionary(Of String, Short)
        _msgResultLiefersperre = New Dictionary(Of String, Short)
        _printMdeBelege = New MdeBelege
        _printAbfBelege = New AbfBelege

        _positionMitFarbe = False
        _posFarbeId = 0
        _posFarbeIdHex = ""

        _sollchargenBestandVerwendet = New Dictionary(Of String, MengePositionItemCollection)
        _mdeSollbelegeChargen = New Dictionary(Of String, MengePositionItemCollection)
        _mdeLosgroessenSplit = New List(Of MdeLosgroessenSplit)

    End Sub

#End Region

#Region "Pps/Fremdfertigung Privat"


#Region "Belegfreigabe für Fremdfertigung PPS"

    ''' <summary>
    ''' Takes the packing-unit flag from the FA line's user property USER_IstPackstueck and decides
    ''' by the line's resource article.
    ''' </summary>
    Private Function IsStuecklistenFreigabeRequired(ByVal faPos As BelegPosition, ByVal ebene As Integer) As Boolean
        'Hier gelten die Stücklistenmodi der aktuellen MDE-Belegart
        Dim pckStck As Boolean = ConversionHelper.ToBoolean(faPos.UserDefinedProperty("USER_IstPackstueck"))

        Return IsStuecklistenFreigabeRequired(faPos.RessourceNummer, pckStck, ebene)
    End Function

    ''' <summary>
    ''' Decides whether material positions may be released under an article, starting from True.
    ''' Production articles follow the type's StuecklistenModusRL. Other articles follow the mode
    ''' for their stored parts-list type: PSL for pseudo, HSL for main assembly. Any other type
    ''' gives False. Within each mode, KeineStueckliste refuses, Packstueck needs a packing unit and
    ''' OhneUnterbaugruppen refuses levels above 1, so a production article under
    ''' OhneUnterbaugruppen at level 0 yields True.
    ''' </summary>
    Private Function IsStuecklistenFreigabeRequired(ByVal artikel As String, ByVal istPackstueck As Boolean, ByVal ebene As Integer) As Boolean
        Dim result As Boolean = True

        Dim sbSql As New System.Text.StringBuilder
        sbSql.AppendFormat("Mandant = {0} AND Artikelnummer = {1}", _man.Id, SqlStrings.ToSqlString(artikel))

        ' Both lookups use the same article filter and fall back to 0 and False when no row
        ' matches.
        Dim stuecklistenTyp As Stuecklistentyp = CType(_man.MainDevice.GenericConnection.Lookup.GetInt16("Stuecklistentyp", "ELBELORArtikel", sbSql.ToString, CShort(0)), Stuecklistentyp)
        Dim istFertigungsartikel As Boolean = _man.MainDevice.GenericConnection.Lookup.GetBoolean("IstFertigungsartikel", "ELBELORArtikel", sbSql.ToString, False)

        If istFertigungsartikel Then
            Select Case Me.MdeBelegart.StuecklistenModusRL
                Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModeKeineStueckliste
                    result = False

                Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModePackstueck
                    'wenn kein Packstück => keine Materialpositionen freigeben
                    If istPackstueck Then
                        'result = True (kein Verbot / bleibt bei der Vorgabe True)
                    Else
                        result = False
                    End If

                Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModeOhneUnterbaugruppen
                    'Nur Ebene 1 ist ok
                    If ebene > 1 Then
                        result = False
                    End If

            End Select
        Else
            Select Case stuecklistenTyp
                Case Stuecklistentyp.keine
                    result = False

                Case Stuecklistentyp.pseudo
                    Select Case Me.MdeBelegart.StuecklistenModusPSL
                        Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModeKeineStueckliste
                            result = False

                        Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModePackstueck
                            'wenn kein Packstück => keine Materialpositionen freigeben
                            If istPackstueck Then
                                'result = True (kein Verbot / bleibt bei der Vorgabe True)
                            Else
                                result = False
                            End If

                        Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModeOhneUnterbaugruppen
                            'Nur Ebene 1 ist ok
                            If ebene > 1 Then
                                result = False
                            End If
                    End Select

                Case Stuecklistentyp.hauptbaugruppe
                    Select Case Me.MdeBelegart.StuecklistenModusHSL
                        Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModeKeineStueckliste
                            result = False

                        ' For main assemblies the packing-unit state is looked up from the article
                        ' itself; the istPackstueck argument is not consulted in this branch.
                        Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModePackstueck
                            'wenn kein Packstück => keine Materialpositionen freigeben
                            If MdeBasicFunctions.ArtikelIstPackstueck(_man, artikel) Then
                                'result = True (kein Verbot / bleibt bei der Vorgabe True)
                            Else
                                result = False
                            End If

                        Case MdeEnum.MdeStuecklistenModes.MdeStuecklistenModeOhneUnterbaugruppen
                            'Nur Ebene 1 ist ok
                            If ebene > 1 Then
                                result = False
                            End If
                    End Select
                Case Else
                    result = False

            End Select
        End If

        Return result
    End Function

    Private Function CreateMdeReferenznummerPps(ByVal fa As Beleg) As String
        ' Joins FA handle and matchcode with '; ', uses the handle alone when Info.IsNullOrEmpty
        ' treats both as empty, and cuts the result to 20 characters. Handle 12345 with matchcode
        ' 'Gehäuse Serie A' gives '12345; Gehäuse Serie' (7 plus 13 characters).
        Dim sRef As String = ""
        Dim sValue As String

        'Fertigungsauftrag-Id
        If Not Info.IsNullOrEmpty(fa.BelegHandle) Then
            sValue = fa.BelegHandle.ToString()
            If Info.IsNullOrEmpty(sRef) Then
                sRef = sValue
            Else
                sRef = sRef & "; " & sValue
            End If
        End If

        'Fertigungsauftrag-Matchcode
        If Not Info.IsNullOrEmpty(fa.Matchcode) Then
            sValue = fa.Matchcode
            If Info.IsNullOrEmpty(sRef) Then
                sRef = sValue
            Else
                sRef = sRef & "; " & sValue
            End If
        End If

        'FA-Handle wenn weder Matchcode noch Id
        If Info.IsNullOrEmpty(sRef) Then
            sValue = fa.BelegHandle.ToString()

            If Info.IsNullOrEmpty(sRef) Then
                sRef = sValue
            Else
                sRef = sRef & "; " & sValue
            End If
        End If

        'Referenznummer auf 20 Zeichen begrenzen
        sRef = Left(sRef, 20)

        Return sRef
    End Function

    Friend Function ConvertPpsBeleg2MdeBeleg(ByVal fa As Beleg, ByVal posIdList As String,
                                         ByVal istSammelbeleg As Boolean, ByVal istSammelempfaenger As Boolean,
                                         ByVal keepMdeBeleg As Boolean, ByVal saveMdeBeleg As Boolean,
                                         ByVal ignoreNullMengen As Boolean, ByVal ignoreMdeBelegKopf As Boolean,
                                         Optional ByVal mdeUser4Beleg As String = "") As Boolean
        ' Core conversion of one FA into the current target document. The head must exist before
        ' positions are added, and lot-size splits are recorded before positions so that saving
        ' can split them. Positions are only added when the parts-list rules permit. On save, an
        ' all-zero document is deleted and rejected; otherwise split documents are appended, and
        ' each document is cleaned, saved and copied for printing. Exceptions are logged to Errors
        ' and reported as False; StatusReset fires in every case.
        If fa Is Nothing Then
            Throw New ArgumentNullException("fa")
        End If
        If Me.MdeBelegart Is Nothing Then
            Throw New OfficeLineException("MDE-Belegart ist nicht initialisiert")
        End If

        If _debugOutput Then
            Debug.Print(String.Format("Methode {0}: Freigabe für FA '{1}' {2}; posIdList: {3}",
                                      MethodBase.GetCurrentMethod().Name, fa.BelegHandle, fa.Matchcode, posIdList))
        End If

        Dim useSollChargen As Boolean

        Dim autoChargeSelect = False
        Dim processSbRestliste As Boolean = False
        Dim packstuecksArtikel As Boolean = False


        Try
            Dim mdePosResult As MdeBelegPosition = Nothing

            ' ignoreMdeBelegKopf lets a caller add positions to a head built elsewhere; the
            ' release path always passes False.
            If ignoreMdeBelegKopf = False Then
                ConvertPpsBeleg2MdeBelegKopf(fa, istSammelbeleg, istSammelempfaenger, mdeUser4Beleg)
            End If

            ' Reserved batches are copied to references only when the type has a SollChargenModus
            ' above 0.
            useSollChargen = (Me.MdeBelegart.SollChargenModus > 0)

            ' Level 0 is passed, so OhneUnterbaugruppen never blocks here. Only KeineStueckliste,
            ' a missing packing unit in Packstueck mode, or an unsuitable parts-list type stop
            ' material positions.
            If IsStuecklistenFreigabeRequired(fa.Artikelnummer, MdeBasicFunctions.ArtikelIstPackstueck(_man, fa.Artikelnummer), 0) Then
                packstuecksArtikel = True
            End If

            ' Tenant setting read by numeric id. Its BEI_FREIGABE value sets processSbRestliste,
            ' which switches autoChargeSelect off a few lines below.
            Dim modeMaterialfreigabe As MdeEnum.MDE_FREIGABE_STUECKLISTEN_AUFLOESEN_MODES = CType(ConversionHelper.ToInt32(_man.PropertyManager.GetValue(250200460)), MdeEnum.MDE_FREIGABE_STUECKLISTEN_AUFLOESEN_MODES)

            If modeMaterialfreigabe = MdeEnum.MDE_FREIGABE_STUECKLISTEN_AUFLOESEN_MODES.MDE_FREIGABE_STUECKLISTEN_AUFLOESEN_MODE_BEI_FREIGABE Then
                processSbRestliste = True
            End If

            ' MaterialHerkunftFreigabeBeleg adds a position for the produced article itself,
            ' unless the setting above switched it off.
            If Me.MdeBelegart.OnlineProduktionModus = MdeEnum.MdeOnlineProduktionModus.MaterialHerkunftFreigabeBeleg Then
                autoChargeSelect = True
            End If

            'must be the last mechanism to be active
            If processSbRestliste Then autoChargeSelect = False

            ' Lot-size handling records each FA at most once, and only when its remaining quantity
            ' exceeds the lot size. Fertigungsmenge 250, IstMenge 0 and a maximum lot size of 100
            ' record a split (250, 100). A lot size of 0, or a remaining quantity of 80, records
            ' nothing.
            If Not Me.MdeBelegart.LosgroesseModus = MdeEnum.MdeLosgroesseModus.KeineLosgroesse Then

                If Not MdeLosgroessenSplit.FaMitLosgroessenSplit(fa.BelegHandle, _mdeLosgroessenSplit) Then
                    Dim losgroesse As Decimal
                    If Me.MdeBelegart.LosgroesseModus = MdeEnum.MdeLosgroesseModus.MinimaleLosgroesse Then
                        losgroesse = MdeBelegConverterDataProvider.LookupArtikelMinimaleLosgroesse(_man, fa.Artikelnummer)
                    Else
                        losgroesse = MdeBelegConverterDataProvider.LookupArtikelMaximaleLosgroesse(_man, fa.Artikelnummer)
                    End If

                    If losgroesse <> 0 Then
                        Dim artikelMenge As Decimal = 0
                        If _verwendungMengePps = MdeEnum.MDE_BELEGFREIGABE_PPS_VERWENDUNG_MENGE.Fertigungsmenge Then
                            artikelMenge = fa.Fertigungsmenge - fa.IstMenge
                        ElseIf _verwendungMengePps = MdeEnum.MDE_BELEGFREIGABE_PPS_VERWENDUNG_MENGE.Sollmenge Then
                            artikelMenge = fa.Sollmenge - fa.IstMenge
                        End If

                        ' Both values are converted with the same factor so the comparison stays
                        ' in one unit; factors 0 and 1 leave them unchanged.
                        Dim uFaktorLME As Decimal = MdeBelegConverterDataProvider.LookupArtikelUmrechnungsFaktorLagermengeneinheit(_man, fa.Artikelnummer)
                        If uFaktorLME <> 0 AndAlso uFaktorLME <> 1 Then
                            'Umrechnung der Artikelmenge von Basis- auf Lagermengeneinheit
                            artikelMenge = ArtikelMengen.Transform(artikelMenge, uFaktorLME, True, 4, 0)

                            'Umrechnung der Losgröße von Basis- auf Lagermengeneinheit
                            losgroesse = ArtikelMengen.Transform(losgroesse, uFaktorLME, True, 4, 0)
                        End If

                        If artikelMenge > losgroesse Then
                            _mdeLosgroessenSplit.Add(New MdeLosgroessenSplit(fa.BelegHandle, artikelMenge, losgroesse))

                            If _debugOutput Then
                                Debug.Print(String.Format("Methode {0}: Losgroessen-Split für FA '{1}': Sollmenge={2}; Losgroesse={3}; Verursacher-FA=0",
                                                          MethodBase.GetCurrentMethod().Name, fa.BelegHandle, artikelMenge, losgroesse))
                            End If
                        End If
                    End If
                End If

            End If

            If autoChargeSelect Then
                ' The produced-article position takes the full Fertigungsmenge, without
                ' subtracting IstMenge. It is converted to the stock unit with the helper's base
                ' decimals and has no FA position id.
                Dim artikelHelper As ArtikelHelperOL = GetArtikelHelperOl(fa.Artikelnummer, fa.AuspraegungsHandle)
                Dim fertigungsMengeBasis As Decimal = fa.Fertigungsmenge
                Dim fertigungsMengeLME As Decimal = ArtikelMengen.Transform(fertigungsMengeBasis, artikelHelper.UmrechnungsfaktorLME, True, artikelHelper.DezimalstellenBasis, 0)

                If ConvertPpsBelegKopf2MdeBelegPos(fa, Nothing, Nothing, fertigungsMengeLME, 0, Nothing, mdePosResult) = False Then
                    Throw New OfficeLineException(My.Resources.BelegfreigabeAbgebrochen)
                End If
            End If

            ' Under KeineStueckliste no material positions are inserted. A warning goes to the
            ' document and to Errors when positions were selected, or when neither the
            ' produced-article position nor a packing-unit release gives the document content.
            ' packstuecksArtikel is then cleared so the insertion block is skipped.
            If Me.MdeBelegart.StuecklistenModusRL = MdeEnum.MdeStuecklistenModes.MdeStuecklistenModeKeineStueckliste Then
                If Len(posIdList) > 0 Then
                    Dim Err_keine_Materialpositionen_eingefuegt__da_der_Stuecklistenmodus_keine_Stuecklisten_zulaesst As String = My.Resources.Err_keine_Materialpositionen_eingefuegt__da_der_Stuecklistenmodus_keine_Stuecklisten_zulaesst
                    Me.MdeBeleg.Errors.AppendWarning(5405, Err_keine_Materialpositionen_eingefuegt__da_der_Stuecklistenmodus_keine_Stuecklisten_zulaesst)
                    Errors.AppendWarning(5405, Err_keine_Materialpositionen_eingefuegt__da_der_Stuecklistenmodus_keine_Stuecklisten_zulaesst)
                ElseIf Not autoChargeSelect And Not packstuecksArtikel Then
                    Dim Err_keine_Materialpositionen_eingefuegt__da_der_Stuecklistenmodus_keine_Stuecklisten_zulaesst As String = My.Resources.Err_keine_Materialpositionen_eingefuegt__da_der_Stuecklistenmodus_keine_Stuecklisten_zulaesst
                    Me.MdeBeleg.Errors.AppendWarning(5405, Err_keine_Materialpositionen_eingefuegt__da_der_Stuecklistenmodus_keine_Stuecklisten_zulaesst)
                    Errors.AppendWarning(5405, Err_keine_Materialpositionen_eingefuegt__da_der_Stuecklistenmodus_keine_Stuecklisten_zulaesst)
                End If
                If packstuecksArtikel Then
                    packstuecksArtikel = False
                End If
            End If

            If packstuecksArtikel Then
                RaiseEvent StatusSet(Me, New TaskStatusSetEventArgs(My.Resources.StatusPositionenWerdenEingfuegt))

                ' Two list formats are handled. The legacy format is 'belId::belPosId' entries
                ' separated by commas, with the quantity taken from the FA. The other is
                ' ';'-separated parameter entries with BelPosID, Menge and AutoMenge, where
                ' AutoMenge makes Menge replace the computed remaining quantity.
                If Len(posIdList) > 0 Then

                    Dim faPositionsanzahl As Integer

                    If InStr(1, posIdList, "::") > 0 Then
                        faPositionsanzahl = Expression.Count(posIdList, ",")
                    Else
                        faPositionsanzahl = Expression.Count(posIdList, ";")
                    End If

                    For particularFaPosCounter As Integer = 1 To faPositionsanzahl
                        Dim belPosId As Integer
                        Dim posMenge As Decimal = 0
                        Dim posMengeAuto As Boolean

                        If InStr(1, posIdList, "::") > 0 Then
                            'Legacy-MDE-Beleg
                            Dim sRowItem As String = Expression.Parse(posIdList, CType(particularFaPosCounter, Short), ",")
                            ' The legacy entry '100::7' yields belPosId 7 from the text after
                            ' '::'; the quantity is then computed from the FA line.
                            belPosId = ConversionHelper.ToInt32(Mid(sRowItem, InStr(1, sRowItem, "::") + 2))
                            posMenge = 0
                            posMengeAuto = False
                        Else
                            'eigentliche FA-BelPos
                            Dim sRowItem As String = Expression.Parse(posIdList, CType(particularFaPosCounter, Short))
                            sRowItem = StringHelper.ReplaceString(sRowItem, ";", ",")

                            belPosId = ConversionHelper.ToInt32(Expression.GetParameter(sRowItem, "BelPosID", "0"))
                            ' An unparsable Menge counts as 0.
                            If Not Decimal.TryParse(Expression.GetParameter(sRowItem, "Menge", "0"), posMenge) Then
                                posMenge = 0
                            End If

                            posMengeAuto = ConversionHelper.ToBoolean(Expression.GetParameter(sRowItem, "AutoMenge", "0"))
                        End If

                        ' Ids that are not positions of this FA are skipped without a message.
                        Dim faBelegPosition = fa.Positionen.FirstOrDefault(Function(p) p.BelegPositionsHandle = belPosId)

                        If faBelegPosition IsNot Nothing Then
                            ConvertPpsBelegPos2MdeBelegPosNeuMain(fa, faBelegPosition, mdePosResult,
                                                                  useSollChargen, posMengeAuto, posMenge)
                        End If
                    Next

                Else
                    'Alle FA-Positionen übernehmen.
                    For faPositonsIndex As Integer = 0 To fa.Positionen.Count - 1
                        ' Without a list every FA line is offered;
                        ' ConvertPpsBelegPos2MdeBelegPosNeuMain filters out non-material lines,
                        ' information lines and articles without MDE release.
                        Dim faBelegPosition As BelegPosition = fa.Positionen(faPositonsIndex)
                        ConvertPpsBelegPos2MdeBelegPosNeuMain(fa, faBelegPosition, mdePosResult, useSollChargen, False, 0D)
                    Next
                End If

                RaiseEvent StatusReset(Me, New EventArgs())
            End If

            ' Runs for every FA whether or not positions were added; a False result aborts with
            ' the release-aborted message.
            If MdeBasicFunctions.PpsBelegSetPackstueck(_man, fa.BelegHandle, True, Errors) = False Then
                Throw New OfficeLineException(My.Resources.BelegfreigabeAbgebrochen)
            End If

            ' Only the FA flagged saveMdeBeleg saves. In a collective release, the checks below
            ' therefore see the positions of all FAs.
            If saveMdeBeleg Then
                Dim mdePositionen As MdePositionen = Me.MdeBeleg.MdePositionen
                Dim alleMengenNull As Boolean

                ' A document without positions, or whose positions all have Menge 0, is not saved.
                ' If it already has a database id, it is deleted before the error is raised.
                If Not mdePositionen.Count > 0 Then
                    alleMengenNull = True
                Else
                    alleMengenNull = True
                    For Each mdePos As MdeBelegPosition In mdePositionen
                        If mdePos.Menge <> 0 Then
                            alleMengenNull = False
                            Exit For
                        End If
                    Next
                End If

                If alleMengenNull Then
                    If Me.MdeBeleg.MdeBelID > 0 Then
                        Me.MdeBeleg.Delete(False, MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD)
                    End If

                    Errors.AppendError(5405, My.Resources.errKeineFreizugebenenPositionen)

                    Throw New OfficeLineException(My.Resources.BelegfreigabeAbgebrochen)
                End If

                ' The main document comes first, followed by the split documents in the order
                ' SplitSollbelegNachLosgroessen produced them.
                Dim newMdeSollbelege As IList(Of MdeBeleg) = New List(Of MdeBeleg) From {Me.MdeBeleg}

                ' The split records are cleared once processed here. In a collective release, the
                ' splits recorded for earlier FAs are therefore also processed here when the last
                ' FA saves.
                If Not Me.MdeBelegart.LosgroesseModus = MdeEnum.MdeLosgroesseModus.KeineLosgroesse Then
                    If _mdeLosgroessenSplit.Any Then
                        newMdeSollbelege.AddRange(SplitSollbelegNachLosgroessen())
                        _mdeLosgroessenSplit.Clear()
                    End If
                End If

                If _debugOutput Then
                    Debug.Print(String.Format("Methode {0}: erzeugte MDE-Sollbelege speichern...",
                                              MethodBase.GetCurrentMethod.Name))
                End If

                For Each newMdeBeleg In newMdeSollbelege
                    'Leere Referenzdaten entfernen.
                    RemoveEmptySollbelegPosReferenzen(newMdeBeleg)

                    ' SaveSollbelegPps throws on cancel or on a failed save. Documents later in
                    ' the list are then not saved, and no print copy is made for the failed one.
                    SaveSollbelegPps(newMdeBeleg, fa, istSammelbeleg)

                    AddPrintBeleg(newMdeBeleg)
                Next
            End If

            ' Warnings collected on the document, such as the parts-list warning above, are copied
            ' to Errors.
            Me.MdeBeleg.Errors.CopyTo(Errors)

            ' The document's end stamp is taken once the conversion has finished, after saving
            ' when this FA saves.
            SetTimestamp(Me.MdeBeleg, MdeEnum.MDE_TIMESTAMP.MDE_TIMESTAMP_END)

            Return True
        Catch ex As Exception
            LogError(ex, Errors)
            Return False
        Finally
            RaiseEvent StatusReset(Me, New EventArgs())
        End Try

    End Function

    Private Sub RemoveEmptySollbelegPosReferenzen(ByVal newMdeBeleg As MdeBeleg)
        ' Both filters use the same test: an FA reference with both ids set and MengeBasis 0. The
        ' positions and the references are collected into lists first, so removing references does
        ' not change a sequence that is being enumerated.
        Dim mdePositionen As MdePositionen = newMdeBeleg.MdePositionenAll
        Dim mdePosToProcess = mdePositionen.Where(Function(mdePos)
                                                      Return (mdePos.MdePosReferenzen.Any AndAlso mdePos.MdePosReferenzen _
                                                                .Any(Function(r) r.ReferenzTyp = "FA" AndAlso r.ReferenzBelId <> 0 AndAlso r.ReferenzBelPosId <> 0 AndAlso r.MengeBasis = 0))
                                                  End Function).ToList()

        For Each mdePos In mdePosToProcess
            Dim mdePosRefsToDelete = mdePos.MdePosReferenzen _
                .Where(Function(r) r.ReferenzTyp = "FA" AndAlso r.ReferenzBelId <> 0 AndAlso r.ReferenzBelPosId <> 0 AndAlso r.MengeBasis = 0).ToList()

            For Each mdePosRefToDelete In mdePosRefsToDelete
                mdePos.MdePosReferenzen.Remove(mdePosRefToDelete)
            Next
        Next
    End Sub

    Private Sub SaveSollbelegPps(ByVal newMdeBeleg As MdeBeleg, ByVal fa As Beleg, ByVal istSammelbeleg As Boolean)
        ' Saves one target document between two ExecuteGARRITIX calls. Each call gets a context
        ' carrying the converter, the document, the FA and the collective flag. If the before-save
        ' list sets Cancel, the method throws with the context errors, else the document errors,
        ' else a fixed text, and nothing is saved. A failed Save copies the document errors to
        ' Errors and throws. The after-save list runs only after a successful save.
        If _debugOutput Then
            Debug.Print(String.Format("Methode {0}: MDE-Beleg speichern.",
                                              MethodBase.GetCurrentMethod.Name))
        End If

        'GARRITIX-Event vor dem Speichern aufrufen
        Dim garritixContext As New GarritixContextMdeBelegConverterPps(Me, newMdeBeleg, fa, istSammelbeleg, Me.Errors)

        _man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBelegFreigabePpsBeforeSave), garritixContext)

        If garritixContext.Cancel Then
            'Fehlerbehandlung
            If garritixContext.Errors IsNot Nothing AndAlso garritixContext.Errors.Count > 0 Then
                Throw New OfficeLineException(garritixContext.Errors.GetDescriptionSummary)
            ElseIf garritixContext.MdeBeleg.Errors IsNot Nothing AndAlso garritixContext.MdeBeleg.Errors.Count > 0 Then
                Throw New OfficeLineException(garritixContext.MdeBeleg.Errors.GetDescriptionSummary)
            Else
                Throw New OfficeLineException("Abbruch aus CommonMethod.")
            End If
        End If

        RaiseEvent StatusSet(Me, New TaskStatusSetEventArgs(My.Resources.StatusBelegWirdGespeichert))

        If Not newMdeBeleg.Save(MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, True) Then
            newMdeBeleg.Errors.CopyTo(Errors)
            RaiseEvent StatusReset(Me, New EventArgs())

            Throw New OfficeLineException(My.Resources.BelegfreigabeAbgebrochen)
        End If

        RaiseEvent StatusReset(Me, New EventArgs())

        'GARRITIX-Event nach dem Speichern aufrufen
        Dim garritixContext2 As New GarritixContextMdeBelegConverterPps(Me, newMdeBeleg, fa, istSammelbeleg, Me.Errors)

        _man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBelegFreigabePpsAfterSave), garritixContext2)
    End Sub

    Private Sub AddPrintBeleg(ByVal newMdeBeleg As MdeBeleg)
        ' Keeps a detached copy of the saved document for printing, initialized with the active
        ' type and keyed by its MdeBelID text. An earlier copy with the same key is replaced, so a
        ' document saved twice leaves one print entry.
        If newMdeBeleg Is Nothing Then Exit Sub

        Dim mdeBeleg As New MdeBeleg
        mdeBeleg.Initialize(_man, _belegjahr, Me.MdeBelegart.Kennzeichen)

        mdeBeleg.CopyValues(newMdeBeleg, True, False)


        'Sicherstellen, dass nicht an einem MDE-Beleg mehrere Drucke hängen
        If _printMdeBelege.Contains(newMdeBeleg.MdeBelID.ToString) Then
            _printMdeBelege.Remove(newMdeBeleg.MdeBelID.ToString)
        End If

        mdeBeleg.CollectionKey = newMdeBeleg.MdeBelID.ToString
        _printMdeBelege.Add(mdeBeleg)
    End Sub

    Private Function SplitSollbelegNachLosgroessen() As IList(Of MdeBeleg)
        ' Builds the extra documents for all recorded splits. Each split cause yields
        ' Fix(Sollmenge / Losgroesse) documents, one fewer when the division is exact, because the
        ' source document keeps whatever the splits did not take. 250 with lot 100 gives two split
        ' documents of 100 each and leaves 50 in the source; 300 with lot 100 gives two splits and
        ' leaves 100.
        Try
            Dim newSollbelege As IList(Of MdeBeleg) = New List(Of MdeBeleg)

            Dim faListSplitVerursacher As IList(Of Integer) = MdeLosgroessenSplit.GetFaListSplitVerursacher(_mdeLosgroessenSplit)

            If Not faListSplitVerursacher.Any Then
                Return newSollbelege  ' keine Split-Ergebnisse
            End If

            If _debugOutput Then
                Debug.Print(String.Format("Methode {0}: Losgroessen-Split der MDE-Belege wegen Überschreitung der Losgröße",
                                          MethodBase.GetCurrentMethod().Name))
            End If

            ' One pass per distinct root cause; sub-order records are reached from the root in
            ' SplitSollbeleg.
            For Each faSollbeleg In faListSplitVerursacher
                ' The root record is the one whose FA is its own split cause.
                Dim split As MdeLosgroessenSplit = _mdeLosgroessenSplit.FirstOrDefault(Function(p) p.FaBelId = faSollbeleg AndAlso p.FaBelIdSplitVerursacher = faSollbeleg)
                Dim losgroessenSplitAnzahl As Integer = CInt(Fix(split.SollmengeBasis / split.LosgroesseBasis))
                Dim losgroesseRest As Decimal = split.SollmengeBasis Mod split.LosgroesseBasis

                For losgroessenSplitIndex As Integer = 1 To losgroessenSplitAnzahl
                    If losgroessenSplitIndex = losgroessenSplitAnzahl AndAlso losgroesseRest = 0 Then
                        Exit For
                    End If

                    If _debugOutput Then
                        Debug.Print(String.Format("Losgroessen-Split {0} von {1} für FA '{2}'...",
                                                  losgroessenSplitIndex, losgroessenSplitAnzahl, faSollbeleg))
                    End If

                    newSollbelege.Add(SplitSollbelegNachLosgroesse(split))
                Next
            Next

            Return newSollbelege

        Catch ex As Exception
            ' The generic lot-size message is added to Errors before the original exception is
            ' rethrown.
            LogError(New OfficeLineException(25020,
                                             "Fehler bei Losgroessen-Split der MDE-Belege wegen Überschreitung der Losgröße."),
                                             Errors)
            Throw
        End Try
    End Function

    Private Function SplitSollbelegNachLosgroesse(ByVal split As MdeLosgroessenSplit) As MdeBeleg
        Try
            ' The new document takes year and type from the current one and is filled by
            ' CopyValues from it. It then receives one lot's share of every position that
            ' references the split FA.
            Dim mdeBeleg As New MdeBeleg
            mdeBeleg.Initialize(_man, Me.MdeBeleg.Belegjahr, Me.MdeBeleg.MdeBelegKennzeichen)
            mdeBeleg.CopyValues(Me.MdeBeleg, False, True)

            SplitSollbeleg(split, mdeBeleg, 0)

            Return mdeBeleg

        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Sub SplitSollbeleg(ByVal split As MdeLosgroessenSplit, ByVal mdeBelegNeu As MdeBeleg, ByVal ebene As Integer)
        Try

            ' Source positions come from the current document, filtered to those with an FA
            ' reference to split.FaBelId. SplitSollbelegPos reduces the source while the new
            ' document gains the share.
            Dim mdePositionen As MdePositionen = Me.MdeBeleg.MdePositionen
            Dim mdePositionenToProcess As IList(Of MdeBelegPosition) = mdePositionen.Where(Function(mdePos)
                                                                                                Return mdePos.MdePosReferenzen.Any AndAlso
                                                                                     mdePos.MdePosReferenzen.Any(Function(r) r.ReferenzTyp = "FA" AndAlso r.ReferenzBelId = split.FaBelId)
                                                                                            End Function).ToList()

            If _debugOutput Then
                Debug.Print(String.Format("Methode {0}: Losgroessen-Split für {1} MDE-Pos. für FA '{2}': Sollmenge={3}; Losgroesse={4}; Verursacher-FA={5}; Ebene={6}",
                                          MethodBase.GetCurrentMethod().Name, mdePositionenToProcess.Count, split.FaBelId, split.SollmengeBasis, split.LosgroesseBasis, split.FaBelIdSplitVerursacher, ebene))
            End If

            ' With IstSollPositionenZusammenfassen, an equal position already in the new document
            ' is reused; otherwise a new one is added.
            For Each mdePos In mdePositionenToProcess
                Dim mdePosNeu As MdeBelegPosition = Nothing

                'Position finden oder neu anlegen.
                If Me.MdeBelegart.IstSollPositionenZusammenfassen Then
                    'Vorhandene Position bevorzugt verwenden
                    mdePosNeu = GetExistingMdePos(mdePos, mdeBelegNeu.MdePositionen)
                End If
                If mdePosNeu IsNot Nothing Then
                    If _debugOutput Then
                        Debug.Print(String.Format("vorhandene MDE-Position verwenden Pos.'{0}': {1} ({2})",
                                          mdePosNeu.PosIndex, mdePosNeu.Bezeichnung1, mdePosNeu.Menge))
                    End If
                Else
                    'Neue MDE-Position hinzufügen
                    If _debugOutput Then
                        Debug.Print(String.Format("neue MDE-Position hinzufügen für Pos. '{0}': {1} ({2})",
                                          mdePos.PosIndex, mdePos.Bezeichnung1, mdePos.Menge))
                    End If
                    ' A new position starts as a copy with zero quantities, so only the amounts
                    ' added by SplitSollbelegPos count.
                    mdePosNeu = mdeBelegNeu.addPosition
                    mdePosNeu.CopyValues(mdePos, False, True)
                    mdePosNeu.MengeBasis = 0D
                    mdePosNeu.Menge = 0D
                End If

                'Verursacher Pos-Mengen hinzufügen
                SplitSollbelegPos(split, mdePos, mdePosNeu)

                'Stückliste zu Position kopieren
                If mdePos.Stueckliste.Any Then
                    ' Parts-list items are always added as new positions under the new parent,
                    ' even when the parent itself was reused.
                    For Each mdePosSt As MdeBelegPosition In mdePos.Stueckliste
                        Dim mdePosStNeu As MdeBelegPosition = mdeBelegNeu.addPosition
                        mdePosStNeu.CopyValues(mdePosSt, False, True)
                        mdePosStNeu.MengeBasis = 0D
                        mdePosStNeu.Menge = 0D
                        mdePosNeu.addMdePositionStuecklistenItem(mdePosStNeu)

                        'Verursacher-Pos-Mengen hinzufügen
                        SplitSollbelegPos(split, mdePosSt, mdePosStNeu)
                    Next
                End If
            Next


            'Unterfertigungsaufträge
            Dim dependingProduktionsauftragSplits As IList(Of MdeLosgroessenSplit) = _mdeLosgroessenSplit.Where(Function(p) p.FaBelIdParent = split.FaBelId AndAlso p.FaBelIdSplitVerursacher = split.FaBelIdSplitVerursacher).ToList

            ' Sub-order records are those whose parent is this FA and that share the root cause.
            ' Each is split into the same new document one level deeper, so a root and its
            ' sub-orders end up together in one document per lot.
            If dependingProduktionsauftragSplits.Any Then
                If _debugOutput Then
                    Debug.Print(String.Format("Losgroessen-Split für {0} Unterfertigungsaufträge...",
                                              dependingProduktionsauftragSplits.Count))
                End If

                For Each p As MdeLosgroessenSplit In dependingProduktionsauftragSplits
                    SplitSollbeleg(p, mdeBelegNeu, ebene + 1)
                Next
            End If


        Catch ex As Exception
            Throw
        End Try
    End Sub

    Private Sub SplitSollbelegPos(ByVal split As MdeLosgroessenSplit, ByVal mdePos As MdeBelegPosition, ByVal mdePosNeu As MdeBelegPosition)
        Try
            ' faMengenanteil is how many lots the FA quantity spans, e.g. 250 / 100 = 2.5. Each
            ' split reference receives the original reference quantity divided by it, which is one
            ' lot's share.
            Dim faMengenanteil As Double = CDbl(split.SollmengeBasis / split.LosgroesseBasis)

            Dim mdePosRefsToProcess As IList(Of MdePositionReferenz) = mdePos.MdePosReferenzen _
            .Where(Function(r) r.ReferenzTyp = "FA" AndAlso r.ReferenzBelId = split.FaBelId).ToList()

            If _debugOutput Then
                Debug.Print(String.Format("Methode {0}: Losgroessen-Split für Pos.'{1}': {2} ({3}) für FA '{4}': Sollmenge={5}; Losgroesse={6}; Verursacher-FA={7}",
                                          MethodBase.GetCurrentMethod.Name,
                                          mdePos.PosIndex, mdePos.Bezeichnung1, mdePos.Menge, split.FaBelId, split.SollmengeBasis, split.LosgroesseBasis, split.FaBelIdSplitVerursacher))
            End If

            For Each mdePosRef In mdePosRefsToProcess
                ' The original quantity is stored in the reference's ParametersBag on the first
                ' split and read back afterwards, because the source reference is reduced after
                ' every split (see the end of this loop). Without it, the second split of a 250
                ' reference would take 150 / 2.5 = 60 instead of 100.
                Dim posMengeUrsprungBasis As Decimal = GetUrsprungsMengeBasis(mdePosRef)

                If posMengeUrsprungBasis = 0 Then
                    SetUrsprungsMengeBasis(mdePosRef, mdePosRef.MengeBasis)
                    posMengeUrsprungBasis = GetUrsprungsMengeBasis(mdePosRef)
                End If

                Dim mdePosRefNeu As MdePositionReferenz = mdePosNeu.addMdePositionReferenz
                mdePosRefNeu.CopyValues(mdePosRef, False, True)
                mdePosRefNeu.MengeBasis = 0D
                mdePosRefNeu.Menge = 0D
                ' For example 250 / 2.5 = 100, rounded to the position's base decimals and then
                ' converted to the position's quantity kind for Menge.
                mdePosRefNeu.MengeBasis = CDec(CDbl(posMengeUrsprungBasis) / faMengenanteil)
                mdePosRefNeu.MengeBasis = Decimal.Round(mdePosRefNeu.MengeBasis, mdePosNeu.DezimalstellenBasis)
                mdePosRefNeu.Menge = mdePosNeu.ConvertBasisMenge(mdePosRefNeu.MengeBasis, mdePosNeu.MengeArt)

                ' Position totals grow by each reference share, so a position with two FA
                ' references ends with the sum of both shares.
                mdePosNeu.MengeBasis += mdePosRefNeu.MengeBasis
                mdePosNeu.Menge += mdePosRefNeu.Menge

                'Chargen
                If mdePosRef.MdePosRefChargen.Any AndAlso mdePosRefNeu.MengeBasis > 0 Then
                    Dim refChargenMengeSum As Decimal = 0
                    For Each mdePosRefCh In mdePosRef.MdePosRefChargen
                        If refChargenMengeSum >= mdePosRefNeu.MengeBasis Then Exit For

                        Dim chargenMengeSplit As Decimal = Math.Min(mdePosRefNeu.MengeBasis, mdePosRefCh.Menge)

                        Dim mdePosRefCh_OneSplit As MdePositionRefCh
                        If mdePosRefNeu.MdePosRefChargen.ContainsCharge(mdePosRefCh.Charge) Then
                            mdePosRefCh_OneSplit = mdePosRefNeu.MdePosRefChargen.FirstOrDefault(Function(c) c.Charge = mdePosRefCh.Charge)
                        Else
                            mdePosRefCh_OneSplit = mdePosRefNeu.AddMdePositionCharge(mdePosRefCh.Charge)
                            mdePosRefCh_OneSplit.CopyValues(mdePosRefCh, True)
                            mdePosRefCh_OneSplit.Menge = 0
                        End If

                        mdePosRefCh_OneSplit.Menge += chargenMengeSplit
                        refChargenMengeSum += chargenMengeSplit
                    Next
                End If

                'Paletten
                If mdePosRef.MdePosRefPaletten.Any Then
                    Dim refPaletteMengeSum As Decimal = 0
                    Dim posRefHasPositiveMenge As Boolean = mdePosRef.MdePosRefPaletten.Any(Function(p) p.MengeBasis > 0)

                    For Each mdePosRefPa In mdePosRef.MdePosRefPaletten
                        If refPaletteMengeSum >= mdePosRefNeu.MengeBasis Then Exit For

                        Dim palettenMengeSplit As Decimal = Math.Min(mdePosRefNeu.MengeBasis, mdePosRefPa.MengeBasis)

                        Dim mdePosRef_OneSplit As MdePositionRefPal
                        If mdePosRefNeu.MdePosRefPaletten.Any(Function(p) p.Versandeinheit = mdePosRefPa.Versandeinheit AndAlso p.Belegjahr = mdePosRefPa.Belegjahr) Then
                            mdePosRef_OneSplit = mdePosRefNeu.MdePosRefPaletten.FirstOrDefault(Function(p) p.Versandeinheit = mdePosRefPa.Versandeinheit AndAlso p.Belegjahr = mdePosRefPa.Belegjahr)
                        Else
                            mdePosRef_OneSplit = mdePosRefNeu.AddMdePositionPalette(mdePosRefPa.Versandeinheit, mdePosRefPa.Belegjahr, mdePosRefPa.StID, mdePosRefPa.ReferenzStID)
                            mdePosRef_OneSplit.CopyValues(mdePosRefPa, False, True)
                            mdePosRef_OneSplit.Menge = 0
                        End If

                        If posRefHasPositiveMenge Then
                            mdePosRef_OneSplit.Menge += palettenMengeSplit
                            refPaletteMengeSum += palettenMengeSplit
                        End If
                    Next
                End If

                'Menge und Chargen-Mengen der ursprünglichen Material-Position reduzieren
                Dim mdePosRefUrsprungsMengen As New MdePositionReferenz()
                ' A separate reference, initialized for the tenant and filled from the new
                ' reference, carries the split quantities to SubstractMdePosRef, so mdePosRefNeu
                ' itself is not the object passed.
                mdePosRefUrsprungsMengen.Initialize(_man)
                mdePosRefUrsprungsMengen.CopyValues(mdePosRefNeu, True, True)

                MdeBelegHelper.SubstractMdePosRef(mdePos, mdePosRefUrsprungsMengen, True)
            Next

        Catch ex As Exception
            Throw
        End Try
    End Sub

    Private Shared Function GetUrsprungsMengeBasis(ByVal mdePosRef As MdePositionReferenz) As Decimal
        ' 0 stands for 'not yet recorded', both when there is no bag and when the key is missing.
        Const ursprungsMengeKey As String = "UrsprungsMengeBasis"

        If mdePosRef.ParametersBag Is Nothing Then
            Return 0D
        Else
            If mdePosRef.ParametersBag.ExistParameter(ursprungsMengeKey) Then
                Return mdePosRef.ParametersBag.DecimalValues(ursprungsMengeKey)
            Else
                Return 0D
            End If
        End If
    End Function

    Private Shared Sub SetUrsprungsMengeBasis(ByVal mdePosRef As MdePositionReferenz, ByVal mengeBasis As Decimal)
        ' Creates the bag on demand and overwrites any earlier value for the key.
        Const ursprungsMengeKey As String = "UrsprungsMengeBasis"

        If mdePosRef.ParametersBag Is Nothing Then
            mdePosRef.ParametersBag = New ParameterBag()
        End If

        mdePosRef.ParametersBag.DecimalValues(ursprungsMengeKey) = mengeBasis
    End Sub


#End Region


#Region "Belege"

    Private Sub ConvertPpsBeleg2MdeBelegKopf(ByVal fa As Beleg, ByVal istSammelbeleg As Boolean, ByVal istSammelempfaenger As Boolean, ByVal mdeUser4Beleg As String)
        ' Creates or fills the head of the target document for one FA. A new document is made for
        ' every FA unless a collective document already exists. The recipient comes from the
        ' collective account settings, the sales document behind the FA, or the
        ' external-production order. Head fields depend on collective or single mode, the delivery
        ' date is kept at the earliest FA start, and the FA's user fields and memos are carried
        ' over.
        RaiseEvent StatusSet(Me, New TaskStatusSetEventArgs(My.Resources.StatusBelegWirdInitialisiert))

        Try
            If istSammelbeleg = False Or (istSammelbeleg AndAlso Me.MdeBeleg Is Nothing) Then
                Me.MdeBeleg = New MdeBeleg
                Me.MdeBeleg.Initialize(_man, _belegjahr, Me.MdeBelegart.Kennzeichen)

                SetTimestamp(Me.MdeBeleg, MdeEnum.MDE_TIMESTAMP.MDE_TIMESTAMP_START)

                ' Collective recipient: the supplier account for purchase types and the customer
                ' account otherwise, each read from a tenant setting by numeric id. An empty
                ' setting aborts with a message specific to the type.
                If istSammelempfaenger = True Then
                    Dim sammelempfaengerKonto As String

                    If _mdeBelegart.IstEKBeleg = True Then
                        sammelempfaengerKonto = ConversionHelper.ToString(_man.PropertyManager.GetValue(250200445, ""))
                        If Info.IsNullOrEmpty(sammelempfaengerKonto) Then _
                            Throw New OfficeLineException(My.Resources.errMdeSammellieferantNotdefined)

                    Else
                        sammelempfaengerKonto = ConversionHelper.ToString(_man.PropertyManager.GetValue(250200446, ""))
                        If Info.IsNullOrEmpty(sammelempfaengerKonto) Then _
                            Throw New OfficeLineException(My.Resources.errMdeSammelkundeNotdefined)
                    End If

                    If _mdeBelegart.IstEKBeleg = True Then
                        If Me.MdeBeleg.SetKredKonto(sammelempfaengerKonto) = False Then
                            Throw New OfficeLineException(String.Format("Belegfreigabe abgebrochen. {0}", Me.MdeBeleg.Errors.GetDescriptionSummary))
                        End If
                    Else
                        If Me.MdeBeleg.SetDebKonto(sammelempfaengerKonto) = False Then
                            Throw New OfficeLineException(String.Format("Belegfreigabe abgebrochen. {0}", Me.MdeBeleg.Errors.GetDescriptionSummary))
                        End If
                    End If
                Else

                    ' For non-purchase capture with cause handle set and cause type 0, the handle
                    ' is used as a sales position id and its BelID is looked up in
                    ' KHKVKBelegePositionen. A document found there supplies customer, process,
                    ' order number and delivery date.
                    If _erfassungsart <> Erfassungsart.Einkauf AndAlso fa.VerursacherHandle > 0 Then
                        If fa.VerursacherTyp = CType(0, DispositionBedarfsverursacher) Then

                            Dim sbSql As New System.Text.StringBuilder
                            sbSql.AppendFormat("(Mandant = {0}) AND (BelPosID = {1})", _man.Id, fa.VerursacherHandle)
                            Dim verursacherBelId As Integer = _man.MainDevice.GenericConnection.Lookup.GetInt32("BelID", "KHKVKBelegePositionen", sbSql.ToString, 0)

                            ' Verursacher: Empfänger und Vorgang VK
                            If verursacherBelId > 0 Then
                                SetzeEmpfaengerVerursacherInfoVk(verursacherBelId)
                            End If
                        End If
                    End If

                    ' Purchase capture of an FF order takes supplier and process from its
                    ' external-production order.
                    If _erfassungsart = Erfassungsart.Einkauf AndAlso fa.Fertigungsart = "FF" Then
                        SetzeEmpfaengerVorgangInfoFremdfertigung(fa)
                    End If
                End If
            End If

            Me.MdeBeleg.ReferenzTyp = "FA"

            ' Collective heads carry -1 for FA, for reference and, when unset, for process and
            ' address number. Empty reference number, order number and matchcode get the resource
            ' text Diverse.
            If istSammelbeleg = True Then
                Me.MdeBeleg.FaBelID = -1
                Me.MdeBeleg.IstSammelbeleg = True
                Me.MdeBeleg.ReferenzBelId = -1

                If String.IsNullOrEmpty(Me.MdeBeleg.Referenznummer) Then Me.MdeBeleg.Referenznummer = My.Resources.Diverse

                If String.IsNullOrEmpty(Me.MdeBeleg.Bestellnummer) Then Me.MdeBeleg.Bestellnummer = My.Resources.Diverse
                If String.IsNullOrEmpty(Me.MdeBeleg.Matchcode) Then Me.MdeBeleg.Matchcode = My.Resources.Diverse

                If Me.MdeBeleg.VorgangID = 0 Then Me.MdeBeleg.VorgangID = -1

                If Me.MdeBeleg.ReferenzA1AdressNr = 0 Then Me.MdeBeleg.ReferenzA1AdressNr = -1

                'Standort übernehmen
                If fa.UserDefinedFields.Contains("USER_Standort") Then
                    If String.IsNullOrWhiteSpace(Me.MdeBeleg.Standort) Then
                        Me.MdeBeleg.Standort = ConversionHelper.ToString(fa.UserDefinedFields("USER_Standort").Value)
                    End If
                    If Me.MdeBeleg.Standort <> ConversionHelper.ToString(fa.UserDefinedFields("USER_Standort").Value) Then
                        Me.MdeBeleg.Standort = ConversionHelper.ToString(fa.UserDefinedFields("USER_Standort").Value)
                    End If
                End If
            Else
                ' Single heads reference the FA by handle; Endtermin is only taken when the FA end
                ' date is valid.
                Me.MdeBeleg.IstSammelbeleg = False
                Me.MdeBeleg.FaBelID = fa.BelegHandle
                Me.MdeBeleg.ReferenzBelId = fa.BelegHandle
                Me.MdeBeleg.Referenznummer = CreateMdeReferenznummerPps(fa)
                Me.MdeBeleg.Matchcode = fa.Matchcode
                If DateTimeHelper.IsValidDate(fa.SollEndtermin) Then
                    Me.MdeBeleg.Endtermin = fa.SollEndtermin
                End If

                If fa.UserDefinedFields.Contains("USER_Standort") Then Me.MdeBeleg.Standort = ConversionHelper.ToString(fa.UserDefinedFields("USER_Standort").Value)
            End If

            If DateTimeHelper.IsValidDate(Me.MdeBeleg.Liefertermin) = False Then
                'Wenn noch kein Liefertermin gesetzt wurde,
                'wird hier das Startdatum des FA gesetzt, um einen gültigen Liefertermin zu gewährleisten
                Me.MdeBeleg.Liefertermin = fa.SollStarttermin
            End If
            ' The head keeps the earliest valid FA start: a date ten days after the FA start is
            ' moved back to it, while a later FA start leaves the date unchanged.
            If DateTimeHelper.IsValidDate(fa.SollStarttermin) = True AndAlso fa.SollStarttermin < Me.MdeBeleg.Liefertermin Then
                Me.MdeBeleg.Liefertermin = fa.SollStarttermin
            End If

            Me.MdeBeleg.IstSollBeleg = True

            ' Captured-by is the logged-in user, InBearbeitung is the mdeUser4Beleg passed by the
            ' caller (empty by default), and AutoFreigabe mirrors the converter mode.
            Me.MdeBeleg.MdeErfasser = _man.Benutzer.Name
            Me.MdeBeleg.InBearbeitung = mdeUser4Beleg
            Me.MdeBeleg.AutoFreigabe = (_modeAutoFreigabe = MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE)

            ' Only user fields that also exist on the document under the same name are copied.
            For Each prop As UserDefinedField In fa.UserDefinedFields
                Try
                    If Me.MdeBeleg.UserProperties.Contains(prop.Name) Then
                        Dim mdeBelegUserProp As UserDefinedField = Me.MdeBeleg.UserProperties(prop.Name)

                        If mdeBelegUserProp IsNot Nothing Then mdeBelegUserProp.Value = prop.Value
                    End If
                Catch ex As Exception
                    'Fehler bei der Übernahme einzelner Felder werden ignoriert
                End Try
            Next
            ' USER_MdeMemo comes first, then the FA memo, each on its own line. In a collective
            ' release the memos of all FAs accumulate.
            If Not Info.IsNullOrEmpty(fa.UserDefinedField("USER_MdeMemo")) Then
                If Len(Me.MdeBeleg.Memo) > 0 Then Me.MdeBeleg.Memo &= Environment.NewLine
                Me.MdeBeleg.Memo &= ConversionHelper.ToString(fa.UserDefinedField("USER_MdeMemo"))
            End If

            If Not String.IsNullOrEmpty(fa.Memo) Then
                If Len(Me.MdeBeleg.Memo) > 0 Then Me.MdeBeleg.Memo &= Environment.NewLine
                Me.MdeBeleg.Memo &= fa.Memo
            End If

        Catch
            Throw
        Finally
            RaiseEvent StatusReset(Me, New EventArgs())
        End Try
    End Sub

    Private Sub SetzeEmpfaengerVerursacherInfoVk(ByVal belIdVk As Integer)
        ' Sets the customer account of the sales document; an account the document rejects aborts
        ' the release with the document errors. The process id is only taken when the head has
        ' none, while order number and delivery date overwrite the head's values.
        If (belIdVk > 0) Then
            Dim konto As String

            konto = MdeBelegConverterDataProvider.LookupAbfBelegA0Konto(_man, belIdVk, Erfassungsart.Verkauf)

            Dim vorgangId As Integer = MdeBelegConverterDataProvider.LookupAbfBelegVorgangId(_man, belIdVk, Erfassungsart.Verkauf)

            If Me.MdeBeleg.SetDebKonto(konto) = False Then
                Throw New OfficeLineException(String.Format("Belegfreigabe abgebrochen. {0}", Me.MdeBeleg.Errors.GetDescriptionSummary))
            End If

            If vorgangId > 0 And Me.MdeBeleg.VorgangID = 0 Then Me.MdeBeleg.VorgangID = vorgangId

            Me.MdeBeleg.Bestellnummer = MdeBelegConverterDataProvider.LookupAbfBelegReferenznummer(_man, belIdVk, Erfassungsart.Verkauf)
            Me.MdeBeleg.Liefertermin = MdeBelegConverterDataProvider.LookupAbfBelegLiefertermin(_man, belIdVk, Erfassungsart.Verkauf)
        End If
    End Sub

    Private Sub SetzeEmpfaengerVorgangInfoFremdfertigung(ByVal fa As Beleg)

        Dim belIdBestellung As Integer = 0
        Dim konto As String
        Dim vorId As Integer = 0

        Try
            ' External-production lines of the FA, keyed by position handle; they are used to pick
            ' the matching order row.
            Dim faBelegPositionenFaByMaterialBelidNachfolger As Dictionary(Of Integer, BelegPosition) = fa.Positionen.
            Where(Function(p) p.PositionType = PositionstypBelegposition.Fremdfertigung).ToDictionary(Function(x) x.BelegPositionsHandle, Function(x) x)

            ' Reads order rows until one names a resource article matching an external-production
            ' line, compared without case. When none matches, the values of the last row read
            ' remain. With no rows, belIdBestellung stays 0 and the head is left unchanged.
            Using rdr As IGenericReader = MdeBelegConverterDataProvider.FfBestellmengenReader(_man, fa.BelegHandle)
                While rdr.Read
                    belIdBestellung = rdr.GetInt32("BelIdBestellung")
                    vorId = rdr.GetInt32("VorID")

                    If faBelegPositionenFaByMaterialBelidNachfolger.Values.Any(Function(p) _
                                                                                   String.Equals(p.RessourceNummer, rdr.GetString("Ressourcenartikel"), StringComparison.InvariantCultureIgnoreCase)) Then
                        Exit While
                    End If
                End While
            End Using

            ' Supplier account, process (if unset), order number and delivery date come from that
            ' order, as in the sales case.
            If belIdBestellung > 0 Then
                konto = MdeBelegConverterDataProvider.LookupAbfBelegA0Konto(_man, belIdBestellung, Erfassungsart.Einkauf)

                If Me.MdeBeleg.SetKredKonto(konto) = False Then
                    Throw New OfficeLineException(String.Format("Belegfreigabe abgebrochen. {0}", Me.MdeBeleg.Errors.GetDescriptionSummary))
                End If

                If vorId > 0 And Me.MdeBeleg.VorgangID = 0 Then Me.MdeBeleg.VorgangID = vorId

                Me.MdeBeleg.Bestellnummer = MdeBelegConverterDataProvider.LookupAbfBelegReferenznummer(_man, belIdBestellung, Erfassungsart.Einkauf)
                Me.MdeBeleg.Liefertermin = MdeBelegConverterDataProvider.LookupAbfBelegLiefertermin(_man, belIdBestellung, Erfassungsart.Einkauf)
            End If
        Catch
            Throw
        End Try
    End Sub

    Private Sub ValidateFremdFertigungsBeleg(ByVal fa As Beleg)

        Try
            ' Requires at least one active BT material line and at least one row from the
            ' external-production order reader; either gap aborts with error 25020 naming the FA.
            Dim faBelegPositionenFaByMaterialBelid As Dictionary(Of Integer, BelegPosition) = fa.Positionen _
                .Where(Function(p) p.PositionType = PositionstypBelegposition.Materialposition _
                AndAlso p.Materialteileart = "BT" AndAlso p.IstAktiv).ToDictionary(Function(x) x.BelegPositionsHandle, Function(x) x)

            If Not faBelegPositionenFaByMaterialBelid.Any Then
                Throw New OfficeLineException(25020,
                                              String.Format(My.Resources.Err_FuerDenFertigungsauftrag_X0_IstKeinAktivesBeistellteilVorhanden, fa.BelegHandle))
            End If

            Using rdr As IGenericReader = MdeBelegConverterDataProvider.FfBestellmengenReader(_man, fa.BelegHandle)
                If Not rdr.HasRows Then
                    Throw New OfficeLineException(25020,
                                              String.Format(My.Resources.Err_FuerDenFertigungsauftrag_X0_GibtEsKeineFremdfertigungsbestellungen, fa.BelegHandle))
                End If
            End Using


        Catch
            Throw
        End Try
    End Sub

#End Region

#Region "Belegpositionen"

    Private Sub ConvertPpsBelegPos2MdeBelegPosNeuMain(ByVal fa As Beleg, ByVal faPos As BelegPosition, ByVal mdePosResult As MdeBelegPosition,
                                                      ByVal mitSollChargen As Boolean, ByVal istAutoMenge As Boolean, ByVal autoMenge As Decimal)

        If _debugOutput Then
            Debug.Print(String.Format("Methode {0}: Freigabe für FA-Pos.'{1}': {2} ({3}) für FA '{4}'",
                                      MethodBase.GetCurrentMethod().Name, faPos.PositionExternAnzeige, faPos.Matchcode, faPos.Menge, fa.BelegHandle))
        End If

        Try
            ' Filters one FA line and computes its quantity. Only material resources ('MA') that
            ' are not information lines ('IT') and whose article has MDE release for the
            ' document's type pass. For a purchase type in PPS_TO_EINKAUF mode, only active BT
            ' lines pass. Anything filtered out returns without changing the document.
            If faPos.RessourceTyp <> "MA" Then
                Exit Sub 'Nur Material-Positionen analysieren
            End If

            If faPos.Materialteileart = "IT" Then
                'Informations-Positionen werden nicht freigegeben
                Exit Sub
            End If

            If Not MdeBasicFunctions.ArtikelMitMdeFreigabe(_man, faPos.RessourceNummer, faPos.AuspraegungsHandle,
                                                           Me.MdeBeleg.MdeBelegKennzeichen) Then
                'Material-Ressource ohne MDE-Freigabe
                Exit Sub
            End If

            If (_mdeBelegart.IstEKBeleg AndAlso
                FreigabeModusPps = MdeEnum.MDE_BELEGFREIGABE_PPS_MODES.MDE_BELEGFREIGABE_PPS_MODE_PPS_TO_EINKAUF) Then
                ' nur aktive Beistellteil-Positionen
                If Not faPos.IstAktiv OrElse (faPos.Materialteileart <> "BT") Then
                    Exit Sub
                End If

            End If


            Dim MdePositionsMenge As Decimal
            ' AutoMenge from the position list takes precedence. Otherwise the remaining quantity
            ' (Fertigungs- or Sollmenge minus IstMenge, by setting) minus offcut is converted to
            ' the stock unit: Sollmenge 120, IstMenge 20 and offcut 10 leave 90 in the base unit
            ' before conversion.
            If istAutoMenge Then
                MdePositionsMenge = autoMenge
            Else
                Dim verfuegbareMenge As Decimal = 0
                Dim verschnittMenge As Decimal = PpsHelper.GetVerschnittMengeFaBelegPosition(_man, faPos)
                If _verwendungMengePps = MdeEnum.MDE_BELEGFREIGABE_PPS_VERWENDUNG_MENGE.Fertigungsmenge Then
                    verfuegbareMenge = faPos.Fertigungsmenge - faPos.IstMenge
                ElseIf _verwendungMengePps = MdeEnum.MDE_BELEGFREIGABE_PPS_VERWENDUNG_MENGE.Sollmenge Then
                    verfuegbareMenge = faPos.Sollmenge - faPos.IstMenge
                End If

                verfuegbareMenge = verfuegbareMenge - verschnittMenge
                verfuegbareMenge = ArtikelMengen.Transform(verfuegbareMenge,
                                         ConversionHelper.ToDecimal(faPos.ArtikelItem(_man).UmrechnungsFaktorLME),
                                         True, ConversionHelper.ToInt16(faPos.ArtikelItem(_man).DezimalstellenBasis), CShort(0))
                MdePositionsMenge = verfuegbareMenge
            End If

            ' Zero or negative quantities add nothing. Level 1 is passed on, and the callee uses
            ' it in its debug output.
            If MdePositionsMenge > 0 Then
                Dim mdePosNeu As MdeBelegPosition = Nothing
                If ConvertPpsBelegPos2MdeBelegPosNeu(fa, faPos, 1, MdePositionsMenge, mitSollChargen, mdePosResult, mdePosNeu) = False Then
                    Throw New OfficeLineException(My.Resources.BelegfreigabeAbgebrochen)
                End If
            End If

        Catch
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Creates the target position for the article the FA produces, with mengeLME in the stock
    ''' unit, and returns it in mdePosResult. Without faPos the reference names the FA alone; a given
    ''' parent takes the position into its parts list.
    ''' </summary>
    Private Function ConvertPpsBelegKopf2MdeBelegPos(ByVal fa As Beleg, ByVal faPos As BelegPosition, ByVal charge As String,
                                                     ByVal mengeLME As Decimal, ByVal platzId As Integer,
                                                     ByVal mdePosParent As MdeBelegPosition, ByRef mdePosResult As MdeBelegPosition) As Boolean
        ' Without an FA nothing is added and False is returned; an article whose helper failed
        ' throws instead.
        If fa Is Nothing Then Return False

        Dim artikelHelper As ArtikelHelperOL = GetArtikelHelperOl(fa.Artikelnummer, fa.AuspraegungsHandle)
        If artikelHelper Is Nothing Then
            Throw New OfficeLineException(5405, String.Format(My.Resources.errX0InitFailed, "Artikel '" & fa.Artikelnummer & "'"))
        End If

        Dim mdePos As MdeBelegPosition = Nothing
        ' Merging types reuse an article position with the same article, variant, location, colour
        ' and parent.
        If Me.MdeBelegart.IstSollPositionenZusammenfassen Then
            mdePos = GetExistingMdePosPps(fa.Artikelnummer, fa.AuspraegungsHandle, platzId, mdePosParent)
        End If

        If mdePos Is Nothing Then
            mdePos = NewMdePosPps(fa.Artikelnummer, fa.AuspraegungsHandle, platzId, mdePosParent)
            MdeBelegConverterBase.SetArtikelBezeichnung(_man, mdePos, artikelHelper, fa)
            ' The material positions of the FA may hang beneath the produced article.
            mdePos.StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypProduktion
        End If

        ' The stock-unit amount is converted to the base unit once, and that base amount feeds the
        ' position total, the tolerance limits and the FA reference, so all of them stay
        ' consistent.
        Dim mengeBasis As Decimal = mdePos.ConvertToBasisMenge(mengeLME, Renlarex.OfficeLine.Engine.ArtikelMengenart.ArtikelMengenartLager)
        mdePos.MengeBasis += mengeBasis
        mdePos.Menge += mengeLME

        ToleranzmengenHinzufuegen(mdePos, fa, mengeBasis)

        ' A batch, when given, is booked on the reference with the base amount.
        Dim faBelPosId As Integer = 0
        If faPos IsNot Nothing Then faBelPosId = faPos.BelegPositionsHandle
        AddMdePosReferenzPps(mdePos, fa, faBelPosId, mengeBasis, charge, fa.SollStarttermin)

        mdePosResult = mdePos
        Return True
    End Function

    ''' <summary>
    ''' Takes one FA material line into the target document with mengeLME in the stock unit: a new
    ''' position, or the matching one when the type merges target positions. The line is referenced
    ''' as FA position, with its reserved batches when mitSollChargen is set, and the position used is
    ''' returned in mdePosResult.
    ''' </summary>
    Private Function ConvertPpsBelegPos2MdeBelegPosNeu(ByVal fa As Beleg, ByVal faPos As BelegPosition, ByVal ebene As Integer,
                                                       ByVal mengeLME As Decimal, ByVal mitSollChargen As Boolean,
                                                       ByVal mdePosParent As MdeBelegPosition, ByRef mdePosResult As MdeBelegPosition) As Boolean
        If fa Is Nothing OrElse faPos Is Nothing Then Return False

        If _debugOutput Then
            Debug.Print(String.Format("Methode {0}: FA-Pos.'{1}': {2} ({3}) für FA '{4}'; Ebene={5}",
                                      MethodBase.GetCurrentMethod().Name, faPos.PositionExternAnzeige, faPos.Matchcode, mengeLME, fa.BelegHandle, ebene))
        End If

        Dim artikelHelper As ArtikelHelperOL = GetArtikelHelperOl(faPos.RessourceNummer, faPos.AuspraegungsHandle)
        If artikelHelper Is Nothing Then
            Throw New OfficeLineException(5405, String.Format(My.Resources.errX0InitFailed, "Artikel '" & faPos.RessourceNummer & "'"))
        End If

        Dim mdePos As MdeBelegPosition = Nothing
        If Me.MdeBelegart.IstSollPositionenZusammenfassen Then
            mdePos = GetExistingMdePosPps(faPos.RessourceNummer, faPos.AuspraegungsHandle, faPos.PlatzHandle, mdePosParent)
        End If

        If mdePos Is Nothing Then
            mdePos = NewMdePosPps(faPos.RessourceNummer, faPos.AuspraegungsHandle, faPos.PlatzHandle, mdePosParent)
            MdeBelegConverterBase.SetArtikelBezeichnung(_man, mdePos, artikelHelper, faPos)
            ' Price is taken from the FA line that creates the position; later merged lines keep
            ' it.
            mdePos.Einzelpreis = faPos.SollEinzelpreis
        End If

        Dim mengeBasis As Decimal = mdePos.ConvertToBasisMenge(mengeLME, Renlarex.OfficeLine.Engine.ArtikelMengenart.ArtikelMengenartLager)
        mdePos.MengeBasis += mengeBasis
        mdePos.Menge += mengeLME

        ToleranzmengenHinzufuegen(mdePos, faPos, mengeBasis)

        ' The reference delivery date is the line's need date when valid, otherwise the FA start.
        Dim liefertermin As Date = fa.SollStarttermin
        If DateTimeHelper.IsValidDate(faPos.Bedarfstermin) Then liefertermin = faPos.Bedarfstermin
        Dim mdePosRef As MdePositionReferenz = AddMdePosReferenzPps(mdePos, fa, faPos.BelegPositionsHandle, mengeBasis, String.Empty, liefertermin)

        If mitSollChargen Then
            AddSollChargenPpsToMdePosRef(faPos, mdePosRef)
        End If

        mdePosResult = mdePos
        Return True
    End Function

    ''' <summary>
    ''' Adds an article position in the stock unit with its storage location, in the parts list of
    ''' mdePosParent when one is given.
    ''' </summary>
    Private Function NewMdePosPps(ByVal artikel As String, ByVal auspraegungId As Integer, ByVal platzId As Integer,
                                  ByVal mdePosParent As MdeBelegPosition) As MdeBelegPosition
        Dim mdePos As MdeBelegPosition = Me.MdeBeleg.addPosition

        ' The article must initialize; a failure throws with the article number in the message.
        If Not mdePos.InitArtikel(artikel, auspraegungId, True) Then
            Throw New OfficeLineException(5405, String.Format(My.Resources.errX0InitFailed, "Artikel '" & artikel & "'"))
        End If

        ' Same rule as for resource lines: purchase and sales types store the location as storage
        ' location, stock movement, picking and PPS types as origin location.
        Dim kennzeichen As String = Me.MdeBeleg.MdeBelegKennzeichen
        If Not (MdeBelegarten.MdeBelegartIstEK(_man, kennzeichen) OrElse MdeBelegarten.MdeBelegartIstVK(_man, kennzeichen)) AndAlso
            (MdeBelegarten.MdeBelegartIstLagerbewegung(_man, kennzeichen) OrElse MdeBelegarten.MdeBelegartIstKommissionierung(_man, kennzeichen) OrElse
             MdeBelegarten.MdeBelegartIstPPS(_man, kennzeichen)) Then
            mdePos.HerkunftsLPKennung = platzId
        Else
            mdePos.LagerplatzID = platzId
        End If

        ' Always the stock unit, matching the lookup in GetExistingMdePosPps.
        mdePos.MengeArt = CShort(Renlarex.OfficeLine.Engine.ArtikelMengenart.ArtikelMengenartLager)

        ' New positions take the colour of the FA currently being converted; this is 0 and empty
        ' text when colours are off.
        If Not (mdePos.FarbeID > 0) Then mdePos.FarbeID = PosFarbeId
        If String.IsNullOrWhiteSpace(mdePos.FarbeIDHex) Then mdePos.FarbeIDHex = PosFarbeIdHex

        ' A failed insertion into the parent's parts list aborts the release.
        If mdePosParent IsNot Nothing Then
            If Not mdePosParent.addMdePositionStuecklistenItem(mdePos) Then
                Throw New OfficeLineException(5405, "Stücklistenelement einfügen fehlgeschlagen.")
            End If
        End If

        Return mdePos
    End Function

    ''' <summary>
    ''' The first article position of the same article, variant, location and colour at the same
    ''' level (the document, or the parts list of mdePosParent).
    ''' </summary>
    Private Function GetExistingMdePosPps(ByVal artikel As String, ByVal auspraegungId As Integer, ByVal platzId As Integer,
                                          ByVal mdePosParent As MdeBelegPosition) As MdeBelegPosition
        Dim kandidaten As IEnumerable(Of MdeBelegPosition)
        If mdePosParent Is Nothing Then
            kandidaten = Me.MdeBeleg.MdePositionen
        Else
            kandidaten = mdePosParent.Stueckliste
        End If

        ' Location compares as origin location when that is set, else as storage location,
        ' mirroring how NewMdePosPps stores it. Colour must equal the current FA's colour, so in a
        ' coloured collective release each FA gets its own positions.
        Return kandidaten.FirstOrDefault(Function(p) p.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel AndAlso
                                             p.Artikelnummer = artikel AndAlso p.AuspraegungID = auspraegungId AndAlso
                                             If(p.HerkunftsLPKennung > 0, p.HerkunftsLPKennung, p.LagerplatzID) = platzId AndAlso
                                             p.MengeArt = CShort(Renlarex.OfficeLine.Engine.ArtikelMengenart.ArtikelMengenartLager) AndAlso
                                             p.FarbeID = PosFarbeId)
    End Function

    ''' <summary>
    ''' Adds mengeBasis to the position's FA reference for the FA and position id, creating it on
    ''' first use. The position takes the earliest delivery date of its references.
    ''' </summary>
    Private Function AddMdePosReferenzPps(ByVal mdePos As MdeBelegPosition, ByVal fa As Beleg, ByVal faBelPosId As Integer,
                                          ByVal mengeBasis As Decimal, ByVal charge As String, ByVal liefertermin As Date) As MdePositionReferenz
        ' The reference number and delivery date are set only when the reference is created; later
        ' additions for the same FA line keep them.
        Dim mdePosRef As MdePositionReferenz = mdePos.MdePosReferenzen.FirstOrDefault(Function(r) r.ReferenzTyp = "FA" AndAlso
                                                                                          r.ReferenzBelId = fa.BelegHandle AndAlso r.ReferenzBelPosId = faBelPosId)
        If mdePosRef Is Nothing Then
            mdePosRef = mdePos.addMdePositionReferenz()
            With mdePosRef
                .ReferenzTyp = "FA"
                .ReferenzBelId = fa.BelegHandle
                .ReferenzBelPosId = faBelPosId
                .Referenznummer = CreateMdeReferenznummerPps(fa)
                If DateTimeHelper.IsValidDate(liefertermin) Then .Liefertermin = liefertermin
            End With
        End If

        mdePosRef.MengeBasis += mengeBasis
        ' Both sums grow on every call; Menge is converted from the base amount using the
        ' position's quantity kind.
        mdePosRef.Menge += mdePos.ConvertBasisMenge(mengeBasis, CType(mdePos.MengeArt, Renlarex.OfficeLine.Engine.ArtikelMengenart))

        If Not String.IsNullOrEmpty(charge) Then
            mdePosRef.AddMdePositionCharge(charge).Menge += mengeBasis
        End If

        mdePos.Liefertermin = mdePos.MdePosReferenzen.Min(Function(r) r.Liefertermin)

        Return mdePosRef
    End Function

    Private Sub AddSollChargenPpsToMdePosRef(ByVal faBelegPosition As BelegPosition, ByVal mdePosRef As MdePositionReferenz)
        ' Assigns batches to one FA reference. Reserved batches are copied with their quantity.
        ' For FA lines with analysis features, every reserved batch must have matching stock, and
        ' the reference is then filled up to MengeBasis from stock batches, oldest expiry first.
        ' Quantities held by stored target documents and those this converter already assigned are
        ' deducted first. A shortfall throws 25020 stating the available amount.
        Dim sollChargen As ISollChargenCollectionBase = MdeBasicFunctions.FaBelegPositionGetSollChargen(_man, faBelegPosition)

        Dim isFabelegPositionMitAnalyseMerkmalen = ChargenAnalysenFactory.FaBelegePositionMitAnalysenMerkmalen(_man, faBelegPosition.BelegHandle, faBelegPosition.BelegPositionsHandle)

        Dim faLaferMenge = New MengePositionItemCollection() 'Lagerbestand der Chargen der FA-Position
        Dim sollChargenNames = New List(Of String)() 'Liste aller Chargen-Namen mit Lagerbestand
        Dim faLagerChargenInfo As IList(Of Wawi.MDE.Entity.ChargenInfo) = Nothing

        ' Stock per batch comes from ChargenAnalysenFactory.GetLagerBestand with a release-status
        ' filter; batch info for those names is loaded so expiry dates can drive the order.
        If isFabelegPositionMitAnalyseMerkmalen Then
            Dim validLagerBestandGreaterThen0 As Nullable(Of abaEnum.abaFREIGABE_STATUS) = CType(2, abaEnum.abaFREIGABE_STATUS)

            faLaferMenge = ChargenAnalysenFactory.GetLagerBestand(_man,
                                                                  faBelegPosition.BelegHandle,
                                                                  faBelegPosition.BelegPositionsHandle,
                                                                  False, True, True, validLagerBestandGreaterThen0)


            sollChargenNames = faLaferMenge.SelectMany(Function(x) x.Chargen).Select(Function(c) c.Charge).Distinct.ToList

            faLagerChargenInfo = ChargenInfoData.GetChargenInfoList(_man, mdePosRef.Parent.Artikelnummer,
                                                                    mdePosRef.Parent.AuspraegungID, sollChargenNames)


            Dim mdeReservierteChargenNames = New List(Of String)

            If sollChargen IsNot Nothing AndAlso sollChargen.Any Then
                mdeReservierteChargenNames = sollChargen.Select(Function(c) c.Charge).Distinct.ToList
            End If

            ' Reserved batches missing from the suitable stock are listed in the error, quoted and
            ' comma-separated.
            Dim notAvalabelMdeCds As IList(Of String) = mdeReservierteChargenNames.Except(sollChargenNames).ToList

            If notAvalabelMdeCds.Any Then
                Dim printedCharges = String.Join(", ", notAvalabelMdeCds.Select(Function(p) $"'{p}'").ToList)

                Dim message = $"Die reservierten Chargen {printedCharges} haben keinen Lagerbestand oder entsprechen nicht den vorgegebenen Analysenmerkmalen!"

                Throw New OfficeLineException(25020,
                                               message)
            End If

        End If

        ' Quantities of stored target documents are read once per article key and reused for all
        ' later FA lines of the same article.
        If Not _mdeSollbelegeChargen.ContainsKey(GetArtikelVarianteKey(mdePosRef.Parent.Artikelnummer, mdePosRef.Parent.AuspraegungID)) Then
            ReadMdeSollbelegeChargen(mdePosRef.Parent.Artikelnummer, mdePosRef.Parent.AuspraegungID)
        End If

        ' Reserved batches already on the reference are skipped. New ones are recorded as used, so
        ' later lines see them as taken.
        If sollChargen IsNot Nothing AndAlso sollChargen.Any Then
            'Sollchargen übernehmen
            For Each sollCharge As ISollCharge In sollChargen
                If mdePosRef.MdePosRefChargen.ContainsCharge(sollCharge.Charge) Then

                Else

                    Dim mdePosRefCh = mdePosRef.AddMdePositionCharge(sollCharge.Charge)
                    mdePosRefCh.Menge = sollCharge.Menge
                    AddSollchargenBestandVerwendet(mdePosRef.Parent.Artikelnummer, mdePosRef.Parent.AuspraegungID, mdePosRefCh)

                End If

            Next
        End If

        ' Without analysis features only the reserved batches are assigned, and no shortfall check
        ' runs.
        If isFabelegPositionMitAnalyseMerkmalen AndAlso faLaferMenge IsNot Nothing AndAlso faLaferMenge.Any Then
            Dim newChargenAmount As Decimal = 0

            If faLagerChargenInfo IsNot Nothing AndAlso faLagerChargenInfo.Any Then
                ' A new list is built from both filters; faLagerChargenInfo itself keeps its
                ' order.
                Dim sortedFaLagerChargenInfo As IList(Of Wawi.MDE.Entity.ChargenInfo) = (From p In faLagerChargenInfo.ToList()
                                                                                         Where p.Verfallsdatum.HasValue
                                                                                         Order By p.Verfallsdatum.Value Ascending
                                                                                         Select p).ToList

                sortedFaLagerChargenInfo.AddRange(
                    (From p In faLagerChargenInfo.ToList()
                     Where Not p.Verfallsdatum.HasValue
                     Select p).ToList
                     )

                'Chargen mit Verfallsdatum (älteste zuerst), danach Chargen ohne Verfallsdatum
                For Each chargeInfo As Wawi.MDE.Entity.ChargenInfo In sortedFaLagerChargenInfo
                    ' Stops once the reference is covered. Batches already on the reference count
                    ' toward that amount without being taken from stock again.
                    If newChargenAmount >= mdePosRef.MengeBasis Then
                        Exit For
                    End If

                    If mdePosRef.MdePosRefChargen.ContainsCharge(chargeInfo.Charge) Then
                        newChargenAmount += mdePosRef.MdePosRefChargen(chargeInfo.Charge).Menge
                    Else
                        ' The batch's total stock across all locations, matched by name without
                        ' case, less what stored target documents already hold. A result of 0 or
                        ' less skips the batch.
                        Dim newMashChargenAmount As Decimal = faLaferMenge.SelectMany(Function(p) p.Chargen.Where(Function(c) c.Charge.ToUpperInvariant() = chargeInfo.Charge.ToUpperInvariant())
                                                                                      ).Sum(Function(c2) c2.Menge)

                        Dim mdeBelegPositionsMenge = GetMdeSollbelegeChargen(mdePosRef.Parent.Artikelnummer, mdePosRef.Parent.AuspraegungID)
                        If mdeBelegPositionsMenge.Any Then
                            Dim blockedJobChargeMenge As Decimal = mdeBelegPositionsMenge.SelectMany(Function(m) m.Chargen.
                                                   Where(Function(c) c.Charge.ToUpperInvariant() = chargeInfo.Charge.ToUpperInvariant())
                                                                                                     ).Sum(Function(c2) c2.Menge)

                            If blockedJobChargeMenge <> 0 Then
                                newMashChargenAmount = newMashChargenAmount - blockedJobChargeMenge
                                If newMashChargenAmount <= 0 Then Continue For
                            End If
                        End If

                        For Each faLagerChargePositionenItem In faLaferMenge.Where(Function(p) p.Chargen.Select(Function(c) c.Charge.ToUpperInvariant()).Distinct.ToList.Contains(chargeInfo.Charge.ToUpperInvariant()))
                            If newChargenAmount >= mdePosRef.MengeBasis Then Exit For


                            For Each faLagerChargeItem As ChargePositionItem In faLagerChargePositionenItem.Chargen.Where(Function(c) c.Charge.ToUpperInvariant() = chargeInfo.Charge.ToUpperInvariant())
                                If faLagerChargeItem.Menge > 0 Then
                                    ' Each stock line contributes the smallest of three amounts:
                                    ' what the reference still lacks, the stock on that line, and
                                    ' the batch's remaining free stock.
                                    Dim mdePosRefFaLagerChargenMenge As Decimal = Math.Min(mdePosRef.MengeBasis - newChargenAmount, faLagerChargeItem.Menge)

                                    mdePosRefFaLagerChargenMenge = Math.Min(mdePosRefFaLagerChargenMenge, newMashChargenAmount)

                                    If mdePosRefFaLagerChargenMenge <= 0 Then
                                        Continue For
                                    End If

                                    'Bereits in diesem Lauf verwendete Sollchargen-Mengen berücksichtigen
                                    Dim mdePosSbChargenUsageMenge = GetSollchargenBestandVerwendet(mdePosRef.Parent.Artikelnummer, mdePosRef.Parent.AuspraegungID)
                                    ' Free stock is further reduced by what this converter has
                                    ' already assigned from the batch: stock 60, with 50 held
                                    ' elsewhere and 5 taken earlier in this run, leaves 5.
                                    If mdePosSbChargenUsageMenge.Any Then
                                        Dim blockedSbChargeMenge = mdePosSbChargenUsageMenge.SelectMany(Function(m) m.Chargen.
                                                                                                 Where(Function(c) c.Charge.ToUpperInvariant() = chargeInfo.Charge.ToUpperInvariant())
                                                                                                  ).Sum(Function(c2) c2.Menge)

                                        If blockedSbChargeMenge <> 0 Then
                                            If newMashChargenAmount - blockedSbChargeMenge <= 0 Then Continue For
                                            mdePosRefFaLagerChargenMenge = Math.Min(mdePosRefFaLagerChargenMenge, newMashChargenAmount - blockedSbChargeMenge)
                                            If mdePosRefFaLagerChargenMenge <= 0 Then Continue For
                                        End If
                                    End If

                                    Dim mdePosRefCh As MdePositionRefCh = Nothing

                                    Dim oldChargenSbPosMenge As Decimal = 0

                                    If mdePosRef.MdePosRefChargen.ContainsCharge(faLagerChargeItem.Charge) Then
                                        mdePosRefCh = mdePosRef.AddMdePositionCharge(faLagerChargeItem.Charge)
                                        oldChargenSbPosMenge = mdePosRefCh.Menge
                                    Else
                                        mdePosRefCh = mdePosRef.AddMdePositionCharge(faLagerChargeItem.Charge)
                                    End If


                                    mdePosRefCh.Menge += mdePosRefFaLagerChargenMenge

                                    ' When the batch already sits on the reference, for example
                                    ' because it is stocked at several locations, Menge is briefly
                                    ' lowered by the earlier amount.
                                    ' AddSollchargenBestandVerwendet records mdePosRefCh.Menge, so
                                    ' it receives only this increment; Menge is then restored.
                                    If oldChargenSbPosMenge <> 0 Then
                                        mdePosRefCh.Menge -= oldChargenSbPosMenge

                                        AddSollchargenBestandVerwendet(mdePosRef.Parent.Artikelnummer, mdePosRef.Parent.AuspraegungID, mdePosRefCh)
                                        mdePosRefCh.Menge += oldChargenSbPosMenge
                                    Else
                                        AddSollchargenBestandVerwendet(mdePosRef.Parent.Artikelnummer, mdePosRef.Parent.AuspraegungID, mdePosRefCh)
                                    End If

                                    newChargenAmount += mdePosRefFaLagerChargenMenge

                                    If newChargenAmount >= mdePosRef.MengeBasis Then
                                        Exit For
                                    End If
                                End If
                            Next

                            If newChargenAmount >= mdePosRef.MengeBasis Then Exit For
                        Next
                    End If
                Next

            End If

            ' Example: a reference of 100, batch A with 60 of which 50 are held by another target
            ' document, and batch B with 80. A gives 10 and B gives 80, so the message reports 90
            ' of 100.
            If newChargenAmount < mdePosRef.MengeBasis Then
                Dim message = $"Es sind nur {newChargenAmount} von "

                message += $"{mdePosRef.MengeBasis} {mdePosRef.Parent.MengeBasisEinheit} verfügbar."

                If isFabelegPositionMitAnalyseMerkmalen Then
                    message += " Die Chargen haben keinen ausreichenden Lagerbestand, " &
                           "werden bereits in anderen Sollbelegen verwendet oder entsprechen nicht den vorgegebenen Analysenmerkmalen!"
                Else
                    message += " Die Chargen haben keinen ausreichenden Lagerbestand oder " &
                           "werden bereits in anderen Sollbelegen verwendet!"

                End If

                Throw New OfficeLineException(25020, message)

            End If
        End If


    End Sub

    Private Sub ReadMdeSollbelegeChargen(ByVal artikel As String, ByVal auspraegungId As Integer)

        ' Reads every target-document batch quantity for the article variant and merges them under
        ' its key in _mdeSollbelegeChargen.
        Dim itemCollection As MengePositionItemCollection = MdeBelegConverterDataProvider.ReadMdeSollbelegeChargen(_man, artikel, auspraegungId)
        AddMdeSollbelegeChargen(artikel, auspraegungId, itemCollection)
    End Sub

    Private Shared Function GetExistingMdePos(ByVal mdePosNeu As MdeBelegPosition, ByVal mdePositionen As MdePositionen) As MdeBelegPosition
        ' Returns the first position that matches mdePosNeu by MdeBelegPosition.Equals. Its parts
        ' list must contain an equal item for each parts-list item of mdePosNeu, and its
        ' parts-list parent must match: both none, or both equal. Nothing is returned when no
        ' position qualifies.
        Try
            Dim cmp As Boolean

            For mdePosIndex As Integer = 0 To mdePositionen.Count - 1
                Dim mdePos As MdeBelegPosition = mdePositionen(mdePosIndex)
                cmp = True

                'Key-Eigenschaften: Belegart, Artikel, Auspraegung, MengeArt
                If MdeBelegPosition.Equals(mdePosNeu, mdePos, False, False, False) = False Then
                    Continue For
                End If

                'Key-Eigenschaften: StücklistenPos. mit gleichem Artikel
                If cmp = True Then
                    For i1 As Integer = 0 To mdePosNeu.Stueckliste.Count - 1
                        Dim mdePosSt1 As MdeBelegPosition = mdePosNeu.Stueckliste(i1)

                        Dim found As Boolean = False
                        For Each mdePosSt As MdeBelegPosition In mdePos.Stueckliste
                            If MdeBelegPosition.Equals(mdePosSt1, mdePosSt, False, False, False) = True Then
                                found = True
                                Exit For
                            End If
                        Next
                        If found = False Then
                            cmp = False
                        End If
                    Next
                    If cmp = False Then
                        Continue For
                    End If
                End If

                'Key-Eigenschaften: Übergeordnete Stückliste
                If cmp = True Then
                    Dim mdePosSt As MdeBelegPosition = mdePos.Parent.GetStuecklistenParentForItem(mdePos)
                    Dim mdePosNeuSt As MdeBelegPosition = mdePosNeu.Parent.GetStuecklistenParentForItem(mdePosNeu)

                    If mdePosNeuSt Is Nothing AndAlso mdePosSt IsNot Nothing Then
                        cmp = False
                    ElseIf mdePosNeuSt IsNot Nothing AndAlso mdePosSt Is Nothing Then
                        cmp = False
                    ElseIf mdePosNeuSt IsNot Nothing AndAlso mdePosSt IsNot Nothing Then
                        If MdeBelegPosition.Equals(mdePosNeuSt, mdePosSt, False, False, False) = False Then
                            cmp = False
                        End If
                    End If
                    If cmp = False Then
                        Continue For
                    End If
                End If

                If cmp = True Then
                    Return mdePositionen(mdePosIndex)
                End If
            Next

            Return Nothing

        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "Freigabe-Modus für Pps Belange"
    Private Function FilterBelPosIdList(ByVal setOfBelPosId As String, ByVal belIdFilter As Integer) As String
        ' Keeps only the position entries that belong to FA belIdFilter, in the list's own format
        ' and separator. Legacy '100::5,100::6,200::7' filtered by 100 gives '100::5,100::6'. A
        ' parameter-format list keeps the ';'-separated entries whose BelID parameter equals the
        ' filter.
        If Info.IsNullOrEmpty(setOfBelPosId) Then
            Return String.Empty
        End If

        Dim positions As String = setOfBelPosId
        Dim result As String = String.Empty
        Dim deliminator As String
        Dim positionCount As Integer
        Dim rowItem As String
        Dim mengeInfo As String
        Dim frBelId As Integer
        Dim faBelId As Integer


        ' The presence of '::' anywhere selects the legacy format for the whole list.
        If InStr(1, positions, "::") > 0 Then
            deliminator = ","
            positionCount = Expression.Count(positions, deliminator)

            For posIndex As Integer = 1 To positionCount
                rowItem = Expression.Parse(positions, CType(posIndex, Short), deliminator)

                If InStr(1, rowItem, "::") > 0 Then

                    ' The FA id is the text before '::'; entries without '::' are dropped.
                    frBelId = ConversionHelper.ToInt32(Left(rowItem, InStr(1, rowItem, "::") - 1))

                    If frBelId = belIdFilter Then
                        If Len(result) > 0 Then result += deliminator

                        result += rowItem
                    End If
                End If
            Next

        Else
            'Positionsliste im Parameterformat (BelID, BelPosID, ...)
            deliminator = ";"
            positionCount = Expression.Count(setOfBelPosId, deliminator)

            For posIndex As Integer = 1 To positionCount
                rowItem = Expression.Parse(setOfBelPosId, CType(posIndex, Short), deliminator)

                mengeInfo = StringHelper.ReplaceString(rowItem, ";", ",")

                ' Entries without a BelID parameter read as 0 and only match a filter of 0.
                faBelId = ConversionHelper.ToInt32(Expression.GetParameter(mengeInfo, "BelID", "0"))

                If faBelId = belIdFilter Then
                    If Len(result) > 0 Then result += deliminator
                    result += rowItem
                End If

            Next
        End If

        Return result
    End Function

    Private Function InitPosFarben(ByVal countBelege As Integer) As Boolean
        ' Reads the type's PositionMitFarbe flag. With colours on, the tenant must have at least
        ' as many colours as FAs: 5 FAs and 4 colours append errFreigabeX0BelegeNurX1Farben and
        ' return False. Exceptions are logged and also give False. The flag stays set for the FA
        ' loop that follows.
        Dim result As Boolean
        Dim err As Boolean = False

        Try
            Dim sbSql As String = "Kennzeichen = " & SqlStrings.ToSqlString(Me.MdeBelegart.Kennzeichen)
            _positionMitFarbe = _man.MainDevice.GenericConnection.Lookup.GetBoolean("PositionMitFarbe", "abaMdeBelegarten", sbSql)

            If _positionMitFarbe = True Then
                Dim mdeFarbenCount As Integer = CType(MdeBasicFunctions.CountMdeFarben(_man), Integer)
                If mdeFarbenCount < countBelege Then
                    Errors.AppendError(5405, String.Format(My.Resources.errFreigabeX0BelegeNurX1Farben, countBelege, mdeFarbenCount))
                    err = True
                End If
            End If

            result = Not err
        Catch ex As Exception
            LogError(ex, Errors)
            result = False
        End Try

        Return result
    End Function

#End Region

#Region "Sollchargen"

    Private Function GetArtikelVarianteKey(ByVal artikel As String, ByVal auspraegungId As Integer) As String
        ' Key for the batch dictionaries that ignores case: article 'ab-1' with variant 3 gives
        ' 'AB-1::3'.
        Return $"{artikel.ToUpperInvariant()}::{auspraegungId}"
    End Function

    Private Sub AddItemToMengenDictionary(ByVal artikel As String, ByVal auspraegungId As Integer, ByVal mdePosRefCh As MdePositionRefCh,
                                          ByVal mengenDictionary As IDictionary(Of String, MengePositionItemCollection))
        ' Records one batch quantity of a reference under its article key. It carries the location
        ' of the owning position (origin location when set, else storage location) and is merged
        ' into the collection for that key.
        Dim key As String = GetArtikelVarianteKey(artikel, auspraegungId)

        Dim chWithLpPosItemCollection As MengePositionItemCollection
        If mengenDictionary.ContainsKey(key) Then
            chWithLpPosItemCollection = mengenDictionary(key)
        Else
            chWithLpPosItemCollection = New MengePositionItemCollection
            mengenDictionary.Add(key, chWithLpPosItemCollection)
        End If


        Dim chWithLpPosItem As New MengePositionItem()
        If mdePosRefCh.Parent.Parent.HerkunftsLPKennung > 0 Then
            chWithLpPosItem.LagerPlatzId = mdePosRefCh.Parent.Parent.HerkunftsLPKennung
        Else
            chWithLpPosItem.LagerPlatzId = mdePosRefCh.Parent.Parent.LagerplatzID
        End If
        chWithLpPosItem.MengeBasis = mdePosRefCh.Menge
        chWithLpPosItem.Chargen.Add(New ChargePositionItem() With {.Charge = mdePosRefCh.Charge, .Menge = mdePosRefCh.Menge})

        chWithLpPosItemCollection.Merge(chWithLpPosItem)
    End Sub

    Private Sub AddItemToMengenDictionary(ByVal artikel As String, ByVal auspraegungId As Integer, ByVal mengePositionen As MengePositionItemCollection,
                                          ByVal mengenDictionary As IDictionary(Of String, MengePositionItemCollection))
        ' Merges a whole collection, as read from stored target documents, into the entry for the
        ' key, creating the entry on first use.
        Dim key As String = GetArtikelVarianteKey(artikel, auspraegungId)

        Dim chWithLpPosItemCollection As MengePositionItemCollection
        If mengenDictionary.ContainsKey(key) Then
            chWithLpPosItemCollection = mengenDictionary(key)
        Else
            chWithLpPosItemCollection = New MengePositionItemCollection
            mengenDictionary.Add(key, chWithLpPosItemCollection)
        End If

        chWithLpPosItemCollection.Merge(mengePositionen)
    End Sub

    Private Sub AddSollchargenBestandVerwendet(ByVal artikel As String, ByVal auspraegungId As Integer, ByVal mdePosRefCh As MdePositionRefCh)
        AddItemToMengenDictionary(artikel, auspraegungId, mdePosRefCh, _sollchargenBestandVerwendet)
    End Sub

    Private Sub AddMdeSollbelegeChargen(ByVal artikel As String, ByVal auspraegungId As Integer, ByVal mengePositionen As MengePositionItemCollection)
        AddItemToMengenDictionary(artikel, auspraegungId, mengePositionen, _mdeSollbelegeChargen)
    End Sub


    Private Function GetItemFromMengenDictionary(ByVal artikel As String, ByVal auspraegungId As Integer,
                                                 ByVal mengenDictionary As IDictionary(Of String, MengePositionItemCollection)) _
        As MengePositionItemCollection
        ' An unknown key yields a new empty collection that is not stored, so callers can test Any
        ' without a null check.
        Dim key As String = GetArtikelVarianteKey(artikel, auspraegungId)

        If mengenDictionary.ContainsKey(key) Then
            Return mengenDictionary(key)
        Else
            Return New MengePositionItemCollection
        End If
    End Function

    Private Function GetSollchargenBestandVerwendet(ByVal artikel As String, ByVal auspraegungId As Integer) As MengePositionItemCollection
        Return GetItemFromMengenDictionary(artikel, auspraegungId, _sollchargenBestandVerwendet)
    End Function

    Private Function GetMdeSollbelegeChargen(ByVal artikel As String, ByVal auspraegungId As Integer) As MengePositionItemCollection
        Return GetItemFromMengenDictionary(artikel, auspraegungId, _mdeSollbelegeChargen)
    End Function

#End Region

#Region "Toleranzmengen"


    Private Sub ToleranzmengenHinzufuegen(ByVal mdePos As MdeBelegPosition, ByVal faPos As BelegPosition, ByVal mengeBasis As Decimal)

        ' Only article positions under a type with a tolerance mode get limits; the FA line
        ' argument only selects this overload.
        If mdePos.lPosType <> MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then
            ' Leistungsposition noch nicht für MDE freigegeben
            Exit Sub
        End If

        If Me.MdeBelegart.ToleranzModus = MdeEnum.MdeToleranzModus.Keine Then
            Exit Sub
        End If

        ToleranzmengenHinzufuegen(mdePos, mengeBasis)
    End Sub

    Private Sub ToleranzmengenHinzufuegen(ByVal mdePos As MdeBelegPosition, ByVal fa As Beleg, ByVal mengeBasis As Decimal)

        ' Same guards as the FA-line overload; this one is used for the produced-article position.
        If mdePos.lPosType <> MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then
            'Leistungsposition noch nicht für MDE freigegeben
            Exit Sub
        End If

        If Me.MdeBelegart.ToleranzModus = MdeEnum.MdeToleranzModus.Keine Then
            Exit Sub
        End If

        ToleranzmengenHinzufuegen(mdePos, mengeBasis)

    End Sub

    Private Sub ToleranzmengenHinzufuegen(ByVal mdePos As MdeBelegPosition, ByVal mengeBasis As Decimal)
        Try
            ' The engine is created once, with the document current at that moment, and then
            ' reused for all later positions of this converter.
            If ToleranzEngine Is Nothing Then
                ToleranzEngine = New LagerToleranzEngine(_man, Me.MdeBeleg, Nothing, New ApplicationStateInfo())
            End If
            Dim toleranzItem As MdeBelegartToleranzItem = ToleranzEngine.GetToleranzItem(mdePos.Artikelnummer, mdePos.AuspraegungID, Me.MdeBelegart.ToleranzModus)

            ' Limits accumulate with each addition: mengeBasis 200 with 5 % under-delivery adds
            ' 190 to MengeBasisMin, and with 10 % over-delivery adds 220 to MengeBasisMax. A
            ' missing percentage leaves that limit untouched.
            If toleranzItem IsNot Nothing Then
                Dim toleranzMenge As Decimal

                If toleranzItem.UnterlieferungProzent.HasValue Then
                    toleranzMenge = mengeBasis * (1 - (toleranzItem.UnterlieferungProzent.Value / 100))
                    mdePos.MengeBasisMin += toleranzMenge
                End If

                If toleranzItem.UeberlieferungProzent.HasValue Then
                    toleranzMenge = mengeBasis * (1 + (toleranzItem.UeberlieferungProzent.Value / 100))
                    mdePos.MengeBasisMax += toleranzMenge
                End If
            End If
            ' Engine errors are moved to Errors and cleared, so each message is reported once.
            If ToleranzEngine.Errors.Any Then
                ToleranzEngine.Errors.CopyTo(Errors)
                ToleranzEngine.Errors.Clear()
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub

#End Region

#Region "Timestamps"

    Private Sub SetTimestamp(ByVal stampObject As Object, ByVal lMode As MdeEnum.MDE_TIMESTAMP)

        ' Appends one line per call to _timestampText while the protocol is enabled. The argument
        ' is checked first, so Nothing throws even when timestamps are off.
        If stampObject Is Nothing Then
            Throw New ArgumentNullException("stampObject", "kein Objekt zur Zeitmessung angegeben")
        End If

        If TimestampsEnabled = False Then Exit Sub
        Try
            If FreigabeProtokollAktiv = False Then
                Exit Sub
            End If

            Dim mdeBelegPos As MdeBelegPosition
            Dim olBeleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg
            Dim olBelegPos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition
            Dim olBelegStl As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste
            Dim faBeleg As Beleg
            Dim faBelegPos As BelegPosition

            Dim currentDate As Date = Now
            ' Timer is the seconds since midnight and gives finer resolution than the date text.
            Dim currentTimer As Double = Timer
            Dim messageText As String
            Dim action As String
            Dim objectTyp As String
            Dim objectText As String = ""

            Select Case lMode
                Case MdeEnum.MDE_TIMESTAMP.MDE_TIMESTAMP_START
                    action = "Start"
                Case MdeEnum.MDE_TIMESTAMP.MDE_TIMESTAMP_END
                    action = "Ende"
                Case MdeEnum.MDE_TIMESTAMP.MDE_TIMESTAMP_PRINT_START
                    action = "Belegdruck - Start"
                Case MdeEnum.MDE_TIMESTAMP.MDE_TIMESTAMP_PROTOKOLL_START
                    action = "Protokoll - Start"
                Case Else
                    action = "<unbekannt>"
            End Select

            ' Select Case True takes the first matching type, so the order of these checks decides
            ' the label for an object that matches several.
            Select Case True
                Case TypeOf stampObject Is MdeBelegConverterPps
                    objectTyp = "Beleg-Converter"

                Case TypeOf stampObject Is MdeBeleg
                    objectTyp = "MDE-Beleg"

                Case TypeOf stampObject Is MdeBelegPosition
                    objectTyp = "MDE-Pos."
                    mdeBelegPos = CType(stampObject, MdeBelegPosition)
                    objectText = CStr(mdeBelegPos.PosIndex)

                Case TypeOf stampObject Is Renlarex.OfficeLine.Wawi.BelegEngine.Beleg
                    olBeleg = CType(stampObject, Renlarex.OfficeLine.Wawi.BelegEngine.Beleg)
                    objectTyp = "Beleg"
                    objectText = CStr(olBeleg.Belegnummer)

                Case TypeOf stampObject Is Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition
                    objectTyp = "Pos."
                    olBelegPos = CType(stampObject, Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition)
                    objectText = olBelegPos.Positionsnummer

                Case TypeOf stampObject Is Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste
                    objectTyp = "Stck."
                    olBelegStl = CType(stampObject, Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste)
                    objectText = CStr(olBelegStl.Sortierung)

                Case TypeOf stampObject Is Beleg
                    faBeleg = CType(stampObject, Beleg)
                    objectTyp = "FaBeleg"
                    objectText = CStr(faBeleg.BelegHandle)

                Case TypeOf stampObject Is BelegPosition
                    faBelegPos = CType(stampObject, BelegPosition)
                    objectTyp = "FaPos."
                    objectText = CStr(faBelegPos.Position)

                Case Else
                    objectTyp = TypeName(stampObject)
            End Select

            ' Line shape: date and timer, then a tab, the type label, the object text and the
            ' action; an FA with handle 4711 at start gives '<date>  <timer>: <tab>FaBeleg 4711 -
            ' Start'.
            messageText = String.Format("{0}: {1} {2} - {3}",
                                        CStr(currentDate) & "  " & CStr(currentTimer),
                                        vbTab & objectTyp, objectText,
                                        action)

            If Len(_timestampText) > 0 Then _timestampText &= vbCrLf
            _timestampText &= messageText

        Catch
            Throw
        End Try
    End Sub

    Private Sub SaveTimestamps()
        Try

            ' Writes the collected text once per list run, depending on TimestampLocation:
            ' appended to a file, appended to the document memo followed by a save, or nowhere.
            If TimestampsEnabled = False Then Exit Sub
            If TimestampLocation = MdeEnum.MDE_TIMESTAMP_LOCATIONS.MDE_TIMESTAMP_LOCATION_FILE Then
                Dim dateiName As String = FreigabeProtokollDateiname

                dateiName = dateiName.Replace("$D$", Today.ToString("yyyy-MM-dd"))
                ' 'HH' is the 24-hour clock, so 14:05:09 becomes 140509. $D$ takes the date as
                ' yyyy-MM-dd.
                dateiName = dateiName.Replace("$T$", TimeOfDay.ToString("HHmmss"))

                ' The base folder is the folder of the executing assembly, moved up one level when
                ' its path contains '\Shared'.
                Dim freigabeProtokollVerzeichnis As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)

                If freigabeProtokollVerzeichnis.Contains("\Shared") Then
                    freigabeProtokollVerzeichnis = Directory.GetParent(freigabeProtokollVerzeichnis).FullName
                End If

                ' A configured location is joined below the base folder. Its leading separator is
                ' removed first, because Path.Combine treats a second argument such as
                ' '\Protokolle' as rooted and would drop the base folder.
                If Len(FreigabeProtokollSpeicherort) > 0 Or InStr(1, FreigabeProtokollSpeicherort, Path.DirectorySeparatorChar) > 0 Then

                    Dim tmpSpeicherort As String = FreigabeProtokollSpeicherort
                    If Left(tmpSpeicherort, 1) = Path.DirectorySeparatorChar Then
                        tmpSpeicherort = Mid(tmpSpeicherort, 2)
                    End If
                    freigabeProtokollVerzeichnis = Path.Combine(freigabeProtokollVerzeichnis, tmpSpeicherort)
                End If

                ' Missing folders are created, so a new location needs no setup.
                If Not Directory.Exists(freigabeProtokollVerzeichnis) Then
                    Directory.CreateDirectory(freigabeProtokollVerzeichnis)
                End If

                dateiName = Path.Combine(freigabeProtokollVerzeichnis, dateiName)

                Dim fs As FileStream
                ' Existing files are opened for appending and new ones are created; the Seek to
                ' the end keeps both cases appending. Text is written in Encoding.Default.
                If File.Exists(dateiName) Then
                    fs = New FileStream(dateiName, FileMode.Append, FileAccess.Write)
                Else
                    fs = New FileStream(dateiName, FileMode.OpenOrCreate, FileAccess.Write)
                End If
                Dim sw As StreamWriter
                sw = New StreamWriter(fs, System.Text.Encoding.Default)

                sw.BaseStream.Seek(0, SeekOrigin.End)

                sw.WriteLine(TimestampText)
                sw.Flush()

                sw.Close()
                fs.Close()

            ElseIf TimestampLocation = MdeEnum.MDE_TIMESTAMP_LOCATIONS.MDE_TIMESTAMP_LOCATION_MEMO Then
                ' Memo mode needs a current document. The text is appended after a blank line, and
                ' the save is attempted with any error ignored.
                If Me.MdeBeleg Is Nothing Then
                    Exit Sub
                End If

                If Len(Me.MdeBeleg.Memo) > 0 Then Me.MdeBeleg.Memo &= vbCrLf & vbCrLf
                Me.MdeBeleg.Memo &= TimestampText
                Try
                    Me.MdeBeleg.Save(MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, False)
                Catch ex As Exception
                    'Hier sind Fehler nicht kritisch
                End Try

            Else
                Exit Sub
            End If

        Catch
            Throw
        End Try
    End Sub

#End Region

#Region "MdeLosgroessenSplit"
    ''' <summary>
    ''' One lot-size split record, fixed after construction. It holds an FA, its quantity and lot
    ''' size in a common unit, the parent FA for sub-orders, and the FA that caused the split.
    ''' </summary>
    Private Class MdeLosgroessenSplit
        Public ReadOnly FaBelId As Integer
        Public ReadOnly FaBelIdParent As Integer
        Public ReadOnly FaBelIdSplitVerursacher As Integer
        Public ReadOnly SollmengeBasis As Decimal
        Public ReadOnly LosgroesseBasis As Decimal

        ''' <summary>
        ''' Root record: the FA is its own split cause and has no parent (0).
        ''' </summary>
        Public Sub New(ByVal faBelId As Integer, ByVal sollmengeBasis As Decimal, ByVal losgroesseBasis As Decimal)
            Me.FaBelId = faBelId
            Me.SollmengeBasis = sollmengeBasis
            Me.LosgroesseBasis = losgroesseBasis
            Me.FaBelIdSplitVerursacher = faBelId
        End Sub

        ''' <summary>
        ''' Sub-order record linked to its parent FA and to the root cause.
        ''' </summary>
        Public Sub New(ByVal faBelId As Integer, ByVal sollmengeBasis As Decimal, ByVal losgroesseBasis As Decimal,
                       ByVal faBelIdParent As Integer, ByVal faBelIdSplitVerursacher As Integer)
            Me.FaBelId = faBelId
            Me.SollmengeBasis = sollmengeBasis
            Me.LosgroesseBasis = losgroesseBasis
            Me.FaBelIdParent = faBelIdParent
            Me.FaBelIdSplitVerursacher = faBelIdSplitVerursacher
        End Sub

        ''' <summary>
        ''' True once a record with a non-zero lot size exists for the FA, which keeps
        ''' ConvertPpsBeleg2MdeBeleg from recording the FA twice.
        ''' </summary>
        Public Shared Function FaMitLosgroessenSplit(ByVal faBelId As Integer, ByVal mdeLosgroessenSplit As IList(Of MdeLosgroessenSplit)) As Boolean
            Return mdeLosgroessenSplit.Any(Function(p) p.FaBelId = faBelId AndAlso p.LosgroesseBasis <> 0)
        End Function

        ''' <summary>
        ''' Distinct positive cause ids, one per root, which SplitSollbelegNachLosgroessen walks.
        ''' </summary>
        Public Shared Function GetFaListSplitVerursacher(ByVal mdeLosgroessenSplit As IList(Of MdeLosgroessenSplit)) As IList(Of Integer)
            Return (From p In mdeLosgroessenSplit
                    Where p.FaBelIdSplitVerursacher > 0
                    Select p.FaBelIdSplitVerursacher).Distinct.ToList
        End Function

    End Class
#End Region

#End Region

End Class
End Namespace
