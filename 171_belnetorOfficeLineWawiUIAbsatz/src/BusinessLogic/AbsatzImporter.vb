' Turns the rows of one import run in the staging table abaUIAbsatzplanung into Plan objects with
' PlanPosition entries and saves them. A caller constructs the importer and calls Initialize with
' the client context and a template Plan, which also fetches the import and protocol ids. It may
' set SpaltenTitelCollection and Mengeart, then calls Import with an import definition. Import
' reads the rows once: GetAbsatzplan groups them by a key taken from each row and keeps one
' UIAbsatzPlan per key in Absatzplaene, while ImportPosition and its lookups turn each row into a
' position with article, base quantity and date. A second pass saves each cached plan, records
' results in UiProtokoll and Errors, stamps the import date and treats a pending rollback as
' failure.
Imports belnetor.OfficeLine.Wawi.UI.Basic
Imports Renlarex.OfficeLine
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.Absatzplanung
Imports Renlarex.OfficeLine.Shared
Imports belnetor.OfficeLine.Wawi.UI.Basic.Helper
Imports belnetor.OfficeLine.Wawi.UI.Basic.BusinessLogic

Namespace BusinessLogic

	Public Class AbsatzImporter

		' Members

		Private _man As Engine.Mandant
		''' <summary>
		''' Id of the current import run, taken fresh on each Initialize call; it selects the
		''' staging rows, labels the protocol and is used in the default plan texts.
		''' </summary>
		Private _importId As Integer
		''' <summary>
		''' Fetched only while still zero or negative, so repeated Initialize calls on one instance
		''' keep the first protocol id.
		''' </summary>
		Private _protokollId As Integer
		''' <summary>
		''' Created lazily by the UiProtokoll property and bound there to the client and ImportId
		''' present at first access.
		''' </summary>
		Private _uiProtokoll As Basic.BusinessLogic.UiProtokoll

		Private _importPlan As Plan		' Vorgabe für zu erzeugende Absatzplan-Daten
		Private _absatzplaene As Dictionary(Of String, UIAbsatzPlan)	' Zu importierende Absatzplan-Daten.
		''' <summary>
		''' Unit in which ImportPositionMenge reads and converts quantities; the base unit unless
		''' the caller changes it before Import.
		''' </summary>
		Private _mengeart As ArtikelMengenart = ArtikelMengenart.Basisart

		''' <summary>
		''' Dictionary mit verarbeiteten Belegen.
		''' Key = Primary Key aus der temporären Importtabelle.
		''' </summary>
		Private _importedKeys As Dictionary(Of String, Helper.UiStringCollectionItem)
		''' <summary>
		''' Enthält Informationen zudem Adressbestand des Belegs für nachfolgende Verarbeitungsschritte.
		''' Die Details werden abhängig vom Belegtyp in unterschiedlichen Verarbeitungsschritten ermittelt.
		''' Dictionary-Key = belegnummer
		''' </summary>
		Private _importedAdressData As Dictionary(Of String, UiEntityItem)

		''' <summary>
		''' Collection zum Erfassen von Infos und Warnungen im Verlauf des Imports.
		''' </summary>
		Private _errors As ApplicationStateInfo

		''' <summary>
		''' Set by Import and read by ImportPosition and LookupPositionDatumInColumnTitle, so
		''' neither may run before Import has stored it; Dispose disposes it.
		''' </summary>
		Private _importdefinition As UiImportDefinition
		''' <summary>
		''' Tabellenname importierten Daten in der temporären Importtabelle.
		''' (primär = tablename + siteid + tan)
		''' </summary>
		Private _uiTableName As String

		''' <summary>
		''' Backing field for Log, filled on first use by the shared logger helper.
		''' </summary>
		Private _log As log4net.ILog
		Private _logName As String

		''' <summary>
		''' Column titles of the import source, read by position in LookupPositionDatumInColumnTitle
		''' when dates come from the titles; the caller must fill it before Import in that mode.
		''' </summary>
		Private _spaltenTitelCollection As UiStringCollection

#Region "EventHandler"

		''' <summary>
		''' Event für Fortschrittsanzeige.
		''' </summary>
		Public Event MeterInit As EventHandler(Of Engine.TaskMeterInitEventArgs)
		''' <summary>
		''' Import raises the meter and status events directly with a Nothing sender. The On...
		''' methods below instead relay events from another source with this importer as sender.
		''' </summary>
		Public Event MeterUpdate As EventHandler(Of Engine.TaskMeterUpdateEventArgs)
		Public Event MeterRemove As EventHandler(Of EventArgs)
		Public Event StatusSet As EventHandler(Of Engine.TaskStatusSetEventArgs)
		Public Event StatusReset As EventHandler(Of EventArgs)

		Public Sub OnMeterInit(sender As Object, args As Engine.TaskMeterInitEventArgs)
			RaiseEvent MeterInit(Me, args)
		End Sub
		Public Sub OnMeterUpdate(sender As Object, args As Engine.TaskMeterUpdateEventArgs)
			RaiseEvent MeterUpdate(Me, args)
		End Sub
		Public Sub OnMeterRemove(sender As Object, args As EventArgs)
			RaiseEvent MeterRemove(Me, args)
		End Sub
		Public Sub OnStatusSet(sender As Object, args As Engine.TaskStatusSetEventArgs)
			RaiseEvent StatusSet(Me, args)
		End Sub
		Public Sub OnStatusReset(sender As Object, args As EventArgs)
			RaiseEvent StatusReset(Me, args)
		End Sub


#End Region

		''' <summary>
		''' Lazily obtained and cached. After Dispose has cleared the field, the next access fetches
		''' a logger again.
		''' </summary>
		Public ReadOnly Property Log() As log4net.ILog
			Get
				If _log Is Nothing Then _log = BasicAbsatzFunctions.GetLogger()
				Return _log
			End Get
		End Property
		Public ReadOnly Property LogName() As String
			Get
				' GetCurrentMethod here is the getter itself, so DeclaringType resolves to
				' AbsatzImporter; the name is cached after the first call.
				If String.IsNullOrEmpty(_logName) Then _logName = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
				Return _logName
			End Get
		End Property

		Public ReadOnly Property ImportId() As Integer
			Get
				Return _importId
			End Get
		End Property

		Public Property ImportPlan As Plan
			Get
				Return _importPlan
			End Get
			Set(value As Plan)
				_importPlan = value
			End Set
		End Property

		''' <summary>
		''' Plans of the current run keyed by the grouping key from GetAbsatzplan. Rows that yield
		''' the same key share one entry, and the save pass walks this dictionary.
		''' </summary>
		Public ReadOnly Property Absatzplaene() As Dictionary(Of String, UIAbsatzPlan)
			Get
				If _absatzplaene Is Nothing Then _absatzplaene = New Dictionary(Of String, UIAbsatzPlan)
				Return _absatzplaene
			End Get
		End Property

		Public Property SpaltenTitelCollection() As UiStringCollection
			Get
				If _spaltenTitelCollection Is Nothing Then _spaltenTitelCollection = New UiStringCollection
				Return _spaltenTitelCollection
			End Get
			Set(ByVal value As UiStringCollection)
				_spaltenTitelCollection = value
			End Set
		End Property

		Public Property Mengeart As ArtikelMengenart
			Get
				Return Me._mengeart
			End Get
			Set(value As ArtikelMengenart)
				' Object.Equals compares the boxed enum values, so assigning the current unit
				' returns without writing.
				If Object.Equals(value, Me._mengeart) Then Return
				Me._mengeart = value
			End Set
		End Property

		''' <summary>
		''' Liefert das Protokoll der ImportDaten.
		''' Fehler in das UiProtokoll eintragen.
		''' </summary>
		Public ReadOnly Property UiProtokoll As Basic.BusinessLogic.UiProtokoll
			Get
				' If first read before Initialize, the protocol is bound to a Nothing client and
				' ImportId 0, and that binding stays until Dispose.
				If _uiProtokoll Is Nothing Then
					_uiProtokoll = New Basic.BusinessLogic.UiProtokoll
					_uiProtokoll.Initialize(_man, UIEnum.UIProtokollTypen.Absatzplanung, ImportId)
				End If
				Return _uiProtokoll
			End Get
		End Property

		Public ReadOnly Property ImportedKeys() As Dictionary(Of String, Helper.UiStringCollectionItem)
			Get
				If _importedKeys Is Nothing Then _importedKeys = New Dictionary(Of String, Helper.UiStringCollectionItem)
				Return _importedKeys
			End Get
		End Property

		Public ReadOnly Property ImportedAdressData() As Dictionary(Of String, UiEntityItem)
			Get
				If _importedAdressData Is Nothing Then _importedAdressData = New Dictionary(Of String, UiEntityItem)
				Return _importedAdressData
			End Get
		End Property

		''' <summary>
		''' Schlüssel der importierten Datensätze.
		''' </summary>
		Public ReadOnly Property ToUiStringCollection() As Helper.UiStringCollection
			Get
				' A new collection is built on every read, in the dictionary's enumeration order,
				' so callers that read it repeatedly should keep the result.
				Dim result As New Helper.UiStringCollection

				For Each key As String In ImportedKeys.Keys
					result.Add(ImportedKeys(key))
				Next

				Return result
			End Get
		End Property

		Public Property Errors() As ApplicationStateInfo
			Get
				If _errors Is Nothing Then
					_errors = New ApplicationStateInfo
				End If

				Return _errors
			End Get
			Set(ByVal value As ApplicationStateInfo)
				_errors = value
			End Set
		End Property


#Region "Constructor"

		''' <summary>
		''' Default Konstruktor
		''' </summary>
		Public Sub New()
			' The constructor only sets defaults; no database access happens until Initialize.
			Log.DebugFormat("[{0}] {1}: {2}", LogName, "[ctor]", "noop")
			_mengeart = ArtikelMengenart.Basisart
			_spaltenTitelCollection = New UiStringCollection
		End Sub

		Private Function InitializeTraceSource() As TraceSource
			Dim source As New TraceSource("AbsatzImporter")
			Dim listenerVorhanden As Boolean = False

			For Each listener As TraceListener In source.Listeners
				Debug.Print(String.Format("TraceSource: '{0}'    TraceListener: '{1}'    TraceTyp: '{2}'", source.Name, listener.Name, listener.GetType.Name))
			Next

			For Each listener As TraceListener In source.Listeners
				If TypeOf listener Is EventSchemaTraceListener AndAlso listener.Name = "eventListener" Then
					Debug.Print(String.Format("TraceListener: '{0}' vorhanden.", listener.Name))
					listenerVorhanden = True
				End If
			Next

			If Not listenerVorhanden Then
				source.Listeners.Add(New EventSchemaTraceListener("TraceOutput.xml", "eventListener", 65536, TraceLogRetentionOption.LimitedCircularFiles, 20480000L, 2))
				source.Listeners("eventListener").TraceOutputOptions = TraceOptions.DateTime Or TraceOptions.Timestamp Or TraceOptions.ProcessId
			End If

			source.Switch.Level = SourceLevels.All

			Dim xmlData As New UnescapedXmlDiagnosticData("<Test><InnerElement Val=""1"" /><InnerElement Val=""Data""/><AnotherElement>11</AnotherElement></Test>")
			source.TraceData(TraceEventType.Error, 38, xmlData)
			source.TraceEvent(TraceEventType.Error, 38, "<Test><InnerElement Val=""1"" /><InnerElement Val=""Data""/><AnotherElement>11</AnotherElement></Test>")

			source.Flush()
			Return source
		End Function

#End Region

#Region "Destructor"

		''' <summary>
		''' Explicit disposal
		''' </summary>
		Public Sub Dispose()
			' Each field is released only when set. Lazily created properties rebuild their
			' objects on next access, so a disposed instance reads as empty rather than throwing.
			If Me._man IsNot Nothing Then Me._man = Nothing
			If Me._importdefinition IsNot Nothing Then
				Me._importdefinition.Dispose()
				Me._importdefinition = Nothing
			End If
			If Me._importedKeys IsNot Nothing Then
				Me._importedKeys.Clear()
				Me._importedKeys = Nothing
			End If
			If Me._absatzplaene IsNot Nothing Then
				Me._absatzplaene.Clear()
				Me._absatzplaene = Nothing
			End If
			' The dispose message is written only if a logger was created earlier; Log is read
			' before the field is cleared.
			If Me._log IsNot Nothing Then
				Log.DebugFormat("[{0}] {1}: {2}", LogName, "[Dispose]", "noop")
				Me._log = Nothing
			End If
			If Me._uiProtokoll IsNot Nothing Then
				Me._uiProtokoll.Clear()
				Me._uiProtokoll = Nothing
			End If
		End Sub

#End Region

#Region "Public"

		''' <summary>
		''' Import initialisieren
		''' </summary>
		''' <param name="man"></param>
		''' <param name="importPlan"></param>
		Public Function Initialize(ByVal man As Engine.Mandant, importPlan As Plan) As Boolean
			' These argument checks run outside the Try, so a missing argument reaches the caller
			' as an exception instead of a False result.
			If man Is Nothing Then Throw New ArgumentNullException("man")
			If importPlan Is Nothing Then Throw New ArgumentNullException("importPlan")


			Dim result As Boolean

			Try
				' Errors is kept across calls, so messages from an earlier failed Initialize on
				' the same instance stay visible.
				If _errors Is Nothing Then _errors = New ApplicationStateInfo

				_man = man
				' Fixed staging table name; Import passes it with _importId to the row selection.
				_uiTableName = "abaUIAbsatzplanung"
				_importPlan = importPlan
				If _protokollId <= 0 Then _protokollId = Integration.BasicFunctions.GetBelnetorTan(Me._man, _
					"abaUIAbsatzplanungProtokoll", 1)
				' Both ids come from the same helper keyed by the name passed in. Any failure
				' there is written to Errors and turns into a False result.
				_importId = Integration.BasicFunctions.GetBelnetorTan(Me._man, _
					"abaUIAbsatzplanung", 1)

				result = True

			Catch ex As Exception
				ToolsErrors.LogError(ex, Me.Errors)
				result = False
			End Try

			Return result
		End Function


		''' <summary>
		''' Import ausführen.
		''' </summary>
		''' <param name="importdefinition"></param>
		Public Function Import(ByVal importdefinition As UiImportDefinition) As Boolean

			Dim result As Boolean
			Dim rsUi As Data.IGenericRecordset = Nothing
			Dim absatzplanItem As UIAbsatzPlan = Nothing
			Dim absatzplanItemOld As UIAbsatzPlan = Nothing
			Dim errsaved As Integer = 0

			result = False

			Try
				Log.InfoFormat("[{0}] {1}: {2}", LogName, "Import", "gestartet")

				' Unlike in Initialize, this check is inside the Try, so a missing definition is
				' logged into Errors and Import returns False.
				If (importdefinition Is Nothing) Then Throw New ArgumentNullException("Importdefinition")

				Me._importdefinition = importdefinition
				' Reads ImportPlan.Planart. Without a prior Initialize ImportPlan is Nothing, the
				' outer Catch takes over and Import returns False.
				Log.InfoFormat("[{0}] {1}: {2}  ImportID={3}; Planart={4}; Importdefinition={5}; ", LogName, "Import", _
				   "Importparameter:", _importId, ImportPlan.Planart, _importdefinition.DefinitionName)

				' A failed license check returns before any row is read; the Finally still logs
				' the result and disposes the recordset, which is still Nothing.
				If Not ValidateBeforeImport() Then Return False

				'---------------------------------------------------------------------------------------
				' Key der beteiligten Datensätze ermitteln und zwischenspeichern.
				' Zeile für Zeile (Item für Item) verarbeiten, Plan erzeugen und abspeichern.
				' Daten aus den Importtabellen übernehmen und Defaults für Alle anderen Eigenschaften
				' des Objektes initialisieren.
				'---------------------------------------------------------------------------------------

				rsUi = _man.MainDevice.GenericConnection.OpenRecordset(DataAccess.SqlUiAbsatz.UiRecordSelect(_man, _uiTableName, _importId), False)

				' Moves to the end and back before reading RecordCount, so the meter total is
				' taken after the whole set has been passed; an empty set skips the meter and the
				' loop.
				If Not rsUi.BOF And Not rsUi.EOF Then
					rsUi.MoveLast()
					rsUi.MoveFirst()
					RaiseEvent MeterInit(Nothing, New Engine.TaskMeterInitEventArgs(My.Resources.Resources.statusAbsatzplandatenWerdenImportiert, rsUi.RecordCount))
					Log.InfoFormat("[{0}] {1}: {2}={3}", LogName, "Import", "RecordCount", rsUi.RecordCount)
				End If

				' Alle Datensätze und Positionen einlesen und als Absatzplan objekte speichern.
				' ueberflueesig, wenn noch Belege zusammengefasst werden
				While Not rsUi.BOF And Not rsUi.EOF
					' Each row is handled inside its own Try, so a faulty row adds errors with
					' code 25020 and the loop goes on with the next row.
					Log.InfoFormat("[{0}] {1}: {2} {3}", LogName, "Import", "Record", UiBasicFunctions.FormatUiMessage("next Record", rsUi))
					Try
						' The previous plan is kept only for the reference comparison below; rows
						' with the same key return the same cached object.
						absatzplanItemOld = absatzplanItem	' nur als vergleichswert
						absatzplanItem = Nothing

						Log.InfoFormat("[{0}] {1}: {2}", LogName, "Import", "Absatzplan erzeugen...")
						Try
							' When GetAbsatzplan throws, absatzplanItem stays Nothing, so after
							' this Catch the Else branch below also records the creation failure.
							' A failing row therefore logs two errors.
							absatzplanItem = GetAbsatzplan(rsUi)
							If Not (System.Object.ReferenceEquals(absatzplanItem, absatzplanItemOld)) Then
								' neuer Plan


							End If
						Catch ex As Exception
							Dim line As String = UiBasicFunctions.FormatUiMessage(ex.Message, rsUi)
							Log.ErrorFormat("[{0}] {1}: {2}", LogName, "Import", line)
							Me.Errors.AppendError(25020, line)
							Try
								absatzplanItem.Errors.AppendError(25020, line)
							Catch
								' uninteressant
							End Try
						End Try

						If Not absatzplanItem Is Nothing Then

							' Plan wurde angelegt, also Positionen hinzufügen
							Log.InfoFormat("[{0}] {1}: {2}", LogName, "Import", "Plan-Positionen einfügen...")
							Dim pos As PlanPosition = Nothing

							Try
								' ImportPosition throws on any missing article, quantity or date,
								' so this branch adds only complete positions. Property mapping
								' runs after the position is already in the plan.
								pos = ImportPosition(absatzplanItem, rsUi)
								If pos Is Nothing Then Throw New OfficeLineException("Planposition erzeugen fehlgeschlagen.")

								absatzplanItem.UiPositionen.Add(pos)

								If Not SetPlanPositionProperties(pos, rsUi) Then

								End If

							Catch ex As Exception
								' Position errors go both to the importer's Errors and to the
								' plan's own Errors, so the plan still gets saved later but
								' carries the message.
								Dim msg As String = UiBasicFunctions.FormatUiMessage(String.Format(My.Resources.Resources.errInitPositionFailedX0, ex.Message), rsUi)
								Log.ErrorFormat("[{0}] {1}: {2}", LogName, "Import", msg)
								Me.Errors.AppendError(25020, msg)
								absatzplanItem.Errors.AppendError(25020, msg)
							End Try


						Else
							Dim msg As String = UiBasicFunctions.FormatUiMessage(My.Resources.Resources.errAbsatzplanAnlegenFehlgeschlagen, rsUi)
							Log.ErrorFormat("[{0}] {1}: {2}", LogName, "Import", msg)
							Me.Errors.AppendError(25020, msg)
						End If
					Catch ex As Exception
						Dim line As String = UiBasicFunctions.FormatUiMessage(ex.Message, rsUi)
						Log.ErrorFormat("[{0}] {1}: {2}", LogName, "Import", line)
						Me.Errors.AppendError(25020, line)
					End Try
					errsaved = Me.Errors.NumberOfErrors

					RaiseEvent MeterUpdate(Nothing, New Engine.TaskMeterUpdateEventArgs)

					' The meter moves once per row, whatever the row's outcome, matching the
					' RecordCount given to MeterInit.
					rsUi.MoveNext()
				End While
				RaiseEvent MeterRemove(Nothing, New EventArgs)

				' The recordset is released before the save pass, which needs only the cached
				' plans.
				ToolsErrors.DisposeRecordset(rsUi)
				absatzplanItemOld = Nothing
				absatzplanItem = Nothing

				' Absatzplanungsdaten speichern.
				Log.InfoFormat("[{0}] {1}: {2}", LogName, "Import", "Absatzplandaten speichern...")
				If Me.Absatzplaene.Keys.Count > 0 Then
					RaiseEvent MeterInit(Nothing, New Engine.TaskMeterInitEventArgs(My.Resources.Resources.statusAbsatzplandatenWerdenGespeichert, _
										Me.Absatzplaene.Keys.Count))
					Log.InfoFormat("[{0}] {1}: {2} {3}", LogName, "ImportBelege", "Anzahl importierter MDE-Belege:", _
									Me.Absatzplaene.Keys.Count)

					Dim itemsaffected As Integer = 0
					Dim itemsSucceed As Integer = 0

					For Each key As String In Me.Absatzplaene.Keys
						' Stops saving as soon as the connection reports a pending rollback; the
						' remaining plans are skipped and the check after the loop turns the run
						' into a failure.
						If _man.MainDevice.GenericConnection.PendingRollback Then
							RaiseEvent MeterRemove(Nothing, New EventArgs)
							Exit For
						End If

						absatzplanItem = Me.Absatzplaene.Item(key)

						Log.DebugFormat("[{0}] {1}: {2}", LogName, "Import", "Absatzplan wird gespeichert...")
						' Speichern und im Protokoll eintragen.
						If absatzplanItem.Save() Then
							' Erfolg
							itemsaffected = itemsaffected + 1
							Log.InfoFormat("[{0}] {1}: {2}", LogName, "Import", "Absatzplan wurde gespeichert.")
							' Protocol entries are keyed by the plan handle as text, for both the
							' success and the failure case.
							UiProtokoll.AddInfo(absatzplanItem.Plan.PlanHandle.ToString, _
							   String.Format("Absatzplan '{0}' wurde gespeichert.", _
												  absatzplanItem.Plan.Plannummer))
						Else
							Log.ErrorFormat("[{0}] {1}: {2} {3}", LogName, "Import", "Absatzplan speichern fehlgeschlagen.", absatzplanItem.Errors.GetDescriptionSummary())
							' Misserfolg
							Me.Errors.AppendError(25020, String.Format(My.Resources.Resources.errAbsatzplanSpeichernFehlgeschlagen_X0, absatzplanItem.Errors.GetDescriptionSummary()))
							UiProtokoll.AddError(absatzplanItem.Plan.PlanHandle.ToString, _
							  String.Format("Absatzplan '{0}' speichern fehlgeschlagen..", _
										 absatzplanItem.Plan.Plannummer))
						End If

						itemsSucceed = itemsSucceed + 1

						RaiseEvent MeterUpdate(Nothing, New Engine.TaskMeterUpdateEventArgs)
					Next
					RaiseEvent MeterRemove(Nothing, New EventArgs)
					Log.InfoFormat("[{0}] {1}: {2}   (ItemsAffected={3},  ItemsSucceeded={4})", LogName, "Import", "Absatzpläne gespeichert.", itemsaffected, itemsSucceed)
				End If


				absatzplanItem = Nothing

				' Importdatum setzen
				DataAccess.UIAbsatzDataProvider.UpdateImportDatum(_man, Me.ImportId)

				If _man.MainDevice.GenericConnection.PendingRollback Then
					Log.ErrorFormat("[{0}] {1}: {2}", LogName, "Import", "PendingRollback")
					Me.Errors.AppendError(25020, My.Resources.Resources.errImportCanceledByPendingRollback)
					' result is still False here, so the Finally logs False and the recordset
					' disposal still runs.
					Return False
				End If

				result = True

			Catch ex As Exception
				Log.ErrorFormat("[{0}] {1}: {2}", LogName, "Import", ex.Message)
				ToolsErrors.LogError(ex, Me.Errors)
				RaiseEvent MeterRemove(Nothing, New EventArgs)
				result = False
			Finally
				ToolsErrors.DisposeRecordset(rsUi)

				Log.DebugFormat("[{0}] {1}: {2} Returnvalue={3}", LogName, "Import", "beendet.", result)
			End Try

			Return result
		End Function

#End Region

#Region "Internal"

		''' <summary>
		''' Only the license for the sales planning application is checked; a failure adds error
		''' 5201 with the application's display name.
		''' </summary>
		Private Function ValidateBeforeImport() As Boolean

			Dim securityappname As String = Security.GetSecurityAppName(UIEnum.SECURITY_APPS.Absatzplanung)
			If Not (Security.Lizenzpruefung(Me._man, UIEnum.SECURITY_APPS.Absatzplanung, Nothing, False, Nothing)) Then
				Me.Errors.AppendError(5201, _
				String.Format(My.Resources.Resources.errCheckLicenseFailed, securityappname))
				Return False
			End If

			Return True
		End Function


		''' <summary>
		''' Eine erfasssung abrufen (erzeugen bei Bedarf)
		''' </summary>
		''' <param name="rsUi"></param>
		Private Function GetAbsatzplan(ByVal rsUi As Data.IGenericRecordset) As UIAbsatzPlan

			Dim belegItem As UIAbsatzPlan = Nothing
			Dim key As String = String.Empty
			Try
				' The grouping key is the text of a clause built from the client, the import id
				' and the current row. Rows producing equal text are merged into one plan.
				key = DataAccess.SqlUiAbsatz.GetUiPlanPositionenClause(_man, ImportId, rsUi).ToString

				Log.DebugFormat("[{0}] {1}: Key={2}", LogName, "getAbsatzplan", key)

				If Absatzplaene.TryGetValue(key, belegItem) Then
					' Absatzplan ist bereits vorhanden.
					Log.DebugFormat("[{0}] {1}: {2}", LogName, "getAbsatzplan", "Vorhandener Absatzplan wird verwendet.")
					Return belegItem
				End If

				Log.DebugFormat("[{0}] {1}: {2}", LogName, "getAbsatzplan", "neuer Absatzplan wird erzeugt.")
				Try
					' The sequence number is the cache size plus one: the first plan gets 1, the
					' second 2. A plan is cached only at the end of this method, so after a
					' failure the next row with that key is rebuilt with the same number.
					belegItem = New UIAbsatzPlan(_man, CreateNewAbsatzplan(), key, Me.Absatzplaene.Count + 1)
				Catch ex As Exception
					Throw New OfficeLineException(String.Format("{0} ({1})", My.Resources.Resources.errAbsatzplanAnlegenFehlgeschlagen, ex.Message))
				End Try

				Log.DebugFormat("[{0}] {1}: {2}", LogName, "getAbsatzplan", "Kunde/Lieferant ermitteln und zuweisen.")
				' Customer data is looked up from fixed column names before the memo and the
				' mapped plan properties are applied.
				If Not SetPlanKundenDetails(rsUi, belegItem) Then

				End If

				' Text-Zeile aus Import-Definition
				SetPlanMemo(belegItem.Plan, rsUi)

				Log.DebugFormat("[{0}] {1}: {2}", LogName, "getAbsatzplan", "Absatzplan wurde erzeugt.")

				' Only the second and later plans of a run get a ".n" suffix, and only on fields
				' that still hold the template or default value, so every plan of the run stays
				' distinguishable.
				If belegItem.LfdPlannummer > 1 Then
					If Renlarex.Core.Tools.Info.IsNullOrEmpty(ImportPlan.Plannummer) Then
						If String.Equals(belegItem.Plan.Plannummer, String.Format(My.Resources.Resources.defaultPlannummer_X0, _importId), StringComparison.InvariantCultureIgnoreCase) Then
							' The plan number is cut so that number plus suffix fits 20
							' characters. Example: a 22-character number with LfdPlannummer 3
							' keeps 20 − 2 = 18 characters, then ".3" follows, giving 20; with 12
							' it keeps 17 and adds ".12".
							belegItem.Plan.Plannummer = String.Format("{0}.{1}", Left(belegItem.Plan.Plannummer, 20 - (belegItem.LfdPlannummer.ToString.Length + 1)), belegItem.LfdPlannummer)
						End If
					Else
						If String.Equals(belegItem.Plan.Plannummer, ImportPlan.Plannummer, StringComparison.InvariantCultureIgnoreCase) Then
							belegItem.Plan.Plannummer = String.Format("{0}.{1}", Left(belegItem.Plan.Plannummer, 20 - (belegItem.LfdPlannummer.ToString.Length + 1)), belegItem.LfdPlannummer)
						End If
					End If
					If Renlarex.Core.Tools.Info.IsNullOrEmpty(ImportPlan.Matchcode) Then
						If String.Equals(belegItem.Plan.Matchcode, String.Format(My.Resources.Resources.defaultPlanMatchcode_X0, _importId), StringComparison.InvariantCultureIgnoreCase) Then
							belegItem.Plan.Matchcode = String.Format("{0}.{1}", belegItem.Plan.Matchcode, belegItem.LfdPlannummer)
						End If
					Else
						If String.Equals(belegItem.Plan.Matchcode, ImportPlan.Matchcode, StringComparison.InvariantCultureIgnoreCase) Then
							belegItem.Plan.Matchcode = String.Format("{0}.{1}", belegItem.Plan.Matchcode, belegItem.LfdPlannummer)
						End If
					End If
					If Renlarex.Core.Tools.Info.IsNullOrEmpty(ImportPlan.Bezeichnung1) Then
						If String.Equals(belegItem.Plan.Bezeichnung1, String.Format(My.Resources.Resources.defaultPlanBezeichnung1_X0, _importId), StringComparison.InvariantCultureIgnoreCase) Then
							belegItem.Plan.Bezeichnung1 = String.Format("{0}.{1}", belegItem.Plan.Bezeichnung1, belegItem.LfdPlannummer)
						End If
					Else
						If String.Equals(belegItem.Plan.Bezeichnung1, ImportPlan.Bezeichnung1, StringComparison.InvariantCultureIgnoreCase) Then
							belegItem.Plan.Bezeichnung1 = String.Format("{0}.{1}", belegItem.Plan.Bezeichnung1, belegItem.LfdPlannummer)
						End If
					End If
				End If

				' Daten korrigieren
				With belegItem.Plan
					' The truncation runs after the suffix is appended, so the ".n" suffix counts
					' toward the 50-character limits; the plan number was shortened before its suffix.
					If .Plannummer.Length > 20 Then
						' Fields are cut to 20 and 50 characters before SetPlanProperties runs, so
						' mapped values set there are not shortened by this block.
						.Plannummer = Left(.Plannummer, 20)
					End If
					If .Matchcode.Length > 50 Then
						.Matchcode = Left(.Matchcode, 50)
					End If
					If .Bezeichnung1.Length > 50 Then
						.Bezeichnung1 = Left(.Bezeichnung1, 50)
					End If
					If .Bezeichnung2.Length > 50 Then
						.Bezeichnung2 = Left(.Bezeichnung2, 50)
					End If

				End With

				' A mapping error here discards the new plan: it is not cached and the exception
				' below is wrapped again.
				If Not SetPlanProperties(belegItem, rsUi) Then
					Throw New OfficeLineException("Absatzplaneigenschaften importieren fehlgeschlagen. (Pre-Import)")
				End If

				Absatzplaene.Add(key, belegItem)
				Return belegItem

			Catch ex As Exception
				' Every failure leaves this method as an OfficeLineException whose message begins
				' with the resource text for a failed plan creation, which Import logs per row.
				Throw New OfficeLineException(String.Format("{0} ({1})", My.Resources.Resources.errAbsatzplanAnlegenFehlgeschlagen, ex.Message))
			End Try
		End Function


		''' <summary>
		''' Erstellt eine neue Absatzplanung
		''' </summary>
		Private Function CreateNewAbsatzplan() As Plan
			' Builds the plan from the template: each of number, match code and first description
			' is taken from ImportPlan when set, otherwise from a resource format filled with
			' _importId. Interval, timing and period bounds are always copied.
			Try
				Log.DebugFormat("[{0}] {1}: {2}", LogName, "createNewAbsatzplanItem", "neuer Absatzplan wird erzeugt.")

				Dim item As New Plan
				item.Initialize(Me._man)
				With item

					If Renlarex.Core.Tools.Info.IsNullOrEmpty(ImportPlan.Plannummer) Then
						.Plannummer = String.Format(My.Resources.Resources.defaultPlannummer_X0, _importId)
					Else
						.Plannummer = ImportPlan.Plannummer
					End If
					If Renlarex.Core.Tools.Info.IsNullOrEmpty(ImportPlan.Matchcode) Then
						.Matchcode = String.Format(My.Resources.Resources.defaultPlanMatchcode_X0, _importId)
					Else
						.Matchcode = ImportPlan.Matchcode
					End If
					If Renlarex.Core.Tools.Info.IsNullOrEmpty(ImportPlan.Bezeichnung1) Then
						.Bezeichnung1 = String.Format(My.Resources.Resources.defaultPlanBezeichnung1_X0, _importId)
					Else
						.Bezeichnung1 = ImportPlan.Bezeichnung1
					End If
					.Planart = ImportPlan.Planart
					.IntervallArt = ImportPlan.IntervallArt
					.AbsatzZeitpunkt = ImportPlan.AbsatzZeitpunkt
					.IstAktiv = True
					.PlanungStart = ImportPlan.PlanungStart
					.PlanungEnde = ImportPlan.PlanungEnde
					.BenutzerErstellt = _man.Benutzer.Name
					' Plan timestamps use the local clock, while positions in ImportPosition use
					' Integration.BasicFunctions.AppDate.
					.DatumErstellt = Date.Now
					.BenutzerGeaendert = _man.Benutzer.Name
					.DatumGeaendert = Date.Now

				End With
				Return item

			Catch ex As Exception
				Throw
			End Try
		End Function

		Private Sub SetPlanMemo(plan As Plan, rsUi As Data.IGenericRecordset)
			Try
				Dim zlMemo As New Text.StringBuilder
				' Takes the comma separated list of source columns mapped for "Plan" and writes
				' each present, non-empty column as a "Name: value" line, so unmapped extras are
				' kept in the memo.
				Dim importSpalten As String = DataAccess.UIAbsatzDataProvider.UiAbsatzMappingGetPlanImportSpalten(_man, "", "Plan")
				If CShort(Renlarex.Core.Tools.Expression.Count(importSpalten, ",")) > 0 Then
					For zaehler As Short = 1 To Renlarex.Core.Tools.Expression.Count(importSpalten, ",")
						Dim impSpalte As String = Renlarex.Core.Tools.Expression.Parse(importSpalten, zaehler, ",")
						impSpalte = Trim(impSpalte)
						' exisitiert die importspalte in der Tabelle
						If Renlarex.Core.Tools.Info.IsNullOrEmpty(impSpalte) Then Continue For
						If rsUi.Contains(impSpalte) Then
							If Not (rsUi.IsDBNull(impSpalte)) AndAlso Not (Renlarex.Core.Tools.Info.IsNullOrEmpty(rsUi.GetValue(impSpalte))) Then
								Dim wert As String = Renlarex.Core.Tools.ConversionHelper.ToString(rsUi.GetValue(impSpalte))

								If zlMemo.Length > 0 Then zlMemo.Append(Environment.NewLine)
								' Example: columns "Region, Vertreter" with values "Nord" and an
								' empty field give the single line "Region: Nord".
								zlMemo.AppendFormat("{0}: {1}", impSpalte, wert)
							End If
						End If
					Next
				End If

				If zlMemo.Length > 0 Then
					' New lines are appended below any existing memo text, separated by one line
					' break.
					If plan.Memo.Length > 0 Then plan.Memo += Environment.NewLine
					plan.Memo += zlMemo.ToString
				End If

			Catch ex As Exception
				Throw
			End Try
		End Sub


		''' <summary>
		''' Ermittelt die Kundendaten und trägt sie in das plan-Objekt ein.
		''' </summary>
		''' <param name="rsUi"></param>
		''' <param name="uiPlan"></param>
		Private Function SetPlanKundenDetails(ByVal rsUi As Data.IGenericRecordset, ByVal uiPlan As UIAbsatzPlan) As Boolean
			Dim nummerFound As String = ""
			Dim gruppeFound As String = ""
			Dim result As Boolean

			result = False
			Try
				Log.DebugFormat("[{0}] {1}: {2}", LogName, "SetPlanKundenDetails", "gestartet.")
				' Stops with False when neither customer number nor group is present in the row.
				If Not KundenDetailsLookup(rsUi, nummerFound, gruppeFound) Then Return False

				' Only non-empty values overwrite the plan, so a row with just a group keeps
				' whatever number the plan already had.
				If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(nummerFound) Then uiPlan.Kundennummer = nummerFound
				If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(gruppeFound) Then uiPlan.Kundengruppe = gruppeFound

				' True when the plan ends up with a number or a group; exceptions are recorded in
				' Errors and give False instead of propagating.
				result = Not Renlarex.Core.Tools.Info.IsNullOrEmpty(uiPlan.Kundennummer) OrElse Not Renlarex.Core.Tools.Info.IsNullOrEmpty(uiPlan.Kundengruppe)
			Catch ex As Exception
				ToolsErrors.LogError(ex, Me.Errors)
			Finally
				Log.DebugFormat("[{0}] {1}: {2} Returnvalue={3}", LogName, "SetPlanKundenDetails", "beendet.", result)
			End Try

			Return result
		End Function

		''' <summary>
		''' Ermittelt die Kundendaten und liefert die Daten ungeprüft (da importierte Daten)
		''' zurück.
		''' </summary>
		''' <param name="rsUi"></param>
		Private Function KundenDetailsLookup(ByVal rsUi As Data.IGenericRecordset, ByRef kundennummerFound As String, ByRef kundengruppeFound As String) As Boolean
			Dim importSpalte As String = ""
			Dim kundennummer As String = ""
			Dim kundengruppe As String = ""

			Log.DebugFormat("[{0}] {1}: {2}", LogName, "KundenDetailsLookup", "gestartet.")

			Try
				' Outputs are reset first, so the caller never sees values from an earlier row
				' even when the lookup finds nothing.
				kundennummerFound = String.Empty
				kundengruppeFound = String.Empty

				' Customer columns are read by fixed names, not through the import mapping used
				' for article data, and the values are passed on without a check against master
				' data.
				importSpalte = "Kundennummer"
				If rsUi.Contains(importSpalte) AndAlso Not (rsUi.IsDBNull(importSpalte) OrElse Renlarex.Core.Tools.Info.IsNullOrEmpty(rsUi.GetValue(importSpalte))) Then
					kundennummer = Renlarex.Core.Tools.ConversionHelper.ToString(rsUi.GetValue(importSpalte))
				End If

				importSpalte = "Kundengruppe"
				If rsUi.Contains(importSpalte) AndAlso Not (rsUi.IsDBNull(importSpalte) OrElse Renlarex.Core.Tools.Info.IsNullOrEmpty(rsUi.GetValue(importSpalte))) Then
					kundengruppe = Renlarex.Core.Tools.ConversionHelper.ToString(rsUi.GetValue(importSpalte))
				End If

				kundennummerFound = kundennummer
				kundengruppeFound = kundengruppe

				' Rückgabe auswerten
				Return (Not Renlarex.Core.Tools.Info.IsNullOrEmpty(kundennummer) OrElse Not Renlarex.Core.Tools.Info.IsNullOrEmpty(kundengruppe))

			Catch ex As Exception
				Throw
			End Try
		End Function

		Private Function ImportPosition(plan As UIAbsatzPlan, rsUi As Data.IGenericRecordset) As PlanPosition
			Dim artikelnummer As String = ""
			Dim auspraegungId As Integer = 0
			Dim helperOL As Integration.ArtikelHelperOL
			Dim muster As PlanPosition = Nothing

			Log.DebugFormat("[{0}] {1}: {2}", LogName, "ImportPosition", "gestartet.")

			Try
				' The article number is required; a missing one aborts the row with the resource
				' message for a failed article search.
				If Not LookupArtikelnummer(rsUi, artikelnummer, auspraegungId) Then	' Artikelinfo
					Dim ex_msg As String = String.Format(My.Resources.Resources.errArtikelSearchFailed)
					Throw New OfficeLineException(ex_msg)
				End If

				Try
					Dim info As New ApplicationStateInfo
					' The article helper is later used to convert quantities between units. Any
					' error it reports while being built aborts the position with the helper's
					' error summary as message.
					helperOL = New Integration.ArtikelHelperOL(_man, artikelnummer, auspraegungId, info)
					If info.NumberOfErrors > 0 Then
						Dim msg As String = info.GetDescriptionSummary
						Throw New OfficeLineException(msg)
					End If

				Catch ex As Exception
					Throw
				End Try


				muster = New PlanPosition
				Try
					' The position takes the interval type of its plan, so all positions of one
					' plan share that interval.
					muster.Initialize(_man, plan.Plan.IntervallArt)
				Catch ex As Exception
					Throw
				End Try
				With muster
					.Artikelnummer = artikelnummer
					.AuspraegungHandle = auspraegungId
					'Hier nur nach einen Artikelgruppe Suchen. Belegen werden die Artikelgruppe in der B-Layer Funktion
					.Artikelgruppe = DataAccess.SqlUiAbsatz.LookupArtikegruppe(_man, .Artikelnummer)
					' The base quantity starts at zero and is set by ImportPositionMenge only when
					' a quantity column exists in the row.
					.MengeBasis0 = 0	' Besteller
					.BenutzerErstellt = _man.Benutzer.Name
					.DatumErstellt = Integration.BasicFunctions.AppDate
					.BenutzerGeaendert = _man.Benutzer.Name
					.DatumGeaendert = Integration.BasicFunctions.AppDate
				End With

				If Not ImportPositionMenge(muster, helperOL, rsUi) Then	' Menge
					Dim ex_msg As String = String.Format(My.Resources.Resources.errEigenschaftX0ErmittelnFehlgeschlagen_X1, "Menge", "")
					Throw New OfficeLineException(ex_msg)
				End If


				Dim valid_ As New Boolean
				valid_ = True
				Dim dateValue As Date
				dateValue = Date.MinValue

				' Import definition option choosing the date source. When set, the row must carry
				' an ImportOffset column that tells which column title holds this row's date;
				' otherwise a mapped date column is read.
				If Renlarex.Core.Tools.ConversionHelper.ToBoolean(_importdefinition.GetOptionValue("ColumnTitlesWithDateValues")) Then
					Dim offset As Integer = 0
					offset = rsUi.GetInt32("ImportOffset")
					If Not LookupPositionDatumInColumnTitle(rsUi, dateValue, offset) Then	' Datum
						Dim ex_msg As String = String.Format(My.Resources.Resources.errDatumAusSpaltentitel_X0, "")
						Throw New OfficeLineException(ex_msg)
					End If
				Else
					If Not LookupPositionDatum(rsUi, dateValue) Then	' Datum
						Dim ex_msg As String = String.Format(My.Resources.Resources.errEigenschaftX0ErmittelnFehlgeschlagen_X1, "Datum", "")
						Throw New OfficeLineException(ex_msg)
					End If
				End If
				muster.Datum = dateValue

				Return muster
			Catch ex As Exception
				' On any failure the position is taken out of the plan's list if present, and the
				' exception is rethrown for Import to record against the row.
				Try
					If Not muster Is Nothing Then
						If plan.UiPositionen.Contains(muster) Then plan.UiPositionen.Remove(muster)
					End If
				Catch exRemove As Exception

				End Try
				Throw
			Finally
				Log.DebugFormat("[{0}] {1}: {2}", LogName, "ImportPosition", "beendet.")
			End Try
		End Function


		''' <summary>
		''' Liefert eine erfasssung abrufen (erzeugen bei Bedarf)
		''' </summary>
		''' <param name="rsUi">Ui-Datensatz mit Einzeldaten</param>
		Private Function LookupArtikelnummer(ByVal rsUi As Data.IGenericRecordset, ByRef artikelnummerFound As String, ByRef auspraegungIdFound As Integer) As Boolean
			Dim importSpalte As String = ""
			Dim artikelnummer As String = ""
			Dim auspraegungId As Integer = 0

			Log.DebugFormat("[{0}] {1}: {2}", LogName, "LookupArtikelnummer", "gestartet.")

			Try
				artikelnummerFound = String.Empty
				auspraegungIdFound = 0

				' Source column names come from the import mapping for PlanPosition, so renamed
				' source columns need only a mapping change.
				importSpalte = DataAccess.UIAbsatzDataProvider.UiAbsatzMappingGetImportSpalte(_man, "PlanPosition", "Artikelnummer")
				If rsUi.Contains(importSpalte) AndAlso Not (rsUi.IsDBNull(importSpalte) OrElse Renlarex.Core.Tools.Info.IsNullOrEmpty(rsUi.GetValue(importSpalte))) Then
					artikelnummer = Renlarex.Core.Tools.ConversionHelper.ToString(rsUi.GetValue(importSpalte))
				End If

				importSpalte = DataAccess.UIAbsatzDataProvider.UiAbsatzMappingGetImportSpalte(_man, "PlanPosition", "AuspraegungID")
				' The variant id is optional and stays 0 when its column is absent or empty.
				If rsUi.Contains(importSpalte) AndAlso Not (rsUi.IsDBNull(importSpalte) OrElse Renlarex.Core.Tools.Info.IsNullOrEmpty(rsUi.GetValue(importSpalte))) Then
					auspraegungId = Renlarex.Core.Tools.ConversionHelper.ToInt32(rsUi.GetValue(importSpalte))
				End If

				' Outputs are written only on success; on failure both stay at their reset values.
				If Renlarex.Core.Tools.Info.IsNullOrEmpty(artikelnummer) Then
					Return False
				End If

				artikelnummerFound = artikelnummer
				auspraegungIdFound = auspraegungId

				' Rückgabe auswerten
				Return True

			Catch ex As Exception
				Throw
			Finally
				Log.DebugFormat("[{0}] {1}: {2}", LogName, "LookupArtikelnummer", "beendet.")
			End Try
		End Function


		Private Function LookupPositionDatum(ByVal rsUi As Data.IGenericRecordset, ByRef datumFound As Date) As Boolean
			Dim importSpalte As String = String.Empty
			Dim datum As Date = Date.MinValue

			Try
				' Resolves the source column mapped to the position field Datum. An empty value
				' leaves datum at Date.MinValue, so the result then rests on IsValidDate for that
				' value.
				importSpalte = DataAccess.UIAbsatzDataProvider.UiAbsatzMappingGetImportSpalte(_man, "PlanPosition", "<Code>", "Datum")
				If rsUi.Contains(importSpalte) AndAlso Not (rsUi.IsDBNull(importSpalte) OrElse Renlarex.Core.Tools.Info.IsNullOrEmpty(rsUi.GetValue(importSpalte))) Then
					datum = Renlarex.Core.Tools.ConversionHelper.ToDateTime(rsUi.GetValue(importSpalte))
				ElseIf rsUi.Contains(importSpalte) Then
					' Besteller darf leer sein.
					datum = datum
				End If

				If Not Renlarex.Core.Tools.DateTimeHelper.IsValidDate(datum) Then Return False

				datumFound = datum
				Return True

			Catch ex As Exception
				Throw
			End Try
		End Function

		Private Function LookupPositionDatumInColumnTitle(ByVal rsUi As Data.IGenericRecordset, ByRef datumFound As Date, colOffset As Integer) As Boolean
			Dim importSpalte As String = String.Empty
			Dim datum As Date = Date.MinValue

			Try
				Dim pos As Integer = 0
				Dim titel As String = String.Empty
				Dim perioden As Integer = 0
				Dim periode As String = String.Empty
				Dim importerror As Boolean = False

#Region "DatumSpalte mit PERIODE"

#Region "Importdefinition Datumspalte und Titelspalte (OFFSET) suchen"

				' Uses the first column of the definition that carries the title-with-date option;
				' its Index is the start of the date columns.
				For Each spalte As UiImportDefinitionSpalte In _importdefinition.SpaltenCollection
					If Renlarex.Core.Tools.ConversionHelper.ToBoolean(spalte.GetOptionValue(UiAbsatzKonstanten.ImportdefinitionSpaltenOptionen.IMPORT_DEF_COLUMN_OPTION_COLUMN_TITLE_WITH_DATE_VALUE)) Then
						importSpalte = spalte.Name
						Exit For
					End If
				Next

				If String.IsNullOrEmpty(importSpalte) OrElse Not rsUi.Contains(importSpalte) Then
					Throw New OfficeLineException("Erste Datenspalte nicht zugeordnet.")
				End If

				' The title is read at Index − 1 + offset. Example: the start column has Index 4
				' and the row's ImportOffset is 2, so title entry 5 is read.
				pos = Me._importdefinition.SpaltenCollection.Item(importSpalte).Index
				importSpalte = String.Empty

#End Region

#Region "PeriodeText mit Format YYYY/EE oder YYYY/NN"

				titel = SpaltenTitelCollection.Item(pos - 1 + colOffset).Item.ToString
				titel = titel.Trim

				Dim slash As Integer = 0
				slash = InStr(titel, "/", CompareMethod.Text)
				' Formats are tried in this order: year/period with the slash at position 5 and
				' positive parts, a date text as parsed under the current culture, a seven-digit
				' period number, then any other text with a slash at position 5 that still
				' converts.
				If slash = 5 AndAlso Renlarex.Core.Tools.ConversionHelper.ToInt32(Left(titel, slash - 1)) > 0 _
					AndAlso Renlarex.Core.Tools.ConversionHelper.ToInt32(Mid(titel, slash + 1)) > 0 _
					AndAlso Renlarex.Core.Tools.DateTimeHelper.IsValidDate(Tools.PeriodeToDate(_man, titel, ImportPlan.IntervallArt, ImportPlan.AbsatzZeitpunkt)) Then
					Try
						' Turning the date into a period and back moves it to the date that the
						' plan's AbsatzZeitpunkt sets within that period, so all dates of one
						' period come out equal.
						datum = Tools.PeriodeToDate(_man, titel, ImportPlan.IntervallArt, ImportPlan.AbsatzZeitpunkt)
						periode = Tools.DateToPeriode(_man, datum, ImportPlan.IntervallArt)
						datum = Tools.PeriodeToDate(_man, periode, ImportPlan.IntervallArt, ImportPlan.AbsatzZeitpunkt)
					Catch ex As Exception
						Throw New OfficeLineException(String.Format("Der Spaltentitel '{0}' enthält kein gültiges Datum.", titel))
					End Try
				ElseIf DateTime.TryParse(titel, datum) Then
					' Titel ist ein tatsächliches Datum.
					datum = datum

					Try
						' Periode aus Datum berechnen und importieren
						periode = Tools.DateToPeriode(_man, datum, ImportPlan.IntervallArt)
						' Periode wieder in Datum umwandeln
						datum = Tools.PeriodeToDate(_man, periode, ImportPlan.IntervallArt, ImportPlan.AbsatzZeitpunkt)
					Catch ex As Exception
						Throw New OfficeLineException(String.Format("Der Spaltentitel '{0}' enthält kein gültiges Datum.", titel))
					End Try
				ElseIf titel.Length = 7 AndAlso Integer.TryParse(titel, perioden) AndAlso perioden > (Year(Today) - 1) * 1000 Then
					' Periode umwandeln und Datum importieren
					' Test, ob Datum gültig
					Try

						Dim result As Boolean = True	' erster Durchlauf immer gültig

						' Select Case True: the first period table whose conversion yields a valid
						' date supplies it, searching Perioden, then PeriodenPlanung, then
						' PeriodenGesamt.
						Select Case result
							Case Renlarex.Core.Tools.DateTimeHelper.IsValidDate(_man.PeriodenManager.Perioden.Periode2Date(perioden))
								datum = _man.PeriodenManager.Perioden.Periode2Date(perioden)
							Case Renlarex.Core.Tools.DateTimeHelper.IsValidDate(_man.PeriodenManager.PeriodenPlanung.Periode2Date(perioden))
								datum = _man.PeriodenManager.PeriodenPlanung.Periode2Date(perioden)
							Case Renlarex.Core.Tools.DateTimeHelper.IsValidDate(_man.PeriodenManager.PeriodenGesamt.Periode2Date(perioden))
								datum = _man.PeriodenManager.PeriodenGesamt.Periode2Date(perioden)
							Case Else
								Throw New OfficeLineException(String.Format("Periode '{0}' nicht vorhanden.", titel))
						End Select

						' Periode aus Datum berechnen und importieren
						periode = Tools.DateToPeriode(_man, datum, ImportPlan.IntervallArt)
						' Periode wieder in Datum umwandeln
						datum = Tools.PeriodeToDate(_man, periode, ImportPlan.IntervallArt, ImportPlan.AbsatzZeitpunkt)

					Catch ex As Exception
						Throw New OfficeLineException(String.Format("Der Spaltentitel '{0}' enthält kein gültiges Datum. {1}", titel, ex.Message))
					End Try
				ElseIf InStr(titel, "/", CompareMethod.Text) = 5 AndAlso Renlarex.Core.Tools.DateTimeHelper.IsValidDate(Tools.PeriodeToDate(_man, titel, ImportPlan.IntervallArt, ImportPlan.AbsatzZeitpunkt)) Then
					datum = Tools.PeriodeToDate(_man, titel, ImportPlan.IntervallArt, ImportPlan.AbsatzZeitpunkt)
					periode = Tools.DateToPeriode(_man, datum, ImportPlan.IntervallArt)
					datum = Tools.PeriodeToDate(_man, periode, ImportPlan.IntervallArt, ImportPlan.AbsatzZeitpunkt)
				Else
					' Fehlerauswertung.
					Throw New OfficeLineException(String.Format("Der Spaltentitel '{0}' enthält kein gültiges Datum.", titel))
				End If
#End Region
#End Region

				If Not Renlarex.Core.Tools.DateTimeHelper.IsValidDate(datum) Then Return False
				datumFound = datum
				Return True
			Catch ex As Exception
				' All failures, including an unassigned start column, come back as
				' OfficeLineException with the title-date resource message, so the False return
				' above occurs only for an invalid converted date.
				Throw New OfficeLineException(String.Format(My.Resources.Resources.errDatumAusSpaltentitel_X0, ex.Message))
			End Try
		End Function

		Private Function ImportPositionMenge(ByVal planPos As PlanPosition, ByVal artHelper As Integration.ArtikelHelperOL, ByVal rsUi As Data.IGenericRecordset) As Boolean
			Dim importSpalte As String = ""
			Dim menge As Decimal = 0
			Dim mengeBasis As Decimal = 0
			Dim mengeartImp As ArtikelMengenart = Me.Mengeart
			Dim mengeSet As Boolean = False
			Dim result As Boolean = False

			' Both values are still zero here. The base quantity column is read first, and the
			' entered quantity is derived from it in the current Mengeart.
			If menge = 0 AndAlso mengeBasis = 0 Then
				importSpalte = DataAccess.UIAbsatzDataProvider.UiAbsatzMappingGetImportSpalte(_man, "PlanPosition", "MengeBasis")
				If rsUi.Contains(importSpalte) AndAlso Not (rsUi.IsDBNull(importSpalte) OrElse Renlarex.Core.Tools.Info.IsNullOrEmpty(rsUi.GetValue(importSpalte))) Then
					mengeBasis = Renlarex.Core.Tools.ConversionHelper.ToDecimal(rsUi.GetValue(importSpalte))
					menge = artHelper.GetMenge(mengeBasis, mengeartImp)
					mengeSet = True
				ElseIf rsUi.Contains(importSpalte) Then
					' MengeBasis darf leer sein.
					mengeSet = True
				End If
			End If
			' Consulted only when the base quantity step left both values at zero. Example:
			' MengeBasis present but empty and Menge holding 5, so 5 is converted to base units
			' and stored.
			If menge = 0 AndAlso mengeBasis = 0 Then
				importSpalte = DataAccess.UIAbsatzDataProvider.UiAbsatzMappingGetImportSpalte(_man, "PlanPosition", "<Code>", "Menge")
				If rsUi.Contains(importSpalte) AndAlso Not (rsUi.IsDBNull(importSpalte) OrElse Renlarex.Core.Tools.Info.IsNullOrEmpty(rsUi.GetValue(importSpalte))) Then
					menge = Renlarex.Core.Tools.ConversionHelper.ToDecimal(rsUi.GetValue(importSpalte))
					mengeBasis = artHelper.GetMengeBasis(menge, mengeartImp)
					mengeSet = True
				ElseIf rsUi.Contains(importSpalte) Then
					' Menge darf leer sein.
					mengeSet = True
				End If
			End If
			' Only the base quantity is stored. A column that exists but is empty still counts as
			' set and stores 0; False means neither mapped column is in the row.
			If mengeSet Then
				planPos.MengeBasis0 = mengeBasis
			End If
			Return mengeSet
		End Function

		''' <summary>
		''' Alle Objekteigenschaften setzen.
		''' </summary>
		''' <param name="plan"></param>
		Private Function SetPlanProperties(ByVal plan As UIAbsatzPlan, ByVal rsUi As Data.IGenericRecordset) As Boolean
			Dim myErrors As New ApplicationStateInfo

			Try
				Log.DebugFormat("[{0}] {1}: {2}", LogName, "SetPlanProperties", "gestartet.")
				Dim impCode As String = "Plan"
				' Mapped plan columns are applied by the shared helper, which gets this importer
				' passed in; all messages are collected in a local list first.
				Dim importSpalten As String = DataAccess.UIAbsatzDataProvider.UiAbsatzMappingGetPlanImportSpalten(_man, "", impCode)
				If CShort(Renlarex.Core.Tools.Expression.Count(importSpalten, ",")) > 0 Then
					BasicAbsatzFunctions.SetObjectProperties(_man, rsUi, plan.Plan, impCode, importSpalten, myErrors, Me)
				End If
				If myErrors.Count > 0 Then
					Dim msg As String = UiBasicFunctions.FormatUiMessage(myErrors.GetDescriptionSummary, rsUi)
					' Errors are copied into both the importer's and the plan's Errors and yield
					' False; warnings are copied too but the result stays True.
					If myErrors.NumberOfErrors > 0 Then
						Log.ErrorFormat("[{0}] {1}: {2}", LogName, "SetPlanProperties", msg)
						Me.Errors.AppendError(25020, msg)
						plan.Errors.AppendError(25020, msg)
						Return False
					End If
					If myErrors.NumberOfWarnings > 0 Then
						Log.WarnFormat("[{0}] {1}: {2}", LogName, "SetPlanProperties", msg)
						Me.Errors.AppendWarning(25020, msg)
						plan.Errors.AppendWarning(25020, msg)
					End If
				End If
				Return True

			Catch ex As Exception
				Log.ErrorFormat("[{0}] {1}: {2}", LogName, "SetPlanProperties", ex.Message)
				ToolsErrors.LogError(ex, Me.Errors)
				Return False
			Finally
				Log.DebugFormat("[{0}] {1}: {2}", LogName, "SetPlanProperties", "beendet.")
			End Try
		End Function

		''' <summary>
		''' Alle Objekteigenschaften setzen.
		''' </summary>
		''' <param name="planPos"></param>
		Private Function SetPlanPositionProperties(ByVal planPos As PlanPosition, ByVal rsUi As Data.IGenericRecordset) As Boolean
			Dim myErrors As New ApplicationStateInfo

			Try
				Log.DebugFormat("[{0}] {1}: {2}", LogName, "SetPlanPositionProperties", "gestartet.")
				Dim impCode As String = "PlanPosition"
				' Same pattern as SetPlanProperties for positions, except that messages go only to
				' the importer's Errors, since a position has no error list of its own here.
				Dim importSpalten As String = DataAccess.UIAbsatzDataProvider.UiAbsatzMappingGetPlanpositionImportSpalten(_man, "", impCode)
				If CShort(Renlarex.Core.Tools.Expression.Count(importSpalten, ",")) > 0 Then
					BasicAbsatzFunctions.SetObjectProperties(_man, rsUi, planPos, impCode, importSpalten, myErrors, Me)
				End If
				If myErrors.Count > 0 Then
					Dim msg As String = UiBasicFunctions.FormatUiMessage(myErrors.GetDescriptionSummary, rsUi)
					If myErrors.NumberOfErrors > 0 Then
						Log.ErrorFormat("[{0}] {1}: {2}", LogName, "SetPlanPositionProperties", msg)
						Me.Errors.AppendError(25020, msg)
						Return False
					End If
					If myErrors.NumberOfWarnings > 0 Then
						Log.WarnFormat("[{0}] {1}: {2}", LogName, "SetPlanPositionProperties", msg)
						Me.Errors.AppendWarning(25020, msg)
					End If
				End If
				Return True

			Catch ex As Exception
				Log.Error(String.Format("[SetPlanPositionProperties] {0}: {1}", "Exception", ex.Message))
				ToolsErrors.LogError(ex, Me.Errors)
				Return False
			Finally
				Log.DebugFormat("[{0}] {1}: {2}", LogName, "SetPlanPositionProperties", "beendet.")
			End Try
		End Function


		''' <summary>
		''' Überschreibt Eigenschaften eines Plans.
		''' </summary>
		''' <param name="plan"></param>
		''' <param name="propName"></param>
		''' <param name="fieldName"></param>
		''' <param name="rsUi"></param>
		Friend Function SetPlanProperty(ByVal plan As Plan, ByVal propName As String, ByVal fieldName As String, ByVal rsUi As Data.IGenericRecordset) As Boolean
			' The checks run in this order, so a DB null value returns True before the target name
			' is checked at all.
			If String.IsNullOrEmpty(propName) Then
				Return False
			ElseIf String.IsNullOrEmpty(fieldName) Then
				Return False
			ElseIf rsUi.IsDBNull(fieldName) Then
				Return True
			End If

			Try
				' Only the target name "<Code>" is accepted; any other raises
				' NotSupportedException with the target name.
				If String.Equals(propName, "<Code>", StringComparison.InvariantCultureIgnoreCase) Then
				Else
					'###########################################
					' Mapping unbekannt
					'###########################################
					Throw New NotSupportedException(String.Format("Zielfeld '{0}'", propName))
				End If

				Select Case fieldName

					' Only these three source fields pass; any other raises
					' NotImplementedException with the resource message naming the field.
					Case "Kundengruppe", "Kundennummer", "Artikelgruppe"
					Case Else
						'###########################################
						' Zuweisung implementiert aber noch nicht möglich
						'###########################################
						Throw New NotImplementedException(String.Format(My.Resources.Resources.errNoMappingImplementedImportspalteX0, fieldName))
				End Select

				Return True

			Catch ex As Exception
				Throw
			Finally
			End Try
		End Function

		''' <summary>
		''' Überschreibt Eigenschaften einer Planposition.
		''' </summary>
		''' <param name="planPos"></param>
		''' <param name="propName"></param>
		''' <param name="fieldName"></param>
		''' <param name="rsUi"></param>
		Friend Function SetPlanPositionProperty(ByVal planPos As PlanPosition, ByVal propName As String, ByVal fieldName As String, ByVal rsUi As Data.IGenericRecordset) As Boolean
			' Same checks as SetPlanProperty: empty names give False and a DB null value gives
			' True before any name check.
			If String.IsNullOrEmpty(propName) Then
				Return False
			ElseIf String.IsNullOrEmpty(fieldName) Then
				Return False
			ElseIf rsUi.IsDBNull(fieldName) Then
				Return True
			End If

			Try
				If String.Equals(propName, "<Code>", StringComparison.InvariantCultureIgnoreCase) Then
				End If

				' Only the fields Menge and Datum are accepted here, whatever the target name; any
				' other raises NotImplementedException naming the field.
				Select Case fieldName

					Case "Menge"
					Case "Datum"
					Case Else

						Throw New NotImplementedException(String.Format(My.Resources.Resources.errNoMappingImplementedImportspalteX0, fieldName))
				End Select

				Return True

			Catch ex As Exception
				Throw
			Finally
			End Try
		End Function


#End Region

	End Class

End Namespace
