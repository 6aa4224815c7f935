' Imports rows from a file into MDE documents. Initialize resolves the MDE document type, the
' matching ABF document type, the pallet licence and the mapping. Import then hands the file to a
' FileImporter and passes the resulting import ID to ImportBelege. ImportBelege reads the staged
' records for that ID, gets a document and adds one position per record, merges the positions and
' saves each document, stopping early when the connection reports a pending rollback. Initialize
' must run first, because the type fields it sets drive PrepareUseFields, PalettenManager and the
' save steps. Errors from every step go to the shared Errors list, the Protokoll and the logs.
Option Explicit On

Imports log4net
Imports Renlarex.OfficeLine.Data
Imports belnetor.OfficeLine.Wawi.MDE
Imports Renlarex.OfficeLine.Shared
Imports belnetor.OfficeLine.Integration
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.OfficeLine.Wawi.UI.Basic
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.UI.Belege.DataAccess
Imports belnetor.OfficeLine.Wawi.UI.Belege.Helper
Imports TraceLog = belnetor.OfficeLine.Wawi.UI.Belege.Helper.TraceLog
Imports PalettenIntegrationFactory = belnetor.OfficeLine.Wawi.MDE.PalettenIntegrationFactory
Imports belnetor.OfficeLine.Wawi.UI.Basic.Helper
Imports belnetor.OfficeLine.Wawi.UI.Basic.BusinessLogic
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports belnetor.OfficeLine.Wawi.UI.Belege.My.Resources
Imports belnetor.OfficeLine.Shared
Imports System.Reflection

Namespace BusinessLogic
    ''' <summary>
    ''' Importer for document data, built on ImporterBase. It keeps per-instance state such as the
    ''' resolved document types, the imported documents keyed by string and the pallet bookkeeping
    ''' between Initialize and ImportBelege.
    ''' </summary>
    Public Class BelegImporter
        Inherits ImporterBase

#Region "Logging"
        '
        ' Klassen-Deklaration --------------------------------------------------------------------: 
        ' Klassespezifische Eigenschaften und Methoden zum Loggen(Log4Net)
        '
        Private Shared _log As ILog
        ''' <summary>
        ''' Fetches the logger on first access and caches it in a Shared field, so all instances of
        ''' this class use the same ILog.
        ''' </summary>
        Public Overrides ReadOnly Property Log() As ILog
            Get
                If _log Is Nothing Then
                    _log = BasicBelegeFunctions.GetLogger()
                End If
                Return _log
            End Get
        End Property
        ' Sub-Klasse spezifischer LogName
        Private Shared _logName As String
        ''' <summary>
        ''' Resolved by reflection from the getter's declaring type, so it yields the class name
        ''' "BelegImporter" and is computed only once per process.
        ''' </summary>
        Public Overrides ReadOnly Property LogName() As String
            Get
                If String.IsNullOrEmpty(_logName) Then
                    _logName = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
                End If
                Return _logName
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Set to False in Initialize; nothing else in this class reads it.
        ''' </summary>
        Private _einzelpreisImportDefinitionAndMappingExists As Boolean = False
        ''' <summary>
        ''' True only when both MdeBasicFunctions.HatRVB and the pallet licence check succeed in
        ''' Initialize; PalettenManager returns Nothing while this is False.
        ''' </summary>
        Private _mitPaletten As Boolean = False

        ''' <summary>Konstruktor</summary>
        Public Sub New()
            Log.DebugFormat("[{0}] {1}: {2}", LogName, "[ctor]", "noop")
            TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, "[ctor]", "noop")
        End Sub

        ' MDE-Beleg
        Private _mdeBelegart As MdeBelegart
        Public ReadOnly Property MdeBelegart As MdeBelegart
            Get
                Return _mdeBelegart
            End Get
        End Property

        ' Abf-Beleg
        Private _abfBelegart As Renlarex.OfficeLine.Wawi.BelegBasic.Belegart
        Public ReadOnly Property AbfBelegart As Renlarex.OfficeLine.Wawi.BelegBasic.Belegart
            Get
                Return _abfBelegart
            End Get
        End Property

        ''' <summary>Beleg-Wirkung vom Typ IBestandsWirkung (n.Def.)/Beleg Wirkung != 0/Wirkung von Beleg-Positionen != 0; Abf-Bestands-Wirkung hat Vorrang vor Mde-Bestandswirkung.</summary>
        Public ReadOnly Property BestandsWirkung As Short
            Get
                ' ABF type wins over MDE type. If the ABF effect is -1, the result is -1 whatever
                ' the MDE type says. If the ABF effect is 0 and the MDE effect is 1, the result is
                ' 1. If neither type is set or both are 0, the result is 0.
                If _abfBelegart IsNot Nothing AndAlso _abfBelegart.LagerbuchungWirkung <> 0 Then
                    Return _abfBelegart.LagerbuchungWirkung
                End If
                If _mdeBelegart IsNot Nothing AndAlso _mdeBelegart.BestandsWirkung <> 0 Then
                    Return _mdeBelegart.BestandsWirkung
                End If
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Lazily created by MdeBelege and never cleared in this class, so documents collected by
        ''' earlier ImportBelege calls on the same instance stay in it.
        ''' </summary>
        Private _mdeBelege As Dictionary(Of String, MdeBeleg)
        ''' <summary>
        ''' Reset to an empty string in Initialize just before InitializeQuellBelegarten runs.
        ''' </summary>
        Private _quellBelegarten As String
        Public Property QuellBelegarten As String
            Get
                Return _quellBelegarten
            End Get
            Set(ByVal value As String)
                _quellBelegarten = value
            End Set
        End Property

        ''' <summary>BelegSammlung (dictionary) der importierten Belege</summary>
        ''' <returns>Dictionary(Of BelegSchluessel, MdeBeleg)</returns>
        Public ReadOnly Property MdeBelege As Dictionary(Of String, MdeBeleg)
            Get
                ' Created on first access so callers never see Nothing, even before any record has
                ' been imported.
                If _mdeBelege Is Nothing Then
                    _mdeBelege = New Dictionary(Of String, MdeBeleg)
                End If
                Return _mdeBelege
            End Get
        End Property

        ''' <summary>
        ''' Builds a new MdeBelege collection on every access, filled from the dictionary in its
        ''' enumeration order; changes to the returned collection do not affect the dictionary.
        ''' </summary>
        Public ReadOnly Property ToMdeBelege As MdeBelege

            Get
                Dim mdeBelegCollection As New MdeBelege()
                For Each schluessel As String In MdeBelege.Keys
                    mdeBelegCollection.Add(MdeBelege(schluessel))
                Next
                Return mdeBelegCollection
            End Get

        End Property

        Private _artikelHelperCollection As Dictionary(Of String, ArtikelHelperOL)
        ''' <summary>
        ''' Lazily created, string-keyed cache of article helpers, exposed only within the assembly.
        ''' </summary>
        Friend ReadOnly Property ArtikelHelperCollection As IDictionary(Of String, ArtikelHelperOL)
            Get
                If _artikelHelperCollection Is Nothing Then
                    _artikelHelperCollection = New Dictionary(Of String, ArtikelHelperOL)
                End If
                Return _artikelHelperCollection
            End Get
        End Property

        Private _palettenLagerpositionen As PalettenLagerpositionen
        ''' <summary>
        ''' Holds extra (transfer) stock positions that come from pallets. ImportBelege clears it at
        ''' the start of each run, so entries never carry over between imports.
        ''' </summary>
        Friend ReadOnly Property PalettenLagerpositionen As PalettenLagerpositionen
            Get
                If _palettenLagerpositionen Is Nothing Then
                    _palettenLagerpositionen = New PalettenLagerpositionen
                End If
                Return _palettenLagerpositionen
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the mandant in Initialize. It stays Nothing until Initialize has run.
        ''' </summary>
        Private _mapping As UiBelegeMapping
        Public ReadOnly Property Mapping As UiBelegeMapping
            Get
                Return _mapping
            End Get
        End Property

        ' PalettenManager für MIT
        Private _erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart
        ''' <summary>
        ''' Created on demand by PalettenManager and then reused for the lifetime of this importer.
        ''' </summary>
        Private _palettenManager As IPalettenManager
        Public ReadOnly Property PalettenManager As IPalettenManager
            Get
                Try
                    ' Creation needs _mitPaletten and _mdeBelegart from Initialize; without pallet
                    ' licensing the property returns Nothing and no manager is ever created.
                    If _palettenManager Is Nothing Then
                        If Not _mitPaletten Then
                            Return Nothing
                        End If

                        ' The MDE document type code is passed both as the source and as the
                        ' tracking type code, together with the MobileBeleg event type for both,
                        ' an empty computer name and a zero ID.
                        _palettenManager = PalettenIntegrationFactory.CreatePalettenManager(
                            Mandant,
                            TrackingEventType.MobileBeleg,
                            _mdeBelegart.Kennzeichen,
                            String.Empty, ' wawiComputername
                            Errors,
                            TrackingEventType.MobileBeleg,
                            _mdeBelegart.Kennzeichen,
                            0L,
                            String.Empty,
                            True)

                        If _palettenManager Is Nothing Then
                            Throw New OfficeLineException("PalettenManager initialisieren fehlgeschlagen.")
                        End If
                        ' Once this assignment runs, pallet errors land in the same list the
                        ' importer reports, so callers check a single Errors collection.
                        _palettenManager.Errors = Errors ' Auf gemeinsame Fehlerliste mit dem BelegManager zeigen.
                    End If
                    Return _palettenManager
                Catch ex As Exception
                    TraceLog.LogException(ex)
                    ToolsErrors.LogError(ex, Errors)
                    Return Nothing
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Returns True only when the base initialisation succeeds and no exception occurs while
        ''' resolving types, licences and mapping. Null arguments throw, but other failures are
        ''' logged to Errors and return False.
        ''' </summary>
        Public Overrides Function Initialize(ByVal man As Mandant, ByVal importdef As UiImportDefinition, ByVal silent As Boolean) As Boolean

            ' Argumente prüfen
            If man Is Nothing Then
                ' These checks sit outside the Try, so ArgumentNullException reaches the caller
                ' instead of being turned into a False result.
                Throw New ArgumentNullException(NameOf(man))
            End If

            If importdef Is Nothing Then
                Throw New ArgumentNullException(NameOf(importdef))
            End If

            ' The method name is read by reflection and used only as the source tag in log lines.
            Dim sourcename As String = MethodBase.GetCurrentMethod().Name

            Try

                Log.DebugFormat("[{0}] {1}: {2}", LogName, sourcename, "gestartet")
                TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, sourcename, "gestartet")

                ' The base call sets up Mandant, Importdefinition and the protocol table;
                ' everything below relies on those members being set.
                If MyBase.Initialize(man, importdef, silent) Then
                    ' Initialisierung von Mandant, Importdefinition und Protokolltabelle
                    ' Import-Definitionsspalten mit UserDefinedFields (FieldNames) laden ..

                    ' Daten-Objekte nur einmal laden
                    If Me.Importdefinition.SpaltenCollection IsNot Nothing AndAlso Me.Importdefinition.SpaltenCollection.Count > 0 Then
                        ' Daten-Objekte nur einmal laden
                        Try
                            ' A lookup failure is rethrown as an OfficeLineException naming the
                            ' type code. The outer Catch then logs it and Initialize returns
                            ' False.
                            _mdeBelegart = MdeBelegarten.MdeBelegArt(Me.Mandant, importdef.MdeBelegartPositive)
                        Catch
                            ' keine MDE-Belegart zu diesem Belegart-Kennzeichen.
                            Throw New OfficeLineException(String.Format("MDE-Belegart '{0}' nicht vorhanden.", importdef.MdeBelegartPositive))
                        End Try

                        ' Only purchase (EK) or sales (VK) MDE types are accepted, each mapped to
                        ' its own capture type value (4100 for EK, 4000 for VK). Any other MDE
                        ' type aborts initialisation. When the column collection is empty this
                        ' block is skipped and _mdeBelegart and _erfassungsart stay unset.
                        If _mdeBelegart.IstEKBeleg Then
                            _erfassungsart = CType(4100, Renlarex.OfficeLine.Wawi.Tools.Erfassungsart)
                        ElseIf _mdeBelegart.IstVKBeleg Then
                            _erfassungsart = CType(4000, Renlarex.OfficeLine.Wawi.Tools.Erfassungsart)
                        Else
                            Throw New OfficeLineException(String.Format("MDE-Belegart '{0}' ist nicht für ABF-Belege konfiguriert.", importdef.MdeBelegartPositive))
                        End If
                    End If

                    ' ABF-Beleg
                    Try
                        ' Failure here does not stop initialisation. If _mdeBelegart is still
                        ' unset or no type matches, the exception is swallowed and _abfBelegart
                        ' becomes Nothing, so BestandsWirkung falls back to the MDE type.
                        Dim belegartenSammlung As New Belegarten
                        Dim tempAbfBelegart As Renlarex.OfficeLine.Wawi.BelegBasic.Belegart = belegartenSammlung.Belegart(Me.Mandant, _erfassungsart, _mdeBelegart.StandardBelegartKennzeichen)
                        _abfBelegart = tempAbfBelegart
                    Catch ex As Exception
                        ' ABF-Beleg nicht ermittelt
                        _abfBelegart = Nothing
                    End Try

                    ' Lizenzen
                    _mitPaletten = MdeBasicFunctions.HatRVB()
                    ' The pallet licence is checked only when HatRVB returned True, and a missing
                    ' licence turns pallet handling off again.
                    If _mitPaletten AndAlso Not MdeBasicFunctions.HatPalettenLizenz(Me.Mandant, True) Then
                        _mitPaletten = False
                    End If
                    ' Importparameter und Voreinstellungen
                    _quellBelegarten = String.Empty
                    ' Import-Mapping (falls vorhanden) laden...
                    _mapping = UiBelegeMappingDataProvider.Load(Me.Mandant)
                    ' Defaults the document date to today, with 0 passed as the year argument.
                    SetBelegdatumAndBelegjahr(Today.Date, 0)
                    _einzelpreisImportDefinitionAndMappingExists = False
                    ' Runs after _quellBelegarten has been reset, so it starts from an empty
                    ' string.
                    InitializeQuellBelegarten()

                    Return True
                End If

                Return False

            Catch ex As Exception
                TraceLog.LogException(ex)
                ToolsErrors.LogError(ex, Errors)
                Return False
            End Try

        End Function


        ''' <summary>Execute setup tasks for performimg the actual import, at this point the import definition and associated column mappings (if necessary) have been persisted in the table  </summary>
        Public Overrides Function PrepareUseFields() As Boolean

            ' Umdefinierte Importfelder vorbereiten
            Dim count As Integer = Importdefinition.Errors.Count
            ' Only the EK capture value selects the EK field sets; the VK value and an unset
            ' capture type both use the VK sets.
            If _erfassungsart = CType(4100, Renlarex.OfficeLine.Wawi.Tools.Erfassungsart) Then
                Importdefinition.PrepareUserDefinedFields("abaUIBelege", "EKBeleg")
                Importdefinition.PrepareUserDefinedFields("abaUIBelege", "EKBelegPosition")
            Else
                Importdefinition.PrepareUserDefinedFields("abaUIBelege", "VKBeleg")
                Importdefinition.PrepareUserDefinedFields("abaUIBelege", "VKBelegPosition")
            End If

            ' Compares the error count before and after the preparation. For example, with 2
            ' errors before: still 2 afterwards means the errors are copied and the method returns
            ' True; 3 afterwards means they are copied and it returns False. No errors at all
            ' means nothing is copied.
            If Importdefinition.Errors.Count > 0 AndAlso Importdefinition.Errors.Count <= count Then
                Importdefinition.Errors.CopyTo(Errors)
            End If
            If Importdefinition.Errors.Count > count Then
                Importdefinition.Errors.CopyTo(Errors)
                Return False
            End If
            Return True

        End Function

        ''' <summary>
        ''' Reads up to maxRecords rows through a FileImporter that shares this importer's Protokoll
        ''' and Message, without running ImportBelege. Exceptions reach the caller unchanged.
        ''' </summary>
        Public Overrides Function ImportPrewView(ByVal file As String, maxRecords As Integer) As UiStringCollection

            Try
                Dim preImporter As New FileImporter(Mandant, file, Importdefinition, "abaUIBelege") With {
                     .Protokoll = Protokoll,
                     .Message = Message
                }
                Return preImporter.ImportPrewView(maxRecords)
            Catch ex As Exception
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Two stages: the FileImporter loads the file rows, then ImportBelege turns the stored
        ''' rows for the import ID into documents. Any exception is logged and rethrown.
        ''' </summary>
        Public Overrides Sub Import(ByVal file As String)

            Dim sourcename As String = MethodBase.GetCurrentMethod().Name
            Dim meldung As String = ""

            Try
                Log.DebugFormat("[{0}] {1}: {2}", LogName, sourcename, "gestartet")
                TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, sourcename, "gestartet")

                Dim importer As New FileImporter(Mandant, file, Me.Importdefinition, "abaUIBelege") With {
                    .Protokoll = Me.Protokoll,
                    .Message = Me.Message
                }

                ' This loads the file rows and provides ImportId, ImportedRecords and TotalRecords
                ' for the steps below.
                importer.Import()


                ' If the file importer gives back an ID of 0 or less, a fresh ID is requested for
                ' the program so later steps still have a positive key.
                Me.SetImportId(importer.ImportId)
                ' Datei wurde nicht in die Protokolltabelle geschrieben
                If Me.ImportId <= 0 Then
                    Me.SetImportId(UiBasicFunctions.GetNewImportId(Me.Mandant, Me.Importdefinition.ProgrammId))
                End If

                ' With no imported rows only a warning is logged and ImportBelege is skipped, so
                ' the file is not archived.
                If importer.ImportedRecords = 0 Then
                    meldung = String.Format(Resources.X0_von_X1_Records_importiert_X2, importer.ImportedRecords, importer.TotalRecords, "")
                    Protokoll.AddWarning("Dateiimport", "", meldung)
                    TraceLog.LogWarning("[{0}] {1}: {2}", LogName, sourcename, meldung)
                    Exit Sub
                End If

                meldung = String.Format(Resources.X0_von_X1_Records_importiert_X2, importer.ImportedRecords, importer.TotalRecords, "")
                Protokoll.AddInfo("Dateiimport", "", meldung)
                TraceLog.LogInformation("[{0}] {1}: {2}", LogName, sourcename, meldung)

                ' The file is archived only when ImportBelege returns True and the importer is not
                ' in silent mode.
                If Me.ImportBelege(Me.ImportId) AndAlso Not Me.IsSilent Then
                    Try
                        ' Archive errors are only logged as a warning, so a successful import is
                        ' not reported as failed because of a move problem.
                        UiBasicFunctions.MoveFileToArchiv(file, "Archiv")
                    Catch ex As Exception
                        meldung = String.Format(Resources.Importdatei_archivieren_fehlgeschlagen__X0, ex.Message)
                        Protokoll.AddWarning("Dateiimport", "", meldung)
                        TraceLog.LogWarning("[{0}] {1}: {2}", LogName, sourcename, meldung)
                    End Try
                End If

            Catch ex As Exception
                Log.ErrorFormat("[{0}] {1}: {2}", LogName, sourcename, ex.Message)
                TraceLog.LogError("[{0}] {1}: {2}", LogName, sourcename, ex.Message)
                TraceLog.LogException(ex)
                ' The bare Throw rethrows the exception with its original stack trace after
                ' logging.
                Throw
            End Try


        End Sub

        ''' <summary>
        ''' Returns True only when the record loop and the save loop finish without an exception and
        ''' without a pending rollback. Per-record problems only add to Errors and do not change the
        ''' result. The counters drive the progress meter.
        ''' </summary>
        Public Function ImportBelege(ByVal importId As Integer) As Boolean

            Dim rs As IGenericRecordset = Nothing
            Dim retValue As Boolean
            Dim sourcename As String = MethodBase.GetCurrentMethod().Name
            Dim beleg As MdeBeleg = Nothing

            ' Starts as False so that every early exit, including the Catch path, reports failure.
            retValue = False

            ' Initialize Message.Meter..
            TotalRecords = 0
            ' Counters are reset on each call, so the progress values refer only to this run.
            ImportedRecords = 0
            CurrentRecord = 0

            Try
                Log.DebugFormat("[{0}] {1}: {2}", LogName, sourcename, "gestartet")
                TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, sourcename, "gestartet")

                ' Initialisierung
                If Not importId = Me.ImportId Then
                    SetImportId(importId)
                End If

                ' Prüfen der definitions und Einstellungen 
                Log.InfoFormat("[{0}] {1}: {2}  ImportID={3}; Importdefinition={4}; ", LogName, sourcename, "Importparameter:", Me.ImportId, Importdefinition.DefinitionName)
                TraceLog.LogInformation("[{0}] {1}: {2}  ImportID={3}; Importdefinition={4}; ", LogName, sourcename, "Importparameter:", Me.ImportId, Importdefinition.DefinitionName)

                ' Sammlung der zusätzlich zu buchenden (Umlagerungs)Lagerpositionen aus Paletten löschen.
                PalettenLagerpositionen.Clear()

                ' Datensätze holen zum Importieren...
                rs = Mandant.MainDevice.GenericConnection.OpenRecordset(SqlUIBelege.UIRecordSelect(Mandant, Me.ImportId), False)
                ' Moving to the last record and back is done to get a usable RecordCount before
                ' the loop. For an empty set TotalRecords stays 0.
                If Not rs.BOF And Not rs.EOF Then
                    ' Metered.Count
                    rs.MoveLast()
                    rs.MoveFirst()
                    TotalRecords = rs.RecordCount
                End If

                ' Precheck für Belegdaten...
                If TotalRecords > 0 Then
                    ' Validation runs only when there are records, so an empty import goes on to
                    ' the save and date steps and can still return True.
                    If Not ValidateBeforeImport() Then
                        retValue = False
                        Return retValue
                    End If
                End If

                ' Importdefinitionen und mapping liegt (logisch) vor; protokollieren...
                Dim statusInfo As String = ""
                Dim meldung As String = String.Format(Resources.status_X0_Datensaetze_werden_importiert, TotalRecords.ToString)

                Protokoll.AddInfo("", statusInfo, meldung)
                Log.InfoFormat("[{0}] {1}: {2}", LogName, sourcename, meldung)
                TraceLog.LogInformation("[{0}] {1}: {2}", LogName, sourcename, meldung)

                ' Importschleife beginnen..
                Message.DoMeterInit(My.Resources.statusBelegdatenWerdenImportiert, TotalRecords)
                Log.InfoFormat("[{0}] {1}: {2} {3}", LogName, sourcename, "RecordCount:", TotalRecords)
                TraceLog.LogInformation("[{0}] {1}: {2} {3}", LogName, sourcename, "RecordCount:", TotalRecords)

                ' Each record yields one position. A document failure skips that record's
                ' position, and a position failure is logged without adding to ImportedRecords;
                ' both cases move on to the next record.
                While Not rs.BOF And Not rs.EOF
                    Log.InfoFormat("[{0}] {1}: {2}", LogName, sourcename, UiBasicFunctions.FormatUiMessage("next Record", rs))
                    TraceLog.LogInformation("[{0}] {1}: {2}", LogName, sourcename, UiBasicFunctions.FormatUiMessage("next Record", rs))
                    CurrentRecord += 1

                    ' Mde-Beleg initialisieren und "pre" importieren (Import nur übergreifende Belegdaten)
                    beleg = Nothing

                    Log.InfoFormat("[{0}] {1}: {2}", LogName, sourcename, "MDE-Beleg erzeugen...")
                    ' GetMdeBeleg supplies the document for the current record, and
                    ' SetMdeBelegProperties copies its document-level fields from the record. A
                    ' False result from the latter is treated like an exception.
                    Try
                        beleg = GetMdeBeleg(rs)
                        ' Mde-Beleg-Importrecord entschlüsseln und in die Beleg-Properties verteilen
                        If Not SetMdeBelegProperties(beleg, rs) Then
                            Throw New OfficeLineException("MDE-Belegeigenschaften importieren fehlgeschlagen. (Pre-Import)")
                        End If
                    Catch ex As Exception
                        meldung = (UiBasicFunctions.FormatUiMessage(ex.Message, rs))
                        Log.ErrorFormat("[{0}] {1}: {2}", LogName, sourcename, meldung)
                        TraceLog.LogError("[{0}] {1}: {2}", LogName, sourcename, meldung)
                        TraceLog.LogException(ex)
                        Errors.AppendError(25020, meldung)
                        ' Wrapped in its own Try because beleg can still be Nothing when
                        ' GetMdeBeleg itself failed.
                        Try : beleg.Errors.AppendError(25020, meldung) : Catch : End Try
                        beleg = Nothing
                    End Try

                    ' Import Beleg-Positionen...
                    If beleg IsNot Nothing Then

                        Log.InfoFormat("[{0}] {1}: {2}", LogName, sourcename, "MDE-Positionen einfügen...")
                        Try
                            ' Neue Position erzeugen und in den Beleg einfügen
                            Dim newMdeBelegPosition As MdeBelegPosition = ImportPosition(beleg, rs)
                            ' Nothing from ImportPosition is raised as an exception so the shared
                            ' Catch logs the record and puts the error on the document.
                            If newMdeBelegPosition Is Nothing Then
                                Throw New OfficeLineException()
                            End If
                            ' Mde-Belegposition-Importrecord entschlüsseln und in die Beleg-Properties verteilen
                            If Not SetMdeBelegPositionProperties(newMdeBelegPosition, rs) Then
                                ' Errors... werden in Protokoll geschrieben
                            End If
                            ' Counted even when SetMdeBelegPositionProperties returns False,
                            ' because those errors are only written to the protocol.
                            ImportedRecords += 1

                        Catch ex As Exception
                            meldung = (UiBasicFunctions.FormatUiMessage(String.Format(My.Resources.errInitPositionFailedX0, ex.Message), rs))
                            Log.ErrorFormat("[{0}] {1}: {2}", LogName, sourcename, meldung)
                            TraceLog.LogError("[{0}] {1}: {2}", LogName, sourcename, meldung)
                            TraceLog.LogException(ex)
                            Errors.AppendError(25020, meldung)
                            beleg.Errors.AppendError(25020, meldung)
                        End Try
                    Else
                        ' Reached when the document step failed. That error is recorded again here
                        ' with the generic create message.
                        meldung = (UiBasicFunctions.FormatUiMessage(String.Format(My.Resources.errCreateMdeBelegFailed, ""), rs))
                        Log.ErrorFormat("[{0}] {1}: {2}", LogName, sourcename, meldung)
                        TraceLog.LogError("[{0}] {1}: {2}", LogName, sourcename, meldung)
                        Errors.AppendError(25020, meldung)
                    End If

                    ' Progress....
                    Message.DoMeterUpdate()
                    ' Progress and cursor advance on every path, so a failing record never stalls
                    ' the loop.
                    rs.MoveNext()

                End While

                Message.DoMeterRemove()

                ' Closes the cursor before saving. The Finally block calls DisposeRecordset again.
                ToolsErrors.DisposeRecordset(rs)

                ' MDE-Belegpositionen zusammenfassen
                Log.InfoFormat("[{0}] {1}: {2}", LogName, sourcename, "MDE-Belegpositionen zusammenfassen...")
                TraceLog.LogInformation("[{0}] {1}: {2}", LogName, sourcename, "MDE-Belegpositionen zusammenfassen...")
                ' Merging runs only when documents were collected, and it runs before the saves,
                ' so the saved documents hold merged positions.
                If MdeBelege.Keys.Count > 0 Then
                    MdePositionenZusammenfassen()
                End If

                ' Mde-Belege speichern...
                Log.InfoFormat("[{0}] {1}: {2}", LogName, sourcename, "MDE-Belege speichern...")
                TraceLog.LogInformation("[{0}] {1}: {2}", LogName, sourcename, "MDE-Belege speichern...")
                If MdeBelege.Keys.Count > 0 Then
                    ' Progress....
                    Message.DoMeterInit(My.Resources.statusMdeBelegeWerdenGespeichert, MdeBelege.Keys.Count)
                    Log.InfoFormat("[{0}] {1}: {2} {3}", LogName, sourcename, "Anzahl importierter MDE-Belege:", MdeBelege.Keys.Count)
                    TraceLog.LogInformation("[{0}] {1}: {2} {3}", LogName, sourcename, "Anzahl importierter MDE-Belege:", MdeBelege.Keys.Count)

                    Dim affected As Integer = 0
                    Dim succeeded As Integer = 0

                    ' Saves each collected document in turn. A failed save is logged with the
                    ' document's error summary and the loop carries on.
                    For Each belegSchluessel As String In MdeBelege.Keys

                        ' Checked before each save. Once a rollback is pending, the remaining
                        ' documents are not saved and the check after the loop returns False.
                        If Mandant.MainDevice.GenericConnection.PendingRollback Then
                            Message.DoMeterRemove()
                            Exit For
                        End If

                        beleg = MdeBelege(belegSchluessel)

                        beleg.RefreshAnzahlGesamtElemente()

                        Log.DebugFormat("[{0}] {1}: {2}", LogName, sourcename, "MDE-Beleg wird gespeichert...")
                        TraceLog.LogInformation("[{0}] {1}: {2}", LogName, sourcename, "MDE-Beleg wird gespeichert...")
                        ' The element total is refreshed just before saving, so the counts stored
                        ' by Save match the merged positions.
                        If beleg.Save(MdeEnum.MDE_SAVE_MODE.NORMAL, True) Then
                            affected += 1
                            Log.InfoFormat("[{0}] {1}: {2}", LogName, sourcename, "MDE-Beleg wurde gespeichert.")
                            TraceLog.LogInformation("[{0}] {1}: {2}", LogName, sourcename, "MDE-Beleg wurde gespeichert.")
                        Else
                            Log.ErrorFormat("[{0}] {1}: {2} {3}", LogName, sourcename, "MDE-Beleg speichern fehlgeschlagen.", beleg.Errors.GetDescriptionSummary)
                            TraceLog.LogError("[{0}] {1}: {2} {3}", LogName, sourcename, "MDE-Beleg speichern fehlgeschlagen.", beleg.Errors.GetDescriptionSummary)
                            Errors.AppendError(25020, String.Format(My.Resources.errMdeBelegSaveFailed, beleg.Errors.GetDescriptionSummary()))
                        End If

                        ' Counts every document the loop handled, whether its save succeeded or
                        ' not; affected counts only successful saves.
                        succeeded += 1

                        ' Progress....
                        Message.DoMeterUpdate()
                    Next

                    Message.DoMeterRemove()
                    Log.InfoFormat("[{0}] {1}: {2}   (ItemsAffected={3},  ItemsSucceeded={4})", LogName, sourcename, "MDE-Belege gespeichert.", affected, succeeded)
                    TraceLog.LogInformation("[{0}] {1}: {2}   (ItemsAffected={3},  ItemsSucceeded={4})", LogName, sourcename, "MDE-Belege gespeichert.", affected, succeeded)
                End If

                beleg = Nothing

                'Update ImportDatum and return the number of updated rows (1=ok, 0=failed !!) abaUIBelege
                UIBelegDataProvider.UpdateImportDatum(Mandant, Me.ImportId)


                ' A pending rollback turns the run into a failure even though the import date was
                ' already updated above.
                If Mandant.MainDevice.GenericConnection.PendingRollback Then
                    ' Rollback durchgeführt, Logfile erweitern.
                    Log.ErrorFormat("[{0}] {1}: {2}", LogName, sourcename, "PendingRollback")
                    TraceLog.LogError("[{0}] {1}: {2}", LogName, sourcename, "PendingRollback")
                    Errors.AppendError(25020, Resources.errImportCanceledByPendingRollback)
                    retValue = False
                    Return retValue
                End If

                retValue = True
                Return retValue
            Catch ex As Exception
                ' Exceptions are logged into Errors and not rethrown, so the caller only sees
                ' False.
                ToolsErrors.LogError(ex, Errors)
                Log.ErrorFormat("[{0}] {1}: {2}", LogName, sourcename, ex.Message)
                TraceLog.LogError("[{0}] {1}: {2}", LogName, sourcename, ex.Message)
                TraceLog.LogException(ex)
            Finally
                ' Runs on every exit path, so the cursor and progress meter are released even
                ' after an early return or exception.
                ToolsErrors.DisposeRecordset(rs)

                Message.DoMeterRemove()

                Log.DebugFormat("[{0}] {1}: {2}={3}", LogName, sourcename, "Returnvalue", retValue)
                TraceLog.LogVerbose("[{0}] {1}: {2}={3}", LogName, sourcename, "Returnvalue", retValue)
            End Try
            ' Reached only after the Catch block, so retValue is still False here.
            Return retValue

        End Function

    End Class

End Namespace
