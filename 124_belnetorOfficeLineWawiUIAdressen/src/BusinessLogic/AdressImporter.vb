' Imports rows from a UI staging table into OfficeLine addresses, customer or supplier accounts,
' or bank details, depending on the import mode passed to Initialize. ImportAdressen reads the
' staging rows that belong to the current import id. For each row a Get method finds or creates
' one target entity, pre-validation checks and may rewrite the row, its columns are copied onto
' the entity, and the finished entity is validated. Entities are collected in ImportedAdressData
' and saved in a second pass; saved keys go into ImportedKeys and the protocol, then bank-default
' post-treatment and the GARRITIX "created" lists run. Failures of single rows or saves accumulate
' in Errors instead of stopping the run, and Initialize must run first because it supplies the
' tenant, mode and import id.
Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Reflection
Imports System.Text
Imports System.Collections.Generic
Imports log4net

Imports Renlarex.Core
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Entities
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared

Imports belnetor.OfficeLine.Wawi.UI.Basic
Imports belnetor.OfficeLine.Wawi.UI.Basic.BusinessLogic
Imports belnetor.OfficeLine.Wawi.UI.Basic.Helper

Namespace BusinessLogic


''' <summary>
''' Holds the state of one import run: the tenant, the mode, the import id, the items collected so
''' far and the errors found. Every private step reads these fields instead of receiving them as
''' parameters.
''' </summary>
Public Class AdressImporter


#Region "Members"

#Region "Properties"

    ''' <summary>
    ''' Tenant context set by Initialize. Every database access, entity factory and GARRITIX call
    ''' goes through it, so it must be set before ImportAdressen runs. Dispose only drops the
    ''' reference.
    ''' </summary>
    Private _man As Mandant

    ''' <summary>
    ''' Obtained in Initialize from GetBelnetorTan, using the counter named after the UI table. It
    ''' selects which staging rows ImportAdressen reads and binds the protocol created in
    ''' UiProtokoll.
    ''' </summary>
    Private _importId As Integer

    ''' <summary>
    ''' Requested only while it is zero or negative, so calling Initialize again keeps the first
    ''' protocol id.
    ''' </summary>
    Private _protokollId As Integer

    Private _uiProtokoll As UiProtokoll

    ''' <summary>
    ''' Set by Initialize. Every Select Case in the class branches on it, and any value other than
    ''' the four handled modes leads to NotSupportedException.
    ''' </summary>
    Private _importMode As UiAdressenEnum.UiAdressImportModes

    ''' <summary>
    ''' Keys of items whose TrySave succeeded, each mapped to the identifier reported to the caller:
    ''' address number, account number or bank ID. The post-treatment loop uses membership here to
    ''' pick the saved items.
    ''' </summary>
    Private _importedKeys As Dictionary(Of String, UiStringCollectionItem)
    ''' <summary>
    ''' Every item touched in this run, keyed by UI key. A later row with the same key reuses the
    ''' stored item, so several rows can update one entity that is then saved once.
    ''' </summary>
    Private _importedAdressData As Dictionary(Of String, UiEntityItem)
    ''' <summary>
    ''' Collects run-wide errors and warnings. Failures of single rows and saves land here instead
    ''' of aborting the import, so callers must inspect it even when ImportAdressen returns True.
    ''' </summary>
    Private _errors As ApplicationStateInfo
    ''' <summary>
    ''' Definition passed to ImportAdressen. Its SpaltenCollection decides whether a DBNull in a row
    ''' may overwrite an entity field. Dispose disposes it.
    ''' </summary>
    Private _importdefinition As UiImportDefinition

    ''' <summary>
    ''' Staging table name derived from the mode. It is used for the row query and as the counter
    ''' name for the import id.
    ''' </summary>
    Private _uiTableName As String

#End Region


#Region "Constructor"

    ''' <summary>
    ''' Performs no setup. The importer cannot import until Initialize supplies the tenant and mode.
    ''' </summary>
    Public Sub New()
        Log.DebugFormat("[{0}] {1}: {2}", LogName, "[ctor]", "noop")
    End Sub

    ''' <summary>
    ''' Builds a TraceSource named AdressImporter and makes sure it has an EventSchemaTraceListener
    ''' called eventListener. It then switches the source to log every level, writes a fixed sample
    ''' XML payload through it as data and as an event, flushes, and returns the source.
    ''' </summary>
    Private Function InitializeTraceSource() As TraceSource

        Dim mySource = New TraceSource("AdressImporter")

        Dim isEventListenerAvailable As Boolean = False

        ' Prints every listener configured for the source to the debug output only, with its name
        ' and type.
        For Each myTraceListener As TraceListener In mySource.Listeners
            Debug.Print(String.Format("TraceSource: '{0}'    TraceListener: '{1}'    TraceTyp: '{2}'", mySource.Name, myTraceListener.Name, myTraceListener.GetType.Name))
        Next

        ' A listener is accepted only if both the type and the name match. A listener named
        ' eventListener of another type, or an EventSchemaTraceListener under another name, does
        ' not count, so a new one is added.
        For Each myTraceListener As TraceListener In mySource.Listeners
            If TypeOf myTraceListener Is EventSchemaTraceListener Then
                If myTraceListener.Name = "eventListener" Then
                    Debug.Print(String.Format("TraceListener: '{0}' vorhanden.", myTraceListener.Name))
                    isEventListenerAvailable = True
                End If
            End If
        Next
        If isEventListenerAvailable = False Then
            ' The arguments follow the .NET constructor: file name, listener name, buffer size,
            ' LimitedCircularFiles retention, maximum file size and maximum number of files. The
            ' log therefore rotates through a bounded set of files instead of growing without
            ' limit.
            mySource.Listeners.Add(New EventSchemaTraceListener("TraceOutput.xml", "eventListener", 65536, TraceLogRetentionOption.LimitedCircularFiles, 20480000, 2))
            ' Output options are set only on a freshly added listener. An eventListener that
            ' already existed keeps its configured options.
            mySource.Listeners("eventListener").TraceOutputOptions = TraceOptions.DateTime _
                    Or TraceOptions.Timestamp Or TraceOptions.ProcessId
        End If
        ' SourceLevels.All lets every event type through, so the Error events below reach the
        ' listeners whatever the configuration says.
        mySource.Switch.Level = SourceLevels.All
        Dim dummy As Boolean = True

        ' UnescapedXmlDiagnosticData makes the listener embed the string as XML rather than as
        ' escaped text. TraceEvent below sends the same markup as a plain message string.
        Dim myEventData As New UnescapedXmlDiagnosticData(
            "<Test><InnerElement Val=""1"" /><InnerElement Val=""Data""/><AnotherElement>11</AnotherElement></Test>")
        mySource.TraceData(TraceEventType.Error, 38, myEventData)
        mySource.TraceEvent(TraceEventType.Error, 38,
            "<Test><InnerElement Val=""1"" /><InnerElement Val=""Data""/><AnotherElement>11</AnotherElement></Test>")
        ' Pushes buffered output to the listeners before the source is handed back.
        mySource.Flush()
        Return mySource
    End Function

#End Region


#Region "Events"

#Region "Progress Bar"

    ''' <summary>
    ''' Progress meter lifecycle. ImportAdressen raises MeterInit with a caption and a total, then
    ''' one MeterUpdate per row or saved item, and MeterRemove when a phase ends or an exception
    ''' aborts the run.
    ''' </summary>
    Public Event MeterInit As EventHandler(Of TaskMeterInitEventArgs)

    Public Event MeterUpdate As EventHandler(Of TaskMeterUpdateEventArgs)

    Public Event MeterRemove As EventHandler(Of EventArgs)

#End Region

#Region "StatusSet"

    ''' <summary>
    ''' StatusSet and StatusReset are raised only through OnStatusSet and OnStatusReset. Another
    ''' component can hook those methods to relay its status through this importer.
    ''' </summary>
    Public Event StatusSet As EventHandler(Of TaskStatusSetEventArgs)

    Public Event StatusReset As EventHandler(Of EventArgs)

#End Region


    ''' <summary>
    ''' Relay methods: events of another object can be wired to these so they re-emerge from the
    ''' importer with the importer as sender. The internal RaiseEvent calls in ImportAdressen pass
    ''' Nothing as sender instead.
    ''' </summary>
    Public Sub OnMeterInit(ByVal sender As Object, ByVal args As TaskMeterInitEventArgs)
        RaiseEvent MeterInit(Me, args)
    End Sub

    Public Sub OnMeterUpdate(ByVal sender As Object, ByVal args As TaskMeterUpdateEventArgs)
        RaiseEvent MeterUpdate(Me, args)
    End Sub

    Public Sub OnMeterRemove(ByVal sender As Object, ByVal args As EventArgs)
        RaiseEvent MeterRemove(Me, args)
    End Sub

    Public Sub OnStatusSet(ByVal sender As Object, ByVal args As TaskStatusSetEventArgs)
        RaiseEvent StatusSet(Me, args)
    End Sub

    Public Sub OnStatusReset(ByVal sender As Object, ByVal args As EventArgs)
        RaiseEvent StatusReset(Me, args)
    End Sub

#End Region

#Region "Logging"

    Private _log As ILog
    ''' <summary>
    ''' Created lazily from BasicAddressFunctions.GetLogger on first use. Dispose sets the field
    ''' back to Nothing, so a later access fetches a logger again.
    ''' </summary>
    Public ReadOnly Property Log() As ILog
        Get
            If _log Is Nothing Then
                _log = BasicAddressFunctions.GetLogger()
            End If
            Return _log
        End Get
    End Property


    Private _logName As String
    ''' <summary>
    ''' Resolves to the name of the type that declares this getter, which is AdressImporter, and
    ''' caches it. Every log line starts with this name in square brackets.
    ''' </summary>
    Public ReadOnly Property LogName() As String
        Get
            If String.IsNullOrEmpty(_logName) Then
                _logName = MethodBase.GetCurrentMethod().DeclaringType.Name()
            End If
            Return _logName
        End Get
    End Property

#End Region

#Region "Readonly Props"

    Public ReadOnly Property ImportId() As Integer
        Get
            Return _importId
        End Get
    End Property

    Public ReadOnly Property ImportMode() As UiAdressenEnum.UiAdressImportModes
        Get
            Return _importMode
        End Get
    End Property

    ''' <summary>
    ''' Created on first access and bound to the tenant and the ImportId current at that moment. The
    ''' binding happens only once, so a later Initialize that draws a new ImportId does not rebind
    ''' an existing protocol; Dispose clears it and drops the reference.
    ''' </summary>
    Public ReadOnly Property UiProtokoll() As UiProtokoll
        Get
            If _uiProtokoll Is Nothing Then
                _uiProtokoll = New UiProtokoll()
                _uiProtokoll.Initialize(_man, UIEnum.UIProtokollTypen.Adressen, ImportId)
            End If
            Return _uiProtokoll
        End Get
    End Property

    ''' <summary>
    ''' Created on demand, so the Clear at the start of ImportAdressen always has a dictionary to
    ''' clear. After Dispose sets the field to Nothing, the next access creates an empty one.
    ''' </summary>
    Public ReadOnly Property ImportedKeys() As Dictionary(Of String, UiStringCollectionItem)
        Get
            If _importedKeys Is Nothing Then
                _importedKeys = New Dictionary(Of String, UiStringCollectionItem)
            End If
            Return _importedKeys
        End Get
    End Property

    Public ReadOnly Property ImportedAdressData() As Dictionary(Of String, UiEntityItem)
        Get
            If _importedAdressData Is Nothing Then
                _importedAdressData = New Dictionary(Of String, UiEntityItem)
            End If
            Return _importedAdressData
        End Get
    End Property

    ''' <summary>
    ''' Builds a new UiStringCollection on every access from the ImportedKeys values, in the
    ''' dictionary's enumeration order. Adding to the returned collection does not change
    ''' ImportedKeys.
    ''' </summary>
    Public ReadOnly Property ToUiStringCollection() As UiStringCollection
        Get
            Dim myKeycollection = New UiStringCollection()
            For Each key In ImportedKeys.Keys
                myKeycollection.Add(ImportedKeys(key))
            Next
            Return myKeycollection
        End Get
    End Property

#End Region

    ''' <summary>
    ''' The setter lets a caller share one ApplicationStateInfo with this importer. Assigning
    ''' Nothing is harmless, because the getter creates a fresh one on the next access.
    ''' </summary>
    Public Property Errors() As ApplicationStateInfo
        Get
            If _errors Is Nothing Then
                _errors = New ApplicationStateInfo()
            End If
            Return _errors
        End Get
        Set(value As ApplicationStateInfo)
            _errors = value
        End Set
    End Property

    ''' <summary>
    ''' Must be called before ImportAdressen. A null tenant throws ArgumentNullException outside the
    ''' Try, so it reaches the caller. Any later failure, such as a counter lookup, is logged into
    ''' Errors and reported as False.
    ''' </summary>
    Public Function Initialize(man As Mandant, mode As UiAdressenEnum.UiAdressImportModes) As Boolean
        If man Is Nothing Then
            Throw New ArgumentNullException("man")
        End If

        Try

            If _errors Is Nothing Then
                _errors = New ApplicationStateInfo()
            End If

            _man = man

            _importMode = mode

            ' The staging table depends on the mode, so the import id below is drawn from a
            ' counter named after that table.
            _uiTableName = BasicAddressFunctions.GetUiTableName(_importMode)


            If _protokollId <= 0 Then
                _protokollId = Integration.BasicFunctions.GetBelnetorTan(_man, "abaUIAdressenProtokoll", 1)
            End If

            ' Requested on every call, unlike the protocol id above. The value decides which
            ' staging rows ImportAdressen selects.
            _importId = Integration.BasicFunctions.GetBelnetorTan(_man, _uiTableName, 1)


            Return True
        Catch ex As Exception
            UI.Basic.ToolsErrors.LogError(ex, Errors)
            Return False
        End Try
    End Function

#End Region


#Region "Methods"

    ''' <summary>
    ''' Runs the whole import in phases: license check, reading and mapping every staging row,
    ''' saving every collected item, resetting competing bank defaults for saved items, and firing
    ''' the GARRITIX "created" lists. It returns False only for a missing definition, a failed
    ''' license check, a pending rollback or an exception escaping a phase. Failures of single rows
    ''' or saves are recorded in Errors and still allow True.
    ''' </summary>
    Public Function ImportAdressen(importdefinition As UiImportDefinition) As Boolean ' Reader aktualisiert
        Dim rsUi As IGenericRecordset = Nothing
        Dim result = False

        Try

            Log.InfoFormat("[{0}] {1}: {2}", LogName, "ImportAdressen", "gestartet")

            If importdefinition Is Nothing Then
                Throw New ArgumentNullException("Importdefinition")
            End If
            _importdefinition = importdefinition

            ' Both collections are cleared so that a reused importer neither saves nor reports
            ' items from an earlier run.
            ImportedAdressData.Clear()
            ImportedKeys.Clear()

            Log.InfoFormat("[{0}] {1}: {2}  ImportMode={3}; ImportID={4}; Importdefinition={5}; ", LogName, "ImportAdressen",
                           "Importparameter:", _importMode, _importId,
                           _importdefinition.DefinitionName)


            ' A failed license check has already written its message to Errors. Exit Try jumps
            ' straight to Finally, so no row is read and the method returns False.
            If ValidateBeforeImport() = False Then
                result = False
                Exit Try
            End If

            ' Selects the staging rows that belong to this import id from the mode's UI table.
            rsUi = _man.MainDevice.GenericConnection.OpenRecordset(SqlUiAdressen.UIRecordSelect(_man, _uiTableName, _importId))
            Dim importItem As UiEntityItem = Nothing
            If rsUi.BOF = False And rsUi.EOF = False Then
                ' Moving to the last row and back makes RecordCount cover all rows before it is
                ' used as the meter's total.
                rsUi.MoveLast()
                rsUi.MoveFirst()
                ' The meter is initialized only when rows exist. With no staging rows no meter is
                ' opened and the loop body never runs.
                RaiseEvent MeterInit(Nothing, New TaskMeterInitEventArgs(My.Resources.Resources.statusAdressdatenWerdenImportiert, rsUi.RecordCount))
                Log.InfoFormat("[{0}] {1}: {2}={3}", LogName, "ImportAdressen", "RecordCount", rsUi.RecordCount)
            End If


            ' Main loop. Each row is mapped independently: an exception inside the inner Try marks
            ' only this row as failed, writing its message and row context to Errors, and the loop
            ' moves on to the next row.
            Do While rsUi.BOF = False And rsUi.EOF = False
                Log.InfoFormat("[{0}] {1}: {2} {3}", LogName, "ImportAdressen", "Record",
                               UiBasicFunctions.FormatUiMessage("next Record", rsUi))

                Try

                    importItem = Nothing

                    ' Each Get method finds or creates the target entity and registers it in
                    ' ImportedAdressData before returning it.
                    Select Case _importMode
                        Case UiAdressenEnum.UiAdressImportModes.UiAdressImportModeAdressen
                            importItem = GetAdresse(rsUi)

                        Case UiAdressenEnum.UiAdressImportModes.UiAdressImportModeKunden, UiAdressenEnum.UiAdressImportModes.UiAdressImportModeLieferanten

                            importItem = GetKontokorrent(rsUi)

                        Case UiAdressenEnum.UiAdressImportModes.UiAdressImportModeBankverbindungen
                            importItem = GetBankverbindung(rsUi)

                        Case Else
                            Throw New NotSupportedException(My.Resources.Resources.errImportmodusNichtUnterstuetzt)
                    End Select

                    If importItem IsNot Nothing Then
                        Dim myValidationErrors = New ApplicationStateInfo
                        ' Pre-validation runs on the raw row before anything is copied and may
                        ' rewrite row fields, for instance normalizing flags to 0 or -1, so the
                        ' copy below sees corrected values. A False result throws and fails only
                        ' this row; warnings are logged and added to Errors.
                        If ValidateProperties(rsUi, importItem, myValidationErrors, True) = False Then
                            Dim myMsg As String = My.Resources.Resources.errPruefungDerAdresseigenschaftenFehlgeschlagen & _
                                System.Environment.NewLine & myValidationErrors.GetDescriptionSummary
                            Throw New OfficeLineException(myMsg)
                        Else
                            If myValidationErrors.Count > 0 Then
                                Dim myMsg As String = UiBasicFunctions.FormatUiMessage(myValidationErrors.GetDescriptionSummary, rsUi)
                                Log.WarnFormat("[{0}] {1}: {2}", LogName, "ImportAdressen", myMsg)
                                Errors.AppendWarning(25020, myMsg)
                            End If
                        End If

                        ' Copies the possibly corrected row onto the entity. A False result here
                        ' fails the row through the catch below.
                        If SetEntityItemProperties(importItem, rsUi) = False Then
                            Throw New OfficeLineException(My.Resources.Resources.errAdresseigenschaftenImportierenFehlgeschlagen)
                        End If

                        myValidationErrors = New ApplicationStateInfo
                        ' Post-validation checks the finished entity. Unlike pre-validation, its
                        ' errors do not throw: they are stored on the item, so the save phase
                        ' skips the item and counts it as skipped.
                        If ValidateProperties(rsUi, importItem, myValidationErrors, False) = False Then
                            Dim myMsg As String = My.Resources.Resources.errPruefungDerAdresseigenschaftenFehlgeschlagen & _
                                System.Environment.NewLine & myValidationErrors.GetDescriptionSummary
                            myMsg = UiBasicFunctions.FormatUiMessage(myMsg, rsUi)

                            importItem.Errors.AppendError(25020, myMsg)
                        Else
                            If myValidationErrors.Count > 0 Then
                                Dim myMsg As String = UiBasicFunctions.FormatUiMessage(myValidationErrors.GetDescriptionSummary, rsUi)
                                Log.WarnFormat("[{0}] {1}: {2}", LogName, "ImportAdressen", myMsg)
                                Errors.AppendWarning(25020, myMsg)
                            End If

                        End If

                    End If

                Catch ex As Exception
                    ' FormatUiMessage adds the row context to the exception text, so each entry in
                    ' Errors can be traced back to its staging row.
                    Dim myMsg As String = UiBasicFunctions.FormatUiMessage(ex.Message, rsUi)
                    Log.ErrorFormat("[{0}] {1}: {2}", LogName, "ImportAdressen", myMsg)
                    Errors.AppendError(25020, myMsg)
                End Try

                ' The meter advances once per row, failed rows included, so it ends at the
                ' RecordCount given to MeterInit.
                RaiseEvent MeterUpdate(Nothing, New TaskMeterUpdateEventArgs)
                rsUi.MoveNext()
            Loop

            RaiseEvent MeterRemove(Nothing, New EventArgs)

            ' The recordset is released as soon as reading ends, before the save phase begins.
            ToolsErrors.DisposeRecordset(rsUi)

            Log.InfoFormat("[{0}] {1}: {2}", LogName, "ImportAdressen", "Adressdaten speichern...")

            ' Save phase. Items are saved in dictionary order, and three counters feed the summary
            ' line: affected (TrySave reported affected rows), succeeded, and broken (skipped
            ' because of stored errors).
            If ImportedAdressData.Keys.Count > 0 Then
                RaiseEvent MeterInit(Nothing, New TaskMeterInitEventArgs(My.Resources.Resources.statusAdressdatenWerdenGespeichert, ImportedAdressData.Keys.Count))
                Log.InfoFormat("[{0}] {1}: {2}={3}", LogName, "ImportAdressen", "Anzahl importierter Adressdaten", ImportedAdressData.Keys.Count)
                Dim itemsAffected As Integer = 0
                Dim itemsSucceeded As Integer = 0
                Dim itemsBroken As Integer = 0
                For Each myKey As String In ImportedAdressData.Keys
                    importItem = Nothing
                    ' A pending rollback on the primary connection ends the loop at once. The
                    ' check after the loop then turns it into an error and a False result.
                    If _man.PrimaryDevice.GenericConnection.PendingRollback Then
                        RaiseEvent MeterRemove(Nothing, New EventArgs)
                        Exit For
                    End If
                    importItem = ImportedAdressData(myKey)
                    Log.DebugFormat("[{0}] {1}: {2} State={3},  IsDirty={4}", LogName, "ImportAdressen", "vor EntityItem.Save:",
                        importItem.State, importItem.IsDirty())
                    ' Only items without post-validation errors are saved. TrySave reports failure
                    ' through its result rather than by throwing, so a failed save is logged and
                    ' the loop continues with the next item.
                    If importItem.Errors.NumberOfErrors = 0 Then
                        Log.DebugFormat("[{0}] {1}: {2}", LogName, "ImportAdressen", "Adressdatensatz wird gespeichert...")
                        Dim result1 = importItem.EntityItem.TrySave()
                        Log.DebugFormat("[{0}] {1}: {2} State={3},  IsDirty={4},  ItemsAffected={5},  IsSucceeded={6}", LogName, "ImportAdressen",
                        "nach EntityItem.Save:",
                        importItem.State, importItem.IsDirty(), result1.ItemsAffected, result1.IsSucceeded)
                        ' ItemsAffected and IsSucceeded are counted independently, so the affected
                        ' and succeeded totals in the summary can differ.
                        If result1.ItemsAffected > 0 Then
                            itemsAffected += 1
                        End If
                        If result1.IsSucceeded Then
                            itemsSucceeded += 1

                            ' The collection item carries the identifier the caller sees for this
                            ' mode: the address number, the account number or the bank ID.
                            Dim newCollectionItem = New UiStringCollectionItem

                            ' The resource text is formatted below with three arguments per mode:
                            ' an entity label, the identifier and the matchcode.
                            Dim myProtokollDetail As String = My.Resources.Resources.X0X1X2ImportiertAktualisiert
                            Select Case _importMode
                                Case UiAdressenEnum.UiAdressImportModes.UiAdressImportModeAdressen
                                    Dim adrItem As AdressenItem = CType(importItem.EntityItem, AdressenItem)
                                    newCollectionItem.Item = adrItem.Adresse.ToString
                                    myProtokollDetail = String.Format(myProtokollDetail, "Adresse", adrItem.Adresse, adrItem.Matchcode)
                                    UiProtokoll.AddInfo(adrItem.Adresse.ToString, myProtokollDetail)

                                Case UiAdressenEnum.UiAdressImportModes.UiAdressImportModeKunden, UiAdressenEnum.UiAdressImportModes.UiAdressImportModeLieferanten
                                    Dim ktoItem As KontokorrentItem = CType(importItem.EntityItem, KontokorrentItem)
                                    newCollectionItem.Item = ktoItem.Kto
                                    If _importMode = UiAdressenEnum.UiAdressImportModes.UiAdressImportModeKunden Then
                                        myProtokollDetail = String.Format(myProtokollDetail, "Kunde", ktoItem.Kto, ktoItem.Matchcode)
                                    Else
                                        myProtokollDetail = String.Format(myProtokollDetail, "Lieferant", ktoItem.Kto, ktoItem.Matchcode)
                                    End If
                                    UiProtokoll.AddInfo(ktoItem.Adresse.ToString, myProtokollDetail)

                                Case UiAdressenEnum.UiAdressImportModes.UiAdressImportModeBankverbindungen
                                    Dim bvItem As BankverbindungenDItem = CType(importItem.EntityItem, BankverbindungenDItem)
                                    newCollectionItem.Item = bvItem.ID.ToString
                                    myProtokollDetail = String.Format(myProtokollDetail, "Bankverbindung", bvItem.Konto, bvItem.Matchcode)
                                    UiProtokoll.AddInfo(bvItem.Adresse.ToString, myProtokollDetail)

                                Case Else
                                    Throw New NotSupportedException(My.Resources.Resources.errImportmodusNichtUnterstuetzt)
                            End Select

                            ' Adding the key to ImportedKeys marks the item as saved. The
                            ' post-treatment loop relies on this membership to decide which items
                            ' it handles.
                            ImportedKeys.Add(myKey, newCollectionItem)
                        Else
                            Dim reasonForFailureText As String
                            ' An Unexpected failure that carries an exception shows the exception
                            ' message. Any other reason shows the name of the ReasonForFailure
                            ' value.
                            If result1.ReasonForFailure = DataAccessReasonForFailure.Unexpected AndAlso result1.ExceptionOccurred IsNot Nothing Then
                                reasonForFailureText = String.Format("Schlüssel '{0}': {1}", myKey, result1.ExceptionOccurred.Message)
                            Else
                                reasonForFailureText = String.Format("Schlüssel '{0}': {1}", myKey, result1.ReasonForFailure.ToString)
                            End If
                            Log.ErrorFormat("[{0}] {1}: {2}", LogName, "ImportAdressen", reasonForFailureText)
                            Errors.AppendError(25020, reasonForFailureText)
                        End If

                    Else
                        ' The item carries post-validation errors from the mapping phase. It is
                        ' not saved, and its error summary is copied to the run's Errors.
                        Dim myMsg As String = String.Format("Schlüssel '{0}': {1} {2}", myKey, "Datensatz übersprungen.", importItem.Errors.GetDescriptionSummary)
                        Log.ErrorFormat("[{0}] {1}: {2}", LogName, "ImportAdressen", myMsg)
                        Errors.AppendError(25020, myMsg)
                        itemsBroken += 1
                    End If


                    RaiseEvent MeterUpdate(Nothing, New TaskMeterUpdateEventArgs)
                Next
                RaiseEvent MeterRemove(Nothing, New EventArgs)
                Log.InfoFormat("[{0}] {1}: {2}  (ItemsAffected={3},  ItemsSucceeded={4})", LogName, "ImportAdressen", "Adressdaten gespeichert.", itemsAffected, itemsSucceeded)
                ' The summary goes into the protocol under an empty key and lists affected,
                ' succeeded and skipped counts.
                UiProtokoll.AddInfo("", String.Format("Adressdaten gespeichert. (betroffen={0}, erfolgreich={1}, übersprungen={2})", itemsAffected, itemsSucceeded, itemsBroken))
            End If

            importItem = Nothing

            ' Checked after the save phase, so both an early exit from the save loop and a
            ' rollback flagged by the last save stop the run before post-treatment and GARRITIX.
            If _man.PrimaryDevice.GenericConnection.PendingRollback Then
                Errors.AppendError(25020, My.Resources.Resources.errImportCanceledByPendingRollback)
                Log.ErrorFormat("[{0}] {1}: {2}", LogName, "ImportAdressen", "PendingRollback")
                result = False
                Exit Try
            End If

            Log.DebugFormat("[{0}] {1}: {2}", LogName, "ImportAdressen", "Nachbehandlung der importierten Daten...")

            ' Post-treatment runs over every successfully saved item after all saves, because it
            ' changes other stored rows directly in the database.
            If ImportedAdressData.Keys.Count > 0 Then
                For Each myKey As String In ImportedAdressData.Keys
                    ' Checked before each item, so a rollback that appears during post-treatment
                    ' stops the remaining updates.
                    If _man.PrimaryDevice.GenericConnection.PendingRollback Then
                        Exit For
                    End If
                    importItem = ImportedAdressData(myKey)
                    If ImportedKeys.ContainsKey(myKey) Then
                        PostImportTreatment4EntityItem(importItem)
                    End If

                    importItem = Nothing
                Next
            End If


            Log.DebugFormat("[{0}] {1}: {2}", LogName, "ImportAdressen", "GARRITIX...")

            ' GARRITIX phase. For every item collected in this run, the mode's "created" list is
            ' executed with a context that wraps the item, and its errors and warnings are folded
            ' into Errors.
            If ImportedAdressData.Keys.Count > 0 Then
                For Each myKey As String In ImportedAdressData.Keys
                    If _man.PrimaryDevice.GenericConnection.PendingRollback Then
                        Exit For
                    End If
                    importItem = ImportedAdressData(myKey)
                    Try
                        'GARRITIX Adresse
                        Dim importerErrors As New ApplicationStateInfo
                        Dim importContext As GarritixContextUIAdressImporter = Nothing
                        Select Case _importMode
                            Case UiAdressenEnum.UiAdressImportModes.UiAdressImportModeAdressen

                                importContext = New GarritixContextUIAdressImporter(Me, importItem, Nothing, False, importerErrors)
                                _man.ExecuteGARRITIX(UiGarritixHelper.GetDefinitionListname(UiGarritixHelper.UiGarritixListId.Adressen_Angelegt), importContext)

                            Case UiAdressenEnum.UiAdressImportModes.UiAdressImportModeKunden
                                importContext = New GarritixContextUIAdressImporter(Me, importItem, Nothing, False, importerErrors)
                                _man.ExecuteGARRITIX(UiGarritixHelper.GetDefinitionListname(UiGarritixHelper.UiGarritixListId.Kunden_Angelegt), importContext)

                            Case UiAdressenEnum.UiAdressImportModes.UiAdressImportModeLieferanten
                                importContext = New GarritixContextUIAdressImporter(Me, importItem, Nothing, False, importerErrors)
                                _man.ExecuteGARRITIX(UiGarritixHelper.GetDefinitionListname(UiGarritixHelper.UiGarritixListId.Lieferanten_Angelegt), importContext)

                            Case UiAdressenEnum.UiAdressImportModes.UiAdressImportModeBankverbindungen
                                importContext = New GarritixContextUIAdressImporter(Me, importItem, Nothing, False, importerErrors)
                                _man.ExecuteGARRITIX(UiGarritixHelper.GetDefinitionListname(UiGarritixHelper.UiGarritixListId.Bankverbindungen_Angelegt), importContext)

                            Case Else
                                Throw New NotSupportedException(My.Resources.Resources.errImportmodusNichtUnterstuetzt)
                        End Select

                        ' Errors take precedence. When a GARRITIX run reported both errors and
                        ' warnings, a single error entry with the full summary is added.
                        If importerErrors.NumberOfErrors > 0 Then
                            Errors.AppendError(25020, importerErrors.GetDescriptionSummary & "")
                        ElseIf importerErrors.NumberOfWarnings > 0 Then
                            Errors.AppendWarning(25020, importerErrors.GetDescriptionSummary & "")
                        End If

                        If importContext.Cancel Then
                        Else
                            If importContext.Done Then
                            End If
                        End If

                    Catch ex As Exception
                        ' The rethrow leaves the loop, so an exception from one GARRITIX run skips
                        ' the remaining items and the outer catch returns False.
                        Throw
                    End Try


                    importItem = Nothing
                Next
            End If


            result = True
            Exit Try

        Catch ex As Exception
            ' Any exception escaping a phase ends the run, for example an unsupported mode or a
            ' GARRITIX failure. MeterRemove is raised here so that no meter is left open.
            Log.ErrorFormat("[{0}] {1}: {2}", LogName, "ImportAdressen", ex.Message)
            ToolsErrors.LogError(ex, Errors)
            RaiseEvent MeterRemove(Nothing, New EventArgs)
            result = False
        Finally
            ' Releases the recordset on every exit path, including Exit Try and exceptions.
            ToolsErrors.DisposeRecordset(rsUi)
            Log.DebugFormat("[{0}] {1}: {2} Returnvalue={3}", LogName, "ImportAdressen", "beendet.", result)
        End Try

        Return result

    End Function


    ''' <summary>
    ''' Releases the references of this run: it disposes the import definition, clears ImportedKeys
    ''' and the protocol, and drops the logger. The tenant is only dereferenced, so Initialize must
    ''' run again before the next import.
    ''' </summary>
    Public Sub Dispose()
        If _man IsNot Nothing Then
            _man = Nothing
        End If

        If _importdefinition IsNot Nothing Then
            _importdefinition.Dispose()
            _importdefinition = Nothing
        End If

        If _importedKeys IsNot Nothing Then
            _importedKeys.Clear()
            _importedKeys = Nothing
        End If

        If _log IsNot Nothing Then
            Log.DebugFormat("[{0}] {1}: {2}", LogName, "[Dispose]", "noop")
            _log = Nothing
        End If

        If _uiProtokoll IsNot Nothing Then
            _uiProtokoll.Clear()
            _uiProtokoll = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Guards the import. An unknown mode throws NotSupportedException, which the outer catch of
    ''' ImportAdressen turns into False. A failed license check adds error 5201 with the application
    ''' name and returns False.
    ''' </summary>
    Private Function ValidateBeforeImport() As Boolean
        Select Case _importMode
            Case UiAdressenEnum.UiAdressImportModes.UiAdressImportModeAdressen
            Case UiAdressenEnum.UiAdressImportModes.UiAdressImportModeKunden
            Case UiAdressenEnum.UiAdressImportModes.UiAdressImportModeLieferanten
            Case UiAdressenEnum.UiAdressImportModes.UiAdressImportModeBankverbindungen
            Case Else
                Throw New NotSupportedException(My.Resources.Resources.errImportmodusNichtUnterstuetzt)
        End Select

        ' The display name of the UIAdressen security application is fetched first, only to build
        ' the failure message.
        Dim myAppName As String = Security.GetSecurityAppName(UIEnum.SECURITY_APPS.UIAdressen)
        'Lizenz pruefen
        If Security.Lizenzpruefung(_man, UIEnum.SECURITY_APPS.UIAdressen, Nothing, False, Nothing) = False Then
            Errors.AppendError(5201, String.Format(My.Resources.Resources.errCheckLicenseFailed, myAppName))
            Return False

        End If


        Return True
    End Function

#Region "Import-Data Adresse/Kunden/Lieferanten/Bankverbindungen"

    ' die Daten einer Adresse auslesen und eine Adresse anlegen
    Private Function GetAdresse(ByVal rsUi As IGenericRecordset) As UiEntityItem

        ' Resolves an address row to one UiEntityItem. It reuses an item already collected under
        ' the row's Adresse number, otherwise looks the address up, otherwise creates a new
        ' address. The result is then registered in ImportedAdressData under its UiKey.
        Dim foundItem As UiEntityItem = Nothing
        Dim resultEntityItem As UiEntityItem = Nothing

        Try
            ' A row without a positive Adresse gets a random GUID key, so it never matches an
            ' earlier row and always leads to a lookup or a new address. Example: two rows with
            ' Adresse 17 share key "17"; the second reuses the first item, and its values are
            ' applied on top.
            Dim myKey As String = System.Guid.NewGuid.ToString
            Dim addKeyToImportedKeys As Boolean = True

            Dim myField As String = "Adresse"
            If rsUi.Contains(myField) AndAlso rsUi.IsDBNull((myField)) = False AndAlso rsUi.GetInt32(myField) > 0 Then
                Dim myUiKey = rsUi.GetInt32(myField)
                If myUiKey > 0 Then
                    myKey = myUiKey.ToString()
                End If
            End If

            Log.DebugFormat("[{0}] {1}: Key={2}", LogName, "getAdresse", myKey)


            'Suche nach Daten des Datensatzes in _importedAdressData
            If ImportedAdressData.TryGetValue(myKey, foundItem) Then
                'Adresse gefunden
                resultEntityItem = foundItem
                Log.DebugFormat("[{0}] {1}: {2}", LogName, "getAdresse", "Vorhandene Adresse wird verwendet.")
                Return resultEntityItem
            End If


            If resultEntityItem Is Nothing Then
                'Suche nach Adresse
                Dim adrItem As AdressenItem = LookupAdresse(rsUi)

                If adrItem IsNot Nothing Then
                    resultEntityItem = New UiEntityItem(adrItem, adrItem.Adresse)

                End If
            End If

            If resultEntityItem Is Nothing Then
                Dim newAdrItem As AdressenItem = CreateNewAdressItem()
                resultEntityItem = New UiEntityItem(newAdrItem, newAdrItem.Adresse)
            End If

            ' Registration uses the item's own UiKey, which may differ from the key used for the
            ' reuse check above. For instance, a new address is keyed by the address number it was
            ' constructed with.
            myKey = resultEntityItem.UiKey

            ' Replace-or-add keeps one entry per UiKey. If two rows resolve to the same UiKey, the
            ' later wrapper replaces the earlier one.
            If ImportedAdressData.ContainsKey(myKey) Then
                ImportedAdressData(myKey) = resultEntityItem
            Else
                ImportedAdressData.Add(myKey, resultEntityItem)
            End If


            If resultEntityItem Is Nothing OrElse resultEntityItem.EntityItem Is Nothing Then
                Throw New OfficeLineException(My.Resources.Resources.errAdresseAnlegenFehlgeschlagen)
            End If

            Return resultEntityItem

        Catch ex As Exception
            Throw
        End Try
    End Function


    ' Suche nach der Adresse
    ' Wird benötigt, um festzustellen, ob die Adresse schon vorhanden ist
    Private Function LookupAdresse(ByVal rsUi As IGenericRecordset) As AdressenItem

        ' Lookup order: first the GARRITIX Adressen_Lookup list, which may supply an address or
        ' cancel the search; then the row's Adresse number is loaded directly; then the
        ' USER_EmpfaengerExtern link is resolved to an address id. Nothing means a new address
        ' will be created.
        Dim adrItem As AdressenItem = Nothing

        Dim myField As String
        Dim isDone As Boolean = False

        Try
            Log.DebugFormat("[{0}] {1}: {2}", LogName, "lookupAdresse", "gestartet.")

            ' The context is built while adrItem is still Nothing. A GARRITIX definition returns
            ' its match through UiEntityItem and can set Cancel or Done.
            Dim importContext As New GarritixContextUIAdressImporter(Me, adrItem, rsUi, Errors)
            _man.ExecuteGARRITIX(UiGarritixHelper.GetDefinitionListname(UiGarritixHelper.UiGarritixListId.Adressen_Lookup), importContext)
            ' Cancel returns Nothing at once and skips all built-in lookups, so GetAdresse creates
            ' a new address.
            If importContext.Cancel Then
                Log.DebugFormat("[{0}] {1}: {2}", LogName, "lookupAdresse", "GARRITIX: context.Cancel gesetzt")
                Return adrItem
            ElseIf importContext.UiEntityItem Is Nothing Then
                adrItem = Nothing
            Else
                adrItem = CType(importContext.UiEntityItem.EntityItem, AdressenItem)
                ' Done accepts the GARRITIX match as final and skips the number lookup. Without
                ' Done, a nonzero Adresse in the row replaces the GARRITIX result, and a failed
                ' load even resets it to Nothing.
                If importContext.Done Then
                    isDone = True
                    Log.DebugFormat("[{0}] {1}: {2}", LogName, "lookupAdresse", "GARRITIX: context.Done gesetzt")
                End If
            End If
            If isDone = False Then


                myField = "Adresse"
                If rsUi.Contains(myField) AndAlso rsUi.IsDBNull((myField)) = False Then
                    Dim myUiKey As Integer = rsUi.GetInt32(myField)
                    If myUiKey <> 0 Then
                        Try
                            ' A failing load is swallowed and treated as not found. A stale number
                            ' therefore falls through to the link lookup or to creating a new
                            ' address.
                            adrItem = _man.MainDevice.Entities.Adressen.GetItem(myUiKey, _man.Id)
                        Catch ex As Exception
                            adrItem = Nothing
                        End Try
                    End If
                End If
            End If

            ' Link fallback via USER_EmpfaengerExtern: the external recipient text is mapped to an
            ' address id. A result of 0, or any exception, means not found.
            If adrItem Is Nothing Then
                myField = "USER_EmpfaengerExtern"
                If rsUi.Contains(myField) AndAlso rsUi.IsDBNull((myField)) = False Then
                    Dim myUserEmpfaengerExtern As String = rsUi.GetString(myField)
                    If String.IsNullOrEmpty(myUserEmpfaengerExtern) = False Then
                        Try
                            Dim myAdressId As Integer = UIAdressenDataProvider.getAdresseIdByEmpfaengerExtern(_man, myUserEmpfaengerExtern)
                            If myAdressId <> 0 Then
                                Try
                                    adrItem = _man.MainDevice.Entities.Adressen.GetItem(myAdressId, _man.Id)
                                Catch ex As Exception
                                    adrItem = Nothing
                                End Try
                            End If
                        Catch ex As Exception
                            adrItem = Nothing
                        End Try
                    End If
                End If
            End If

            If adrItem Is Nothing Then
                Log.DebugFormat("[{0}] {1}: {2}", LogName, "lookupAdresse", "Adresse wurde nicht gefunden.")
            Else
                Log.DebugFormat("[{0}] {1}: {2} (Adresse={3})", LogName, "lookupAdresse", "Adresse wurde gefunden.", adrItem.Adresse)
            End If

            Return adrItem

        Catch ex As Exception
            Throw
        End Try

    End Function


    ' die Daten eines Kontokorrent auslesen und eine Adresse anlegen
    Private Function GetKontokorrent(ByVal rsUi As IGenericRecordset) As UiEntityItem
        ' Same find-or-create pattern for customers and suppliers, keyed by Kto. The account must
        ' then be tied to an address: an account without one gets it from
        ' LookupKontokorrentAdresse, while an account that has one is checked against the address
        ' its USER_EmpfaengerExtern points to.
        Dim foundItem As UiEntityItem = Nothing
        Dim resultEntityItem As UiEntityItem = Nothing
        Dim getAdresseResult As Integer = 0

        Try
            Dim myKey As String = System.Guid.NewGuid.ToString
            ' Without a usable Kto the key is a random GUID, so rows without an account number
            ' never merge with one another.
            If rsUi.Contains("Kto") AndAlso rsUi.IsDBNull("Kto") = False AndAlso Info.IsNullOrEmpty(rsUi.GetString("Kto")) = False Then
                myKey = rsUi.GetString("Kto")
            End If

            'Suche nach Daten des Datensatzes in _importedAdressData
            If ImportedAdressData.TryGetValue(myKey, foundItem) Then
                resultEntityItem = foundItem
                Log.DebugFormat("[{0}] {1}: {2}", LogName, "getKontokorrent", UiBasicFunctions.FormatUiMessage("Vorhandenes Kontokorrent wird verwendet.", rsUi))
                Return resultEntityItem
            End If


            If resultEntityItem Is Nothing Then
                'Suche nach Kontokorrent
                Dim myEntityItem As KontokorrentItem = LookupKontokorrent(rsUi)

                If myEntityItem IsNot Nothing Then
                    resultEntityItem = New UiEntityItem(myEntityItem, myEntityItem.Kto)
                End If
            End If

            If resultEntityItem Is Nothing Then
                Dim itemEntityItem As KontokorrentItem = CreateNewKontokorrentItem(rsUi)
                resultEntityItem = New UiEntityItem(itemEntityItem, itemEntityItem.Kto)
            End If

            'Adresse ermitteln, die Kunde/Lieferant zugeordnet werden soll
            If DirectCast(resultEntityItem.EntityItem, KontokorrentItem).AdresseValue = 0 Then
                ' AdresseValue 0 means the account has no address yet; a new account is created
                ' with its Adresse cleared. If no address can be found, a customer- or
                ' supplier-specific error is thrown, which fails this row.
                getAdresseResult = LookupKontokorrentAdresse(rsUi)
                If getAdresseResult = 0 Then

                    If _importMode = UiAdressenEnum.UiAdressImportModes.UiAdressImportModeKunden Then
                        Throw New OfficeLineException(My.Resources.Resources.errAdresseDesKundenKonnteNichtErmitteltWerden)
                    Else
                        Throw New OfficeLineException(My.Resources.Resources.errAdresseDesLieferantenKonnteNichtErmitteltWerden)
                    End If
                Else
                    ' The found number is also written into the row. Otherwise
                    ' SetEntityItemProperties would copy the row's original Adresse back over it,
                    ' and pre-validation and the matchcode default would read the wrong value.
                    If rsUi.GetInt32("Adresse") <> getAdresseResult Then
                        rsUi("Adresse") = getAdresseResult
                    End If
                    SetEntityItemPropertyValue(resultEntityItem.EntityItem, "Adresse", getAdresseResult, Nothing)
                End If
            Else
                ' For an account that already has an address, a USER_EmpfaengerExtern link
                ' pointing to a different address is a conflict. The row fails instead of moving
                ' the account. Example: the account has address 17 and the link resolves to 23, so
                ' an exception is thrown.
                Dim myField As String = "USER_EmpfaengerExtern"
                If rsUi.Contains(myField) AndAlso rsUi.IsDBNull((myField)) = False Then
                    Dim myUserEmpfaengerExtern As String = rsUi.GetString(myField)
                    If String.IsNullOrEmpty(myUserEmpfaengerExtern) = False Then
                        Dim myAdressenId As Integer = UIAdressenDataProvider.getAdresseIdByEmpfaengerExtern(_man, myUserEmpfaengerExtern)
                        ' In Visual Basic, comparing an Integer with Nothing compares it with 0,
                        ' so a link that resolves to 0 is ignored.
                        If myAdressenId <> Nothing Then
                            If DirectCast(resultEntityItem.EntityItem, KontokorrentItem).AdresseValue <> myAdressenId Then
                                If _importMode = UiAdressenEnum.UiAdressImportModes.UiAdressImportModeKunden Then
                                    Throw New OfficeLineException(String.Format(My.Resources.Resources.
                                        KundeX0VerweistAufEineAbweichendeAdresse, DirectCast(resultEntityItem.EntityItem, KontokorrentItem).Kto))
                                Else
                                    Throw New OfficeLineException(String.Format(My.Resources.Resources.
                                        LieferantX0VerweistAufEineAbweichendeAdres, DirectCast(resultEntityItem.EntityItem, KontokorrentItem).Kto))
                                End If

                            End If
                        End If
                    End If
                End If
            End If

            myKey = resultEntityItem.UiKey

            If ImportedAdressData.ContainsKey(myKey) Then
                ImportedAdressData(myKey) = resultEntityItem
            Else
                ImportedAdressData.Add(myKey, resultEntityItem)
            End If


            If resultEntityItem Is Nothing Then

                If _importMode = UiAdressenEnum.UiAdressImportModes.UiAdressImportModeKunden Then
                    Throw New OfficeLineException(My.Resources.Resources.errKundennummerKonnteNichtErmitteltWerden)
                Else
                    Throw New OfficeLineException(My.Resources.Resources.errLieferantennummerKonnteNichtErmitteltWerden)
                End If
            End If
            Return resultEntityItem

        Catch ex As Exception
            Throw
        End Try

    End Function


    ' Suche nach dem Kontokorrent
    ' Wird benötigt, um festzustellen, ob Kunde/Lieferant schon vorhanden ist
    Private Function LookupKontokorrent(ByVal rsUi As IGenericRecordset) As KontokorrentItem

        ' Lookup order: the GARRITIX Kontokorrent_Lookup list, then the row's Kto, then the
        ' USER_EmpfaengerExtern link restricted to the account kind. Nothing leads GetKontokorrent
        ' to create a new account from the template.
        Dim ktoItem As KontokorrentItem = Nothing
        Dim myField As String
        Dim isDone As Boolean = False

        Try
            Dim importContext As New GarritixContextUIAdressImporter(Me, ktoItem, rsUi, Errors)
            _man.ExecuteGARRITIX(UiGarritixHelper.GetDefinitionListname(UiGarritixHelper.UiGarritixListId.Kontokorrent_Lookup), importContext)

            ' Cancel returns Nothing immediately, so GetKontokorrent creates a new account from
            ' the template.
            If importContext.Cancel Then
                Return ktoItem
            ElseIf importContext.UiEntityItem Is Nothing Then
                ktoItem = Nothing
            Else
                ktoItem = CType(importContext.UiEntityItem.EntityItem, KontokorrentItem)
                If importContext.Done Then
                    isDone = True
                End If
            End If

            If isDone = False Then


                myField = "Kto"
                If rsUi.Contains(myField) AndAlso rsUi.IsDBNull((myField)) = False Then
                    Dim myReaderValue As String = rsUi.GetString(myField)
                    If Info.IsNullOrEmpty(myReaderValue) = False Then
                        Try
                            ktoItem = _man.MainDevice.Entities.Kontokorrent.GetItem(myReaderValue, _man.Id)
                        Catch ex As Exception
                            ktoItem = Nothing
                        End Try
                    End If
                End If


                ' The link fallback lies inside the not-Done branch. When GARRITIX sets Done, its
                ' result is returned unchanged.
                If ktoItem Is Nothing Then
                    myField = "USER_EmpfaengerExtern"
                    If rsUi.Contains(myField) AndAlso rsUi.IsDBNull((myField)) = False Then
                        Dim myUserEmpfaengerExtern As String = rsUi.GetString(myField)
                        Dim myKtoArt As String
                        If _importMode = UiAdressenEnum.UiAdressImportModes.UiAdressImportModeKunden Then
                            myKtoArt = "D"
                        Else
                            myKtoArt = "K"
                        End If
                        If String.IsNullOrEmpty(myUserEmpfaengerExtern) = False Then
                            Try
                                ' The account kind restricts the link to customers (D) or
                                ' suppliers (K), matching the mode.
                                Dim myKtoId As String = UIAdressenDataProvider.getKontokorrentIdByEmpfaengerExtern(_man, myUserEmpfaengerExtern, myKtoArt)
                                If String.IsNullOrEmpty(myKtoId) = False Then
                                    Try
                                        ktoItem = _man.MainDevice.Entities.Kontokorrent.GetItem(myKtoId, _man.Id)
                                    Catch ex As Exception
                                        ktoItem = Nothing
                                    End Try
                                End If
                            Catch ex As Exception
                                ktoItem = Nothing
                            End Try
                        End If

                    End If
                End If


            End If
            If UiTools.IsDebugMode() Then
                If ktoItem Is Nothing Then
                    Debug.Print("LookupKontokorrent: " & UiBasicFunctions.FormatUiMessage("Kontokorrent wurde nicht gefunden.", rsUi))
                Else
                    Debug.Print("LookupKontokorrent: " & UiBasicFunctions.FormatUiMessage(String.Format("Kontokorrent '{0}' wurde gefunden.", ktoItem.Adresse), rsUi))
                End If
            End If
            Return ktoItem

        Catch ex As Exception
            Throw
        End Try

    End Function

    ' Suche nach der Adresse einer zu importierenden Kontokorrent
    Private Function LookupKontokorrentAdresse(ByVal rsUi As IGenericRecordset) As Integer

        ' Returns the address number for an account row, or 0 when none can be determined. The
        ' GARRITIX hook only matters through Cancel, which returns 0. After it, the row's Kto may
        ' supply the address, the row's Adresse must be confirmed as an existing category 0
        ' address, and the external-recipient links serve as the last fallback.
        Dim result As Integer = 0

        Try
            Dim myField As String

            Dim importContext As New GarritixContextUIAdressImporter(Me, Nothing, rsUi, Errors)
            _man.ExecuteGARRITIX(UiGarritixHelper.GetDefinitionListname(UiGarritixHelper.UiGarritixListId.Kontokorrent_Adresse_Lookup), importContext)
            If importContext.Cancel Then
                Return result
            Else
                If importContext.Done Then
                End If
            End If
            result = 0

            'Ermittlung der Adresse aus Kto
            myField = "Adresse"
            ' Used only when the row names no address. The account number is looked up in
            ' ELBELORKontokorrent, and the address found is written into the row so the
            ' confirmation step below picks it up. Example: Adresse 0 and Kto "10001" whose stored
            ' account has address 42 make the row's Adresse 42.
            If rsUi.Contains(myField) AndAlso rsUi.GetInt32(myField) = 0 Then
                myField = "Kto"
                If rsUi.Contains(myField) AndAlso Info.IsNullOrEmpty(rsUi.GetString(myField)) = False Then
                    Dim myKtoValue As String = rsUi.GetString(myField)
                    Dim mySql = New StringBuilder()
                    mySql.AppendFormat("Mandant = {0}", _man.Id)
                    mySql.AppendFormat(" AND {0} = {1}", "Kto", SqlStrings.ToSqlString(myKtoValue))
                    result = _man.MainDevice.Lookup.GetInt32("Adresse", "ELBELORKontokorrent", mySql.ToString)
                    If result > 0 Then
                        If rsUi.GetInt32("Adresse") <> result Then
                            rsUi("Adresse") = result
                        End If
                    End If
                End If
            End If

            'Ermittlung der Adresse anhand der Adressnummer aus ELBELORAdressen
            result = 0
            ' The row's address, whether given directly or filled in above, counts only if it
            ' exists for this tenant with Kategorie 0. Otherwise the link lookups are tried.
            myField = "Adresse"
            If rsUi.Contains(myField) AndAlso rsUi.GetInt32(myField) > 0 Then
                Dim mySql = New StringBuilder()
                mySql.AppendFormat("Mandant = {0}", _man.Id)
                mySql.AppendFormat(" AND {0} = {1}", "Adresse", rsUi.GetInt32(myField))
                mySql.Append(" AND Kategorie = 0")
                result = _man.MainDevice.Lookup.GetInt32("Adresse", "ELBELORAdressen", mySql.ToString)

            End If
            If result > 0 Then
                Return result
            End If

            result = 0
            'Ermittlung der Adresse aus der Verknuepfung
            myField = "USER_EmpfaengerExtern"
            ' The link lookup first looks for an address through an account of the same kind (D or
            ' K) linked to the external recipient. Only if that yields 0 is the recipient linked
            ' to an address directly. Exceptions count as not found.
            If rsUi.Contains(myField) AndAlso rsUi.IsDBNull((myField)) = False Then
                Dim myUserEmpfaengerExtern As String = rsUi.GetString(myField)
                Dim myKtoArt As String
                If _importMode = UiAdressenEnum.UiAdressImportModes.UiAdressImportModeKunden Then
                    myKtoArt = "D"
                Else
                    myKtoArt = "K"
                End If
                If String.IsNullOrEmpty(myUserEmpfaengerExtern) = False Then
                    Try
                        Dim myKtoAdressId As Integer = UIAdressenDataProvider.getKontokorrentAdresseIdByEmpfaengerExtern(_man, myUserEmpfaengerExtern, myKtoArt)
                        ' The comparison with Nothing is a comparison with 0, so the direct
                        ' address link is tried whenever the account link gives 0.
                        If myKtoAdressId <> Nothing Then
                            result = myKtoAdressId
                        Else
                            myKtoAdressId = UIAdressenDataProvider.getAdresseIdByEmpfaengerExtern(_man, myUserEmpfaengerExtern)
                            If myKtoAdressId <> Nothing Then
                                result = myKtoAdressId
                            End If
                        End If
                    Catch ex As Exception
                        result = 0
                    End Try
                End If

            End If
            If result > 0 Then
                Return result
            End If
            'Kein eindeutiges Merkmal für die Adresse aufzufinden
            Return 0

        Catch ex As Exception
            Throw
        End Try


    End Function


    ' die Daten einer Bankverbindung auslesen und eine Bankverbindung anlegen
    Private Function GetBankverbindung(ByVal rsUi As IGenericRecordset) As UiEntityItem

        ' Find-or-create for bank details, keyed by the bank ID. An entity without an address gets
        ' one from LookupBankverbindungAdresse. If none is found, an exception is thrown and the
        ' row fails.
        Dim foundItem As UiEntityItem = Nothing
        Dim resultEntityItem As UiEntityItem = Nothing

        Try
            Dim myKey As String = System.Guid.NewGuid.ToString

            'Suche nach Daten des Datensatzes in _importedAdressData
            If ImportedAdressData.TryGetValue(myKey, foundItem) Then
                resultEntityItem = foundItem
                If UiTools.IsDebugMode() Then
                    Debug.Print(UiBasicFunctions.FormatUiMessage("Vorhandene Bankverbindung wird verwendet.", rsUi))
                End If
                Return resultEntityItem
            End If


            If resultEntityItem Is Nothing Then
                'Suche nach Bankverbindung
                Dim myEntityItem As BankverbindungenDItem = LookupBankverbindung(rsUi)
                If myEntityItem IsNot Nothing Then
                    resultEntityItem = New UiEntityItem(myEntityItem, myEntityItem.ID)
                End If
            End If
            If resultEntityItem Is Nothing Then
                'Bankverbindung anlegen
                Dim itemEntityItem As BankverbindungenDItem = CreateNewBankverbindungItem(rsUi)
                resultEntityItem = New UiEntityItem(itemEntityItem, itemEntityItem.ID)
            End If

            'Adresse ermitteln, die Bankverbindung zugeordnet werden soll
            If DirectCast(resultEntityItem.EntityItem, BankverbindungenDItem).AdresseValue = 0 Then
                ' Only the row's own Adresse can supply the address here; there is no link
                ' fallback for bank details.
                Dim getAdresseResult As Integer = LookupBankverbindungAdresse(rsUi)
                If getAdresseResult = 0 Then
                    Throw New OfficeLineException(My.Resources.Resources.errAdresseDerBankverbindungKonnteNichtErmitteltWerden)
                Else
                    rsUi("Adresse") = getAdresseResult
                    ' Passing the UiEntityItem works because the four-argument overload unwraps it
                    ' to its entity. The number was written into the row first, so the later
                    ' column copy does not replace it with the row's original value.
                    SetEntityItemPropertyValue(resultEntityItem, "Adresse", getAdresseResult, Nothing)
                End If
            End If

            myKey = resultEntityItem.UiKey

            If ImportedAdressData.ContainsKey(myKey) Then
                ImportedAdressData(myKey) = resultEntityItem
            Else
                ImportedAdressData.Add(myKey, resultEntityItem)
            End If


            If resultEntityItem Is Nothing Then
                Throw New OfficeLineException(My.Resources.Resources.errAdresseAnlegenFehlgeschlagen)
            End If
            If UiTools.IsDebugMode() Then
                Debug.Print(UiBasicFunctions.FormatUiMessage("Bankverbindung wurde erzeugt.", rsUi))
            End If

            Return resultEntityItem

        Catch ex As Exception
            Throw
        End Try
    End Function

    ' Suche nach der Bankverbindung
    Private Function LookupBankverbindung(ByVal rsUi As IGenericRecordset) As BankverbindungenDItem

        ' Lookup order: the GARRITIX Bankverbindungen_Lookup list, then the row's BankverbindungID
        ' as primary key, then the combination of USER_EmpfaengerExtern, Konto and BLZ.
        Dim bvItem As BankverbindungenDItem = Nothing
        Dim myField As String
        Dim isDone As Boolean = False

        Try
            Dim importContext As New GarritixContextUIAdressImporter(Me, bvItem, rsUi, Errors)
            _man.ExecuteGARRITIX(UiGarritixHelper.GetDefinitionListname(UiGarritixHelper.UiGarritixListId.Bankverbindungen_Lookup), importContext)

            If importContext.Cancel Then
                Return bvItem
            ElseIf importContext.UiEntityItem Is Nothing Then
                bvItem = Nothing
            Else
                bvItem = CType(importContext.UiEntityItem.EntityItem, BankverbindungenDItem)
                If importContext.Done Then
                    isDone = True
                End If
            End If

            If isDone = False Then


                ' PK
                myField = "BankverbindungID"
                ' The BankverbindungID column is treated as the record's primary key, and only
                ' positive values are tried. A failed load counts as not found.
                If rsUi.Contains(myField) AndAlso rsUi.IsDBNull((myField)) = False AndAlso rsUi.GetInt32(myField) > 0 Then
                    Dim myBankverbindungID As Integer = rsUi.GetInt32(myField)
                    If myBankverbindungID > 0 Then
                        Try
                            bvItem = _man.MainDevice.Entities.BankverbindungenD.GetItem(myBankverbindungID, _man.Id)
                        Catch ex As Exception
                            bvItem = Nothing
                        End Try
                    End If
                End If
            End If
            If bvItem Is Nothing Then

                Dim myKey2 As String = "Konto"
                Dim myKey3 As String = "BLZ"
                myField = "USER_EmpfaengerExtern"
                ' The link lookup needs all three columns present and non-null. Konto and BLZ are
                ' passed without spaces. Example: Konto "12 34 56" is looked up as "123456".
                If rsUi.Contains(myField) AndAlso rsUi.IsDBNull((myField)) = False AndAlso
                    rsUi.Contains(myKey2) AndAlso rsUi.IsDBNull((myKey2)) = False AndAlso rsUi.Contains(myKey3) AndAlso rsUi.IsDBNull((myKey3)) = False Then
                    Dim myUserEmpfaengerExtern As String = rsUi.GetString(myField)
                    Dim myKonto As String = rsUi.GetString(myKey2).Replace(" ", "")
                    Dim myBlz As String = rsUi.GetString(myKey3).Replace(" ", "")
                    If String.IsNullOrEmpty(myUserEmpfaengerExtern) = False Then
                        Try
                            Dim myBvId As Integer = UIAdressenDataProvider.getBankverbindungIdByEmpfaengerExtern(_man, myUserEmpfaengerExtern, myKonto, myBlz)
                            ' Comparing with Nothing means comparing with 0, so an id of 0 counts
                            ' as not found.
                            If myBvId <> Nothing Then
                                Try
                                    bvItem = _man.MainDevice.Entities.BankverbindungenD.GetItem(myBvId, _man.Id)
                                Catch ex As Exception
                                    bvItem = Nothing
                                End Try
                            End If
                        Catch ex As Exception
                            bvItem = Nothing
                        End Try
                    End If
                End If
            End If

            If UiTools.IsDebugMode() Then
                If bvItem Is Nothing Then
                    Debug.Print("lookupBankverbindung: " & UiBasicFunctions.FormatUiMessage("Bankverbindung wurde nicht gefunden.", rsUi))
                Else
                    Debug.Print("lookupBankverbindung: " & UiBasicFunctions.FormatUiMessage(String.Format("Bankverbindung '{0}' wurde gefunden.", bvItem.Adresse), rsUi))
                End If
            End If

            Return bvItem

        Catch ex As Exception
            Throw
        End Try

    End Function

    ' Suche nach der Adresse einer zu importierenden Bankverbindung
    Private Function LookupBankverbindungAdresse(ByVal rsUi As IGenericRecordset) As Integer

        ' Accepts the row's Adresse only if it is positive and exists for this tenant as a
        ' category 0 address. An address-less row yields 0, which makes GetBankverbindung fail the
        ' row.
        Try
            Dim result As Integer = 0

            Dim myField As String = "Adresse"

            If rsUi.Contains(myField) AndAlso rsUi.GetInt32(myField) > 0 Then
                'SQL-String aufbauen
                Dim mySql = New StringBuilder()
                mySql.AppendFormat("Mandant = {0}", _man.Id)
                mySql.AppendFormat(" AND {0} = {1}", "Adresse", rsUi.GetInt32(myField))
                mySql.Append(" AND Kategorie = 0")
                result = _man.MainDevice.Lookup.GetInt32("Adresse", "ELBELORAdressen", mySql.ToString)
            End If
            If result > 0 Then
                Return result
            End If

            'Kein eindeutiges Merkmal für die Adresse aufzufinden
            Return 0

        Catch ex As Exception
            Throw
        End Try


    End Function


    ''' <summary>
    ''' Creates a new address with tenant defaults: category 0, country and language from the
    ''' all-users properties, and today as the first contact. The matchcode is a single space, which
    ''' is replaced either by a Matchcode column during the copy or by the default built in
    ''' SetAdressItemProperties.
    ''' </summary>
    Private Function CreateNewAdressItem() As AdressenItem

        Try
            Log.DebugFormat("[{0}] {1}: {2}", LogName, "createNewAdressItem", "neue Adresse wird erzeugt.")

            Dim uiAdrItem As AdressenItem = _man.MainDevice.Entities.Adressen.CreateItem()

            With uiAdrItem
                .Mandant = _man.Id
                .Kategorie = 0
                .Matchcode = " "
                .LieferLand = _man.PropertyManager.PropertiesAllUsers.Laenderkennzeichen
                .Sprache = _man.PropertyManager.PropertiesAllUsers.Sprache
                .Erstkontakt = Date.Today
            End With

            Return uiAdrItem

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Creates an account as a copy of a template account configured per mode in the property
    ''' manager. Any problem locating the template, such as an empty setting, an unknown account or
    ''' an exception, is reported as the mode's "template not assigned" error.
    ''' </summary>
    Private Function CreateNewKontokorrentItem(ByVal rsUi As IGenericRecordset) As KontokorrentItem

        Try
            Dim templItem As KontokorrentItem
            Try

                'Kontokorrent Item der Templateadresse attachen
                Dim templAdresse1 As String
                If _importMode = UiAdressenEnum.UiAdressImportModes.UiAdressImportModeKunden Then
                    templAdresse1 = ConversionHelper.ToString(_man.PropertyManager.GetValue(250207901))
                Else
                    templAdresse1 = ConversionHelper.ToString(_man.PropertyManager.GetValue(250207902))
                End If
                If String.IsNullOrEmpty(templAdresse1) Then
                    ' Thrown only to reach the Catch below, which replaces it with the user-facing
                    ' message for the mode.
                    Throw New OfficeLineException("dummy")
                End If

                ' The template is loaded by its account number for this tenant. A result of
                ' Nothing also counts as a missing template.
                templItem = _man.MainDevice.Entities.Kontokorrent.GetItem(templAdresse1, _man.Id)
                If templItem Is Nothing Then
                    Throw New OfficeLineException("dummy")
                End If
            Catch ex As Exception

                If _importMode = UiAdressenEnum.UiAdressImportModes.UiAdressImportModeKunden Then
                    Throw New OfficeLineException(My.Resources.Resources.errKundenVorlageNichtZugeordnet)
                Else
                    Throw New OfficeLineException(My.Resources.Resources.errLieferantenVorlageNichtZugeordnet)
                End If

            End Try


            'Anlegen eines neuen Kunden- bzw. Lieferantendatensatz mit den Werten des Kopiervorlagen-Kunden/-Lieferanten
            Dim newKtoItem As KontokorrentItem = _man.MainDevice.Entities.Kontokorrent.CreateItem()

            ' Cloning the template's Container copies every template field value. The fields set
            ' below and the row's columns then override them.
            newKtoItem.Container = templItem.Container.Clone

            With newKtoItem
                .Mandant = _man.Id
                .Matchcode = " "
                If _importMode = UiAdressenEnum.UiAdressImportModes.UiAdressImportModeKunden Then
                    .KtoArt = "D"
                Else
                    .KtoArt = "K"
                End If
                .KtoTyp = 0
                ' Clearing the address makes GetKontokorrent see AdresseValue 0 and determine the
                ' address for this row instead of keeping the template's address.
                .Adresse = Nothing
            End With

            ' Kto is taken from the row when it is present; otherwise the account number stays as
            ' cloned.
            If Info.IsNullOrEmpty(rsUi.GetString("Kto")) = False Then
                newKtoItem.Kto = rsUi.GetString("Kto")
            Else
            End If

            Return newKtoItem

        Catch ex As Exception
            Throw
        End Try

    End Function

    Private Function CreateNewBankverbindungItem(ByVal rsUi As IGenericRecordset) As BankverbindungenDItem

        Try
            ' A BankverbindungID from the row is never applied to a new record; a positive one
            ' only produces a warning in Errors. DoIgnoreField also skips the ID column during the
            ' copy.
            Dim bvItem As BankverbindungenDItem = _man.MainDevice.Entities.BankverbindungenD.CreateItem()


            With bvItem
                .Mandant = _man.Id
                .Matchcode = " "

                If rsUi.GetInt32("BankverbindungID") > 0 Then
                    Dim mymessage As String
                    'Die zu importierende BankverbindungsID wird nicht interpretiert
                    mymessage = String.Format("Der Wert '{0}' für die Eigenschaft '{1}' wird ignoriert.", CStr(rsUi.GetInt32("BankverbindungID")), "BankverbindungID")
                    mymessage = UiBasicFunctions.FormatUiMessage(mymessage, rsUi)
                    If UiTools.IsDebugMode() Then
                        Debug.Print(mymessage)
                    End If
                    Errors.AppendWarning(25020, mymessage)
                Else

                End If

            End With


            Return bvItem

        Catch ex As Exception
            Throw
        End Try

    End Function

    ' Validierung der Daten im Reader
    Private Function ValidateProperties(ByVal rsUi As IGenericRecordset, ByVal importItem As UiEntityItem, ByVal validationErrors As ApplicationStateInfo, isPrevalidation As Boolean) As Boolean ' Reader aktualisiert
        ' Dispatches on mode and phase. Pre-validation works on the row before copying and may
        ' correct it; post-validation checks the finished entity. The result is False only when a
        ' hard error was found, and warnings stay in validationErrors for the caller.
        Select Case _importMode
            Case UiAdressenEnum.UiAdressImportModes.UiAdressImportModeAdressen
                If isPrevalidation Then
                    Return PreValidateAdressProperties(rsUi, validationErrors)
                Else
                    Return ValidateAdressEntityItem(CType(importItem.EntityItem, AdressenItem), validationErrors)
                End If

            Case UiAdressenEnum.UiAdressImportModes.UiAdressImportModeKunden, UiAdressenEnum.UiAdressImportModes.UiAdressImportModeLieferanten
                If isPrevalidation Then
                    Return PreValidateKontokorrentProperties(rsUi, DirectCast(importItem.EntityItem, KontokorrentItem), validationErrors)
                Else
                    Return ValidateKontokorrentEntityItem(rsUi, DirectCast(importItem.EntityItem, KontokorrentItem), validationErrors)
                End If

            Case UiAdressenEnum.UiAdressImportModes.UiAdressImportModeBankverbindungen
                If isPrevalidation Then
                    Return PreValidateBankverbindungenProperties(rsUi, DirectCast(importItem.EntityItem, BankverbindungenDItem), validationErrors)
                Else
                    Return ValidateBankverbindungenEntityItem(CType(importItem.EntityItem, BankverbindungenDItem), validationErrors)
                End If

            Case Else
                Throw New NotSupportedException(My.Resources.Resources.errImportmodusNichtUnterstuetzt)
        End Select
    End Function

    ' Validierung der Adressdaten im Reader
    Private Function PreValidateAdressProperties(ByVal rsUi As IGenericRecordset, ByVal validationErrors As ApplicationStateInfo) As Boolean ' Reader aktualisiert
        ' Address rows only normalize A1Besteuerung to the boolean pair 0 and -1. Example: 5 is
        ' truthy and becomes -1, with a warning naming 5 and -1, while 0 and -1 pass unchanged. No
        ' error is ever reported, so the result is True unless an exception occurs.
        Dim resultInvalid As Boolean = False
        Dim myKey As String
        Dim myMessage As String

        Try
            myKey = "A1Besteuerung"
            If rsUi.Contains(myKey) AndAlso rsUi.IsDBNull((myKey)) = False Then
                Try
                    Dim myValue As Short = ConversionHelper.ToInt16(rsUi(myKey))
                    If myValue <> 0 AndAlso myValue <> -1 Then
                        Dim correctedValue As Short
                        If ConversionHelper.ToBoolean(rsUi(myKey)) Then
                            correctedValue = -1
                        Else
                            correctedValue = 0
                        End If
                        myMessage = String.Format(My.Resources.Resources.errWertX0FuerEigenschaftX1NichtZulaessigAufX2Geaendert, CStr(CInt(myValue)), myKey, CStr(CInt(correctedValue)))
                        validationErrors.AppendWarning(25020, myMessage)
                        rsUi(myKey) = correctedValue
                    End If

                Catch ex As Exception
                    Throw
                End Try
            End If

            Return Not resultInvalid

        Catch ex As Exception
            ' The exception is logged into Errors and rethrown, so the row catch in ImportAdressen
            ' also records the row as failed.
            ToolsErrors.LogError(ex, Errors)
            Throw
        End Try

    End Function

    ' Validierung der Kontokorrentdaten im Reader
    Private Function PreValidateKontokorrentProperties(ByVal rsUi As IGenericRecordset, ByVal ktoItem As KontokorrentItem, ByVal validationErrors As ApplicationStateInfo) As Boolean ' Reader aktualisiert

        ' Checks and corrects an account row's Sammelkto, Zahlungsverkehr, Mahnwesen and
        ' Besteuerung. The variable result marks that a hard error was found and is inverted on
        ' return. Corrections rewrite the row and add a warning, while an unknown tax code or
        ' collective account adds an error.
        Dim result As Boolean = False
        Dim myKey As String
        Dim ktoDebitorsammelkto As Boolean

        Dim myMessage As String

        Try
            'Ist bei Festkontosystematik Festkonto=Sammelkonto, so wird der Wert im Festkonto gespeichert
            myKey = "Sammelkto"
            If rsUi.Contains(myKey) AndAlso rsUi.IsDBNull((myKey)) = False Then
                Try
                    ' Sammelkto can hold either a tax code or a collective account number. The
                    ' debtor flag selects customer or supplier collective accounts for the checks
                    ' below.
                    ktoDebitorsammelkto = (_importMode = UiAdressenEnum.UiAdressImportModes.UiAdressImportModeKunden)
                    Dim mySammelkontoNumber As String = ConversionHelper.ToString(rsUi(myKey))
                    Dim myKtoSfValue As Short = ConversionHelper.ToInt16(rsUi(myKey))
                    Dim myCorrection As Short = 0
                    Dim replaceSammelkontorelevantValue As Boolean = False

                    ' A positive numeric value, or the literal "0", is read as a tax code and kept
                    ' if a collective account exists for it. Example: "3" with an existing account
                    ' for code 3 is written back as 3 without a warning; without such an account
                    ' an error is added.
                    If (Not String.IsNullOrEmpty(mySammelkontoNumber) AndAlso (myKtoSfValue > 0 OrElse (myKtoSfValue = 0 And mySammelkontoNumber.Equals("0")))) Then
                        mySammelkontoNumber = BasicAddressFunctions.SammelkontoBySteuercode(_man, myKtoSfValue, ktoDebitorsammelkto)
                        If BasicAddressFunctions.SammelkontoExists(_man, mySammelkontoNumber, ktoDebitorsammelkto) Then


                            myCorrection = myKtoSfValue
                            replaceSammelkontorelevantValue = True
                        Else
                            myMessage = String.Format("Festkonto zu Steuercode '{0}' für Besteuerung nach Lieferadresse (Sammelkonto) nicht vorhanden.", myKtoSfValue)
                            validationErrors.AppendError(25020, myMessage)
                            result = True
                        End If
                    ElseIf (Not String.IsNullOrEmpty(mySammelkontoNumber) AndAlso myKtoSfValue = 0) Then
                        If BasicAddressFunctions.SammelkontoExists(_man, mySammelkontoNumber, ktoDebitorsammelkto) Then
                            myKtoSfValue = BasicAddressFunctions.SammelkontoGetSteuercode(_man, mySammelkontoNumber, ktoDebitorsammelkto)
                            myCorrection = myKtoSfValue
                            replaceSammelkontorelevantValue = True
                        Else
                            myMessage = String.Format("Festkonto '{0}' für Besteuerung nach Lieferadresse (Sammelkonto) nicht vorhanden.", mySammelkontoNumber)
                            validationErrors.AppendError(25020, myMessage)
                            result = True
                        End If
                    End If

                    myKey = "Sammelkto"
                    If replaceSammelkontorelevantValue Then
                        Try
                            Dim myValue As String = ConversionHelper.ToString(rsUi(myKey))
                            Dim correctedValue As Short = myCorrection
                            ' A warning is added only when the stored text differs from the
                            ' corrected code, but the Short value is always written back.
                            If Not String.Equals(myValue, correctedValue.ToString) Then
                                myMessage = String.Format(My.Resources.Resources.
                                        errWertX0FuerEigenschaftX1NichtZulaessigAufX2Geaendert, myValue, myKey, CStr(CInt(correctedValue)))
                                validationErrors.AppendWarning(25020, myMessage)
                            End If
                            rsUi(myKey) = correctedValue
                        Catch ex As Exception
                            Throw
                        End Try
                    End If

                Catch ex As Exception
                    Throw
                End Try
            End If
            myKey = "Sammelkto"
            ' When Sammelkto is null in both the row and the item, a newly added account keeps its
            ' current Sammelkto, while an existing account gets 0 with a warning. Either value is
            ' written into the row so the copy step applies it.
            If rsUi.Contains(myKey) AndAlso rsUi.IsDBNull((myKey)) AndAlso IsDBNull(ktoItem.Container(myKey)) Then
                Try
                    Dim mySfCorrectValue As Integer
                    If ktoItem.State = Renlarex.OfficeLine.Data.Entities.EntityDataState.Added Then
                        mySfCorrectValue = ktoItem.Sammelkto
                    Else
                        mySfCorrectValue = 0
                        myMessage = String.Format(
                            My.Resources.Resources.errWertX0FuerEigenschaftX1NichtZulaessigAufX2Geaendert, "", myKey, CStr(mySfCorrectValue))
                        validationErrors.AppendWarning(25020, myMessage)
                    End If

                    rsUi(myKey) = mySfCorrectValue
                Catch ex As Exception
                    Throw
                End Try
            End If

            myKey = "Zahlungsverkehr"
            If rsUi.Contains(myKey) AndAlso rsUi.IsDBNull((myKey)) = False Then
                Try
                    Dim myValue As Short = ConversionHelper.ToInt16(rsUi(myKey))
                    ' Zahlungsverkehr accepts only 0 and 1, not -1 as the other flags do. Truthy
                    ' values become 1 and others 0. Example: -1 becomes 1 with a warning.
                    If myValue <> 0 AndAlso myValue <> 1 Then
                        Dim correctedValue As Short
                        If ConversionHelper.ToBoolean(rsUi(myKey)) Then
                            correctedValue = 1
                        Else
                            correctedValue = 0
                        End If
                        myMessage = String.Format(
                            My.Resources.Resources.errWertX0FuerEigenschaftX1NichtZulaessigAufX2Geaendert, CStr(CInt(myValue)), myKey, CStr(CInt(correctedValue)))
                        validationErrors.AppendWarning(25020, myMessage)
                        rsUi(myKey) = correctedValue
                    End If

                Catch ex As Exception
                    Throw
                End Try
            End If

            myKey = "Mahnwesen"
            If rsUi.Contains(myKey) AndAlso rsUi.IsDBNull((myKey)) = False Then
                Try
                    Dim myValue As Short = ConversionHelper.ToInt16(rsUi(myKey))
                    ' Mahnwesen allows 0, 1 and 2, and anything else becomes 0. Example: 3 becomes
                    ' 0 with a warning.
                    If myValue <> 0 AndAlso myValue <> 1 AndAlso myValue <> 2 Then
                        Dim correctedValue As Short = 0
                        myMessage = String.Format(
                            My.Resources.Resources.errWertX0FuerEigenschaftX1NichtZulaessigAufX2Geaendert, CStr(CInt(myValue)), myKey, CStr(CInt(correctedValue)))
                        validationErrors.AppendWarning(25020, myMessage)
                        rsUi(myKey) = correctedValue
                    End If

                Catch ex As Exception
                    Throw
                End Try
            End If

            myKey = "Besteuerung"
            If rsUi.Contains(myKey) AndAlso rsUi.IsDBNull((myKey)) = False Then
                Try
                    Dim myBsValue As Short = ConversionHelper.ToInt16(rsUi(myKey))
                    ' A nonzero tax type must exist in ELBELORBesteuerungsarten; otherwise the row
                    ' fails pre-validation.
                    If myBsValue <> 0 Then
                        Dim mySql = New StringBuilder
                        mySql.AppendFormat("(Nummer = {0})", myBsValue)
                        If _man.MainDevice.GenericConnection.Lookup.RowExists("Nummer", "ELBELORBesteuerungsarten", mySql.ToString) = False Then
                            myMessage = String.Format("Besteuerungsart '{0}' nicht vorhanden.", CStr(CInt(myBsValue)))
                            validationErrors.AppendError(25020, myMessage)
                            result = True
                        End If
                    End If
                Catch ex As Exception
                    Throw
                End Try
            End If

            ' Same null handling as for Sammelkto. A new account keeps its own Besteuerung, and an
            ' existing one is set to 0 with a warning.
            myKey = "Besteuerung"
            If rsUi.Contains(myKey) AndAlso rsUi.IsDBNull(myKey) AndAlso IsDBNull(CType(ktoItem, Global.Renlarex.OfficeLine.Data.Entities.EntityItem).Container((myKey))) Then
                Try
                    Dim myBsValue As Short
                    If ktoItem.State = Renlarex.OfficeLine.Data.Entities.EntityDataState.Added Then
                        myBsValue = ktoItem.Besteuerung
                    Else
                        myBsValue = 0
                        myMessage = String.Format(
                            My.Resources.Resources.errWertX0FuerEigenschaftX1NichtZulaessigAufX2Geaendert, "", myKey, CStr(CInt(myBsValue)))
                        validationErrors.AppendWarning(25020, myMessage)
                    End If

                    rsUi(myKey) = myBsValue
                Catch ex As Exception
                    Throw
                End Try
            End If


            Return Not result

        Catch ex As Exception
            ToolsErrors.LogError(ex, Errors)
            Throw
        End Try

    End Function

    ' Validierung der Bankverbindungsdaten im Reader
    Private Function PreValidateBankverbindungenProperties(ByVal rsUi As IGenericRecordset, ByVal bvItem As BankverbindungenDItem, ByVal validationErrors As ApplicationStateInfo) As Boolean ' Reader aktualisiert
        ' For bank rows, spaces are stripped from Konto and BLZ, four payment and debit flags are
        ' normalized to 0 or -1, and Attribut is forced to 1 or 2. Only warnings are produced, so
        ' the result is True unless an exception occurs.
        Dim resultInvalid As Boolean = False
        Dim myKey As String
        Dim myMessage As String

        Try
            'Leerzeichen aus Konto/BLZ entfernen
            myKey = "Konto"
            Dim attributInvalid As Boolean
            If rsUi.Contains(myKey) AndAlso rsUi.IsDBNull((myKey)) = False Then
                Try
                    Dim myValue As String = ConversionHelper.ToString(rsUi(myKey))
                    ' Example: Konto "1234 5678" becomes "12345678", and a warning records both
                    ' values. A value without spaces is left untouched.
                    Dim myCorrectedValue As String = myValue.Replace(" ", "")
                    If Not myValue.Equals(myCorrectedValue) Then
                        myMessage = String.Format(My.Resources.Resources.errWertX0FuerEigenschaftX1NichtZulaessigAufX2Geaendert, myValue, myKey, myCorrectedValue)
                        validationErrors.AppendWarning(25020, myMessage)
                        rsUi(myKey) = myCorrectedValue
                    End If
                Catch ex As Exception
                    Throw
                End Try
            End If

            myKey = "BLZ"
            If rsUi.Contains(myKey) AndAlso rsUi.IsDBNull((myKey)) = False Then
                Try
                    Dim myValue As String = ConversionHelper.ToString(rsUi(myKey))
                    Dim myCorrectedValue As String = myValue.Replace(" ", "")
                    If Not myValue.Equals(myCorrectedValue) Then
                        myMessage = String.Format(My.Resources.Resources.errWertX0FuerEigenschaftX1NichtZulaessigAufX2Geaendert, myValue, myKey, myCorrectedValue)
                        validationErrors.AppendWarning(25020, myMessage)
                        rsUi(myKey) = myCorrectedValue
                    End If
                Catch ex As Exception
                    Throw
                End Try
            End If

            ' ZahlungStandard, Zahlung, LastschriftStandard and Lastschrift share one rule: any
            ' value other than 0 or -1 becomes -1 if truthy and 0 otherwise, with a warning.
            ' Example: 1 becomes -1.
            myKey = "ZahlungStandard"
            If rsUi.Contains(myKey) AndAlso rsUi.IsDBNull((myKey)) = False Then
                Try
                    Dim myValue As Short = ConversionHelper.ToInt16(rsUi(myKey))
                    If myValue <> 0 AndAlso myValue <> -1 Then
                        Dim correctedValue As Short
                        If ConversionHelper.ToBoolean(rsUi(myKey)) Then
                            correctedValue = -1
                        Else
                            correctedValue = 0
                        End If
                        myMessage = String.Format(
                            My.Resources.Resources.errWertX0FuerEigenschaftX1NichtZulaessigAufX2Geaendert, CStr(CInt(myValue)), myKey, CStr(CInt(correctedValue)))
                        validationErrors.AppendWarning(25020, myMessage)
                        rsUi(myKey) = correctedValue
                    End If

                Catch ex As Exception
                    Throw
                End Try
            End If

            myKey = "Zahlung"
            If rsUi.Contains(myKey) AndAlso rsUi.IsDBNull((myKey)) = False Then
                Try
                    Dim myValue As Short = ConversionHelper.ToInt16(rsUi(myKey))
                    If myValue <> 0 AndAlso myValue <> -1 Then
                        Dim correctedValue As Short
                        If ConversionHelper.ToBoolean(rsUi(myKey)) Then
                            correctedValue = -1
                        Else
                            correctedValue = 0
                        End If
                        myMessage = String.Format(
                            My.Resources.Resources.errWertX0FuerEigenschaftX1NichtZulaessigAufX2Geaendert, CStr(CInt(myValue)), myKey, CStr(CInt(correctedValue)))
                        validationErrors.AppendWarning(25020, myMessage)
                        rsUi(myKey) = correctedValue
                    End If

                Catch ex As Exception
                    Throw
                End Try
            End If

            myKey = "LastschriftStandard"
            If rsUi.Contains(myKey) AndAlso rsUi.IsDBNull((myKey)) = False Then
                Try
                    Dim myValue As Short = ConversionHelper.ToInt16(rsUi(myKey))
                    If myValue <> 0 AndAlso myValue <> -1 Then
                        Dim correctedValue As Short
                        If ConversionHelper.ToBoolean(rsUi(myKey)) Then
                            correctedValue = -1
                        Else
                            correctedValue = 0
                        End If
                        myMessage = String.Format(
                            My.Resources.Resources.errWertX0FuerEigenschaftX1NichtZulaessigAufX2Geaendert, CStr(CInt(myValue)), myKey, CStr(CInt(correctedValue)))
                        validationErrors.AppendWarning(25020, myMessage)
                        rsUi(myKey) = correctedValue
                    End If

                Catch ex As Exception
                    Throw
                End Try
            End If
            myKey = "Lastschrift"
            If rsUi.Contains(myKey) AndAlso rsUi.IsDBNull((myKey)) = False Then
                Try
                    Dim myValue As Short = ConversionHelper.ToInt16(rsUi(myKey))
                    If myValue <> 0 AndAlso myValue <> -1 Then
                        Dim correctedValue As Short
                        If ConversionHelper.ToBoolean(rsUi(myKey)) Then
                            correctedValue = -1
                        Else
                            correctedValue = 0
                        End If
                        myMessage = String.Format(
                            My.Resources.Resources.errWertX0FuerEigenschaftX1NichtZulaessigAufX2Geaendert, CStr(CInt(myValue)), myKey, CStr(CInt(correctedValue)))
                        validationErrors.AppendWarning(25020, myMessage)
                        rsUi(myKey) = correctedValue
                    End If

                Catch ex As Exception
                    Throw
                End Try
            End If

            myKey = "Attribut"
            If rsUi.Contains(myKey) Then
                Try
                    Dim myValue As Integer = ConversionHelper.ToInt32(rsUi(myKey))
                    ' An Attribut outside 1 and 2 is replaced by 1 with a warning. Example: 7
                    ' becomes 1.
                    If myValue <> 1 AndAlso myValue <> 2 Then
                        Dim myAttrValue As Integer
                        If ConversionHelper.ToInt32(rsUi(myKey)) = 2 Then
                            myAttrValue = 2
                            attributInvalid = True
                        Else
                            myAttrValue = 1
                            attributInvalid = False
                        End If
                        myMessage = String.Format(
                            My.Resources.Resources.errWertX0FuerEigenschaftX1NichtZulaessigAufX2Geaendert, CStr(myValue), myKey, CStr(myAttrValue))
                        validationErrors.AppendWarning(25020, myMessage)
                        rsUi(myKey) = myAttrValue
                    Else
                        If ConversionHelper.ToInt32(rsUi(myKey)) = 2 Then
                            attributInvalid = True
                        Else
                            attributInvalid = False
                        End If
                    End If

                Catch ex As Exception
                    Throw
                End Try
            Else
                ' When the row has no Attribut column, a new record keeps its own AttributValue,
                ' while an existing record is set to 1 with a warning. The chosen value is then
                ' written into the row's Attribut.
                Dim myAttrValue As Integer = 1
                attributInvalid = False
                If bvItem.State = Renlarex.OfficeLine.Data.Entities.EntityDataState.Added Then
                    myAttrValue = bvItem.AttributValue
                Else
                    myMessage = String.Format(
                        My.Resources.Resources.errWertX0FuerEigenschaftX1NichtZulaessigAufX2Geaendert, "", myKey, CStr(myAttrValue))
                    validationErrors.AppendWarning(25020, myMessage)
                End If

                rsUi(myKey) = myAttrValue

            End If

            If attributInvalid Then
            Else

            End If

            Return Not resultInvalid

        Catch ex As Exception
            ToolsErrors.LogError(ex, Errors)
            Throw
        End Try

    End Function


    ' Validierung des Adress-Items nach dem Import
    Private Function ValidateAdressEntityItem(ByVal adrItem As AdressenItem, ByVal validationErrors As ApplicationStateInfo) As Boolean

        ' The only rule is that the matchcode must not be empty. The single space set for new
        ' addresses passes this check.
        Dim result As Boolean = False
        Dim myKey As String
        Dim myMessage As String

        Try
            'Matchcode validieren
            myKey = "Matchcode"
            If String.IsNullOrEmpty(adrItem.Matchcode) Then
                myMessage = String.Format(My.Resources.Resources.errWertX0FuerEigenschaftX1NichtZulaessig, adrItem.Matchcode, myKey)
                validationErrors.AppendError(25020, myMessage)
                result = True
            End If

            Return Not result
        Catch ex As Exception
            ToolsErrors.LogError(ex, Errors)
            Throw
        End Try

    End Function

    ' Validierung des EntityItems ELBELORKontokorrent
    Private Function ValidateKontokorrentEntityItem(ByVal rsUi As IGenericRecordset, ByVal ktoItem As KontokorrentItem, ByVal validationErrors As ApplicationStateInfo) As Boolean
        ' Post-validation of an account: Adresse must be nonzero, and Kto, Matchcode and WKz must
        ' not be empty. Each failure adds an error, which keeps the item from being saved. A blank
        ' matchcode is first replaced by the linked address's matchcode.
        Dim result As Boolean = False
        Dim myKey As String
        Dim myMessage As String

        Try


            'Adresse validieren
            myKey = "Adresse"
            If ktoItem.Adresse = 0 Then
                myMessage = String.Format(My.Resources.Resources.errWertX0FuerEigenschaftX1NichtZulaessig, CStr(ktoItem.Adresse.Value), myKey)
                validationErrors.AppendError(25020, myMessage)
                result = True
            End If

            'Kto validieren
            myKey = "Kto"
            If String.IsNullOrEmpty(ktoItem.Kto) Then
                myMessage = String.Format(My.Resources.Resources.errWertX0FuerEigenschaftX1NichtZulaessig, ktoItem.Kto, myKey)
                validationErrors.AppendError(25020, myMessage)
                result = True
            End If

            'Matchcode validieren
            myKey = "Matchcode"
            ' Trim makes a whitespace-only matchcode count as blank here, while the later check
            ' rejects only empty ones.
            If String.IsNullOrEmpty(ktoItem.Matchcode.Trim) Then
                'Suche und Zuweisung des Matchcodes aus ELBELORAdresse
                Try
                    Dim myKtoMatchcodeOrig As String = ktoItem.Matchcode
                    Dim myMatchCode As String = String.Empty

                    Try
                        If ktoItem.AdresseValue <> 0 Then
                            Dim mySql = New StringBuilder()
                            ' The linked address must exist for this tenant. Its Matchcode then
                            ' replaces the blank one on both the item and the row, with a warning.
                            mySql.AppendFormat("(Mandant = {0}) AND (Adresse = {1})", _man.Id, ktoItem.AdresseValue)
                            If _man.MainDevice.GenericConnection.Lookup.RowExists("Adresse", "ELBELORAdressen", mySql.ToString) Then
                                myMatchCode = _man.MainDevice.GenericConnection.Lookup.GetString("Matchcode", "ELBELORAdressen", mySql.ToString)
                            End If
                        End If

                    Catch ex As Exception
                        Throw

                    End Try

                    If String.IsNullOrEmpty(myMatchCode) = False Then
                        ktoItem.Matchcode = myMatchCode
                        myMessage = String.Format(
                        My.Resources.Resources.errWertX0FuerEigenschaftX1NichtZulaessigAufX2Geaendert, myKtoMatchcodeOrig, myKey, myMatchCode)
                        validationErrors.AppendWarning(25020, myMessage)
                        If rsUi.Contains(myKey) Then
                            rsUi(myKey) = myMatchCode
                        End If
                    End If


                Catch ex As Exception
                    Throw
                End Try
            End If
            'Matchcode validieren
            myKey = "Matchcode"
            If String.IsNullOrEmpty(ktoItem.Matchcode) Then
                myMessage = String.Format(My.Resources.Resources.errWertX0FuerEigenschaftX1NichtZulaessig, ktoItem.Matchcode, myKey)
                validationErrors.AppendError(25020, myMessage)
                result = True
            End If

            'WKz validieren
            myKey = "WKz"
            If String.IsNullOrEmpty(ktoItem.WKz) Then
                myMessage = String.Format(My.Resources.Resources.errWertX0FuerEigenschaftX1NichtZulaessig, ktoItem.WKz, myKey)
                validationErrors.AppendError(25020, myMessage)
                result = True
            End If
            Return Not result
        Catch ex As Exception
            ToolsErrors.LogError(ex, Errors)
            Throw
        End Try

    End Function

    ' Validierung des BankverbindungenItems nach dem Import

    Private Function ValidateBankverbindungenEntityItem(ByVal bvItem As BankverbindungenDItem, ByVal validationErrors As ApplicationStateInfo) As Boolean

        ' Post-validation of a bank record: Adresse must be nonzero and Matchcode non-empty.
        ' Either failure is an error that keeps the item from being saved.
        Dim result As Boolean = False
        Dim myKey As String
        Dim myMessage As String

        Try
            'Adresse validieren
            myKey = "Adresse"
            If bvItem.Adresse = 0 Then
                myMessage = String.Format(My.Resources.Resources.errWertX0FuerEigenschaftX1NichtZulaessig, CStr(bvItem.Adresse.Value), myKey)
                validationErrors.AppendError(25020, myMessage)
                result = True
            End If

            'Matchcode validieren
            myKey = "Matchcode"
            If String.IsNullOrEmpty(bvItem.Matchcode) Then
                myMessage = String.Format(My.Resources.Resources.errWertX0FuerEigenschaftX1NichtZulaessig, bvItem.Matchcode, myKey)
                validationErrors.AppendError(25020, myMessage)
                result = True
            End If


            Return Not result
        Catch ex As Exception
            ToolsErrors.LogError(ex, Errors)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Only bank details have post-treatment; for addresses and accounts this method does nothing.
    ''' </summary>
    Private Sub PostImportTreatment4EntityItem(ByVal importItem As UiEntityItem)

        Select Case _importMode
            Case UiAdressenEnum.UiAdressImportModes.UiAdressImportModeAdressen


            Case UiAdressenEnum.UiAdressImportModes.UiAdressImportModeKunden, UiAdressenEnum.UiAdressImportModes.UiAdressImportModeLieferanten


            Case UiAdressenEnum.UiAdressImportModes.UiAdressImportModeBankverbindungen
                PostImportTreatment4BankverbindungenItem(CType(importItem.EntityItem, BankverbindungenDItem))

            Case Else
                Throw New NotSupportedException(My.Resources.Resources.errImportmodusNichtUnterstuetzt)
        End Select

    End Sub

    ''' <summary>
    ''' When a saved bank record is the default for payments or direct debits, the other records
    ''' with the same tenant, the same address and Attribut 1 lose that flag. Example: address 17
    ''' has records 5 and 9, and record 9 is imported with ZahlungStandard set, so record 5's
    ''' ZahlungStandard becomes 0.
    ''' </summary>
    Private Sub PostImportTreatment4BankverbindungenItem(ByVal bvItem As BankverbindungenDItem)
        'Setzen des Standardmerkmales zurücksetzen bei anderen Datensätzen

        Try

            If bvItem.ZahlungStandard Then


                Dim mySqlWhere = New StringBuilder()
                mySqlWhere.AppendFormat("Mandant = {0}", _man.Id)
                mySqlWhere.AppendFormat(" AND {0} = {1}", "Adresse", bvItem.AdresseValue)
                mySqlWhere.AppendFormat(" AND {0} = 1", "Attribut")
                mySqlWhere.AppendFormat(" AND ({0} <> {1})", "ID", bvItem.ID)

                ' The existence check avoids an UPDATE when no other record qualifies. The UPDATE
                ' runs directly on the connection, outside the entity layer, with the same WHERE
                ' clause.
                If _man.MainDevice.Lookup.RowExists("ID", "ELBELORBankverbindungenD", mySqlWhere.ToString) Then
                    Dim mySqlUpdate = New StringBuilder()
                    mySqlUpdate.AppendFormat("UPDATE {0} SET {1} = 0  WHERE {2}", "ELBELORBankverbindungenD", "ZahlungStandard", mySqlWhere.ToString)

                    'Soll-Werte setzen (immer)
                    _man.MainDevice.GenericConnection.ExecuteNonQuery(mySqlUpdate.ToString)
                End If

            End If

            ' Same reset for LastschriftStandard, using an identical filter. A record that is
            ' default for both flags triggers both updates.
            If bvItem.LastschriftStandard Then
                Dim mySqlWhere = New StringBuilder()
                mySqlWhere.AppendFormat("Mandant = {0}", _man.Id)
                mySqlWhere.AppendFormat(" AND {0} = {1}", "Adresse", bvItem.AdresseValue)
                mySqlWhere.AppendFormat(" AND {0} = 1", "Attribut")
                mySqlWhere.AppendFormat(" AND ({0} <> {1})", "ID", bvItem.ID)

                If _man.MainDevice.Lookup.RowExists("ID", "ELBELORBankverbindungenD", mySqlWhere.ToString) Then
                    Dim mySqlUpdate = New StringBuilder()
                    mySqlUpdate.AppendFormat("UPDATE {0} SET {1} = 0  WHERE {2}", "ELBELORBankverbindungenD", "LastschriftStandard", mySqlWhere.ToString)

                    'Soll-Werte setzen (immer)
                    _man.MainDevice.GenericConnection.ExecuteNonQuery(mySqlUpdate.ToString)
                End If

            End If

        Catch ex As Exception
            ToolsErrors.LogError(ex, Errors)
            Throw
        End Try

    End Sub

    ' übernehmen der Daten in das Adressobjekt
    Private Function SetEntityItemProperties(ByVal importItem As UiEntityItem, ByVal rsUi As IGenericRecordset) As Boolean
        Return SetEntityItemProperties(importItem.EntityItem, rsUi)
    End Function

    ' übernehmen der Daten in das Adressobjekt
    Private Function SetEntityItemProperties(ByVal targetItem As Renlarex.OfficeLine.Data.Entities.EntityItem, ByVal rsUi As IGenericRecordset) As Boolean ' Reader aktualisiert

        ' Copies the row onto the entity. Column names come from an empty schema query on the
        ' mode's target table, and each column also present in the row is set unless it is
        ' ignored. Mode-specific defaults follow; field errors become one entry in Errors and a
        ' False result, while warnings alone keep True.
        Dim result As Boolean


        Dim myerrors As ApplicationStateInfo = New ApplicationStateInfo

        Try

            Log.DebugFormat("[{0}] {1}: VORHER:  item.IsDirty: {2},  item.State: {3},  item.Container.IsChanged: {4}", LogName, "setEntityItemProperties", CStr(targetItem.IsDirty(False)), targetItem.State, CStr(DirectCast(targetItem.Container, IChangeTracking).IsChanged))

            Dim result1 As Boolean = False

            Dim fieldName As String


            Dim sqlSw As New StringBuilder
            Select Case _importMode
                Case UiAdressenEnum.UiAdressImportModes.UiAdressImportModeAdressen
                    ' WHERE 1=2 returns no rows, only the column list. The READUNCOMMITTED hint
                    ' reads without waiting for other sessions' locks.
                    sqlSw.AppendFormat("SELECT * FROM {0} WITH(Readuncommitted) WHERE 1=2", "ELBELORAdressen")
                Case UiAdressenEnum.UiAdressImportModes.UiAdressImportModeKunden, UiAdressenEnum.UiAdressImportModes.UiAdressImportModeLieferanten
                    sqlSw.AppendFormat("SELECT * FROM {0} WITH(Readuncommitted) WHERE 1=2", "ELBELORKontokorrent")
                Case UiAdressenEnum.UiAdressImportModes.UiAdressImportModeBankverbindungen
                    sqlSw.AppendFormat("SELECT * FROM {0} WITH(Readuncommitted) WHERE 1=2", "ELBELORBankverbindungenD")
                Case Else
                    Throw New NotSupportedException(My.Resources.Resources.errImportmodusNichtUnterstuetzt)
            End Select

            ' The reader is closed and disposed in Finally, even when copying a field throws.
            Dim reader = _man.MainDevice.GenericConnection.ExecuteReader(sqlSw.ToString())
            Try
                For i As Integer = 0 To reader.FieldCount - 1

                    fieldName = reader.GetName(i)

                    If String.IsNullOrEmpty(fieldName) Then
                        Continue For
                    End If
                    ' Ignored columns are skipped before the row is consulted, so the row can
                    ' never override them.
                    If DoIgnoreField(fieldName) Then
                        Continue For
                    End If

                    'Daten Reader->EntityItem
                    If rsUi.Contains(fieldName) Then
                        Dim setPropertyResult As Boolean = False
                        ' A null in the row overwrites the entity field only if the import
                        ' definition contains the column. Nulls in columns the definition does not
                        ' map leave existing values in place.
                        If rsUi.IsDBNull(fieldName) Then
                            If _importdefinition.SpaltenCollection.Contains(fieldName) Then
                                setPropertyResult = SetEntityItemProperty(targetItem, fieldName, rsUi, myerrors)
                            Else
                            End If
                        Else
                            setPropertyResult = SetEntityItemProperty(targetItem, fieldName, rsUi, myerrors)
                        End If
                    End If
                Next


                reader.Close()
            Finally
                If reader IsNot Nothing Then
                    reader.Dispose()
                End If
            End Try

            Log.DebugFormat("[{0}] {1}: NACHHER:  item.IsDirty: {2},  item.State: {3},  item.Container.IsChanged: {4}", LogName, "setEntityItemProperties", CStr(targetItem.IsDirty(False)), targetItem.State, CStr(DirectCast(targetItem.Container, IChangeTracking).IsChanged))

            Select Case _importMode
                Case UiAdressenEnum.UiAdressImportModes.UiAdressImportModeAdressen
                    ' The return values of the default setters are not acted on. Their field-level
                    ' failures reach myerrors and are evaluated below.
                    If Not SetAdressItemProperties(CType(targetItem, AdressenItem), rsUi, myerrors) Then
                    End If
                Case UiAdressenEnum.UiAdressImportModes.UiAdressImportModeKunden, UiAdressenEnum.UiAdressImportModes.UiAdressImportModeLieferanten
                    If Not SetKontokorrentItemProperties(CType(targetItem, KontokorrentItem), rsUi, myerrors) Then
                    End If
                Case UiAdressenEnum.UiAdressImportModes.UiAdressImportModeBankverbindungen
                    If Not SetBankverbindungItemProperties(CType(targetItem, BankverbindungenDItem), rsUi, myerrors) Then
                    End If
                Case Else
                    Throw New NotSupportedException(My.Resources.Resources.errImportmodusNichtUnterstuetzt)
            End Select

            ' The summary gets the row context through FormatUiMessage before it lands in Errors.
            ' An error ends the method with False, while warnings alone fall through to True.
            If myerrors.Count > 0 Then
                Dim strErr As String = UiBasicFunctions.FormatUiMessage(myerrors.GetDescriptionSummary, rsUi)
                If myerrors.NumberOfErrors > 0 Then
                    Errors.AppendError(25020, strErr)
                    Log.ErrorFormat("[{0}] {1}: {2}", LogName, "setEntityItemProperties", strErr)
                    result = False
                    Exit Try
                ElseIf myerrors.NumberOfWarnings > 0 Then
                    Errors.AppendWarning(25020, strErr)
                    Log.WarnFormat("[{0}] {1}: {2}", LogName, "setEntityItemProperties", strErr)
                End If

            End If

            result = True
            Exit Try

        Catch ex As Exception
            ToolsErrors.LogError(ex, Errors)
            Log.ErrorFormat("[{0}] {1}: {2}", LogName, "setEntityItemProperties", ex.Message)
            result = False
        Finally
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Without an error collection, any failure is rethrown to the caller instead of being
    ''' recorded.
    ''' </summary>
    Private Function SetEntityItemProperty(ByVal targetItem As Renlarex.OfficeLine.Data.Entities.EntityItem, ByVal fieldName As String, ByVal rsUi As IGenericRecordset) As Boolean
        Return SetEntityItemProperty(targetItem, fieldName, rsUi, Nothing)
    End Function

    ''' <summary>
    ''' Reads the row value and delegates. With an error collection, an exception becomes an error
    ''' entry naming the field, and False lets the copy loop go on with the next column.
    ''' </summary>
    Private Function SetEntityItemProperty(ByVal targetItem As Renlarex.OfficeLine.Data.Entities.EntityItem, ByVal fieldName As String, ByVal rsUi As IGenericRecordset, ByVal myerrors As ApplicationStateInfo) As Boolean

        Try
            Return SetEntityItemPropertyValue(targetItem, fieldName, rsUi.GetValue(fieldName))

        Catch ex As Exception
            If myerrors Is Nothing Then
                Throw
            End If
            Dim myMsg As String = String.Format(My.Resources.Resources.EigenschaftX0SetzenFehlgeschlagenX1, fieldName, ex.Message)
            myerrors.AppendError(25020, myMsg)
            Return False
        End Try

    End Function

    'Setzen der Werte bei dem importierenden EntityItem
    Private Function SetEntityItemPropertyValue(ByVal targetItem As Renlarex.OfficeLine.Data.Entities.EntityItem, ByVal fieldName As String, ByVal value As Object, ByVal myerrors As ApplicationStateInfo) As Boolean
        ' Accepts a plain entity or a UiEntityItem, which is unwrapped to its entity first. Error
        ' handling matches the overload above.
        Try
            If TypeOf targetItem Is UiEntityItem Then
                Return SetEntityItemPropertyValue(CType(targetItem, UiEntityItem).EntityItem, fieldName, value)
            Else
                Return SetEntityItemPropertyValue(targetItem, fieldName, value)
            End If

        Catch ex As Exception
            If myerrors Is Nothing Then
                Throw
            End If
            Dim myMsg As String = String.Format(My.Resources.Resources.EigenschaftX0SetzenFehlgeschlagenX1, fieldName, ex.Message)
            myerrors.AppendError(25020, myMsg)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets one container field. An existing field is reassigned only if its text differs
    ''' case-insensitively from the new value, so identical values are not reassigned; for example
    ''' "Berlin" over "BERLIN" is skipped.
    ''' </summary>
    Private Function SetEntityItemPropertyValue(ByVal targetItem As Renlarex.OfficeLine.Data.Entities.EntityItem, ByVal fieldName As String, ByVal value As Object) As Boolean
        Dim DebugMode As Boolean = UiTools.IsDebugMode()

        If targetItem.Container.ContainsField(fieldName) Then
            If DebugMode Then
                Debug.Print(String.Format("setEntityItemProperty (vorher):   fieldName={0},  IstWert={1},  SollWert={2}", fieldName, targetItem.Container(fieldName).ToString, value.ToString))
            End If
            If IsNothing(targetItem.Container(fieldName)) = False AndAlso _
                    String.Equals(targetItem.Container(fieldName).ToString, value.ToString, StringComparison.InvariantCultureIgnoreCase) Then

            Else
                targetItem.Container(fieldName) = value
            End If
        Else
            If DebugMode Then
                Debug.Print(String.Format("setEntityItemProperty (vorher):   fieldName={0},  IstWert={1},  SollWert={2}", fieldName, "<n.v.>", value.ToString))
            End If
            ' Fill adds a field the container does not have yet. The debug output shows <n.v.> as
            ' its previous value.
            targetItem.Container.Fill(fieldName, value)
        End If
        If DebugMode Then
            Debug.Print(String.Format("setEntityItemProperty (nachher):   fieldName={0},  IstWert={1},  SollWert={2}", fieldName, targetItem.Container(fieldName).ToString, value.ToString))
        End If

        Return True
    End Function


    'Setzen der Werte bei einem AdressenItem
    Private Function SetAdressItemProperties(ByVal adrItem As AdressenItem, ByVal rsUi As IGenericRecordset, myErrors As ApplicationStateInfo) As Boolean
        ' Defaults for address rows that lack these columns: a matchcode built as "Name1, PostOrt"
        ' and cut to 50 characters, and Aktiv set to -1. Example: Name1 "Muster GmbH" and PostOrt
        ' "Köln" give "Muster GmbH, Köln". This runs after the column copy, so Name1 and PostOrt
        ' already hold the row's values.
        Try

            'Adresse übernehmen

            Dim fieldName As String = "Matchcode"
            If rsUi.Contains(fieldName) = False OrElse rsUi.IsDBNull(fieldName) OrElse Info.IsNullOrEmpty(rsUi.GetString(fieldName)) Then
                Dim matchcode As String = String.Format("{0}, {1}", ConversionHelper.ToString(adrItem.Name1), ConversionHelper.ToString(adrItem.PostOrt))
                matchcode = Left(matchcode, 50)
                ' "<leer>" is the fallback text when the built matchcode counts as empty.
                If Info.IsNullOrEmpty(matchcode) Then
                    matchcode = "<leer>"
                End If
                SetEntityItemPropertyValue(adrItem, fieldName, matchcode, myErrors)
            End If

            fieldName = "Aktiv"
            If rsUi.Contains(fieldName) = False OrElse rsUi.IsDBNull(fieldName) Then
                SetEntityItemPropertyValue(adrItem, fieldName, CShort(-1), myErrors)
            End If

            Return True
        Catch ex As Exception
            ToolsErrors.LogError(ex, Errors)
            Return False
        Finally

        End Try
    End Function

    'Setzen der Werte bei einem KontokorrentItem
    Private Function SetKontokorrentItemProperties(ByVal ktoItem As KontokorrentItem, ByVal rsUi As IGenericRecordset, myErrors As ApplicationStateInfo) As Boolean
        ' An account without a matchcode takes the matchcode of the address named in the row's
        ' Adresse, cut to 50 characters, or "<leer>" if there is none. Aktiv defaults to -1.
        ' Example: row Adresse 42, whose address has matchcode "Muster", gives "Muster".
        Try

            Dim fieldName As String = "Matchcode"
            If rsUi.Contains(fieldName) = False OrElse rsUi.IsDBNull(fieldName) OrElse Info.IsNullOrEmpty(rsUi.GetString(fieldName)) Then
                Dim myMatchCode As String = ""
                ' The row's Adresse has already been corrected by GetKontokorrent, so this lookup
                ' uses the address the account was tied to.
                If rsUi.Contains("Adresse") AndAlso rsUi.IsDBNull("Adresse") = False AndAlso ConversionHelper.ToInt32(rsUi.GetValue("Adresse")) > 0 Then
                    Dim mySql = New StringBuilder()
                    mySql.AppendFormat("Mandant = {0}", _man.Id)
                    mySql.AppendFormat(" AND Adresse = {0}", ConversionHelper.ToInt32(rsUi.GetValue("Adresse")))
                    myMatchCode = _man.MainDevice.Lookup.GetString("Matchcode", "ELBELORAdressen", mySql.ToString)
                    myMatchCode = Left(myMatchCode, 50)
                End If
                If Info.IsNullOrEmpty(myMatchCode) Then
                    myMatchCode = "<leer>"
                End If
                SetEntityItemPropertyValue(ktoItem, fieldName, myMatchCode, myErrors)
            End If

            fieldName = "Aktiv"
            If rsUi.Contains(fieldName) = False OrElse rsUi.IsDBNull(fieldName) Then
                SetEntityItemPropertyValue(ktoItem, fieldName, CShort(-1), myErrors)
            End If

            Return True
        Catch ex As Exception
            ToolsErrors.LogError(ex, Errors)
            Return False
        Finally

        End Try
    End Function

    'Setzen der Werte bei einem BankverbindungenItem
    Private Function SetBankverbindungItemProperties(ByVal bvItem As BankverbindungenDItem, ByVal rsUi As IGenericRecordset, myErrors As ApplicationStateInfo) As Boolean
        ' A bank record without a matchcode gets "BLZ <blz> Kto <konto>" built from the entity's
        ' values and cut to 50 characters. Example: "BLZ 10020030 Kto 123456".
        Try

            Dim fieldName As String = "Matchcode"
            If rsUi.Contains(fieldName) = False OrElse rsUi.IsDBNull(fieldName) OrElse Info.IsNullOrEmpty(rsUi.GetString(fieldName)) Then
                Dim myMatchCode As String = String.Format("BLZ {0} Kto {1}", bvItem.BLZValue, bvItem.KontoValue)
                myMatchCode = Left(myMatchCode, 50)
                If Info.IsNullOrEmpty(myMatchCode) Then
                    myMatchCode = "<leer>"
                End If
                SetEntityItemPropertyValue(bvItem, fieldName, myMatchCode, myErrors)
            End If

            Return True
        Catch ex As Exception
            ToolsErrors.LogError(ex, Errors)
            Return False
        Finally

        End Try
    End Function

    'Sollen die Inhalte einer Spalte NICHT übernommen werden?
    Private Function DoIgnoreField(ByVal fieldName As String) As Boolean
        ' Columns never copied from the row: Mandant and Timestamp in every mode, KtoArt for
        ' accounts, because CreateNewKontokorrentItem sets it from the mode, and ID for bank
        ' records. The comparison is case-sensitive, so a column named with different casing is
        ' not ignored.
        Select Case _importMode
            Case UiAdressenEnum.UiAdressImportModes.UiAdressImportModeAdressen
                If fieldName.Equals("Mandant") OrElse fieldName.Equals("Timestamp") Then
                    Return True
                End If
            Case UiAdressenEnum.UiAdressImportModes.UiAdressImportModeKunden, UiAdressenEnum.UiAdressImportModes.UiAdressImportModeLieferanten
                If fieldName.Equals("Mandant") OrElse fieldName.Equals("KtoArt") OrElse fieldName.Equals("Timestamp") Then
                    Return True
                End If
            Case UiAdressenEnum.UiAdressImportModes.UiAdressImportModeBankverbindungen
                If fieldName.Equals("Mandant") OrElse fieldName.Equals("ID") OrElse fieldName.Equals("Timestamp") Then
                    Return True
                End If
        End Select
        Return False
    End Function


#End Region

#End Region

End Class

End Namespace
