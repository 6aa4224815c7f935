' Loads the MDE release-log settings (enabled flag, file name and storage location) on demand from
' the .config file that belongs to the assembly containing this code.
' MdeConfiguration.InitializeConfig creates an MdeConfigHelper, which opens that file through
' ConfigurationManager, and then copies three appSettings values into fields. Each release-log
' property calls InitializeConfig on its first read, and again after a failed load or after
' Dispose. If loading fails, the property throws an OfficeLineException that carries the error
' summary. Each class keeps its own error list, created lazily.
Imports System.ComponentModel

''' <summary>
''' <para>Kapselung aller die MDE betreffenden Einstellungen.</para>
''' </summary>
Public Class MdeConfiguration

#Region "Members"
	''' <summary>
	''' This field also serves as the "loaded" marker: the properties treat Nothing as not yet, or
	''' no longer, initialized.
	''' </summary>
	Private _mdeConfigHelper As MdeConfigHelper
	Private _errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo

	Private _freigabeProtokollAktiv As Boolean
	Private _freigabeProtokollDateiname As String
	Private _freigabeProtokollSpeicherort As String

	Private _timestampLocation As MdeEnum.MDE_TIMESTAMP_LOCATIONS = MdeEnum.MDE_TIMESTAMP_LOCATIONS.MDE_TIMESTAMP_LOCATION_FILE

#End Region

#Region "Methods"
	''' <summary>
	''' Returns False instead of throwing. On any failure the helper is disposed and reset to
	''' Nothing, so the next property read tries again. Each call replaces the error list with a new
	''' one, so errors from earlier attempts are lost.
	''' </summary>
	Public Function InitializeConfig() As Boolean
		Try
			' Sammelfehlerliste anlegen
			_errors = New Renlarex.OfficeLine.Shared.ApplicationStateInfo

			' Helferklasse instanzieren
			_mdeConfigHelper = New MdeConfigHelper

			' Konfiguration laden
			If Not _mdeConfigHelper.readConfig() Then
				' The helper's collected messages are wrapped in an exception and logged into this
				' class's error list, where callers can see them through Errors.
				belnetor.OfficeLine.Integration.Tools.LogError(New Exception(_mdeConfigHelper.Errors.GetDescriptionSummary), Errors)
				_mdeConfigHelper.Dispose()
				_mdeConfigHelper = Nothing

				Return False
			End If

			' Einstellungen auswerten: 
			_freigabeProtokollAktiv = Renlarex.Core.Tools.ConversionHelper.ToBoolean(
					_mdeConfigHelper.Config.AppSettings.Settings(
					My.Resources.appSetting_FreigabeProtokoll_Ein).Value)

			' If any of the three keys is missing from appSettings, Settings(...) yields Nothing
			' and .Value throws. That exception lands in the Catch and makes the whole load fail.
			_freigabeProtokollDateiname = Renlarex.Core.Tools.ConversionHelper.ToString(
					_mdeConfigHelper.Config.AppSettings.Settings(
					My.Resources.appSetting_FreigabeProtokoll_Dateiname).Value)

			_freigabeProtokollSpeicherort = Renlarex.Core.Tools.ConversionHelper.ToString(
					_mdeConfigHelper.Config.AppSettings.Settings(
					My.Resources.appSetting_FreigabeProtokoll_Speicherort).Value)

			Return True

		Catch ex As Exception
			belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
			If _mdeConfigHelper IsNot Nothing Then
				_mdeConfigHelper.Dispose()
				_mdeConfigHelper = Nothing
			End If
			Return False
		Finally

		End Try
	End Function

	''' <summary>
	''' Fehlerliste
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public ReadOnly Property Errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo
		Get
			' Created lazily so that Errors can be read before InitializeConfig runs or after
			' Dispose.
			If _errors Is Nothing Then _errors = New Renlarex.OfficeLine.Shared.ApplicationStateInfo
			Return _errors
		End Get
	End Property
#End Region

#Region "Properties"

	''' <summary>
	''' Initialwert für Zeitstempel aus Datei oder DB lesen
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public ReadOnly Property TimestampLocation As MdeEnum.MDE_TIMESTAMP_LOCATIONS
		Get
			Return _timestampLocation
		End Get
	End Property

	''' <summary>
	''' Wenn 'True' dann werden Freigabetransaktionen in Datei protokolliert
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	<Browsable(False)>
	<EditorBrowsable(EditorBrowsableState.Never)>
	Public ReadOnly Property FreigabeProtokollAktiv As Boolean
		Get
			' The same check appears in all three getters: load on first access, and turn a False
			' result into an exception containing the collected error text.
			If _mdeConfigHelper Is Nothing Then
				If Not InitializeConfig() Then
					Throw New Renlarex.OfficeLine.Shared.OfficeLineException(Errors.GetDescriptionSummary)
				End If
			End If
			Return _freigabeProtokollAktiv
		End Get
	End Property

	''' <summary>
	''' Dateiname für Freigabeprotokoll
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	<Browsable(False)>
	<EditorBrowsable(EditorBrowsableState.Never)>
	Public ReadOnly Property FreigabeProtokollDateiname As String
		Get
			If _mdeConfigHelper Is Nothing Then
				If Not InitializeConfig() Then
					Throw New Renlarex.OfficeLine.Shared.OfficeLineException(Errors.GetDescriptionSummary)
				End If
			End If
			Return _freigabeProtokollDateiname
		End Get
	End Property

	''' <summary>
	''' Speicherort für die Protokolldatei
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	<Browsable(False)>
	<EditorBrowsable(EditorBrowsableState.Never)>
	Public ReadOnly Property FreigabeProtokollSpeicherort As String
		Get
			If _mdeConfigHelper Is Nothing Then
				If Not InitializeConfig() Then
					Throw New Renlarex.OfficeLine.Shared.OfficeLineException(Errors.GetDescriptionSummary)
				End If
			End If
			Return _freigabeProtokollSpeicherort
		End Get
	End Property

#End Region

#Region "IDisposable Members"

	''' <summary>
	''' Clears and drops both the error list and the helper. A later property read then
	''' reinitializes, because the helper is Nothing again.
	''' </summary>
	Public Sub Dispose()
		' Fehlerliste freigeben
		If _errors IsNot Nothing Then
			_errors.Clear()
			_errors = Nothing
		End If

		' ConfigHelper freigeben
		If _mdeConfigHelper IsNot Nothing Then
			_mdeConfigHelper.Dispose()
			_mdeConfigHelper = Nothing
		End If
	End Sub

#End Region

End Class

''' <summary>
''' <para>Unterstützt beim lesen der Konfiguration.</para>
''' </summary>
Public Class MdeConfigHelper
#Region "Members"
	Private _errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo
	Private _config As System.Configuration.Configuration

#End Region

#Region "Methods"
	Public Function readConfig() As Boolean
		Try
			' This is the location of the assembly that contains this code, so the file read is
			' that assembly's own "<location>.config" and not necessarily the host process's
			' config.
			Dim location As String = System.Reflection.Assembly.GetExecutingAssembly().Location
			_config = System.Configuration.ConfigurationManager.OpenExeConfiguration(location)
			' OpenExeConfiguration returns an object even when no file exists. HasFile reports
			' whether the file is present, and error 25020 records the expected path.
			If Not _config.HasFile Then
				_config = Nothing
				Errors.AppendError(25020, String.Format("Konfigurationsdatei '{0}' nicht vorhanden.", String.Concat(location, ".config")))
				Return False
			End If

			Return True

		Catch ex As Exception
			' Exceptions from opening the file are recorded in this helper's error list instead of
			' propagating to the caller.
			belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
			Return False
		End Try
	End Function

	''' <summary>
	''' Nothing until readConfig succeeds, and reset to Nothing when the file is missing.
	''' </summary>
	Public ReadOnly Property Config As System.Configuration.Configuration
		Get
			Return _config
		End Get
	End Property

	''' <summary>
	''' Fehlerliste
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public ReadOnly Property Errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo
		Get
			If _errors Is Nothing Then _errors = New Renlarex.OfficeLine.Shared.ApplicationStateInfo
			Return _errors
		End Get
	End Property
#End Region

#Region "IDisposable Members"

	Public Sub Dispose()
		' Fehlerliste freigeben
		If _errors IsNot Nothing Then
			_errors.Clear()
			_errors = Nothing
		End If
	End Sub

#End Region

End Class
