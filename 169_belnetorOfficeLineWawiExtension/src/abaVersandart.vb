' Represents one shipping-method record of a Mandant: its Versandart key, the sending account
' (Versender) with a looked-up display name, a single or collective shipping mode, and
' user-defined fields registered under the abaVersandart class name. Initialize binds the Mandant
' and loads the user-defined fields. The sender name, and the user fields if not yet loaded, are
' fetched on demand through the Mandant. Save requires a non-empty Versandart and passes the
' object to the data provider.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Public Class abaVersandart
	Implements IDisposable

#Region "Fields"
	''' <summary>
	''' Fixed value exposed read-only through GruppenTyp.
	''' </summary>
	Private Const _gruppenTyp% = 40008
	Private _man As Mandant
	Private _versandart As String
	Private _versender As String ' ist Kto, wird in die DB aber Tlf geschrieben
	Private _versenderBezeichnung As String
	Private _versendungsart As Konstanten.Versandarten = Konstanten.Versandarten.Einzelversand
	Private _userProperties As UserDefinedFieldCollection
#End Region

#Region "Constructors"
	Public Sub New()

	End Sub
	''' <summary>
	''' Unlike the parameterless constructor, this one rejects a Nothing Mandant and loads the
	''' user-defined fields immediately.
	''' </summary>
	Public Sub New(man As Mandant)
		MyBase.New()
		Initialize(man)
	End Sub
#End Region

#Region "Properties"
	Public ReadOnly Property Mandant() As Renlarex.OfficeLine.Engine.Mandant
		Get
			Return _man
		End Get
	End Property

	Public Property Versandart() As String
		Set(versandart As String)
			_versandart = versandart
		End Set
		Get
			Return _versandart
		End Get
	End Property

	Public ReadOnly Property GruppenTyp As Integer
		Get
			Return _gruppenTyp
		End Get
	End Property


	Property Versender() As String
		Set(versender As String)
			' The name is reloaded only when the account actually changes; a non-empty account
			' needs a Mandant, because the lookup reads through it.
			If Not String.Equals(versender, _versender) Then
				_versender = versender
				_versenderBezeichnung = GetKtoBezeichnung()
			End If
		End Set
		Get
			Return _versender
		End Get
	End Property

	Property VersenderBezeichnung() As String
		Set(value As String)
			_versenderBezeichnung = value
		End Set
		Get
			' Lazily fills an empty name from the account lookup; with no account it returns an
			' empty string and leaves the cached field unchanged.
			If Info.IsNullOrEmpty(_versenderBezeichnung) Then
				If Info.IsNullOrEmpty(_versender) Then
					Return String.Empty
				Else
					_versenderBezeichnung = GetKtoBezeichnung()
				End If
			End If
			Return _versenderBezeichnung
		End Get
	End Property

	Property Versendungsart() As Konstanten.Versandarten
		Get
			Return _versendungsart
		End Get
		Set(value As Konstanten.Versandarten)
			_versendungsart = value
		End Set
	End Property


	Public ReadOnly Property UserProperties As UserDefinedFieldCollection
		Get
			' Loads the fields on first use when a Mandant is present; otherwise the property
			' returns Nothing.
			If _userProperties Is Nothing And _man IsNot Nothing Then
				_userProperties = _man.UserDefinedFieldManager.GetUserDefinedFields(Konstanten.Class_abaVersandart)
			End If
			Return _userProperties
		End Get
	End Property

	Default Public Property UserDefinedProperty(name As String) As Object
		Get
			' Any failure, such as an unknown field name or a missing field collection, is
			' swallowed; the getter then returns DBNull.Value and the setter does nothing.
			Try
				Dim userDefinedField = UserProperties(name)
				Return userDefinedField.Value
			Catch
			End Try
			Return DBNull.Value
		End Get
		Set(value As Object)
			Try
				Dim userDefinedField = UserProperties(name)
				userDefinedField.Value = value
			Catch
			End Try
		End Set
	End Property
#End Region

#Region "Methods"
	Public Sub Initialize(man As Mandant)
		If man Is Nothing Then
			Throw New ArgumentNullException("man")
		End If
		_man = man
		' Calling Initialize again replaces any previously loaded field collection along with its
		' values.
		_userProperties = _man.UserDefinedFieldManager.GetUserDefinedFields(Konstanten.Class_abaVersandart)
	End Sub

	Public Sub Clear()
		_versandart = ""
		_versender = ""
		_versenderBezeichnung = ""
		_versendungsart = Konstanten.Versandarten.Einzelversand
		For Each prop In UserProperties
			' Each field is reset on its own, so one field rejecting DBNull does not stop the
			' rest.
			Try : prop.Value = DBNull.Value : Catch : End Try
		Next
	End Sub

	Public Function Save() As Boolean
		' An empty or missing key is refused before anything is written.
		If Info.IsNullOrEmpty(_versandart) Then
			Throw New OfficeLineException("Versandart ist leer.")
		End If
		VersandartenDataProvider.SaveVersandart(_man, Me)
		Return True
	End Function

	Private Function GetKtoBezeichnung() As String

		If Info.IsNullOrEmpty(_versender) Then
			Return String.Empty
		End If

		' The account is passed through SqlStrings.ToSqlString before it goes into the filter;
		' only rows of this Mandant with KtoArt 'K' match.
		Dim where = String.Format("Mandant = {0} AND Kto = {1} AND KtoArt='K'",
					Me.Mandant.Id,
					SqlStrings.ToSqlString(_versender))

		' Returns the Matchcode column of the matching account row, with an empty string given as
		' the fallback value.
		Return CType(Me.Mandant.MainDevice, GenericDevice).GenericConnection.Lookup.GetString("Matchcode", "ELBELORKontokorrent", where, "")
	End Function
#End Region

#Region "IDisposable Support"
	Private disposedValue As Boolean

	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not Me.disposedValue Then
			' Disposal only drops the Mandant reference; the user-defined field collection is
			' kept.
			If disposing Then
				Me._man = Nothing
			End If
		End If
		Me.disposedValue = True
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		' Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(disposing As Boolean) Bereinigungscode ein.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region

End Class
