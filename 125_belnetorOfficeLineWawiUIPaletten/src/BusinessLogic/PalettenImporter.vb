' Imports pallet data from a file. Import hands the file to FileImporter, which stages its rows
' under an import id, and ImportPaletten then walks those staged rows through the shared
' _importRecordset cursor. Consecutive rows with the same shipping unit number share one
' IPalettenManagerImport. CreatePalette builds the pallet and one position per row from the Lookup
' and Set helpers, and the manager is executed when the number changes or the rows run out. Father
' pallets are created first, and each child of a father is stored at once and then linked to it
' through SetVaterPalette. Initialize must run before Import, because it loads the column mapping
' and the document year that every later step reads.
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.UI.Basic
Imports belnetor.OfficeLine.Wawi.UI.Basic.BusinessLogic
Imports belnetor.OfficeLine.Wawi.UI.Basic.Helper
Imports belnetor.OfficeLine.Wawi.UI.Basic.UIObjects
Imports belnetor.OfficeLine.Wawi.UI.Paletten.DataAccess
Imports belnetor.OfficeLine.Wawi.UI.Paletten.Entity
Imports log4net
Imports Renlarex.Core.Logging.Formatter
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Devices.Main
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.LagerEngine

Namespace BusinessLogic
    Partial Public Class PalettenImporter
        Inherits ImporterBase

#Region "Fields & Properties"

        ''' <summary>
        ''' Cursor over the staged rows of the current ImportId, opened and disposed by
        ''' ImportPaletten. Every Lookup helper, SetPaletteProperties and
        ''' SetPalettePositionProperties read the row under its current position, so they give
        ''' meaningful results only while ImportPaletten is stepping through the rows.
        ''' ImportPaletten also writes the assigned shipping unit numbers back into this recordset.
        ''' </summary>
        Private _importRecordset As IGenericRecordset = Nothing
        ''' <summary>
        ''' Created lazily by the Paletten getter. Dispose clears it and sets it back to Nothing.
        ''' </summary>
        Private _paletten As Dictionary(Of String, IPalette)
        ''' <summary>
        ''' Column mapping loaded by Initialize. GetImportSpalte turns a business object name and a
        ''' code option such as "Versandeinheit" into the import column name that holds it. Import
        ''' refuses to run while this is Nothing.
        ''' </summary>
        Private _mapping As UiPalettenMapping
        Private _palettenManagerImport As IPalettenManagerImport
        Private _palettenManager As IPalettenManager
        ''' <summary>
        ''' Chooses the place given to an in-stock pallet that still has LagerplatzID 0 after
        ''' SetPaletteLagerplatz. In Kommissionierlager mode, Initialize and ValidateBeforeImport
        ''' also check that the client has a picking place, but only when the "set in stock" option
        ''' of the import definition is on.
        ''' </summary>
        Private _importLagerplatzModus As UiPalettenKonstanten.ImportLagerplatzModus = UiPalettenKonstanten.ImportLagerplatzModus.Kommissionierlager
        ''' <summary>
        ''' Applied to each newly created pallet, fathers included, but only when not empty. It is
        ''' set by the property or by the overloaded Initialize.
        ''' </summary>
        Private _transporteinheit As String

#End Region

#Region "Properties"

        ''' <summary>
        ''' The constructor only logs. All real setup happens in Initialize, so a new instance
        ''' cannot import until Initialize has returned True.
        ''' </summary>
        Public Sub New()
            Log.DebugFormat("[{0}] {1}: {2}", LogName, "[ctor]", "noop")
            TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, "[ctor]", "noop")
        End Sub

        ''' <summary>
        ''' The logger is fetched from BasicPalettenFunctions on first use and cached in _log.
        ''' Dispose clears the cache, so a later read fetches it again instead of failing.
        ''' </summary>
        Public Overrides ReadOnly Property Log As ILog
            Get
                If _log Is Nothing Then
                    _log = BasicPalettenFunctions.GetLogger()
                End If
                Return _log
            End Get
        End Property

        ''' <summary>
        ''' Reflection in the getter gives the class that declares this property, so the name stays
        ''' PalettenImporter even on a derived instance. The result is cached in _logName after the
        ''' first non-empty read.
        ''' </summary>
        Public Overrides ReadOnly Property LogName As String
            Get
                If String.IsNullOrEmpty(_logName) Then
                    _logName = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
                End If
                Return _logName
            End Get
        End Property

        Public Property Transporteinheit As String
            Get
                Return _transporteinheit
            End Get
            Set(ByVal value As String)
                _transporteinheit = value
            End Set
        End Property

        ''' <summary>
        ''' Never returns Nothing: the dictionary is created on first read, so callers can add to it
        ''' directly.
        ''' </summary>
        Public ReadOnly Property Paletten As Dictionary(Of String, IPalette)
            Get
                If _paletten Is Nothing Then
                    _paletten = New Dictionary(Of String, IPalette)()
                End If
                Return _paletten
            End Get
        End Property

        Public ReadOnly Property Mapping As UiPalettenMapping
            Get
                Return _mapping
            End Get
        End Property

        ''' <summary>
        ''' Reading this property always throws NotSupportedException. The import managers used by
        ''' the import exist only as locals inside ImportPaletten.
        ''' </summary>
        Public ReadOnly Property PalettenManagerImport() As IPalettenManagerImport
            Get
                Throw New NotSupportedException("PalettenManagerImport wird derzeit nicht unterstützt")
            End Get
        End Property

        ''' <summary>
        ''' Set this before Initialize, because Initialize reads it to decide whether the picking
        ''' place must exist.
        ''' </summary>
        Public Property ImportLagerplatzModus As UiPalettenKonstanten.ImportLagerplatzModus
            Get
                Return _importLagerplatzModus
            End Get
            Set(ByVal value As UiPalettenKonstanten.ImportLagerplatzModus)
                _importLagerplatzModus = value
            End Set
        End Property

#End Region

#Region "Functions"

        ''' <summary>
        ''' The argument checks sit outside the Try, so a missing client or definition throws
        ''' ArgumentNullException to the caller. Any later failure is traced, copied into Errors and
        ''' the Protokoll when one exists, and reported as False. Steps run in order: base
        ''' initialization, document date set to today with year 0, mapping load, then the optional
        ''' picking place check.
        ''' </summary>
        Public Overrides Function Initialize(ByVal man As Mandant,
                                             ByVal importdef As UiImportDefinition,
                                             ByVal silent As Boolean) As Boolean

            If man Is Nothing Then
                Throw New ArgumentNullException(NameOf(man))
            End If
            If importdef Is Nothing Then
                Throw New ArgumentNullException(NameOf(importdef))
            End If
            Dim methodName As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
            Try
                Log.DebugFormat("[{0}] {1}: {2}", LogName, methodName, "gestartet")
                TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, methodName, "gestartet")

                ' When base initialization fails, the method returns before the mapping is loaded.
                ' _mapping then stays Nothing, and Import throws error 25020.
                If Not MyBase.Initialize(man, importdef, silent) Then
                    Return False
                End If

                ' Belegdatum setzen
                SetBelegdatumAndBelegjahr(Today.Date, 0)

                ' Mapping initialisieren
                _mapping = UiPalettenMappingDataProvider.Load(Mandant)

                ' Zu importierende Lagerplatz-ID und Lagerkennung ermitteln.
                If ImportLagerplatzModus = UiPalettenKonstanten.ImportLagerplatzModus.Kommissionierlager Then
                    ' The option value is read through ConversionHelper.ToBoolean. The picking
                    ' place is checked only when the pallets are to be booked into stock, which is
                    ' the only case where SetPaletteKommissionierLagerplatz is later used.
                    If ConversionHelper.ToBoolean(Importdefinition.GetOptionValue(UiPalettenKonstanten.ImportDefOptionSetVeInBestand)) Then
                        ' Called without throwException, so a missing picking place adds error
                        ' 25020 to Errors and makes Initialize return False instead of throwing.
                        If Not ValidateKommissionierlagerLagerplatz() Then
                            Return False
                        End If
                    End If
                End If

                Return True
            Catch ex As Exception
                TraceLog.LogException(ex)
                ToolsErrors.LogError(ex, Errors)
                ' Protokoll is checked for Nothing here because initialization can fail before a
                ' protocol exists.
                If Protokoll IsNot Nothing Then
                    Protokoll.AddError("", "", ex)
                End If
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Import Initialisierung für die Import-Abwicklung mit Hilfe von Command-Line-Parameter.
        ''' </summary>
        ''' <param name="man"></param>
        ''' <param name="importdef"></param>
        ''' <param name="silent"></param>
        ''' <param name="importBelegjahr"></param>
        ''' <param name="importTransporteinheit"></param>
        ''' <returns></returns>
        Public Overloads Function Initialize(man As Mandant, importdef As UiImportDefinition, silent As Boolean,
                                   importBelegjahr As Int16, importTransporteinheit As String) As Boolean
            ' Used for command line runs. It first runs the normal Initialize, then replaces the
            ' document year only when importBelegjahr is above 0 and differs from the year
            ' Initialize set. A value of 0 or less keeps that year.
            Dim methodName As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
            Log.DebugFormat("[{0}] {1}: {2}", LogName, methodName, "gestartet")
            TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, methodName, "gestartet")

            If Initialize(man, importdef, silent) Then
                ' Belegdatum setzen
                If importBelegjahr > 0 AndAlso Not (importBelegjahr = Belegjahr) Then
                    SetBelegdatumAndBelegjahr(Today.Date, importBelegjahr)
                End If
                ' Overwrites any Transporteinheit set earlier, even with Nothing or an empty
                ' string. An empty value means CreatePalette leaves the transport unit of new
                ' pallets untouched.
                _transporteinheit = importTransporteinheit
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Only errors added by the two PrepareUserDefinedFields calls make this return False. The
        ''' count taken beforehand means errors that were already present do not count, although
        ''' CopyTo then copies the whole error list into Errors.
        ''' </summary>
        Public Overrides Function PrepareUseFields() As Boolean

            Dim errCount As Integer = Importdefinition.Errors.Count
            Importdefinition.PrepareUserDefinedFields("abaUIPaletten", "abaPalette")
            Importdefinition.PrepareUserDefinedFields("abaUIPaletten", "abaPalettePos")

            If Importdefinition.Errors.Count > errCount Then
                Importdefinition.Errors.CopyTo(Errors)
                Return False
            End If

            Return True

        End Function

        ''' <summary>
        ''' Builds a fresh FileImporter for each call and passes maxRecords through to it. Any
        ''' exception is traced and rethrown unchanged.
        ''' </summary>
        Public Overrides Function ImportPrewView(ByVal file As String, ByVal maxRecords As Integer) As UiStringCollection

            Try
                Dim fileImport As New FileImporter(Mandant, file, Importdefinition, "abaUIPaletten") With {
                    .Protokoll = Protokoll,
                    .Message = Message
                }
                Return fileImport.ImportPrewView(maxRecords)

            Catch ex As Exception
                TraceLog.LogException(ex)
                Throw
            End Try
        End Function

        ''' <summary>
        ''' The steps run in this order: guard, file staging, import id, then pallet creation. The
        ''' file is archived only when rows were staged, ImportPaletten returned True, and the run
        ''' is not silent. Any exception is recorded and then rethrown.
        ''' </summary>
        Public Overrides Sub Import(ByVal file As String)

            Dim methodName As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
            Const ProtokollGruppeDateiimport As String = "Dateiimport"

            Try
                Log.DebugFormat("[{0}] {1}: {2}", LogName, methodName, "gestartet")
                TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, methodName, "gestartet")

                ' Both the definition and the mapping come from Initialize, so this guard rejects
                ' an Import call made without a successful Initialize.
                If Importdefinition Is Nothing OrElse _mapping Is Nothing Then
                    Throw New OfficeLineException(25020, String.Format("Der {0} oder die Importdefinition wurde nicht initialisiert.", GetType(PalettenImporter).Name))
                End If

                Dim fileImport As New FileImporter(Mandant, file, Importdefinition, "abaUIPaletten") With {
                    .Protokoll = Protokoll,
                    .Message = Message
                }
                fileImport.Import()
                ' FileImporter may leave the id at 0. In that case a new id is requested for the
                ' definition's program, so the later steps always work with an id above 0.
                SetImportId(fileImport.ImportId)

                If Not ImportId > 0 Then
                    SetImportId(UiBasicFunctions.GetNewImportId(Mandant, Importdefinition.ProgrammId))
                End If

                ' When no row was staged, only a warning is written and ImportPaletten is skipped
                ' entirely, so the file is not archived either.
                If fileImport.ImportedRecords = 0 Then
                    Protokoll.AddWarning(ProtokollGruppeDateiimport, "", String.Format(
                                         Global.belnetor.OfficeLine.Wawi.UI.Paletten.My.Resources.Resources.X0_von_X1_Records_importiert_X2, fileImport.ImportedRecords, fileImport.TotalRecords, ""))
                Else
                    Protokoll.AddInfo(ProtokollGruppeDateiimport, "", String.Format(
                                      Global.belnetor.OfficeLine.Wawi.UI.Paletten.My.Resources.Resources.X0_von_X1_Records_importiert_X2, fileImport.ImportedRecords, fileImport.TotalRecords, ""))
                    ' ImportPaletten returns True even when single rows failed. It returns False
                    ' only after a pending rollback, a failed validation or a fatal error, and
                    ' only True leads to archiving.
                    If ImportPaletten() Then
                        If Not IsSilent Then
                            Try
                                ' An archiving failure is downgraded to a warning so that it does
                                ' not turn an already finished import into an error.
                                UiBasicFunctions.MoveFileToArchiv(file, "Archiv")
                            Catch ex As Exception
                                TraceLog.LogException(ex)
                                Protokoll.AddWarning(ProtokollGruppeDateiimport, "", String.Format(Global.belnetor.OfficeLine.Wawi.UI.Paletten.My.Resources.Resources.Importdatei_archivieren_fehlgeschlagen__X0, ex.Message))
                            End Try
                        End If
                    End If
                End If

            Catch ex As Exception
                ' The message goes to the Protokoll, to Errors with number 25020, and to the trace
                ' before the exception is rethrown to the caller.
                TraceLog.LogException(ex)
                Dim errMsg As String = ex.Message
                Protokoll.AddError("", "", errMsg)
                Errors.AppendError(25020, errMsg)
                TraceLog.LogError(errMsg)
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Walks the staged rows and groups consecutive rows with the same shipping unit number
        ''' into one IPalettenManagerImport, which is executed when the number changes. A row error
        ''' is logged and the loop moves on to the next row. The result is True unless validation
        ''' failed, a fatal error occurred, or the connection has a pending rollback.
        ''' </summary>
        Public Function ImportPaletten() As Boolean

            Dim methodName As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
            Dim deleteRecordName As String = ""
            Dim deleteRecordText As String = ""
            Dim cancelPal As Boolean
            Dim ret As Boolean = False

            ' The counters are reset so that a repeated call on the same instance reports only its
            ' own rows.
            TotalRecords = 0
            ImportedRecords = 0
            CurrentRecord = 0
            Try
                Log.DebugFormat("[{0}] {1}: {2}", LogName, methodName, "gestartet")
                TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, methodName, "gestartet")
                Log.InfoFormat("[{0}] {1}: {2}  ImportID={3}; Importdefinition={4}; ", LogName, methodName, "Importparameter:", ImportId, Importdefinition.DefinitionName)
                TraceLog.LogInformation("[{0}] {1}: {2}", LogName, methodName, "gestartet")
                TraceLog.LogInformation("[{0}] {1}: {2}  ImportID={3}; Importdefinition={4}; ", LogName, methodName, "Importparameter:", ImportId, Importdefinition.DefinitionName)

                ' Selects the staged rows that FileImporter stored under the current ImportId.
                _importRecordset = Mandant.MainDevice.GenericConnection.OpenRecordset(SqlUiPaletten.UiRecordSelect(Mandant, ImportId), False)
                ' On an empty recordset, TotalRecords stays 0. Otherwise the move to the last row
                ' and back sets RecordCount and leaves the cursor on the first row, where the loop
                ' starts.
                If Not _importRecordset.BOF And Not _importRecordset.EOF Then
                    _importRecordset.MoveLast()
                    _importRecordset.MoveFirst()
                    TotalRecords = _importRecordset.RecordCount
                End If

                ' Validation, including the license check, runs only when there are rows. An empty
                ' selection goes straight to the end of the method and can still return True.
                If TotalRecords > 0 Then
                    ' A failed validation returns False before any pallet is created. The Finally
                    ' block still disposes the recordset and removes the meter.
                    If Not ValidateBeforeImport() Then
                        Return False
                    End If
                End If

                deleteRecordName = ""
                deleteRecordText = String.Format(Global.belnetor.OfficeLine.Wawi.UI.Paletten.My.Resources.Resources.status_X0_Datensaetze_werden_importiert, TotalRecords.ToString())
                Protokoll.AddInfo("", deleteRecordName, deleteRecordText)
                Log.InfoFormat("[{0}] {1}: {2}", LogName, methodName, deleteRecordText)
                TraceLog.LogInformation("[{0}] {1}: {2}", LogName, methodName, deleteRecordText)

                ' akt. Cursor auf "Wait" setzen und Fortschrittbalken vorbereiten
                Message.DoMeterInit(My.Resources.Resources.statusDatenWerdenImportiert, TotalRecords)
                Log.InfoFormat("[{0}] {1}: {2} {3}", LogName, methodName, "RecordCount:", TotalRecords)
                TraceLog.LogInformation("[{0}] {1}: {2} {3}", LogName, methodName, "RecordCount:", TotalRecords)

                ' State that lives across rows. palManagerImport is the manager of the current
                ' group, lastNVE and lastVaterNVE hold the numbers of the previous row, and
                ' lastVaterPalNve with lastVaterPalBelegjahr identify the father that
                ' SetVaterPalette links children to.
                Dim palManagerImport As IPalettenManagerImport = Nothing
                Dim lastNVE As Int64 = 0
                Dim lastVaterNVE As Int64 = 0
                Dim lastVaterPalNve As String = ""
                Dim lastVaterPalBelegjahr As Int16 = 0

                Do While Not (_importRecordset.BOF) And Not (_importRecordset.EOF)
                    Log.InfoFormat("[{0}] {1}: {2}", LogName, methodName, UiBasicFunctions.FormatUiMessage("next Record", _importRecordset))
                    TraceLog.LogInformation("[{0}] {1}: {2}", LogName, methodName, UiBasicFunctions.FormatUiMessage("next Record", _importRecordset))

                    CurrentRecord += 1

                    Dim nve As Int64 = 0
                    Dim veBelegjahr As Int16 = 0

                    Dim vaterNve As Int64 = 0
                    Dim vaterVeBelegjahr As Int16 = 0

                    ' A row without a valid number or year is not skipped here: it continues with
                    ' 0. CreatePalette then rejects it unless the automatic number option is on,
                    ' in which case the manager assigns a number.
                    If Not LookupPaletteVersandeinheitBelegjahr(nve, veBelegjahr, False) Then
                        nve = 0
                        veBelegjahr = 0
                        Log.ErrorFormat("[{0}] {1}: {2}", LogName, methodName, "Versandeinheit und/oder Belegjahr leer.")
                    End If

                    ' A row without a father number gets vaterNve 0, and 0 switches off the whole
                    ' father handling below.
                    If Not LookupPaletteVersandeinheitBelegjahr(vaterNve, vaterVeBelegjahr, True) Then
                        vaterNve = 0
                        vaterVeBelegjahr = 0
                        Log.ErrorFormat("[{0}] {1}: {2}", LogName, methodName, "Vater-Versandeinheit und/oder Belegjahr leer.")
                    End If

                    Dim pal As IPalette = Nothing
                    Log.InfoFormat("[{0}] {1}: {2}", LogName, methodName, "Versandeinheit erzeugen...")
                    TraceLog.LogInformation("[{0}] {1}: {2}", LogName, methodName, "Versandeinheit erzeugen...")

                    Try
                        ' A change of number closes the previous group. Example: rows with numbers
                        ' 100, 100 and 200. At the third row lastNVE is 100, so the manager
                        ' holding pallet 100 is executed and logged under record 2, the last row
                        ' of that group.
                        If palManagerImport IsNot Nothing AndAlso Not nve = lastNVE Then
                            ExecuteLetztePalette(palManagerImport, lastNVE, cancelPal, CurrentRecord - 1)
                            palManagerImport = Nothing
                        End If
                        ' The flag is reset for each row, so when a group is executed it holds
                        ' only the outcome of the group's last row.
                        cancelPal = False
                        ' A new manager is needed for the first row, after a group was closed, and
                        ' after a nested child set palManagerImport to Nothing.
                        If palManagerImport Is Nothing Or Not nve = lastNVE Then
                            palManagerImport = PalettenIntegrationFactory.CreatePalettenManagerImport(Mandant, Nothing, True)
                            If palManagerImport Is Nothing Then
                                Throw New OfficeLineException("PalettenManager initialisieren fehlgeschlagen.")
                            End If
                        End If
                        Try
                            ' The father is created only when the number differs from the previous
                            ' row's father. Consecutive children of one father therefore share a
                            ' single father pallet, and lastVaterPalNve keeps pointing at it.
                            If vaterNve > 0 AndAlso Not vaterNve = lastVaterNVE Then
                                lastVaterPalNve = ""
                                lastVaterPalBelegjahr = 0
                                ' The father is registered on the current manager as a father, so
                                ' it gets no position, no stock flag and no properties from the
                                ' row.
                                Dim vaterPal As IPalette = CreatePalette(vaterNve, vaterVeBelegjahr, True, palManagerImport)
                                If vaterPal IsNot Nothing Then
                                    If palManagerImport IsNot Nothing AndAlso Not vaterNve = lastVaterNVE Then
                                        ' The manager now holding the father is executed at once,
                                        ' so the father is stored before its child is linked to
                                        ' it. A fresh manager then takes the child.
                                        ExecuteLetztePalette(palManagerImport, vaterNve, cancelPal, CurrentRecord - 1)
                                        palManagerImport = Nothing
                                        palManagerImport = PalettenIntegrationFactory.CreatePalettenManagerImport(Mandant, Nothing, True)
                                    End If
                                    ' The number and year actually assigned to the father are
                                    ' written back to the staged row. With automatic numbering,
                                    ' this is the only place the assigned number is recorded.
                                    _importRecordset.Item("VaterVersandeinheit") = vaterPal.Versandeinheit
                                    _importRecordset.Item("VaterBelegjahr") = vaterPal.Belegjahr
                                    _importRecordset.Update()
                                    lastVaterPalNve = vaterPal.Versandeinheit
                                    lastVaterPalBelegjahr = ConversionHelper.ToInt16(vaterPal.Belegjahr)
                                Else
                                    cancelPal = True
                                End If
                            End If

                            If Not cancelPal Then
                                ' The child pallet of this row, or a new position on an existing
                                ' pallet when mixed pallets are allowed.
                                Dim newPal As IPalette = CreatePalette(nve, veBelegjahr, False, palManagerImport)
                                If newPal IsNot Nothing Then
                                    If vaterNve > 0 Then
                                        ' A nested child is executed on its own right away,
                                        ' because SetVaterPalette loads both pallets through a
                                        ' separate manager and can only link what is already
                                        ' stored. The next row starts with a fresh manager.
                                        ExecuteLetztePalette(palManagerImport, nve, cancelPal, CurrentRecord - 1)
                                        palManagerImport = Nothing
                                        ' The link uses the child's assigned number and the father
                                        ' remembered from this or an earlier row of the same
                                        ' father. When it throws, the row counts as failed even
                                        ' though the child was already executed.
                                        SetVaterPalette(newPal.Versandeinheit, ConversionHelper.ToInt16(newPal.Belegjahr), lastVaterPalNve, lastVaterPalBelegjahr)
                                    End If
                                    ' The number of the created or reused pallet is written back
                                    ' to the staged row, and only such rows count as imported.
                                    _importRecordset.Item("Versandeinheit") = newPal.Versandeinheit
                                    _importRecordset.Item("Belegjahr") = newPal.Belegjahr
                                    _importRecordset.Update()
                                    ImportedRecords += 1
                                Else
                                    cancelPal = True
                                End If
                            End If
                        Catch ex As Exception
                            ' A row error marks the group as cancelled and is logged under its
                            ' record number. The loop then goes on, so a later row of the same
                            ' group resets the flag.
                            cancelPal = True
                            deleteRecordName = String.Format(My.Resources.Resources.recordText_X0, CurrentRecord.ToString())
                            deleteRecordText = ex.Message
                            Protokoll.AddError("", deleteRecordName, deleteRecordText)
                            TraceLog.LogException(ex)
                        End Try

                        ' These are updated only when the outer Try finishes normally. After an
                        ' outer error, the next row compares against the numbers of an earlier
                        ' row.
                        lastNVE = nve
                        lastVaterNVE = vaterNve

                    Catch ex As Exception
                        ' Errors from closing a group or from creating a manager land here. They
                        ' are written to Errors with number 25020, formatted with the row's
                        ' values, and the loop continues with the next row.
                        Dim errMsg As String = UiBasicFunctions.FormatUiMessage(ex.Message, _importRecordset)
                        Log.ErrorFormat("[{0}] {1}: {2}", LogName, methodName, errMsg)
                        TraceLog.LogError("[{0}] {1}: {2}", LogName, methodName, errMsg)
                        TraceLog.LogException(ex)
                        Errors.AppendError(25020, errMsg)
                        Try
                            pal.Errors.AppendError(25020, errMsg)
                        Catch
                        End Try
                        'Continue With Next palette
                    End Try

                    Message.DoMeterUpdate()
                    _importRecordset.MoveNext()
                Loop

                ' The last group is executed after the loop and logged under the last row number.
                ' It is skipped when a nested child was just executed and palManagerImport was set
                ' to Nothing.
                If palManagerImport IsNot Nothing Then
                    ExecuteLetztePalette(palManagerImport, lastNVE, cancelPal, CurrentRecord)
                End If

                Message.DoMeterRemove()

                ToolsErrors.DisposeRecordset(_importRecordset)

                Log.InfoFormat("[{0}] {1}: {2} von {3} Versandeinheiten importiert.", LogName, methodName, ImportedRecords, TotalRecords)
                TraceLog.LogInformation("[{0}] {1}: {2} von {3} Versandeinheiten importiert.", LogName, methodName, ImportedRecords, TotalRecords)

                ' The import date is updated even when some rows failed.
                UiPalettenDataProvider.UpdateImportDatum(Mandant, ImportId)

                ' Only a pending rollback on the connection turns an otherwise finished run into
                ' False. Failed rows alone do not.
                If Mandant.MainDevice.GenericConnection.PendingRollback Then
                    Log.ErrorFormat("[{0}] {1}: {2}", LogName, methodName, "PendingRollback")
                    TraceLog.LogError("[{0}] {1}: {2}", LogName, methodName, "PendingRollback")
                Else
                    ret = True
                End If

            Catch ex As Exception
                ' Schwerer Fehler im Import
                deleteRecordText = ex.Message
                Log.ErrorFormat("[{0}] {1}: {2}", LogName, methodName, deleteRecordText)
                TraceLog.LogError("[{0}] {1}: {2}", LogName, methodName, deleteRecordText)

                ' The record number is reported only when the cursor is still open and at least
                ' one row was reached. Otherwise the error is reported without a record reference.
                If _importRecordset IsNot Nothing AndAlso _importRecordset.State = GenericRecordsetState.Open AndAlso Not CurrentRecord <= 0 Then
                    deleteRecordName = String.Format(My.Resources.Resources.recordText_X0, CurrentRecord.ToString())
                    Protokoll.AddError("", deleteRecordName, deleteRecordText)

                    Dim errMsg As String = UiBasicFunctions.FormatUiMessage(ex.Message, _importRecordset)
                    Errors.AppendError(25020, errMsg)
                    TraceLog.LogError(errMsg)
                Else
                    Protokoll.AddError("", "", deleteRecordText)
                    Errors.AppendError(25020, deleteRecordText)
                    TraceLog.LogError(deleteRecordText)
                End If

            Finally
                ' The recordset is disposed and the meter removed on every path, including the
                ' early return after a failed validation.
                ToolsErrors.DisposeRecordset(_importRecordset)

                ' Status-Controls abräumen
                Message.DoMeterRemove()

                Log.DebugFormat("[{0}] {1}: {2}={3}", LogName, methodName, "Returnvalue", ret)
                TraceLog.LogVerbose("[{0}] {1}: {2}={3}", LogName, methodName, "Returnvalue", ret)
            End Try

            Return ret
        End Function

#Region "Import Validation"

        ''' <summary>
        ''' Stops the import before any pallet is created when Errors already holds errors, the
        ''' license is missing, the picking place is missing, or any staged number already exists.
        ''' The existing-number check throws, and ImportPaletten reports it as a fatal error, so
        ''' nothing at all is imported.
        ''' </summary>
        Private Function ValidateBeforeImport() As Boolean

            Try
                ' Errors left by earlier steps, such as those PrepareUseFields copies in, block
                ' the import here.
                If Errors.NumberOfErrors > 0 Then
                    Return False
                End If

                Dim licesAuft As UIEnum.SECURITY_APPS = UIEnum.SECURITY_APPS.IC_FIBU_WARENWIRTSCHAFT_WAWI_GUI_DLS_11_UI_PALETTEN
                Dim licesaufttext As String = Security.GetSecurityAppName(licesAuft)
                Dim lizenzInfo As Object = Nothing
                ' A missing license adds error 5201 with the application name and returns False
                ' without throwing.
                If Not Security.Lizenzpruefung(Mandant, licesAuft, lizenzInfo, False, Nothing) Then
                    Dim errMsg As String = String.Format(Global.belnetor.OfficeLine.Wawi.UI.Paletten.My.Resources.Resources.errCheckLicenseFailed, licesaufttext)
                    Errors.AppendError(5201, errMsg)
                    Log.ErrorFormat("[{0}] {1}: {2}", LogName, "ValidateBeforeImport", errMsg)
                    Return False
                End If

                If ImportLagerplatzModus = UiPalettenKonstanten.ImportLagerplatzModus.Kommissionierlager Then
                    If ConversionHelper.ToBoolean(Importdefinition.GetOptionValue(UiPalettenKonstanten.ImportDefOptionSetVeInBestand)) Then
                        If Not ValidateKommissionierlagerLagerplatz() Then
                            Return False
                        End If
                    End If
                End If

                Log.InfoFormat("[{0}] {1}: {2}", LogName, "ValidateBeforeImport", My.Resources.Resources.statusVorhandeneVersandeinheitenWerdenErmittelt)

                Message.DoMeterInit(My.Resources.Resources.statusVorhandeneVersandeinheitenWerdenErmittelt, TotalRecords)

                ' This scan reads the fixed staged columns "Versandeinheit" and "Belegjahr"
                ' directly, not the mapped ones. A number that fails to parse stays 0, and a year
                ' of 0 falls back to the current Belegjahr.
                If Not _importRecordset.BOF And Not _importRecordset.EOF Then
                    _importRecordset.MoveFirst()

                    Do While Not _importRecordset.EOF
                        Dim nve As Int64 = 0
                        Int64.TryParse(ConversionHelper.ToString(_importRecordset.Item("Versandeinheit")), nve)
                        Dim veBelegjahr As Int16 = ConversionHelper.ToInt16(_importRecordset.Item("Belegjahr"))
                        If veBelegjahr = 0 Then
                            veBelegjahr = Belegjahr
                        End If
                        If UiPalettenDataProvider.PaletteExists(Mandant, nve, veBelegjahr) Then
                            Throw New OfficeLineException(25020, String.Format(My.Resources.Resources.errVersandeinheit_X0_bereits_vorhanden, nve))
                        End If

                        Message.DoMeterUpdate()
                        _importRecordset.MoveNext()
                    Loop
                    ' The cursor goes back to the first row, so the import loop starts at the
                    ' beginning after this full pass.
                    _importRecordset.MoveFirst()
                End If

                Return True
            Catch ex As Exception
                TraceLog.LogException(ex)
                Throw
            Finally
                ' Removes this pass's meter even when the duplicate check throws.
                Message.DoMeterRemove()
            End Try
        End Function

#End Region

        ''' <summary>
        ''' Executes a group's manager and writes one protocol entry for the group under
        ''' currentRecordNr, the last row of that group. cancelPal is passed ByVal, so setting it
        ''' below only selects the error branch here and does not change the caller's flag.
        ''' </summary>
        Private Sub ExecuteLetztePalette(ByVal palManager As IPalettenManagerImport,
                                         ByVal nveLast As Int64, ByVal cancelPal As Boolean,
                                         ByVal currentRecordNr As Integer)
            Try
                ' A cancelled group is never executed, so none of its pallets or positions are
                ' passed to Execute.
                If Not cancelPal Then
                    palManager.Execute()
                    ' Only real errors fail the group. Other entries in palManager.Errors, such as
                    ' warnings, leave it successful and are appended to an info message, which is
                    ' then logged as a warning.
                    If palManager.Errors.NumberOfErrors > 0 Then
                        cancelPal = True
                    End If
                End If

                If Not cancelPal Then
                    Dim deleteRecordName As String = String.Format(My.Resources.Resources.recordText_X0, currentRecordNr.ToString())
                    Dim deleteRecordText As String = String.Format(My.Resources.Resources.Versandeinheit_X0_wurde_importiert, nveLast)
                    If palManager.Errors.Count > 0 Then
                        deleteRecordText = deleteRecordText & System.Environment.NewLine & palManager.Errors.GetDescriptionSummary()
                        Protokoll.AddWarning("", deleteRecordName, deleteRecordText)
                    Else
                        Protokoll.AddInfo("", deleteRecordName, deleteRecordText)
                    End If
                Else
                    Dim deleteRecordName As String = String.Format(My.Resources.Resources.recordText_X0, currentRecordNr.ToString())
                    ' The failure message names the group's number and adds the manager's error
                    ' summary when it has any entries.
                    Dim deleteRecordText As String = String.Format(My.Resources.Resources.errVersandeinheit_X0_importieren_fehlgeschlagen, nveLast)
                    If palManager.Errors.Count > 0 Then
                        deleteRecordText = deleteRecordText & System.Environment.NewLine & palManager.Errors.GetDescriptionSummary()
                    End If
                    Protokoll.AddError("", deleteRecordName, deleteRecordText)
                End If

            Catch ex As Exception
                TraceLog.LogException(ex)
                Throw
            End Try
        End Sub

#Region "Create Palette"

        ''' <summary>
        ''' Returns the pallet for the current row or throws; it never returns Nothing. It reads
        ''' three options from the definition, finds or creates the pallet, fills place, properties,
        ''' stock state, carrier and accounts, and registers the pallet and the row's position with
        ''' palManager. Nothing is stored until the manager is executed.
        ''' </summary>
        Private Function CreatePalette(nve As Int64, veBelegjahr As Int16, istVaterPalette As Boolean,
                                       palManager As IPalettenManagerImport) As IPalette

            Dim existingPalette As Boolean = False

            Dim pal As IPalette = Nothing
            Dim palPos As IPalettePosition = Nothing
            Dim nveMix As Boolean = False
            Dim isInStock As Boolean = False
            Dim nveAutoCreate As Boolean = False

            Dim deleteRecordName As String
            Dim infoMsg As String
            Dim methodName As String = System.Reflection.MethodInfo.GetCurrentMethod().Name

            Try
                Log.DebugFormat("[{0}] {1}: {2}", LogName, methodName, "gestartet")
                TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, methodName, "gestartet")

                nveMix = ConversionHelper.ToBoolean(Importdefinition.GetOptionValue(UiPalettenKonstanten.ImportDefOptionMischpalettenZulaessig))
                isInStock = ConversionHelper.ToBoolean(Importdefinition.GetOptionValue(UiPalettenKonstanten.ImportDefOptionSetVeInBestand))
                nveAutoCreate = ConversionHelper.ToBoolean(Importdefinition.GetOptionValue(UiPalettenKonstanten.ImportDefOptionAutoCreateNve))

                If istVaterPalette Then
                    ' Father pallets are never booked into stock here. The stock block below is
                    ' skipped for them anyway.
                    isInStock = False
                End If

                ' Without automatic numbering, both number and year must be above 0. Example:
                ' number 0 with the option off throws. With the option on, the same row goes on to
                ' GetNewPalette with an empty number.
                If Not nveAutoCreate _
                    And (nve <= 0 _
                    OrElse Not veBelegjahr > 0) Then
                    Throw New OfficeLineException(25020, "Versandeinheit und/oder Belegjahr nicht gesetzt")
                End If

                pal = Nothing
                ' With mixed pallets allowed, a row may add a position to a pallet that already
                ' exists. Lookup errors are ignored, and a result whose number is empty or "0" is
                ' treated as not found.
                If nveMix Then
                    ' Versuchen, die Palette zu suchen. Wenn eingabe NVE nicht existiern, wird neue Palette automatisch erstellt.
                    Try
                        pal = palManager.GetPalette(nve.ToString(), veBelegjahr)
                    Catch ex As Exception
                        ' ignore Fehler 
                    End Try

                    If pal IsNot Nothing Then
                        If pal.Versandeinheit = "" OrElse pal.Versandeinheit = "0" Then
                            pal = Nothing
                        Else
                            existingPalette = True
                        End If
                    End If
                End If
                If pal Is Nothing Then
                    ' Neue Palette erzeugen.
                    existingPalette = False
                    Try
                        ' The serial number range for new pallets comes from a client property,
                        ' read as a string with "" as the default and then converted to Int16.
                        Dim paletteSerienNummernKreisID As String = ConversionHelper.ToString(Mandant.PropertyManager.GetValue(250205301, ""))
                        Dim snkId As Int16 = ConversionHelper.ToInt16(paletteSerienNummernKreisID)
                        If nve > 0 Then
                            pal = palManager.GetNewPalette(nve.ToString(), veBelegjahr, snkId)
                        Else
                            pal = palManager.GetNewPalette(String.Empty, veBelegjahr, snkId)
                        End If
                    Catch ex As Exception
                        If palManager.Errors.Count = 0 Then
                            Throw
                        End If
                    End Try
                End If

                ' Only errors in palManager.Errors fail this row; warnings do not.
                ' palManager is shared by all rows of the group.
                If pal Is Nothing OrElse palManager.Errors.NumberOfErrors > 0 Then
                    Throw New OfficeLineException(25020, String.Format("{0} {1}", "Versandeinheit initialisieren fehlgeschlagen.", palManager.Errors.GetDescriptionSummary()))
                Else
                    ' Weights are taken only for new child pallets, so adding a position to an
                    ' existing pallet never changes its weights.
                    If Not existingPalette _
                        AndAlso Not istVaterPalette Then
                        ' Gewichte ermitteln.
                        Dim bruttogewicht As Decimal? = Nothing
                        Dim nettogewicht As Decimal? = Nothing
                        Dim taragewicht As Decimal? = Nothing
                        If LookupPaletteGewicht(bruttogewicht, nettogewicht, taragewicht) Then
                            ' Gewichte setzen.
                            Log.ErrorFormat("[{0}] {1}: {2}", LogName, methodName, "Gewichte setzen")
                            If bruttogewicht.HasValue Then
                                pal.SetGewichte(bruttogewicht.Value, abaEnum.Gewichtsangaben.Brutto)
                            End If
                            If nettogewicht.HasValue Then
                                pal.SetGewichte(nettogewicht.Value, abaEnum.Gewichtsangaben.Netto)
                            End If
                            If taragewicht.HasValue Then
                                pal.SetGewichte(taragewicht.Value, abaEnum.Gewichtsangaben.Tara)
                            End If

                        Else
                            ' Gewichte setzen erfolgt über SetObjectProperties.
                        End If
                    End If

                    ' Mapped and user defined pallet columns are applied only to new child
                    ' pallets, so an existing pallet keeps its properties.
                    If Not existingPalette _
                        AndAlso Not istVaterPalette Then
                        ' Palettenintern bereits vorhandene Properties setzen. 
                        ' Die werden für alle Paletten gleich gesetzt und stammen von evtl. vorhandene VE-Pos bzw. aus den Mapping-Einstellungen
                        SetPaletteProperties(pal)
                    End If

                    ' Fathers get the transport unit and the place from the row too.
                    ' SetPaletteLagerplatz runs before the stock block, so a place taken from the
                    ' row wins over the place chosen by ImportLagerplatzModus.
                    If Not existingPalette Then
                        If Not Info.IsNullOrEmpty(Transporteinheit) Then
                            pal.Transporteinheit = Transporteinheit
                        End If
                        SetPaletteLagerplatz(pal)
                    End If

                    If Not istVaterPalette Then
                        ' Position hinzufügen (auch, wenn Palette bereits existiert).
                        palPos = CreatePalettePos(pal, palManager)
                        If palPos Is Nothing Then
                            Log.ErrorFormat("[{0}] {1}: {2}", LogName, methodName, My.Resources.Resources.errArtikelInitialisierenFehlgeschlagen)
                            Throw New OfficeLineException(25020, My.Resources.Resources.errArtikelInitialisierenFehlgeschlagen)
                        End If
                        SetPalettePositionProperties(palPos)
                    End If

                    If Not istVaterPalette Then
                        ' Both place helpers look in pal.Positionen for a position with an article
                        ' number and leave LagerplatzID at 0 when there is none.
                        If isInStock Then
                            If Not pal.IstInBestand Then
                                pal.IstInBestand = True
                            End If
                            If pal.LagerplatzID = 0 Then
                                If ImportLagerplatzModus = UiPalettenKonstanten.ImportLagerplatzModus.Kommissionierlager Then
                                    SetPaletteKommissionierLagerplatz(pal)
                                Else
                                    SetPaletteArtikelHauptlagerplatz(pal)
                                End If
                            End If
                        Else
                            ' Without the stock option, the stock flag is cleared, including on an
                            ' existing pallet that had it set.
                            If pal.IstInBestand Then
                                pal.IstInBestand = False
                            End If
                        End If
                    End If

                    If Not existingPalette Then
                        SetPaletteLadungstraeger(pal)
                    End If
                    ' Supplier and customer are applied to new and existing pallets, so a later
                    ' row can change them on a mixed pallet.
                    SetPaletteLieferantInformation(pal)
                    SetPaletteKundeInformation(pal)

                    ' An existing pallet is already known to the manager and is not registered
                    ' again; only the new position is.
                    If Not existingPalette Then
                        palManager.ImportPalette(pal)
                    End If
                    If palPos IsNot Nothing Then
                        palManager.ImportPalettePos(palPos)
                    End If

                    deleteRecordName = String.Format(My.Resources.Resources.recordText_X0, CurrentRecord.ToString())

                    If existingPalette Then
                        infoMsg = String.Format(My.Resources.Resources.Neue_Pos_zu_Versandeinheit_X0_hinzugefuegt, pal.Versandeinheit)
                    Else
                        infoMsg = String.Format(My.Resources.Resources.Versandeinheit_X0_erstellt, pal.Versandeinheit)
                    End If
                    Log.InfoFormat("[{0}] {1}: {2}", LogName, methodName, infoMsg)
                    TraceLog.LogInformation("[{0}] {1}: {2}", LogName, methodName, infoMsg)

                    Protokoll.AddInfo("", deleteRecordName, infoMsg)
                    Return pal
                End If

            Catch ex As Exception
                TraceLog.LogException(ex)
                Throw
            End Try
        End Function

#End Region

#Region "Create VE-Mapping"

        ''' <summary>
        ''' Setzt die Vaterpalette.
        ''' </summary>
        ''' <param name="nve"></param>
        ''' <param name="veBelegjahr"></param>
        ''' <param name="nveVater"></param>
        ''' <param name="veBelegjahrVater"></param>
        Private Sub SetVaterPalette(ByVal nve As String, ByVal veBelegjahr As Int16, ByVal nveVater As String, ByVal veBelegjahrVater As Int16)
            ' Links the stored child to the stored father through its own IPalettenManager, so
            ' both must have been executed before this call. The pallets are looked up by the
            ' numbers the import managers assigned.
            Dim methodName As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
            Try
                Log.InfoFormat("[{0}] {1}: {2}", LogName, methodName, "Vater-Palette setzen")
                TraceLog.LogInformation("[{0}] {1}: {2}", LogName, methodName, "Vater-Palette setzen")
                ' The link uses a separate IPalettenManager, not an import manager, so it can only
                ' find pallets that have already been stored.
                Dim palmgr As IPalettenManager = PalettenIntegrationFactory.CreatePalettenManager(Mandant,
                                                                                                  TrackingEventType.ImportPalette, "", "",
                                                                                                  Nothing, TrackingEventType.ImportPalette, "UI Paletten", 0, "", True)
                If palmgr Is Nothing Then
                    Throw New OfficeLineException("PalettenManager initialisieren fehlgeschlagen.")
                End If

                Dim pal As IPalette = palmgr.GetPalette(nve, veBelegjahr)
                Dim palVater As IPalette = palmgr.GetPalette(nveVater, veBelegjahrVater)

                palmgr.AddPalette2Palette(palVater, pal)
                ' The two execute steps run in this order, and the link is not stored without
                ' them.
                palmgr.ExecuteBeforeOL()
                palmgr.ExecuteAfterOL()

                ' Any entry in palmgr.Errors fails the link, unlike CreatePalette, which checks
                ' only NumberOfErrors. The exception reaches the row handler in ImportPaletten.
                If palmgr.Errors.Any() Then
                    Throw New OfficeLineException(25020, palmgr.Errors.GetDescriptionSummary())
                End If

            Catch ex As Exception
                ' Every failure ends here, including the manager errors thrown above, is traced
                ' and passed on to the caller.
                TraceLog.LogException(ex)
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' Changes the carrier only when the row has a mapped, non-null carrier value that differs
        ''' from the pallet's. The comparison ignores case: a pallet with "AB" and a row with "ab"
        ''' stays unchanged. A pallet that has a carrier and a row with an empty value counts as
        ''' changed.
        ''' </summary>
        Private Sub SetPaletteLadungstraeger(ByVal pal As IPalette)

            Dim methodName As String = System.Reflection.MethodInfo.GetCurrentMethod().Name

            Dim ladungstraegerKennzeichen As New NullableString
            If LookupPaletteLadungstraeger(ladungstraegerKennzeichen) Then

                Dim isChanged As Boolean = False

                If ladungstraegerKennzeichen.HasValue Then
                    isChanged = False
                    Log.InfoFormat("[{0}] {1}: {2}", LogName, methodName, "Ladungsträger setzen")
                    TraceLog.LogInformation("[{0}] {1}: {2}", LogName, methodName, "Ladungsträger setzen")

                    ' Prüfen, ob überhaupt Änderungen durchzuführen sind.
                    If (pal.Ladungstraeger Is Nothing OrElse Info.IsNullOrEmpty(pal.Ladungstraeger.Kennzeichen)) _
                        AndAlso Info.IsNullOrEmpty(ladungstraegerKennzeichen.Value) Then
                        ' Nichts ändern
                    ElseIf (pal.Ladungstraeger Is Nothing OrElse Info.IsNullOrEmpty(pal.Ladungstraeger.Kennzeichen)) _
                        AndAlso Not Info.IsNullOrEmpty(ladungstraegerKennzeichen.Value) Then
                        isChanged = True
                    ElseIf Not pal.Ladungstraeger Is Nothing _
                        AndAlso Not String.Equals(pal.Ladungstraeger.Kennzeichen, ladungstraegerKennzeichen.Value, StringComparison.InvariantCultureIgnoreCase) Then
                        isChanged = True
                    End If

                    ' The carrier is written through the data provider, not as a property on the
                    ' pallet object.
                    If isChanged Then
                        Dim trecon As IPalettenDataProvider = PalettenIntegrationFactory.CreatePalettenDataProvider()
                        trecon.SetLadungstraeger(Mandant, pal, ladungstraegerKennzeichen.Value)
                    End If

                End If

            End If

        End Sub

        ''' <summary>
        ''' Returns without a change when the supplier column is not mapped, not in the definition,
        ''' or null. An empty string still goes on to the account lookup.
        ''' </summary>
        Private Sub SetPaletteLieferantInformation(pal As IPalette)
            'schaut, ob das Feld ein Wert beinhaltet
            Dim kto As New NullableString
            If Not LookupPaletteKonto(kto, "Lieferant") Then
                Return
            End If

            If Not kto.HasValue Then
                Return
            End If

            'Routine zum Anlegen/Verknüpfen
            SetPaletteKontoInformationen(pal, kto, False)
        End Sub

        ''' <summary>
        ''' Same rule as the supplier, with the "Kunde" option. The last argument marks the address
        ''' as the customer's.
        ''' </summary>
        Private Sub SetPaletteKundeInformation(pal As IPalette)
            'schaut, ob das Feld ein Wert beinhaltet
            Dim kto As New NullableString
            If Not LookupPaletteKonto(kto, "Kunde") Then
                Return
            End If

            If Not kto.HasValue Then
                Return
            End If

            'Routine zum Anlegen/Verknüpfen
            SetPaletteKontoInformationen(pal, kto, True)
        End Sub

        ''' <summary>
        ''' Resolves the account number to an address ID of the current client in ELBELORKontokorrent
        ''' and stores it as customer or supplier address. An unknown account gives no ID above 0
        ''' and leaves the pallet unchanged without a message.
        ''' </summary>
        Private Sub SetPaletteKontoInformationen(pal As IPalette, kto As NullableString, istKunde As Boolean)

            Dim methodName As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
            Log.InfoFormat("[{0}] {1}: {2}", LogName, methodName, "Konto setzen")
            TraceLog.LogInformation("[{0}] {1}: {2}", LogName, methodName, "Konto setzen")

            Dim pdp As IPalettenDataProvider = PalettenIntegrationFactory.CreatePalettenDataProvider()
            ' The account is quoted with SqlStrings.ToSqlString and restricted to the current
            ' client, so the same account number in another client is never matched.
            Dim found_Adresse As String = String.Format("Mandant = {0} AND Kto = {1}", Mandant.Id, SqlStrings.ToSqlString(kto.Value))

            Dim wert As Integer = Mandant.MainDevice.GenericConnection.Lookup.GetInt32("Adresse", "ELBELORKontokorrent WITH (ReadUnCommitted)", found_Adresse)
            If wert > 0 Then
                ' im Business-Objekt schreiben
                pdp.SetAdresse(Mandant, pal, wert, istKunde)
            End If

        End Sub

#End Region

#Region "Lagerplatz und Lagerkennung"

        ''' <summary>
        ''' Lagerplatz ID aus Import-Datei oder von Lagerkennung ermitteln. 
        ''' </summary>
        ''' <param name="pal"></param>
        ''' <remarks>
        ''' Ermitteln des anzugebenden Lagerplatzes.
        ''' </remarks>
        Private Sub SetPaletteLagerplatz(ByVal pal As IPalette)

            Const functionName As String = "SetPaletteLagerplatz"

            Dim lagerplatzIdImport As New Nullable(Of Int32)
            Dim lagerplatzKurzbezeichnungImport As New NullableString
            Dim lagerkennungImport As New NullableString

            Try
                Log.DebugFormat("[{0}] {1}: {2}", LogName, functionName, "gestartet.")
                TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, functionName, "gestartet.")

                If LookupPaletteLagerplatz(lagerplatzIdImport, lagerplatzKurzbezeichnungImport, lagerkennungImport) Then
                    If lagerplatzIdImport.HasValue AndAlso Not Renlarex.Core.Tools.Info.IsNullOrEmpty(lagerplatzIdImport.Value) Then
                        pal.LagerplatzID = lagerplatzIdImport.Value
                    ElseIf lagerplatzKurzbezeichnungImport.HasValue AndAlso Not Info.IsNullOrEmpty(lagerplatzKurzbezeichnungImport.Value) Then
                        Dim criteria As String = String.Format("Kurzbezeichnung={0} and Mandant={1}",
                                                               SqlStrings.ToSqlString(lagerplatzKurzbezeichnungImport.Value),
                                                               Mandant.Id)
                        ' The short name is looked up in the client's storage place table. The
                        ' value that Lookup.GetInt32 returns is written to the pallet as it
                        ' stands.
                        pal.LagerplatzID = Mandant.MainDevice.Lookup.GetInt32("PlatzID", "ELBELORLagerplaetze", criteria)
                    ElseIf lagerkennungImport.HasValue AndAlso Not Info.IsNullOrEmpty(lagerkennungImport.Value) Then
                        ' The basic place of the storage id is tried first. Only when that gives 0
                        ' is a place with the same storage id in the client's table used instead.
                        pal.LagerplatzID = LagerIntegration.GetBasisLagerplatzID(Mandant, lagerkennungImport.Value)
                        If pal.LagerplatzID = 0 Then
                            Dim ClauseLagerplatz As String = String.Format("Lagerkennung={0} and Mandant={1}",
                                                                           SqlStrings.ToSqlString(lagerkennungImport.Value),
                                                                           Me.Mandant.Id)
                            pal.LagerplatzID = Me.Mandant.MainDevice.Lookup.GetInt32("PlatzID", "ELBELORLagerplaetze", ClauseLagerplatz)
                        End If
                    End If
                End If

            Catch ex As Exception
                TraceLog.LogException(ex)
                Throw
            Finally
                Log.DebugFormat("[{0}] {1}: {2}", LogName, functionName, "beendet.")
                TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, functionName, "beendet.")
            End Try
        End Sub

        ''' <summary>
        ''' Uses the main place of the article on the first position that has an article number.
        ''' Without such a position, the pallet's place stays unchanged.
        ''' </summary>
        Private Sub SetPaletteArtikelHauptlagerplatz(ByVal pal As IPalette)

            Try
                Log.DebugFormat("[{0}] {1}: {2}", LogName, "SetPaletteArtikelHauptlagerplatz", "gestartet.")
                TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, "SetPaletteArtikelHauptlagerplatz", "gestartet.")

                Dim artikelpos As IPalettePosition = pal.Positionen.FirstOrDefault(Function(p) Not String.IsNullOrEmpty(p.Artikelnummer))
                If artikelpos Is Nothing Then
                    Exit Sub
                End If

                ' The value is written as returned by the data provider, with no check for 0.
                pal.LagerplatzID = UiPalettenDataProvider.GetArtikelHauptlagerplatzId(Mandant, artikelpos.Artikelnummer)
                TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, "SetPaletteArtikelHauptlagerplatz", $"Hauptlagerplatz-ID '{pal.LagerplatzID}' zugewiesen.")

            Catch ex As Exception
                TraceLog.LogException(ex)
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Uses the client's single picking place for a pallet that has a position with an article
        ''' number. When no picking place is found, the error is traced and the place stays
        ''' unchanged, without an exception.
        ''' </summary>
        Private Sub SetPaletteKommissionierLagerplatz(ByVal pal As IPalette)

            Try
                Log.DebugFormat("[{0}] {1}: {2}", LogName, "SetPaletteKommissionierLagerplatz", "gestartet.")
                TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, "SetPaletteKommissionierLagerplatz", "gestartet.")

                Dim artikelpos As IPalettePosition = pal.Positionen.FirstOrDefault(Function(p) Not String.IsNullOrEmpty(p.Artikelnummer))
                If artikelpos Is Nothing Then
                    Exit Sub
                End If

                Dim komLp As Integer = UiPalettenDataProvider.GetKommissionierLagerplatzId(Mandant)
                If komLp = 0 Then
                    TraceLog.LogError("[{0}] {1}: {2}", LogName, "SetPaletteKommissionierLagerplatz", My.Resources.Resources.Err_Kommissionierlagerplatz_ermitteln)
                    Exit Sub
                End If

                pal.LagerplatzID = komLp
                TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, "SetPaletteKommissionierLagerplatz", $"Kommissionierlagerplatz-ID '{pal.LagerplatzID}' zugewiesen.")

            Catch ex As Exception
                TraceLog.LogException(ex)
                Throw
            End Try
        End Sub

#End Region

#Region "Set Palette Properties"

        ''' <summary>
        ''' Applies row values to a new pallet in two passes with one shared errorInfo. The first
        ''' pass covers mapped "Palette" columns that appear in the definition; the second covers
        ''' "USER_" columns that the pallet knows as user properties. Errors then throw, which fails
        ''' the row; warnings go to the Protokoll.
        ''' </summary>
        Private Sub SetPaletteProperties(pal As IPalette)

            Const methodName As String = "SetPaletteProperties"
            Dim errorInfo As New ApplicationStateInfo

            Try
                Log.DebugFormat("[{0}] {1}: {2}", LogName, methodName, "gestartet.")

                ' Palettespalten sollen immer vorhanden sein.

                ' Mapping die benötigt werden anhand der zu nutzenden Mapping-Items in der Import-Definition filtern.
                ' Diesee sind diejenigen, die mittels mapping-combobox in der Import-Defition gemappt wurden.
                ' --> Dieser Vorgang gilt für Eigenschaften und Code-Optionen.

                Dim businessObjectName As String = "Palette"
                ' The mapping items are filtered to the columns that the definition actually
                ' lists, so a mapped column missing from the file is not passed on.
                Dim palMapping As IList(Of UiPalettenMappingItem) = _mapping.GetImportSpalten1(businessObjectName)
                'alle importierten Spalten, welche in der Import-Definition gemappt wurden
                palMapping = palMapping.Where(Function(p) Importdefinition.SpaltenCollection.Contains(p.ImportSpalte)).ToList

                Dim sLog As String = ""
                For Each mapInfo In palMapping
                    If sLog.Length > 0 Then
                        sLog &= ", "
                    End If
                    sLog &= mapInfo.ImportSpalte
                Next

                ' The column names are passed as one comma separated string, for example "Gewicht,
                ' Farbe".
                BasicPalettenFunctions.SetObjectProperties(Mandant, _importRecordset, pal, businessObjectName, sLog, errorInfo, Me)

                ' Mapping die benötigt werden anhand der Benutzerdefinierten Properties in der Import-Definition filtern.
                ' Dies sind alle Felder mit Präfix "USER_", die als benutzerdefinierte Eigenschaft der Palette vorhanden sind.

                Dim userDefineCols As IList(Of UiImportDefinitionSpalte) = Importdefinition.SpaltenCollection.Where(Function(p) Len(p.Name) > Len("USER_") AndAlso String.Equals(Left(p.Name, Len("USER_")), "USER_", StringComparison.InvariantCultureIgnoreCase)).ToList

                userDefineCols = userDefineCols.Where(Function(p) pal.UserProperties.Contains(p.Name)).ToList

                sLog = ""
                For Each mapInfo In userDefineCols
                    If sLog.Length > 0 Then
                        sLog &= ", "
                    End If
                    sLog &= mapInfo.Name
                Next

                BasicPalettenFunctions.SetObjectProperties(Mandant, _importRecordset, pal, businessObjectName, sLog, errorInfo, Me)

                ' errorInfo collects entries from both passes, so an error in the first pass still
                ' throws after the second pass has run.
                If errorInfo.Count > 0 Then
                    Dim deleteRecordName As String = String.Format(My.Resources.Resources.recordText_X0, CurrentRecord.ToString())
                    Dim deleteRecordText As String = UiBasicFunctions.FormatUiMessage(errorInfo.GetDescriptionSummary, _importRecordset)
                    If errorInfo.NumberOfErrors > 0 Then
                        Log.ErrorFormat("[{0}] {1}: {2}", LogName, methodName, deleteRecordText)
                        ' The thrown message uses the plain summary. The logged text above also
                        ' carries the row's values.
                        deleteRecordText = errorInfo.GetDescriptionSummary
                        Throw New OfficeLineException(String.Format(My.Resources.Resources.VE_Eigenschaften_importieren_fehlgeschlagen__X0, deleteRecordText))
                    ElseIf errorInfo.NumberOfWarnings > 0 Then
                        Log.WarnFormat("[{0}] {1}: {2}", LogName, methodName, deleteRecordText)
                        Protokoll.AddWarning("", deleteRecordName, deleteRecordText)
                    End If
                End If

            Catch ex As Exception
                TraceLog.LogError("[{0}] {1}: {2}", LogName, methodName, ex.Message)
                Throw
            Finally
                Log.DebugFormat("[{0}] {1}: {2}", LogName, methodName, "beendet.")
            End Try
        End Sub

        ''' <summary>
        ''' Same two-pass scheme as SetPaletteProperties, for the row's position under the object
        ''' name "PalettePosition". Errors throw and fail the row; warnings go to the Protokoll
        ''' under the current record number.
        ''' </summary>
        Private Sub SetPalettePositionProperties(palPos As IPalettePosition)

            Const methodName As String = "SetPalettePositionProperties"
            Dim errorInfo As New ApplicationStateInfo

            Try
                Log.DebugFormat("[{0}] {1}: {2}", LogName, methodName, "gestartet.")

                '----------------------------------------------------------------
                ' Palettenpositionspalten sollen immer vorhanden sein.

                ' Mapping die benötigt werden anhand der zu nutzenden Mapping-Items in der Import-Definition filtern.
                ' Diesee sind diejenigen, die mittels mapping-combobox in der Import-Defition gemappt wurden.
                ' --> Dieser Vorgang gilt für Eigenschaften und Code-Optionen.

                Dim businessObjectName As String = "PalettePosition"
                Dim palMapping As IList(Of UiPalettenMappingItem) = _mapping.GetImportSpalten1(businessObjectName)
                palMapping = palMapping.Where(Function(p) Importdefinition.SpaltenCollection.Contains(p.ImportSpalte)).ToList

                Dim sLog As String = ""
                For Each mapInfo In palMapping
                    If sLog.Length > 0 Then
                        sLog &= ", "
                    End If
                    sLog &= mapInfo.ImportSpalte
                Next

                BasicPalettenFunctions.SetObjectProperties(Mandant, _importRecordset, palPos, businessObjectName, sLog, errorInfo, Me)

                ' Mapping die benötigt werden anhand der Benutzerdefinierten Properties in der Import-Definition filtern.
                ' Dies sind alle Felder mit Präfix "USER_", die als benutzerdefinierte Eigenschaft der Position vorhanden sind.

                Dim userDefineCols As IList(Of UiImportDefinitionSpalte) = Importdefinition.SpaltenCollection.Where(Function(p) Len(p.Name) > Len("USER_") AndAlso String.Equals(Left(p.Name, Len("USER_")), "USER_", StringComparison.InvariantCultureIgnoreCase)).ToList

                userDefineCols = userDefineCols.Where(Function(p) palPos.UserProperties.Contains(p.Name)).ToList

                sLog = ""
                For Each mapInfo In userDefineCols
                    If sLog.Length > 0 Then
                        sLog &= ", "
                    End If
                    sLog &= mapInfo.Name
                Next

                ' The second pass covers only "USER_" columns known to the position's user
                ' properties.
                BasicPalettenFunctions.SetObjectProperties(Mandant, _importRecordset, palPos, businessObjectName, sLog, errorInfo, Me)

                If errorInfo.Count > 0 Then
                    Dim deleteRecordName As String = String.Format(My.Resources.Resources.recordText_X0, CurrentRecord.ToString())
                    Dim deleteRecordText As String = UiBasicFunctions.FormatUiMessage(errorInfo.GetDescriptionSummary, _importRecordset)
                    If errorInfo.NumberOfErrors > 0 Then
                        Log.ErrorFormat("[{0}] {1}: {2}", LogName, methodName, deleteRecordText)
                        deleteRecordText = errorInfo.GetDescriptionSummary
                        Throw New OfficeLineException(String.Format(My.Resources.Resources.VE_Pos_Eigenschaften_importieren_fehlgeschlagen__X0, deleteRecordText))
                    ElseIf errorInfo.NumberOfWarnings > 0 Then
                        Log.WarnFormat("[{0}] {1}: {2}", LogName, methodName, deleteRecordText)
                        Protokoll.AddWarning("", deleteRecordName, deleteRecordText)
                    End If
                End If


            Catch ex As Exception
                TraceLog.LogError("[{0}] {1}: {2}", LogName, methodName, ex.Message)
                Throw
            Finally
                Log.DebugFormat("[{0}] {1}: {2}", LogName, methodName, "beendet.")
            End Try

        End Sub

        ''' <summary>
        ''' Returns False when the property or field name is empty, and True when the row's value is
        ''' DBNull. A "&lt;Code&gt;" option handled elsewhere in this class returns True without
        ''' setting anything. A PalID value is only compared with the pallet. Any other case throws
        ''' NotImplementedException, including a field that is not mapped and any property that is
        ''' not "&lt;Code&gt;".
        ''' </summary>
        Friend Function SetPaletteProperty(pal As IPalette, propName As String,
                                           fieldName As String, rsUi As IGenericRecordset) As Boolean

            If String.IsNullOrEmpty(propName) Then
                Return False
            ElseIf String.IsNullOrEmpty(fieldName) Then
                Return False
            Else
                If CType(rsUi, IGenericRecord).IsDBNull(fieldName) Then
                    ' kein Value zum Setzen.
                    Return True
                End If
            End If

            Try
                ' Beitrag gemäß Mapping auswerten.

                If String.Equals(propName, "<Code>", StringComparison.InvariantCultureIgnoreCase) Then
                    Dim mapItem As String = ""
                    Dim uiPalettenManMapping As UiPalettenMappingItem
                    Try
                        ' A field without a mapping item leaves mapItem empty, and the empty value
                        ' reaches Case Else.
                        uiPalettenManMapping = CType(_mapping(fieldName), UiPalettenMappingItem)
                        mapItem = uiPalettenManMapping.Optionen
                    Catch ex As Exception
                        'Ist nicht gemappt
                    End Try

                    Select Case mapItem
                        ' Numbers and years are read by LookupPaletteVersandeinheitBelegjahr,
                        ' weights by LookupPaletteGewicht in CreatePalette, and carrier, place,
                        ' supplier and customer by their own Set methods. Each of these returns
                        ' True here so it is not set twice.
                        Case "VaterVersandeinheit"
                            Return True

                        Case "VaterBelegjahr"
                            Return True

                        Case "Versandeinheit"
                            Return True

                        Case "Belegjahr"
                            Return True

                        Case "Bruttogewicht"
                            ' wird dynamisch gesetzt.
                            Return True

                        Case "Nettogewicht"
                            ' wird dynamisch gesetzt.
                            Return True

                        Case "Taragewicht"
                            ' wird dynamisch gesetzt.
                            Return True

                        Case "Ladungstraeger"
                            ' Wird separat gesetzt.
                            Return True

                        Case "LagerplatzID"
                            ' Wird separat gesetzt.
                            Return True

                        Case "LagerplatzKurzbezeichnung"
                            ' Wird separat gesetzt.
                            Return True

                        Case "Lagerkennung"
                            ' Wird separat gesetzt.
                            Return True

                        Case "Lieferant"
                            ' Wird separat gesetzt.
                            Return True

                        Case "Kunde"
                            ' Wird separat gesetzt.
                            Return True

                        Case "PalID"
                            ' Readonly-Property. Prüfen, ob das Palettenobjekt und der aktuelle Record die gleiche 
                            ' PalID haben
                            If pal.PalId = ConversionHelper.ToInt32(CType(rsUi, IGenericRecord).GetValue(fieldName)) Then
                            Else
                                Throw New OfficeLineException(String.Format("Eigenschaft '{0}' ist schreibgeschützt.", fieldName))
                            End If
                            Return True

                        Case Else
                            Throw New NotImplementedException(String.Format(My.Resources.Resources.errNoMappingImplementedImportspalteX0, fieldName))
                    End Select
                End If

                Throw New NotImplementedException(String.Format(My.Resources.Resources.errNoMappingImplementedImportspalteX0, fieldName))

            Catch ex As Exception
                Throw
            Finally
            End Try
        End Function

        ''' <summary>
        ''' Same contract as SetPaletteProperty, for positions. The accepted "&lt;Code&gt;" options
        ''' return True without setting anything; an unknown option or a property that is not
        ''' "&lt;Code&gt;" throws NotImplementedException.
        ''' </summary>
        Friend Function SetPalettePositionProperty(palPos As IPalettePosition, propName As String,
                                                   fieldName As String, rsUi As IGenericRecordset) As Boolean

            If String.IsNullOrEmpty(propName) Then
                Return False
            ElseIf String.IsNullOrEmpty(fieldName) Then
                Return False
            Else
                If CType(rsUi, IGenericRecord).IsDBNull(fieldName) Then
                    ' kein Value zum Setzen.
                    Return True
                End If
            End If

            Try
                ' Beitrag gemäß Mapping auswerten.

                If String.Equals(propName, "<Code>", StringComparison.InvariantCultureIgnoreCase) Then
                    Dim mapItem As String = ""
                    Dim uiPalettenManMapping As UiPalettenMappingItem
                    Try
                        uiPalettenManMapping = CType(_mapping(fieldName), UiPalettenMappingItem)
                        mapItem = uiPalettenManMapping.Optionen
                    Catch ex As Exception
                        'Ist nicht gemappt
                    End Try

                    Select Case mapItem
                        Case "Artikelnummer"
                            ' Behandlung über POS-Spalte
                            Return True

                        Case "AuspraegungID"
                            ' Behandlung über POS-Spalte
                            Return True

                        Case "EANNummer"
                            ' EANNummer wird extra auf Standard-Spalten geprüft,
                            ' da Bedarf zu erkennen, ob eine Handels/Verbrauchereinheit gescannt wurde um auf Artikelnummer zu rückzuschliessen.
                            Return True

                        Case "Menge"
                            ' Menge-Spalte auswerten
                            Return True

                        Case "Mengeneinheit"
                            ' POS-Mengeneinheit auch für HE/VE-Berechnung auswerten. Dazu muss auf Mengeneinheits Eigenschaft, Umrechnungsfaktor
                            ' des Artikels zugegriffen werden
                            Return True

                        Case "MengeHandelseinheiten"
                            Return True

                        Case "MengeVerbrauchereinheiten"
                            Return True

                        Case "Charge"
                            Return True

                        Case "Verfallsdatum"
                            Return True

                        Case "Seriennummer"
                            ' Seriennummer

                            Return True

                        Case Else
                            Throw New NotImplementedException(String.Format(My.Resources.Resources.errNoMappingImplementedImportspalteX0, fieldName))
                    End Select
                End If

                Throw New NotImplementedException(String.Format(My.Resources.Resources.errNoMappingImplementedImportspalteX0, fieldName))

            Catch ex As Exception
                Throw
            Finally
            End Try
        End Function

#End Region

#Region "Lookup Import Data"

        ''' <summary>
        ''' Reads the number and year of the row's pallet, or of its father when istVaterPalette is
        ''' True. Both outputs are reset to 0 first, and they are filled only when both values are
        ''' above 0. Otherwise the method returns False and leaves both outputs at 0.
        ''' </summary>
        Private Function LookupPaletteVersandeinheitBelegjahr(ByRef versandeinheitFound As Int64,
                                                              ByRef belegjahrFound As Int16,
                                                              ByVal istVaterPalette As Boolean) As Boolean

            Const methodName As String = "LookupPaletteVersandeinheitBelegjahr"
            Dim versandeinheit As Int64 = 0
            Dim belegjahrImport As Int16 = 0

            Log.DebugFormat("[{0}] {1}: {2}", LogName, methodName, "gestartet.")
            TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, methodName, "gestartet.")

            Try
                versandeinheitFound = 0
                belegjahrFound = 0

                Dim versandeinheitMapping As String
                If istVaterPalette Then
                    versandeinheitMapping = _mapping.GetImportSpalte("Palette", "<Code>", "VaterVersandeinheit")
                Else
                    versandeinheitMapping = _mapping.GetImportSpalte("Palette", "<Code>", "Versandeinheit")
                End If
                ' The number column only needs to exist in the recordset, not in the definition. A
                ' value that is not numeric, such as "ABC", parses to 0 and makes the method
                ' return False. A value such as "00123" becomes 123.
                If _importRecordset.Contains(versandeinheitMapping) Then
                    If Not CType(_importRecordset, IGenericRecord).IsDBNull(versandeinheitMapping) Then
                        If Not Info.IsNullOrEmpty(CType(_importRecordset, IGenericRecord).GetValue(versandeinheitMapping)) Then
                            Dim versandeinheitString As String = ConversionHelper.ToString(CType(_importRecordset, IGenericRecord).GetValue(versandeinheitMapping))
                            If Not Int64.TryParse(ConversionHelper.ToString(versandeinheitString), versandeinheit) Then
                                versandeinheit = 0
                            End If
                        End If
                    End If
                End If

                If istVaterPalette Then
                    versandeinheitMapping = _mapping.GetImportSpalte("Palette", "<Code>", "VaterBelegjahr")
                Else
                    versandeinheitMapping = _mapping.GetImportSpalte("Palette", "<Code>", "Belegjahr")
                End If
                ' When the year column is not part of the definition, the current Belegjahr is
                ' used. When it is part of the definition but empty or null in the row, the year
                ' stays 0 and the method returns False, unlike ValidateBeforeImport, which falls
                ' back to Belegjahr.
                If Importdefinition.SpaltenCollection.Any(Function(p) p.Name.Equals(versandeinheitMapping, StringComparison.InvariantCultureIgnoreCase)) Then
                    If _importRecordset.Contains(versandeinheitMapping) Then
                        If Not CType(_importRecordset, IGenericRecord).IsDBNull(versandeinheitMapping) Then
                            If Not Info.IsNullOrEmpty(CType(_importRecordset, IGenericRecord).GetValue(versandeinheitMapping)) Then
                                belegjahrImport = ConversionHelper.ToInt16(CType(_importRecordset, IGenericRecord).GetValue(versandeinheitMapping))
                            End If
                        End If
                    End If
                Else
                    belegjahrImport = Belegjahr
                End If

                If versandeinheit <= 0 Then
                    Return False
                End If

                If belegjahrImport <= 0 Then
                    Return False
                End If

                versandeinheitFound = versandeinheit
                belegjahrFound = belegjahrImport

                Return True

            Catch ex As Exception
                TraceLog.LogException(ex)
                Throw
            Finally
                Log.DebugFormat("[{0}] {1}: {2}", LogName, methodName, "beendet.")
            End Try

        End Function

#Region "Gewichte"

        ''' <summary>
        ''' Reads each weight whose mapped column is in the definition and in the row and is not
        ''' DBNull, converting it with ToDecimal. Missing weights keep the caller's value. Returns
        ''' True when at least one output has a value.
        ''' </summary>
        Private Function LookupPaletteGewicht(ByRef bruttogewichtFound As Decimal?,
                                              ByRef nettogewichtFound As Decimal?,
                                              ByRef taragewichtFound As Decimal?) As Boolean

            Const methodName As String = "LookupPaletteGewicht"

            Log.DebugFormat("[{0}] {1}: {2}", LogName, methodName, "gestartet.")
            TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, methodName, "gestartet.")

            Try
                ' Variablen
                Dim ImportSpalte As String

                '---------------------------

                ImportSpalte = _mapping.GetImportSpalte("Palette", "<Code>", "Bruttogewicht")
                If Importdefinition.SpaltenCollection.Any(Function(p) p.Name.Equals(ImportSpalte, StringComparison.InvariantCultureIgnoreCase)) Then
                    If _importRecordset.Contains(ImportSpalte) Then
                        If Not CType(_importRecordset, IGenericRecord).IsDBNull(ImportSpalte) Then
                            bruttogewichtFound = New Decimal?(ConversionHelper.ToDecimal(CType(_importRecordset, IGenericRecord).GetValue(ImportSpalte)))
                        End If
                    End If
                End If

                ImportSpalte = _mapping.GetImportSpalte("Palette", "<Code>", "Nettogewicht")
                If Importdefinition.SpaltenCollection.Any(Function(p) p.Name.Equals(ImportSpalte, StringComparison.InvariantCultureIgnoreCase)) Then
                    If _importRecordset.Contains(ImportSpalte) Then
                        If Not CType(_importRecordset, IGenericRecord).IsDBNull(ImportSpalte) Then
                            nettogewichtFound = New Decimal?(ConversionHelper.ToDecimal(CType(_importRecordset, IGenericRecord).GetValue(ImportSpalte)))
                        End If
                    End If
                End If

                ImportSpalte = _mapping.GetImportSpalte("Palette", "<Code>", "Taragewicht")
                If Importdefinition.SpaltenCollection.Any(Function(p) p.Name.Equals(ImportSpalte, StringComparison.InvariantCultureIgnoreCase)) Then
                    If _importRecordset.Contains(ImportSpalte) Then
                        If Not CType(_importRecordset, IGenericRecord).IsDBNull(ImportSpalte) Then
                            taragewichtFound = New Decimal?(ConversionHelper.ToDecimal(CType(_importRecordset, IGenericRecord).GetValue(ImportSpalte)))
                        End If
                    End If
                End If

                If bruttogewichtFound.HasValue OrElse nettogewichtFound.HasValue OrElse taragewichtFound.HasValue Then
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
                TraceLog.LogException(ex)
                Throw
            Finally
                Log.DebugFormat("[{0}] {1}: {2}", LogName, methodName, "beendet.")
            End Try
        End Function

#End Region

#Region "Ladungsträger"

        ''' <summary>
        ''' Ladungsträger für die Palette ermitteln.
        ''' </summary>
        ''' <param name="ladungstraegerKennzeichenFound"></param>
        ''' <returns></returns>
        Private Function LookupPaletteLadungstraeger(ByRef ladungstraegerKennzeichenFound As NullableString) As Boolean

            Const methodName As String = "LookupPaletteLadungstraeger"

            Log.DebugFormat("[{0}] {1}: {2}", LogName, methodName, "gestartet.")
            TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, methodName, "gestartet.")

            Try
                ' Variablen
                Dim ImportSpalte As String

                '---------------------------

                ImportSpalte = _mapping.GetImportSpalte("Palette", "<Code>", "Ladungstraeger")
                If Importdefinition.SpaltenCollection.Any(Function(p) p.Name.Equals(ImportSpalte, StringComparison.InvariantCultureIgnoreCase)) Then
                    If _importRecordset.Contains(ImportSpalte) Then
                        If Not CType(_importRecordset, IGenericRecord).IsDBNull(ImportSpalte) Then
                            ladungstraegerKennzeichenFound.Value = ConversionHelper.ToString(CType(_importRecordset, IGenericRecord).GetValue(ImportSpalte))
                        End If
                    End If
                End If

                If ladungstraegerKennzeichenFound.HasValue Then
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
                TraceLog.LogException(ex)
                Throw
            Finally
                Log.DebugFormat("[{0}] {1}: {2}", LogName, methodName, "beendet.")
            End Try
        End Function

#End Region

#Region "Lieferant und Kunde"

        ''' <summary>
        ''' kontoMappingOption names the code option, "Lieferant" or "Kunde", whose mapped column is
        ''' read. As with the carrier, a non-null empty value is taken over and counts as found.
        ''' </summary>
        Private Function LookupPaletteKonto(ByRef kontoFound As NullableString, kontoMappingOption As String) As Boolean

            Const methodName As String = "LookupPaletteKonto"

            Log.DebugFormat("[{0}] {1}: {2}", LogName, methodName, "gestartet.")
            TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, methodName, "gestartet.")

            Try
                ' Variablen
                Dim ImportSpalte As String

                '---------------------------

                ImportSpalte = _mapping.GetImportSpalte("Palette", "<Code>", kontoMappingOption)
                If Importdefinition.SpaltenCollection.Any(Function(p) p.Name.Equals(ImportSpalte, StringComparison.InvariantCultureIgnoreCase)) Then
                    If _importRecordset.Contains(ImportSpalte) Then
                        If Not CType(_importRecordset, IGenericRecord).IsDBNull(ImportSpalte) Then
                            kontoFound.Value = ConversionHelper.ToString(CType(_importRecordset, IGenericRecord).GetValue(ImportSpalte))
                        End If
                    End If
                End If

                If kontoFound.HasValue Then
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
                TraceLog.LogException(ex)
                Throw
            Finally
                Log.DebugFormat("[{0}] {1}: {2}", LogName, methodName, "beendet.")
            End Try
        End Function

#End Region

#Region "Palettenpositionen"

        ''' <summary>
        ''' An article number column wins, and the EAN is then ignored. Otherwise the EAN is tried
        ''' against article variants, then the trade unit (industry), trade unit and consumer unit
        ''' EAN in ELBELORArtikel, stopping at the first hit. A variant match also replaces an
        ''' AuspraegungID taken from the file.
        ''' </summary>
        Private Function LookupPalettePosArtikelnummer(ByRef artikelnummerFound As NullableString, ByRef auspraegungIdFound As Nullable(Of Int32)) As Boolean

            Const methodName As String = "LookupPalettePosArtikelnummer"
            Dim eanNummerFound As New NullableString

            Log.DebugFormat("[{0}] {1}: {2}", LogName, methodName, "gestartet.")
            TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, methodName, "gestartet.")

            Try
                ' Variablen
                Dim ImportSpalte As String

                '---------------------------

                ImportSpalte = _mapping.GetImportSpalte("PalettePosition", "<Code>", "Artikelnummer")
                If Importdefinition.SpaltenCollection.Any(Function(p) p.Name.Equals(ImportSpalte, StringComparison.InvariantCultureIgnoreCase)) Then
                    If _importRecordset.Contains(ImportSpalte) Then
                        If Not CType(_importRecordset, IGenericRecord).IsDBNull(ImportSpalte) Then
                            If Not Info.IsNullOrEmpty(CType(_importRecordset, IGenericRecord).GetValue(ImportSpalte)) Then
                                artikelnummerFound.Value = ConversionHelper.ToString(CType(_importRecordset, IGenericRecord).GetValue(ImportSpalte))
                            End If
                        End If
                    End If
                End If

                ImportSpalte = _mapping.GetImportSpalte("PalettePosition", "<Code>", "AuspraegungID")
                If Importdefinition.SpaltenCollection.Any(Function(p) p.Name.Equals(ImportSpalte, StringComparison.InvariantCultureIgnoreCase)) Then
                    If _importRecordset.Contains(ImportSpalte) Then
                        If Not CType(_importRecordset, IGenericRecord).IsDBNull(ImportSpalte) Then
                            ' An AuspraegungID column is read whenever it is not DBNull, even when
                            ' no article number is found.
                            auspraegungIdFound = New Nullable(Of Int32)(ConversionHelper.ToInt32(CType(_importRecordset, IGenericRecord).GetValue(ImportSpalte)))
                        End If
                    End If
                End If

                ImportSpalte = _mapping.GetImportSpalte("PalettePosition", "<Code>", "EANNummer")
                If Importdefinition.SpaltenCollection.Any(Function(p) p.Name.Equals(ImportSpalte, StringComparison.InvariantCultureIgnoreCase)) Then
                    If _importRecordset.Contains(ImportSpalte) Then
                        If Not CType(_importRecordset, IGenericRecord).IsDBNull(ImportSpalte) Then
                            If Not Info.IsNullOrEmpty(CType(_importRecordset, IGenericRecord).GetValue(ImportSpalte)) Then
                                eanNummerFound.Value = ConversionHelper.ToString(CType(_importRecordset, IGenericRecord).GetValue(ImportSpalte))
                            End If
                        End If
                    End If
                End If

                ' The EAN is resolved only when no article number came from the file. A variant
                ' match also sets the AuspraegungID.
                If Not artikelnummerFound.HasValue AndAlso eanNummerFound.HasValue Then

                    Dim artVariante As ArtikelVariantenItem = UiPalettenDataProvider.GetArtikelVariantenItemByEannummer(Mandant, eanNummerFound.Value)

                    If artVariante IsNot Nothing Then
                        artikelnummerFound.Value = artVariante.Artikelnummer
                        auspraegungIdFound = New Nullable(Of Int32)(artVariante.AuspraegungID)
                    End If

                    Dim lookupClause As String

                    ' Über die EANNummer anhand der Handeleinheit versuchen, die Artikelnummer zu ermitteln.
                    If Not artikelnummerFound.HasValue Then
                        lookupClause = SqlUiPaletten.GetArtikelByEanHandelseinheitIndustrieClause(Mandant, eanNummerFound.Value)
                        If Mandant.MainDevice.GenericConnection.Lookup.RowExists("Artikelnummer", "ELBELORArtikel", lookupClause) Then
                            artikelnummerFound.Value = Mandant.MainDevice.GenericConnection.Lookup.GetString("Artikelnummer", "ELBELORArtikel", lookupClause)
                        End If
                    End If

                    If Not artikelnummerFound.HasValue Then
                        lookupClause = SqlUiPaletten.GetArtikelByEanHandelseinheitClause(Mandant, eanNummerFound.Value)
                        If Mandant.MainDevice.GenericConnection.Lookup.RowExists("Artikelnummer", "ELBELORArtikel", lookupClause) Then
                            artikelnummerFound.Value = Mandant.MainDevice.GenericConnection.Lookup.GetString("Artikelnummer", "ELBELORArtikel", lookupClause)
                        End If
                    End If

                    If Not artikelnummerFound.HasValue Then
                        lookupClause = SqlUiPaletten.GetArtikelByEanVerbrauchereinheitClause(Mandant, eanNummerFound.Value)
                        If Mandant.MainDevice.GenericConnection.Lookup.RowExists("Artikelnummer", "ELBELORArtikel", lookupClause) Then
                            artikelnummerFound.Value = Mandant.MainDevice.GenericConnection.Lookup.GetString("Artikelnummer", "ELBELORArtikel", lookupClause)
                        End If
                    End If

                End If

                If artikelnummerFound.HasValue Then
                    ' Wenn Artikel aber keine AuspraegungID vorhanden ist, dann als Standard Null definieren. Dies ist notwendig damit
                    ' eine Artikelnummer, die ganz freigegeben ist, gefunden wird.
                    If Not auspraegungIdFound.HasValue Then
                        ' For an article number without any AuspraegungID, the result is 0.
                        auspraegungIdFound = 0
                    End If
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
                TraceLog.LogException(ex)
                Throw
            Finally
                Log.DebugFormat("[{0}] {1}: {2}", LogName, methodName, "beendet.")
            End Try
        End Function

#Region "Mengen"

        ''' <summary>
        ''' Returns True only when a quantity was read and a Mengenart is known. The Mengenart is
        ''' derived from the article and the unit only when both the quantity and a non-empty unit
        ''' were read; a Mengenart the caller passed in is kept otherwise.
        ''' </summary>
        Private Function LookupPalettePosMenge(ByRef mengeFound As Decimal?,
                                               ByRef mengeneinheitFound As NullableString,
                                               ByRef mengenartFound As Nullable(Of ArtikelMengenart),
                                               artikelnummer As String) As Boolean

            Const methodName As String = "LookupPalettePosMenge"

            Log.DebugFormat("[{0}] {1}: {2}", LogName, methodName, "gestartet.")
            TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, methodName, "gestartet.")

            Try
                ' Variablen
                Dim ImportSpalte As String

                '---------------------------

                ' POS-Menge suchen und auswerten
                ImportSpalte = _mapping.GetImportSpalte("PalettePosition", "<Code>", "Menge")
                If Importdefinition.SpaltenCollection.Any(Function(p) p.Name.Equals(ImportSpalte, StringComparison.InvariantCultureIgnoreCase)) Then
                    If _importRecordset.Contains(ImportSpalte) Then
                        If Not CType(_importRecordset, IGenericRecord).IsDBNull(ImportSpalte) Then
                            mengeFound = New Decimal?(ConversionHelper.ToDecimal(CType(_importRecordset, IGenericRecord).GetValue(ImportSpalte)))
                        End If
                    End If
                End If

                ' MengeneinheitSpalte suchen und auswerten
                ImportSpalte = _mapping.GetImportSpalte("PalettePosition", "<Code>", "Mengeneinheit")
                If Importdefinition.SpaltenCollection.Any(Function(p) p.Name.Equals(ImportSpalte, StringComparison.InvariantCultureIgnoreCase)) Then
                    If _importRecordset.Contains(ImportSpalte) Then
                        If Not CType(_importRecordset, IGenericRecord).IsDBNull(ImportSpalte) Then
                            If Not Info.IsNullOrEmpty(CType(_importRecordset, IGenericRecord).GetValue(ImportSpalte)) Then
                                mengeneinheitFound.Value = ConversionHelper.ToString(CType(_importRecordset, IGenericRecord).GetValue(ImportSpalte))
                            End If
                        End If
                    End If
                End If

                ' Menge und Mengeneinheit wurden gefunden. Jetzt Mengenart bestimmen.
                If mengeFound.HasValue AndAlso mengeneinheitFound.HasValue Then
                    Dim tyMA As Nullable(Of ArtikelMengenart) = BasicPalettenFunctions.GetMengenartFromMengeneinheit(Mandant, artikelnummer, mengeneinheitFound.Value)
                    If tyMA.HasValue Then
                        mengenartFound = tyMA
                    End If
                End If

                If mengeFound.HasValue AndAlso mengenartFound.HasValue Then
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
                TraceLog.LogException(ex)
                Throw
            Finally
                Log.DebugFormat("[{0}] {1}: {2}", LogName, methodName, "beendet.")
            End Try
        End Function

        ''' <summary>
        ''' Tries three ways in order and stops at the first one that gives both a quantity and a
        ''' Mengenart: the plain quantity and unit columns, then the trade unit quantity with the
        ''' fixed column "MEHandelseinheit", then the article's user field for the trade unit. For
        ''' example, an empty unit and a trade unit quantity of 4 take the Mengenart from the
        ''' article.
        ''' </summary>
        Private Function LookupPalettePosMengeHandelseinheiten(ByRef mengeFound As Decimal?,
        ByRef mengeneinheitFound As NullableString,
        ByRef mengenartFound As Nullable(Of ArtikelMengenart),
        artikelnummer As String) As Boolean

            Const methodName As String = "LookupPalettePosMengeHandelseinheiten"

            Log.DebugFormat("[{0}] {1}: {2}", LogName, methodName, "gestartet.")
            TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, methodName, "gestartet.")

            Try
                ' Variablen
                Dim lookupClause As String
                Dim ImportSpalte As String

                ' POS-Menge suchen und auswerten
                ImportSpalte = _mapping.GetImportSpalte("PalettePosition", "<Code>", "Menge")
                If Importdefinition.SpaltenCollection.Any(Function(p) p.Name.Equals(ImportSpalte, StringComparison.InvariantCultureIgnoreCase)) Then
                    If _importRecordset.Contains(ImportSpalte) Then
                        If Not CType(_importRecordset, IGenericRecord).IsDBNull(ImportSpalte) Then
                            mengeFound = New Decimal?(ConversionHelper.ToDecimal(CType(_importRecordset, IGenericRecord).GetValue(ImportSpalte)))
                        End If
                    End If
                End If

                ' MengeneinheitSpalte  (verbrauchereinheit) suchen und auswerten
                ImportSpalte = _mapping.GetImportSpalte("PalettePosition", "<Code>", "Mengeneinheit")
                If Importdefinition.SpaltenCollection.Any(Function(p) p.Name.Equals(ImportSpalte, StringComparison.InvariantCultureIgnoreCase)) Then
                    If _importRecordset.Contains(ImportSpalte) Then
                        If Not CType(_importRecordset, IGenericRecord).IsDBNull(ImportSpalte) Then
                            If Not Info.IsNullOrEmpty(CType(_importRecordset, IGenericRecord).GetValue(ImportSpalte)) Then
                                mengeneinheitFound.Value = ConversionHelper.ToString(CType(_importRecordset, IGenericRecord).GetValue(ImportSpalte))
                            End If
                        End If
                    End If
                End If

                ' Menge und Mengeneinheit wurden gefunden. Jetzt Mengenart bestimmen.
                If mengeFound.HasValue AndAlso mengeneinheitFound.HasValue Then
                    Dim tyMA As Nullable(Of ArtikelMengenart) = BasicPalettenFunctions.GetMengenartFromMengeneinheit(Mandant, artikelnummer, mengeneinheitFound.Value)
                    If tyMA.HasValue Then
                        mengenartFound = tyMA
                    End If
                End If

                If mengeFound.HasValue AndAlso mengenartFound.HasValue Then
                    Return True
                End If

                ' Wenn immer noch keine Mengenart gefunden wurde, dann auf andere Möglichkeiten auswerten
                ImportSpalte = _mapping.GetImportSpalte("PalettePosition", "<Code>", "MengeHandelseinheiten")
                If Importdefinition.SpaltenCollection.Any(Function(p) p.Name.Equals(ImportSpalte, StringComparison.InvariantCultureIgnoreCase)) Then
                    If _importRecordset.Contains(ImportSpalte) Then
                        If Not CType(_importRecordset, IGenericRecord).IsDBNull(ImportSpalte) Then
                            mengeFound = New Decimal?(ConversionHelper.ToDecimal(CType(_importRecordset, IGenericRecord).GetValue(ImportSpalte)))
                        End If
                    End If
                End If

                ' This unit column is looked up by its fixed name, not through the mapping.
                ImportSpalte = "MEHandelseinheit"
                If Importdefinition.SpaltenCollection.Any(Function(p) p.Name.Equals(ImportSpalte, StringComparison.InvariantCultureIgnoreCase)) Then
                    If _importRecordset.Contains(ImportSpalte) Then
                        If Not CType(_importRecordset, IGenericRecord).IsDBNull(ImportSpalte) Then
                            If Not Info.IsNullOrEmpty(CType(_importRecordset, IGenericRecord).GetValue(ImportSpalte)) Then
                                mengeneinheitFound.Value = ConversionHelper.ToString(CType(_importRecordset, IGenericRecord).GetValue(ImportSpalte))
                            End If
                        End If
                    End If
                End If

                ' Menge und Mengeneinheit wurden gefunden. Jetzt Mengenart bestimmen.
                If mengeFound.HasValue AndAlso mengeneinheitFound.HasValue Then
                    Dim tyMA As Nullable(Of ArtikelMengenart) = BasicPalettenFunctions.GetMengenartFromMengeneinheit(Mandant, artikelnummer, mengeneinheitFound.Value)
                    If tyMA.HasValue Then
                        mengenartFound = tyMA
                    End If
                End If

                If mengeFound.HasValue AndAlso Not mengenartFound.HasValue Then
                    ' Häufig wird der Fall auftreten, das lediglich eine Menge auf der HE angegeben wurde, ohne dass eine Mengeneinheit angegeben ist.
                    ' In diesem Fall die Mengenart der Handelseinheit direkt aufgrund der Benutzerdefinierten Eigenschaft des Artikels 
                    ' auswerten.
                    ImportSpalte = "USER_MengeartHandelseinheit"
                    lookupClause = SqlUiPaletten.GetArtikelnummerClause(Mandant, artikelnummer)
                    ' The IS NOT NULL condition makes RowExists true only for an article whose
                    ' user field is filled, so GetInt16 is never asked for a null value.
                    lookupClause = lookupClause & String.Format(" AND {0} IS NOT NULL", ImportSpalte)
                    If Mandant.MainDevice.GenericConnection.Lookup.RowExists("Artikelnummer", "ELBELORArtikel", lookupClause) Then
                        mengenartFound = CType(CInt(Mandant.MainDevice.GenericConnection.Lookup.GetInt16(ImportSpalte, "ELBELORArtikel", lookupClause)), ArtikelMengenart)
                    End If

                End If

                If mengeFound.HasValue AndAlso mengenartFound.HasValue Then
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
                TraceLog.LogException(ex)
                Throw
            Finally
                Log.DebugFormat("[{0}] {1}: {2}", LogName, methodName, "beendet.")
            End Try
        End Function

#End Region

#Region "Charge und Seriennummer"

        ''' <summary>
        ''' Fills the batch, expiry date and serial number outputs from their mapped columns. Empty
        ''' batch and serial values are skipped, and the date is converted with ToDateTime. Outputs
        ''' without a value keep what the caller passed in.
        ''' </summary>
        Private Sub LookupPalettePosChargeSeriennummer(ByRef chargeFound As NullableString,
                                                       ByRef verfallsdatumFound As Nullable(Of Date),
                                                       ByRef seriennummerFound As NullableString)

            Const methodName As String = "LookupPalettePosChargeSeriennummer"

            Log.DebugFormat("[{0}] {1}: {2}", LogName, methodName, "gestartet.")
            TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, methodName, "gestartet.")

            Try
                ' Variablen
                Dim ImportSpalte As String

                '---------------------------

                ' POS-Charge suchen und auswerten
                ImportSpalte = _mapping.GetImportSpalte("PalettePosition", "<Code>", "Charge")
                If Importdefinition.SpaltenCollection.Any(Function(p) p.Name.Equals(ImportSpalte, StringComparison.InvariantCultureIgnoreCase)) Then
                    If _importRecordset.Contains(ImportSpalte) Then
                        If Not CType(_importRecordset, IGenericRecord).IsDBNull(ImportSpalte) Then
                            If Not Info.IsNullOrEmpty(CType(_importRecordset, IGenericRecord).GetValue(ImportSpalte)) Then
                                chargeFound.Value = ConversionHelper.ToString(CType(_importRecordset, IGenericRecord).GetValue(ImportSpalte))
                            End If
                        End If
                    End If
                End If

                ImportSpalte = _mapping.GetImportSpalte("PalettePosition", "<Code>", "Verfallsdatum")
                If Importdefinition.SpaltenCollection.Any(Function(p) p.Name.Equals(ImportSpalte, StringComparison.InvariantCultureIgnoreCase)) Then
                    If _importRecordset.Contains(ImportSpalte) Then
                        If Not CType(_importRecordset, IGenericRecord).IsDBNull(ImportSpalte) Then
                            verfallsdatumFound = New Nullable(Of Date)(ConversionHelper.ToDateTime(CType(_importRecordset, IGenericRecord).GetValue(ImportSpalte)))
                        End If
                    End If
                End If

                ' POS-Seriennummer suchen und auswerten
                ImportSpalte = _mapping.GetImportSpalte("PalettePosition", "<Code>", "Seriennummer")
                If Importdefinition.SpaltenCollection.Any(Function(p) p.Name.Equals(ImportSpalte, StringComparison.InvariantCultureIgnoreCase)) Then
                    If _importRecordset.Contains(ImportSpalte) Then
                        If Not CType(_importRecordset, IGenericRecord).IsDBNull(ImportSpalte) Then
                            If Not Info.IsNullOrEmpty(CType(_importRecordset, IGenericRecord).GetValue(ImportSpalte)) Then
                                seriennummerFound.Value = ConversionHelper.ToString(CType(_importRecordset, IGenericRecord).GetValue(ImportSpalte))
                            End If
                        End If
                    End If
                End If

            Catch ex As Exception
                TraceLog.LogException(ex)
                Throw
            Finally
                Log.DebugFormat("[{0}] {1}: {2}", LogName, methodName, "beendet.")
            End Try
        End Sub

#End Region

#End Region

#Region "Lagerplatz"

        ''' <summary>
        ''' Lookup der Import-Werte aus Datei auf den Lagerplatz für Palette.
        ''' </summary>
        ''' <param name="lagerplatzIdFound"></param>
        ''' <param name="lagerplatzKurzbezeichnungFound"></param>
        ''' <param name="lagerkennungFound"></param>
        ''' <returns></returns>
        Private Function LookupPaletteLagerplatz(ByRef lagerplatzIdFound As Nullable(Of Int32),
                                                 ByRef lagerplatzKurzbezeichnungFound As NullableString,
                                                 ByRef lagerkennungFound As NullableString) As Boolean

            ' A GARRITIX list may supply or veto the place ID first. Cancel returns False, so no place
            ' from the file is used at all. Done with an ID above 0 returns at once. Otherwise the
            ' columns are read, and a Done value of 0 or less stays in lagerplatzIdFound unless
            ' the ID column has a value.
            Dim functionName As String = System.Reflection.MethodInfo.GetCurrentMethod().Name

            Log.DebugFormat("[{0}] {1}: {2}", LogName, functionName, "gestartet.")
            TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, functionName, "gestartet.")

            Try
                ' Variablen
                Dim ImportSpalte As String

                '---------------------------
                ' Kommissionierlagerplatz manuell angeben
                ImportSpalte = _mapping.GetImportSpalte("Palette", "<Code>", "LagerplatzID")

                ' The context step runs only when the mapped ID column is in the recordset; it
                ' does not need to be in the definition.
                If _importRecordset.Contains(ImportSpalte) Then
                    Dim fbr As New GarritixContextUiPalettenValueImport(Me, ImportSpalte, _importRecordset, True, Me.Errors)
                    Mandant.ExecuteGARRITIX(UiGarritixHelper.GetDefinitionListname(UiGarritixHelper.UiGarritixListId.UiPalettenGarritixListUsualImport), fbr)
                    If fbr.Cancel Then
                        Log.DebugFormat("[{0}] {1}: {2}", LogName, functionName, "GARRITIX: Context.Cancel gesetzt")
                        TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, functionName, "GARRITIX: Context.Cancel gesetzt")
                        Return False
                    ElseIf fbr.Done Then 'Piping
                        lagerplatzIdFound = ConversionHelper.ToInt32(fbr.NewValue)
                        Log.DebugFormat("[{0}] {1}: {2}", LogName, functionName, "GARRITIX: Context.Done gesetzt")
                        TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, functionName, "GARRITIX: Context.Cancel gesetzt")
                        If lagerplatzIdFound.GetValueOrDefault > 0 Then
                            Return True
                        End If
                    End If
                End If

                ' The column reads below overwrite a Done value of 0 or less only when the ID
                ' column has a non-null value.
                ImportSpalte = _mapping.GetImportSpalte("Palette", "<Code>", "LagerplatzID")
                If Importdefinition.SpaltenCollection.Any(Function(p) p.Name.Equals(ImportSpalte, StringComparison.InvariantCultureIgnoreCase)) Then
                    If _importRecordset.Contains(ImportSpalte) Then
                        If Not CType(_importRecordset, IGenericRecord).IsDBNull(ImportSpalte) Then
                            lagerplatzIdFound = ConversionHelper.ToInt32(CType(_importRecordset, IGenericRecord).GetValue(ImportSpalte))
                        End If
                    End If
                End If

                ImportSpalte = _mapping.GetImportSpalte("Palette", "<Code>", "LagerplatzKurzbezeichnung")
                If Importdefinition.SpaltenCollection.Any(Function(p) p.Name.Equals(ImportSpalte, StringComparison.InvariantCultureIgnoreCase)) Then
                    If _importRecordset.Contains(ImportSpalte) Then
                        If Not CType(_importRecordset, IGenericRecord).IsDBNull(ImportSpalte) Then
                            ' Short name and storage id are taken over even when empty.
                            ' SetPaletteLagerplatz then skips empty values.
                            lagerplatzKurzbezeichnungFound.Value = ConversionHelper.ToString(CType(_importRecordset, IGenericRecord).GetValue(ImportSpalte))
                        End If
                    End If
                End If

                ImportSpalte = _mapping.GetImportSpalte("Palette", "<Code>", "Lagerkennung")
                If Importdefinition.SpaltenCollection.Any(Function(p) p.Name.Equals(ImportSpalte, StringComparison.InvariantCultureIgnoreCase)) Then
                    If _importRecordset.Contains(ImportSpalte) Then
                        If Not CType(_importRecordset, IGenericRecord).IsDBNull(ImportSpalte) Then
                            lagerkennungFound.Value = ConversionHelper.ToString(CType(_importRecordset, IGenericRecord).GetValue(ImportSpalte))
                        End If
                    End If
                End If

                ' True when any of the three outputs has a value, so an ID of 0 still counts as
                ' found.
                If lagerplatzIdFound.HasValue OrElse lagerplatzKurzbezeichnungFound.HasValue OrElse lagerkennungFound.HasValue Then
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
                TraceLog.LogException(ex)
                Throw
            Finally
                Log.DebugFormat("[{0}] {1}: {2}", LogName, functionName, "beendet.")
            End Try
        End Function

        ''' <summary>
        ''' Initialize and ValidateBeforeImport call this without an argument, so a missing picking
        ''' place adds error 25020 to Errors and returns False. Passing True throws the same message
        ''' as an OfficeLineException.
        ''' </summary>
        Private Function ValidateKommissionierlagerLagerplatz(Optional throwException As Boolean = False) As Boolean

            If UiPalettenDataProvider.GetKommissionierLagerplatzId(Mandant) = 0 Then
                Dim tmpMsg As String = My.Resources.Resources.Err_Kommissionierlagerplatz_ermitteln
                TraceLog.LogError("[{0}] {1}: {2}", LogName, "ValidateKommissionierlagerLagerplatz", tmpMsg)
                If throwException Then
                    Throw New OfficeLineException(25020, tmpMsg)
                End If
                Errors.AppendError(25020, tmpMsg)
                Return False
            End If

            Return True
        End Function

#End Region

#End Region

#End Region

#Region "Dispose"

        ''' <summary>
        ''' Set at the end of each Dispose(Boolean) call, so a second Dispose call does nothing.
        ''' </summary>
        Private _disposedValue As Boolean ' To detect redundant calls

        ''' <summary>
        ''' Dispose Borrowed Ressources.
        ''' </summary>
        ''' <param name="disposing">disposing</param>
        ''' <remarks>Private Dispose Method.</remarks>
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' With disposing True, the collections are cleared and released, the base class is
            ' disposed, and the logger is released last. The final log line is written before _log
            ' is cleared, because reading Log after that would fetch a new logger.
            If Not _disposedValue Then
                If disposing Then
                    If _paletten IsNot Nothing Then
                        _paletten.Clear()
                        _paletten = Nothing
                    End If

                    If _mapping IsNot Nothing Then
                        _mapping.Clear()
                        _mapping = Nothing
                    End If

                    If _palettenManagerImport IsNot Nothing Then
                        _palettenManagerImport = Nothing
                    End If
                    If _palettenManager IsNot Nothing Then
                        _palettenManager = Nothing
                    End If

                    MyBase.Dispose()

                    If _log IsNot Nothing Then
                        Log.DebugFormat("[{0}] {1}: {2}", LogName, "PalettenImporter", "[Dispose]: noop")
                        _log = Nothing
                    End If
                End If
            End If
            ' Set even when disposing is False, so a later Dispose(True) no longer releases the
            ' managed fields.
            _disposedValue = True
        End Sub

        ''' <summary>
        ''' Dispose managed and unmanaged Ressources.
        ''' </summary>
        ''' <remarks>Public Dispose Method.</remarks>
        Public Sub Dispose()
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            ' Disposal is complete at this point, so the runtime is told not to finalize this
            ' instance.
            GC.SuppressFinalize(Me)
        End Sub

#End Region

    End Class
End Namespace
