' Holds one record of totals as plain mutable values: a quantity, gross and net amounts, a
' position count, an error number and text, and a collection of user-defined fields. No property
' computes or checks another, so each value is returned exactly as assigned until Clear resets
' everything. User-defined fields are read and written by name through the default indexer.
Option Explicit On

Public Class EDI_RG300
	#Region "Private member variables"

		Private _mGesamtmenge   As Double
	Private _mGesamtbetragBrutto   As Double
	Private _mGesamtbetragNetto   As Double
	Private _mAnzahlPositionen   As Int32

	Private _mFehlernummer   As Int32
	Private _mFehlerText   As String				= System.String.Empty
	Private _mcolUserProperties   As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
	#End Region ' Private member variables

	#Region "Con-/destructor"

		#End Region ' Con-/destructor

	#Region "Methods"

	''' <summary>
	''' Returns every value to its starting state and installs a new empty field collection, so
	''' entries added before the call can no longer be reached through this object.
	''' </summary>
	Public Sub Clear()

		_mGesamtmenge = 0
	_mGesamtbetragBrutto = 0
	_mGesamtbetragNetto = 0
	_mAnzahlPositionen = 0
		_mcolUserProperties = New Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
		_mFehlernummer = 0
		_mFehlerText = System.String.Empty

	End Sub
	#End Region ' Methods

	#Region "Properties"

	Public Property Gesamtmenge As Double
		Get
			Return _mGesamtmenge
		End Get
		Set(Value As Double)
			_mGesamtmenge = Value
		End Set
	End Property
	
	Public Property GesamtbetragBrutto As Double
		Get
			Return _mGesamtbetragBrutto
		End Get
		Set(Value As Double)
			_mGesamtbetragBrutto = Value
		End Set
	End Property
	
	Public Property GesamtbetragNetto As Double
		Get
			Return _mGesamtbetragNetto
		End Get
		Set(Value As Double)
			_mGesamtbetragNetto = Value
		End Set
	End Property
	
	Public Property AnzahlPositionen As Int32
		Get
			Return _mAnzahlPositionen
		End Get
		Set(Value As Int32)
			_mAnzahlPositionen = Value
		End Set
	End Property
	
	Public Property Fehlernummer() As Int32
		Get
			Return _mFehlernummer
		End Get
		Set(Value As Int32)
			_mFehlernummer = Value
		End Set
	End Property
	
	Public Property FehlerText() As String
		Get
			Return _mFehlerText
		End Get
		Set(Value As String)
			_mFehlerText = Value
		End Set
	End Property
	

	Public Property UserProperties() As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
		Get
			'Lazyload
			If _mcolUserProperties Is Nothing Then _mcolUserProperties = New Renlarex.OfficeLine.Engine.UserDefinedFieldCollection

			Return _mcolUserProperties
		End Get
		Set(Value As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection)
			' Assigning Nothing is tolerated: the next read of UserProperties creates a fresh
			' empty collection, so the getter never hands back Nothing.
			_mcolUserProperties = Nothing
			_mcolUserProperties = Value
		End Set
	End Property

	''' <summary>
	''' A name missing from the collection reads as DBNull.Value, and a write to it is silently
	''' dropped instead of creating a field.
	''' </summary>
	Default Public Property UserDefinedProperty(ByVal name As String) As Object
		Get
			Dim oValue   As Object = System.DBNull.Value
			If UserProperties.Contains(name) Then
				Dim colField   As Renlarex.OfficeLine.Engine.UserDefinedField = UserProperties(name)
				oValue = colField.Value
			End If

			Return oValue
		End Get
		Set(Value As Object)
			If UserProperties.Contains(name) Then
				Dim colField   As Renlarex.OfficeLine.Engine.UserDefinedField = UserProperties(name)
				colField.Value = Value
			End If
		End Set
	End Property
	#End Region ' Properties

	#Region "Universal Method"

	Public Function vntUniversal(vlngFunction As Int32, ByRef rvntParams As Object()) As Object

		Select Case vlngFunction

		Case Else
			' No function code is handled, so every call raises error 5; Str adds a leading space
			' before non-negative numbers and LTrim removes it, so code 7 gives "Nicht
			' unterstützte Funktion 7!".
			Err.Raise(5, "xyzEDI2RIImport EDI_RG300 (vntUniversal)", "Nicht unterstützte Funktion " & LTrim(Str(vlngFunction)) & "!")

		End Select
		Return Nothing
	End Function
	#End Region ' Universal Method
End Class
