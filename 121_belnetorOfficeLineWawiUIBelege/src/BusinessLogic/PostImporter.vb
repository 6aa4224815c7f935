' Copies values from a UI import record onto a document and its positions, driven by a column
' mapping and an import definition. Initialize must run first: it stores the Mandant and the
' builder, loads the mapping, and resolves the import definition id from the MDE document's
' properties, falling back to an unloaded definition. ImportBelegProperties and
' ImportBelegPositionProperties each look up a UI record id, open that record and pass
' comma-separated column lists to BasicBelegeFunctions.SetObjectProperties, handing over the
' importer itself. Problems are gathered in a local list and then copied to Errors and to
' Beleg.Errors under code 25020.
Imports belnetor.OfficeLine.Wawi.MDE
Imports belnetor.OfficeLine.Wawi.UI.Basic
Imports belnetor.OfficeLine.Wawi.UI.Basic.BusinessLogic
Imports belnetor.OfficeLine.Wawi.UI.Basic.Helper
Imports belnetor.OfficeLine.Wawi.UI.Belege.DataAccess
Imports belnetor.OfficeLine.Wawi.UI.Belege.Helper
Imports TraceLog = belnetor.OfficeLine.Wawi.UI.Belege.Helper.TraceLog
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.Tools

Namespace BusinessLogic
	''' <summary>
	''' Importer for "post" fields ("nachgelagerte Felder")
	''' <remarks>
	''' Will be executed after pre- and main fields
	''' </remarks>
	''' </summary>
	Public Class PostImporter

#Region " Properties "

		''' <summary>
		''' Mandant
		''' </summary>
		Private _man As Mandant
		''' <summary>
		''' Id of the importdefinition used
		''' </summary>
		Private _importId As Integer
		''' <summary>
		''' Importdefinition used
		''' </summary>
		Private _importdefinition As Basic.BusinessLogic.UiImportDefinition
		''' <summary>
		''' Mapping from import spalte (UI) to properties (OfficeLine)
		''' </summary>
		Private _mapping As UiBelegeMapping
		''' <summary>
		''' Document builder to import to
		''' </summary>
		Private _mdeBuildAbf As MdeBuildAbfBelege
		''' <summary>
		''' Errors during import
		''' </summary>
		Private _errors As ApplicationStateInfo

#End Region

#Region " Accessors "

		''' <summary>
		''' Id of the importdefinition used
		''' </summary>
		Public ReadOnly Property ImportId() As Integer
			Get
				Return _importId
			End Get
		End Property

		''' <summary>
		''' Importdefinition used
		''' </summary>
		Public Property Importdefinition() As UiImportDefinition
			Get
				Return _importdefinition
			End Get
			Set(ByVal value As UiImportDefinition)
				_importdefinition = value
			End Set
		End Property
		''' <summary>
		''' Mapping from import spalte (UI) to properties (OfficeLine)
		''' </summary>
		Public ReadOnly Property Mapping() As UiBelegeMapping
			Get
				Return _mapping
			End Get
		End Property

		''' <summary>
		''' Document builder to import to
		''' </summary>
		Public ReadOnly Property MdeBuildAbf() As MdeBuildAbfBelege
			Get
				Return _mdeBuildAbf
			End Get
		End Property

		''' <summary>
		''' Beleg to import to
		''' </summary>
		Public ReadOnly Property Beleg() As Beleg
			Get
				' Reads through the builder, so using this before Initialize raises a
				' NullReferenceException.
				Return _mdeBuildAbf.Beleg
			End Get
		End Property

		''' <summary>
		''' MDE document to import from
		''' </summary>
		Public ReadOnly Property MdeBeleg() As MdeBeleg
			Get
				Return _mdeBuildAbf.MdeBeleg
			End Get
		End Property

		''' <summary>
		''' Errors during import
		''' </summary>
		Public Property Errors() As ApplicationStateInfo
			Get
				' Created on first read so callers never get Nothing; Initialize replaces it with
				' a fresh list.
				If _errors Is Nothing Then
					_errors = New ApplicationStateInfo
				End If
				Return _errors
			End Get
			Set(ByVal value As ApplicationStateInfo)
				_errors = value
			End Set
		End Property

#End Region

#Region " Import "

		''' <summary>
		''' Initialize importer
		''' </summary>
		Public Function Initialize(ByVal man As Mandant _
		 , ByVal buildAbf As MdeBuildAbfBelege _
		 ) As Boolean
			' Checked outside the Try so these exceptions reach the caller instead of being logged
			' and turned into False.
			If man Is Nothing Then Throw New ArgumentNullException("man")
			If buildAbf Is Nothing Then Throw New ArgumentNullException("buildAbf")
			' Receives the import definition name from ReadImportdefinitionName and is then passed
			' to Load.
			Dim bStep As String = String.Empty
			Try
				' _____________________________________________________

				' Use or create an errorstack
				_errors = New ApplicationStateInfo

				' set temp references
				_man = man
				' Must be set before the next lookup, because MdeBeleg reads through _mdeBuildAbf.
				_mdeBuildAbf = buildAbf

				' load mapping
				_mapping = UiBelegeMappingDataProvider.Load(_man)

				' load importdefinition
				If Not BasicBelegeFunctions.TryGetUiReference(MdeBeleg.Eigenschaften, _importId, 0) Then
					' When no UI reference is stored on the document, the id falls back to 0
					' before the definition name is read.
					_importId = 0
				End If
				' The loaded definition is kept only when both the name lookup and Load succeed.
				If BasicBelegeFunctions.ReadImportdefinitionName(_man, _importId, bStep) Then
					Dim iid As New Basic.BusinessLogic.UiImportDefinition
					iid.Initialize(_man, Basic.UIEnum.SECURITY_APPS.UIKassenbuch, Nothing)
					If iid.Load(bStep) Then
						_importdefinition = iid
					End If
				End If
				' Guarantees Importdefinition is set after a successful Initialize, since both
				' import methods read its SpaltenCollection.
				If _importdefinition Is Nothing Then
					_importdefinition = New Basic.BusinessLogic.UiImportDefinition
					_importdefinition.Initialize(_man, Basic.UIEnum.SECURITY_APPS.UIKassenbuch, Nothing)
				End If

				Return True
			Catch ex As Exception
				' Any failure is traced and added to Errors; fields assigned before the failure
				' keep their values.
				TraceLog.LogException(ex)
				ToolsErrors.LogError(ex, Errors)
				Return False
			End Try
		End Function


		''' <summary>
		''' Import all properties from pre to beleg
		''' </summary>
		Public Function ImportBelegProperties() As Boolean
			If Beleg Is Nothing Then
				Throw New OfficeLineException("Beleg ist nicht initialisiert")
			End If

			Dim rsUi As IGenericRecordset = Nothing
			' Nothing on an Integer gives 0, which the check below treats as no UI record.
			Dim uiId As Integer = Nothing
			Dim errorsUi As New ApplicationStateInfo
			Try
				' Get UI record
				If Not BasicBelegeFunctions.TryGetUiReference(MdeBeleg.Eigenschaften, _importId, uiId) Then
					' Beleg was not imported from UI, so there is nothing to import
					Return True
				End If
				' A reference of 0 or less means the document has no UI record, which counts as
				' success.
				If uiId > 0 Then
					rsUi = _man.MainDevice.GenericConnection.OpenRecordset(SqlUIBelege.UIRecordSelect(_man, _importId, uiId), True)
					' No matching row: the error goes to both the importer and the document, and
					' rsUi is set to Nothing so Finally does not release it again.
					If rsUi.BOF Or rsUi.EOF Then
						Errors.AppendError(25020, My.Resources.errUIRecordNotFound)
						Beleg.Errors.AppendError(25020, My.Resources.errUIRecordNotFound)
						ToolsErrors.DisposeRecordset(rsUi)
						rsUi = Nothing
						Return False
					End If
				Else
					Return True
				End If
				' - - - - - - - - - - - - - - - - - - - - - - - - - - - - 
				' Do import
				' - - - - - - - - - - - - - - - - - - - - - - - - - - - - 
				Dim spaltenBeleg As IList(Of UiBelegeMappingItem)
				' Holds the joined column names; for columns A and B the loop builds "A, B".
				Dim spaltenBelegNames As String
				Dim spaltenBelegUs As IList(Of UiImportDefinitionSpalte)
				Dim mappingItem As UiBelegeMappingItem
				Dim spalte As UiImportDefinitionSpalte

				' import trigger 1
				Dim transferData1 As Boolean = True
				' The first trigger list runs before any property is written; Cancel aborts with
				' False, while the Done branch is empty, so Done has no effect here.
				Dim garritix1 As New GarritixContextUiBelegeImportBeleg(Me, rsUi, True, Errors)
				_man.ExecuteGARRITIX(UiGarritixHelper.GetDefinitionListname(UiGarritixHelper.UiGarritixListId.BelegImport1), garritix1)
				If garritix1.Cancel Then
					Return False
				ElseIf garritix1.Done Then
				End If

				' get active/used spalten
				spaltenBeleg = _mapping.GetImportSpalten1("Beleg")
				' filter mapping by Importdefinitionspalte
				spaltenBeleg = spaltenBeleg.Where(Function(p) Importdefinition.SpaltenCollection.Contains(p.ImportSpalte)).ToList
				' persist
				If spaltenBeleg.Any Then
					' Only mapping items for "Beleg" whose ImportSpalte also appears in the import
					' definition are joined.
					spaltenBelegNames = ""
					For Each mappingItem In spaltenBeleg
						If spaltenBelegNames.Length > 0 Then
							spaltenBelegNames &= ", "
						End If
						spaltenBelegNames &= mappingItem.ImportSpalte
					Next
					' set properties
					BasicBelegeFunctions.SetObjectProperties(_man, rsUi, Beleg, "Beleg", spaltenBelegNames, errorsUi, Me)
				End If

				' get user-properties
				spaltenBelegUs = Importdefinition.SpaltenCollection.Where( _
				  Function(p As UiImportDefinitionSpalte) Len(p.Name) > Len("USER_") AndAlso _
				  String.Equals(Left(p.Name, Len("USER_")), "USER_", StringComparison.InvariantCultureIgnoreCase _
				  )).ToList
				' filter mapping by Beleg.userproperties
				spaltenBelegUs = spaltenBelegUs.Where(Function(p) Beleg.UserProperties.Contains(p.Name)).ToList
				' persist
				If spaltenBelegUs.Any Then
					' Only definition columns whose name is longer than USER_ and starts with it,
					' ignoring case, reach this loop, e.g. USER_Farbe but not USER_ itself, and
					' only if Beleg.UserProperties contains them.
					spaltenBelegNames = ""
					For Each spalte In spaltenBelegUs
						If spaltenBelegNames.Length > 0 Then
							spaltenBelegNames &= ", "
						End If
						spaltenBelegNames &= spalte.Name
					Next
					' set properties
					BasicBelegeFunctions.SetObjectProperties(_man, rsUi, Beleg, "Beleg", spaltenBelegNames, errorsUi, Me)
				End If

				' import trigger 2
				Dim transferData2 As Boolean = True
				' The second trigger list runs after all properties are written; Cancel again
				' returns False.
				Dim garritix2 As New GarritixContextUiBelegeImportBeleg(Me, rsUi, True, Errors)
				_man.ExecuteGARRITIX(UiGarritixHelper.GetDefinitionListname(UiGarritixHelper.UiGarritixListId.BelegImport2), garritix2)
				If garritix2.Cancel Then
					Return False
				ElseIf garritix2.Done Then
				End If

				' --------------------------------------------------
				' Clean up
				' --------------------------------------------------
				rsUi.Close()
				' Setting rsUi to Nothing after release keeps the Finally block from releasing it
				' twice.
				ToolsErrors.DisposeRecordset(rsUi)
				rsUi = Nothing

				' Protokolliere aufgetretene Warnungen und Fehler
				If errorsUi.Count > 0 Then
					' The summary is formatted with uiId; errors take precedence over warnings and
					' return False, while warnings are recorded but still return True.
					Dim descr As String = UiBasicFunctions.FormatUiMessage(errorsUi.GetDescriptionSummary, uiId)
					If errorsUi.NumberOfErrors > 0 Then
						Errors.AppendError(25020, descr)
						Beleg.Errors.AppendError(25020, descr)
						Return False
					ElseIf errorsUi.NumberOfWarnings > 0 Then
						Errors.AppendWarning(25020, descr)
						Beleg.Errors.AppendWarning(25020, descr)
					End If
				End If

				Return True
			Catch ex As Exception
				TraceLog.LogException(ex)
				ToolsErrors.LogError(ex, Errors)
				Return False
			Finally
				' Releases the recordset on the paths that leave it open, such as a trigger Cancel
				' or an exception.
				If rsUi IsNot Nothing Then
					ToolsErrors.DisposeRecordset(rsUi)
				End If
			End Try
		End Function

		''' <summary>
		''' Import all position properties from pre to pos
		''' </summary>
		Public Function ImportBelegPositionProperties(ByVal mdePos As MdeBelegPosition, ByVal pos As BelegPosition) As Boolean
			' Only pos is checked here; a Nothing mdePos fails inside the Try and is returned as
			' False.
			If pos Is Nothing Then
				Throw New ArgumentNullException("pos")
			End If
			Dim errorsUi As New ApplicationStateInfo
			Dim rsUi As IGenericRecordset = Nothing
			Dim uiId As Integer = Nothing
			Try
				' Get UI record
				If Not BasicBelegeFunctions.TryGetUiReference(mdePos.Eigenschaften, _importId, uiId) Then
					Return True
				End If
				If uiId > 0 Then
					rsUi = _man.MainDevice.GenericConnection.OpenRecordset(SqlUIBelege.UIRecordSelect(_man, _importId, uiId), True)
					' Unlike the document version, a missing record is reported only in Errors,
					' not in Beleg.Errors.
					If rsUi.BOF Or rsUi.EOF Then
						Errors.AppendError(25020, My.Resources.errUIRecordNotFound)
						ToolsErrors.DisposeRecordset(rsUi)
						rsUi = Nothing
						Return False
					End If
				Else
					Return True
				End If
				' - - - - - - - - - - - - - - - - - - - - - - - - - - - - 
				' Do import
				' - - - - - - - - - - - - - - - - - - - - - - - - - - - - 
				Dim spaltenBeleg As IList(Of UiBelegeMappingItem)

				Dim spaltenBelegNames As String
				Dim spaltenBelegUs As IList(Of UiImportDefinitionSpalte)


				' get active/used spalten
				spaltenBeleg = _mapping.GetImportSpalten1("BelegPosition")
				' filter mapping by Importdefinitionspalte
				spaltenBeleg = spaltenBeleg.Where(Function(p) Importdefinition.SpaltenCollection.Contains(p.ImportSpalte)).ToList
				' persist
				Const tabName As String = "BelegPosition"
				' Mapping items for "BelegPosition" are kept only when the import definition
				' contains their ImportSpalte; no trigger lists run for positions.
				If spaltenBeleg.Any Then
					spaltenBelegNames = ""
					For Each mappingItem As UiBelegeMappingItem In spaltenBeleg
						If spaltenBelegNames.Length > 0 Then
							spaltenBelegNames &= ", "
						End If
						spaltenBelegNames &= mappingItem.ImportSpalte
					Next
					' set properties
					BasicBelegeFunctions.SetObjectProperties(_man, rsUi, pos, tabName, spaltenBelegNames, errorsUi, Me)
				End If

				' get user-properties
				spaltenBelegUs = Importdefinition.SpaltenCollection.Where( _
				  Function(p As UiImportDefinitionSpalte) Len(p.Name) > Len("USER_") AndAlso _
				  String.Equals(Left(p.Name, Len("USER_")), "USER_", StringComparison.InvariantCultureIgnoreCase _
				  )).ToList
				' filter mapping by BelegPosition.userproperties
				spaltenBelegUs = spaltenBelegUs.Where(Function(p) pos.UserProperties.Contains(p.Name)).ToList
				' persist
				If spaltenBelegUs.Any Then
					' User columns must start with USER_ and exist in pos.UserProperties.
					spaltenBelegNames = ""
					For Each spalte As UiImportDefinitionSpalte In spaltenBelegUs
						If spaltenBelegNames.Length > 0 Then
							spaltenBelegNames &= ", "
						End If
						spaltenBelegNames &= spalte.Name
					Next
					' set properties
					BasicBelegeFunctions.SetObjectProperties(_man, rsUi, pos, tabName, spaltenBelegNames, errorsUi, Me)
				End If

				' --------------------------------------------------
				' Clean up
				' --------------------------------------------------
				rsUi.Close()
				ToolsErrors.DisposeRecordset(rsUi)
				rsUi = Nothing

				' Protokolliere aufgetretene Warnungen und Fehler
				If errorsUi.Count > 0 Then
					Dim descr As String = UiBasicFunctions.FormatUiMessage(errorsUi.GetDescriptionSummary, uiId)
					If errorsUi.NumberOfErrors > 0 Then
						Errors.AppendError(25020, descr)
						' The document's list gets the position number as a prefix, e.g. "Pos. 3:
						' …", while Errors gets the bare text.
						Beleg.Errors.AppendError(25020, String.Format("Pos. {0}: {1}", pos.Positionsnummer, descr))
						Return False
					ElseIf errorsUi.NumberOfWarnings > 0 Then
						Errors.AppendWarning(25020, descr)
						Beleg.Errors.AppendWarning(25020, String.Format("Pos. {0}: {1}", pos.Positionsnummer, descr))
					End If
				End If

				Return True
			Catch ex As Exception
				TraceLog.LogException(ex)
				ToolsErrors.LogError(ex, Errors)
				Return False
			Finally
				If rsUi IsNot Nothing Then
					ToolsErrors.DisposeRecordset(rsUi)
				End If
			End Try
		End Function

		''' <summary>
		''' Returns False for an empty property or field name and True for a DB null value without
		''' touching the Beleg; for "&lt;Code&gt;" the mapping item's Optionen selects the action,
		''' and only VorgangsMatchcode writes a value.
		''' </summary>
		Friend Function SetBelegProperty(ByVal propName As String, ByVal fieldName As String, ByVal rsUi As IGenericRecordset) As Boolean
			If String.IsNullOrEmpty(propName) Then
				Return False
			ElseIf String.IsNullOrEmpty(fieldName) Then
				Return False
			ElseIf rsUi.IsDBNull(fieldName) Then
				Return True
			End If

			Try
				If String.Equals(propName, "<Code>", StringComparison.InvariantCultureIgnoreCase) Then
					' Mapping fields to a property must not be blank
					Dim options As String = ""
					' A failed mapping lookup is swallowed, leaving options empty, which ends in
					' Case Else and throws.
					Try
						Dim mapping As UiBelegeMappingItem = DirectCast(_mapping.Item(fieldName), UiBelegeMappingItem)
						options = mapping.Optionen
					Catch ex As Exception
					End Try
					Select Case options

						Case "LieferEmpfaenger" ' OBSOLETE!
							Throw New NotImplementedException(String.Format(My.Resources.errNoMappingImplementedImportspalteX0, fieldName))

						Case "VorgangsMatchcode"	' Vorgangsmatchcode

							' The field value is converted to text and assigned to
							' HauptvorgangsMatchcode.
							Beleg.HauptvorgangsMatchcode = ConversionHelper.ToString(rsUi.GetValue(fieldName))
							Return True

						Case Else
							Throw New NotImplementedException(String.Format(My.Resources.errNoMappingImplementedImportspalteX0, fieldName))
					End Select

					' Andere prüfen
				Else
					' Every property name other than "<Code>" falls through to Case Else and
					' throws NotImplementedException.
					Select Case fieldName

						Case Else
							Throw New NotImplementedException(String.Format(My.Resources.errNoMappingImplementedImportspalteX0, fieldName))
					End Select

				End If
			Catch ex As Exception
				' Rethrows, so the exception reaches whoever called this method.
				Throw
			Finally
			End Try

		End Function

		''' <summary>
		''' Uses the same guards as SetBelegProperty, but every non-null value ends in
		''' NotImplementedException, whichever branch it takes.
		''' </summary>
		Friend Function SetBelegPositionProperty(ByVal pos As BelegPosition _
		 , ByVal propName As String, ByVal fieldName As String, ByVal rsUi As IGenericRecordset) As Boolean
			If String.IsNullOrEmpty(propName) Then
				Return False
			ElseIf String.IsNullOrEmpty(fieldName) Then
				Return False
			ElseIf rsUi.IsDBNull(fieldName) Then
				Return True
			End If

			Try
				If String.Equals(propName, "<Code>", StringComparison.InvariantCultureIgnoreCase) Then
					' Mapping fields to a property must not be blank
					Dim options As String = ""
					Try
						Dim mapping As UiBelegeMappingItem = DirectCast(_mapping.Item(fieldName), UiBelegeMappingItem)
						options = mapping.Optionen
					Catch ex As Exception
					End Try
					Select Case options
						Case Else
							Throw New NotImplementedException(String.Format(My.Resources.errNoMappingImplementedImportspalteX0, fieldName))
					End Select
				' Andere prüfen
				Else
					Select Case fieldName
						Case Else
							Throw New NotImplementedException(String.Format(My.Resources.errNoMappingImplementedImportspalteX0, fieldName))
					End Select
				End If
			Catch ex As Exception
				Throw
			Finally
			End Try
		End Function

#End Region

#Region " Dispose "

		' Methoden
		Public Sub Dispose()
			' Drops the Mandant and clears the mapping; the builder, import definition and errors
			' are kept.
			If _man IsNot Nothing Then
				_man = Nothing
			End If
			If _mapping IsNot Nothing Then
				_mapping.Clear()
				_mapping = Nothing
			End If
		End Sub

#End Region

	End Class
End Namespace
