' Holds one condition of segment 140: key, code, calculation level, percentage, amount,
' description, quantity with unit and kind, base amount, rate with its unit, VAT rate and
' condition type, plus an error number, an error text and user-defined fields. Every value is
' stored as given, and no method derives one value from another, for example the amount from base
' amount and percentage. Clear resets an instance for reuse, the default indexer reaches
' user-defined fields by name, and vntUniversal raises an error for every function number.
Option Explicit On

''' <summary>
''' EDIFACT Rechnung Segment 140
''' Konditionssegment
'''  Bezug-  DE/Verwendung ED/Status M
''' </summary>
Public Class EDI_RG140

#Region " Member-Variablen "
	Private _mKey As String = String.Empty                ' Schlüssel der Kondition
	Private _mCode As String = String.Empty               'Code
	''' <summary>
	''' Field and property keep the spelling Kalkulatiosstufe; renaming the property would also
	''' require changing EDI_RG140col.Add and every caller that sets it.
	''' </summary>
	Private _mKalkulatiosstufe As Integer          'Kalkulationsstufe
	Private _mProzentsatz As Double
	Private _mBetrag As Double
	Private _mBeschreibung As String = String.Empty       'Beschreibung
	Private _mMenge As Double
	Private _mMengeneinheit As String = String.Empty          'ME
	''' <summary>
	''' Starts at -1 instead of 0, and Clear restores -1, so fresh and cleared instances both report
	''' -1 while an explicitly assigned 0 stays distinguishable.
	''' </summary>
	Private _mMengenart As Short = -1
	Private _mBasisbetrag As Double
	''' <summary>
	''' Exposed through the property ediRate, not under the field's own name.
	''' </summary>
	Private _mRate As Double
	Private _mMengeneinheitRate As String = String.Empty
	Private _mMwStSatz As Double
	Private _mKonditionsart As String = String.Empty
	Private _mFehlernummer As Integer      ' Fehlernummer
	Private _mFehlertext As String = String.Empty      ' Fehlertext
	Private _mcolUserProperties As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection ' User Defined Properties

#End Region

	''' <summary>
	''' All Double and Integer fields go back to 0 and the strings to empty; only Mengenart differs.
	''' </summary>
	Public Sub Clear()
		_mKey = String.Empty
		_mCode = String.Empty
		_mKalkulatiosstufe = 0
		_mProzentsatz = CDbl(0)
		_mBetrag = CDbl(0)
		_mBeschreibung = String.Empty
		_mMenge = CDbl(0)
		_mMengeneinheit = String.Empty
		' Must match the initializer above; changing one without the other would make fresh and
		' cleared records disagree.
		_mMengenart = -1
		_mBasisbetrag = CDbl(0)
		_mRate = CDbl(0)
		_mMengeneinheitRate = String.Empty
		_mMwStSatz = CDbl(0)
		_mKonditionsart = String.Empty
		' A new empty collection replaces the old one, so an entry copied earlier by
		' EDI_RG140col.Add keeps its fields.
		_mcolUserProperties = New Renlarex.OfficeLine.Engine.UserDefinedFieldCollection()

		_mFehlernummer = 0
		_mFehlertext = String.Empty
	End Sub

#Region " Datenfeldeigenschaften "

	Public Property Key() As String
		Get
			Return _mKey
		End Get
		Set(ByVal Value As String)
			_mKey = Value
		End Set
	End Property

	Public Property Code() As String
		Get
			Return _mCode
		End Get
		Set(ByVal Value As String)
			_mCode = Value
		End Set
	End Property

	Public Property Kalkulatiosstufe() As Integer
		Get
			Return _mKalkulatiosstufe
		End Get
		Set(ByVal Value As Integer)
			_mKalkulatiosstufe = Value
		End Set
	End Property

	Public Property Prozentsatz() As Double
		Get
			Return _mProzentsatz
		End Get
		Set(ByVal Value As Double)
			_mProzentsatz = Value
		End Set
	End Property

	Public Property Betrag() As Double
		Get
			Return _mBetrag
		End Get
		Set(ByVal Value As Double)
			_mBetrag = Value
		End Set
	End Property

	Public Property Beschreibung() As String
		Get
			Return _mBeschreibung
		End Get
		Set(ByVal Value As String)
			_mBeschreibung = Value
		End Set
	End Property


	Public Property Menge() As Double
		Get
			Return _mMenge
		End Get
		Set(ByVal Value As Double)
			_mMenge = Value
		End Set
	End Property

	Public Property Mengeneinheit() As String
		Get
			Return _mMengeneinheit
		End Get
		Set(ByVal Value As String)
			_mMengeneinheit = Value
		End Set
	End Property


	''' <summary>
	''' Short, so only values from -32768 to 32767 can be assigned.
	''' </summary>
	Public Property Mengenart() As Short
		Get
			Return _mMengenart
		End Get
		Set(ByVal Value As Short)
			_mMengenart = Value
		End Set
	End Property

	Public Property Basisbetrag() As Double
		Get
			Return _mBasisbetrag
		End Get
		Set(ByVal Value As Double)
			_mBasisbetrag = Value
		End Set
	End Property


	Public Property ediRate() As Double
		Get
			Return _mRate
		End Get
		Set(ByVal Value As Double)
			_mRate = Value
		End Set
	End Property

	Public Property MengeneinheitRate() As String
		Get
			Return _mMengeneinheitRate
		End Get
		Set(ByVal Value As String)
			_mMengeneinheitRate = Value
		End Set
	End Property

	Public Property MwStSatz() As Double
		Get
			Return _mMwStSatz
		End Get
		Set(ByVal Value As Double)
			_mMwStSatz = Value
		End Set
	End Property

	Public Property Konditionsart() As String
		Get
			Return _mKonditionsart
		End Get
		Set(ByVal Value As String)
			_mKonditionsart = Value
		End Set
	End Property

	Public Property Fehlernummer() As Integer
		Get
			Return _mFehlernummer
		End Get
		Set(ByVal Value As Integer)
			_mFehlernummer = Value
		End Set
	End Property


	Public Property Fehlertext() As String
		Get
			Return _mFehlertext
		End Get
		Set(ByVal Value As String)
			_mFehlertext = Value
		End Set
	End Property

	''' <summary>
	''' Never returns Nothing; the first read creates an empty collection.
	''' </summary>
	Public Property UserProperties() As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
		Get
			If _mcolUserProperties Is Nothing Then
				_mcolUserProperties = New Renlarex.OfficeLine.Engine.UserDefinedFieldCollection()
			End If
			Return _mcolUserProperties
		End Get
		Set(ByVal Value As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection)
			_mcolUserProperties = Nothing
			_mcolUserProperties = Value
		End Set
	End Property

	''' <summary>
	''' Unknown names read as DBNull.Value, and writes to them are dropped, because fields are never
	''' added here.
	''' </summary>
	Default Public Property UserDefinedProperty(ByVal name As String) As Object
		Get
			Dim vntReturnValue As Object = System.DBNull.Value
			If Me.UserProperties.Contains(name) Then
				Dim objField As Renlarex.OfficeLine.Engine.UserDefinedField = Me.UserProperties(name)
				vntReturnValue = objField.Value
			End If
			Return vntReturnValue
		End Get
		Set(ByVal Value As Object)
			If Me.UserProperties.Contains(name) Then
				Dim objField As Renlarex.OfficeLine.Engine.UserDefinedField = Me.UserProperties(name)
				objField.Value = Value
			End If
		End Set
	End Property

#End Region

	''' <summary>
	''' No case is implemented, so every call raises error 5 naming this class and the function
	''' number.
	''' </summary>
	Public Function vntUniversal(ByVal vlngFunction As Integer, ByRef rvntParams() As Object) As Object
		Select Case vlngFunction
			Case Else

		End Select

		Err.Raise(5, "abaEDI2RIImport EDI_RG140 (vntUniversal)", _
		  "Nicht unterstützte Funktion " & LTrim(Str(vlngFunction)) & "!")

		Return Nothing
	End Function

End Class
