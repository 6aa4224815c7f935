' Holds the invoice-wide terms of segment 120: currency, VAT rate, payment target, value and due
' dates, delivery terms, discount date, days and rate, two marker strings, an error number, an
' error text and user-defined fields. Dates and the discount rate are kept as strings exactly as
' given, while the VAT rate is a Double and the day counts are Integers, so any parsing or
' conversion is left to the caller. Clear resets an instance for reuse, the default indexer
' reaches user-defined fields by name, and vntUniversal raises an error for every function number.
Option Explicit On

''' <summary>
''' EDIFACT Rechnung Segment 120
'''  Bezug-  DE/Verwendung ED/Status M
''' </summary>
Public Class EDI_RG120

#Region " Member-Variablen "
	Private _mWaehrung As String = String.Empty            ' Währung          
	''' <summary>
	''' The numeric fields have no initializer and start at 0, the same value Clear gives them.
	''' </summary>
	Private _mMwStSatz As Double       'Mehrwertsteuersatz      
	Private _mZahlungsziel As String = String.Empty     'Zahlungsziel
	''' <summary>
	''' Date values are kept as text; nothing here checks their format, so an unset date is
	''' String.Empty.
	''' </summary>
	Private _mValutadatum As String = String.Empty    'Valutadatum
	Private _mFaelligkeitsdatum As String = String.Empty 'Faelligkeitsdatum
	Private _mLieferbedingungen As String = String.Empty 'Lieferbedingungen
	''' <summary>
	''' Plain Integer day counts with no range check; negative values are stored as given.
	''' </summary>
	Private _mValutatage As Integer    'Valutatage
	Private _mSkontoDatum As String = String.Empty  'Skontodatum
	Private _mSkontoTage As Integer    'Skontotage
	Private _mKonditionssperre As String = String.Empty 'Konditionssperre
	Private _mKennzeichensteuerbefreit As String = String.Empty 'Kennzeichen steuerbefreit
	''' <summary>
	''' A string, unlike MwStSatz, so a value such as "2,5" is stored verbatim and is not turned
	''' into a number here.
	''' </summary>
	Private _mSkontosatz As String = String.Empty    'Skontosatz


	Private _mFehlernummer As Integer      ' Fehlernummer
	Private _mFehlertext As String = String.Empty      ' Fehlertext
	Private _mcolUserProperties As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection ' User Defined Properties

#End Region


	''' <summary>
	''' Strings go back to empty and numbers to 0, and a new empty user-defined collection replaces
	''' the old one, so an entry copied earlier keeps the collection it was given.
	''' </summary>
	Public Sub Clear()
		_mWaehrung = String.Empty
		_mMwStSatz = CDbl(0)
		_mZahlungsziel = String.Empty
		_mValutadatum = String.Empty
		_mFaelligkeitsdatum = String.Empty
		_mLieferbedingungen = String.Empty
		_mValutatage = 0
		_mSkontoDatum = String.Empty
		_mSkontoTage = 0
		_mKonditionssperre = String.Empty
		_mKennzeichensteuerbefreit = String.Empty
		_mSkontosatz = String.Empty
		_mcolUserProperties = New Renlarex.OfficeLine.Engine.UserDefinedFieldCollection()

		_mFehlernummer = 0
		_mFehlertext = String.Empty
	End Sub

#Region " Datenfeldeigenschaften "
	Public Property Waehrung() As String
		Get
			Return _mWaehrung
		End Get
		Set(ByVal Value As String)
			_mWaehrung = Value
		End Set
	End Property

	''' <summary>
	''' Stored as Double without rounding; fractional rates carry binary floating-point precision.
	''' </summary>
	Public Property MwStSatz() As Double
		Get
			Return _mMwStSatz
		End Get
		Set(ByVal Value As Double)
			_mMwStSatz = Value
		End Set
	End Property

	Public Property Zahlungsziel() As String
		Get
			Return _mZahlungsziel
		End Get
		Set(ByVal Value As String)
			_mZahlungsziel = Value
		End Set
	End Property

	Public Property Valutadatum() As String
		Get
			Return _mValutadatum
		End Get
		Set(ByVal Value As String)
			_mValutadatum = Value
		End Set
	End Property

	Public Property Faelligkeitsdatum() As String
		Get
			Return _mFaelligkeitsdatum
		End Get
		Set(ByVal Value As String)
			_mFaelligkeitsdatum = Value
		End Set
	End Property

	Public Property Lieferbedingungen() As String
		Get
			Return _mLieferbedingungen
		End Get
		Set(ByVal Value As String)
			_mLieferbedingungen = Value
		End Set
	End Property


	Public Property Valutatage() As Integer
		Get
			Return _mValutatage
		End Get
		Set(ByVal Value As Integer)
			_mValutatage = Value
		End Set
	End Property

	Public Property SkontoDatum() As String
		Get
			Return _mSkontoDatum
		End Get
		Set(ByVal Value As String)
			_mSkontoDatum = Value
		End Set
	End Property


	Public Property SkontoTage() As Integer
		Get
			Return _mSkontoTage
		End Get
		Set(ByVal Value As Integer)
			_mSkontoTage = Value
		End Set
	End Property


	Public Property Konditionssperre() As String
		Get
			Return _mKonditionssperre
		End Get
		Set(ByVal Value As String)
			_mKonditionssperre = Value
		End Set
	End Property

	Public Property Kennzeichensteuerbefreit() As String
		Get
			Return _mKennzeichensteuerbefreit
		End Get
		Set(ByVal Value As String)
			_mKennzeichensteuerbefreit = Value
		End Set
	End Property

	Public Property Skontosatz() As String
		Get
			Return _mSkontosatz
		End Get
		Set(ByVal Value As String)
			_mSkontosatz = Value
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
	''' The first read creates an empty collection, so callers never get Nothing; assigning Nothing
	''' simply leads to a fresh empty collection on the next read.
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
	''' Unknown names read as DBNull.Value, and writes to them are ignored because fields are never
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
	''' No function number is handled, so every call ends in Err.Raise with error 5; Str with LTrim
	''' puts a value such as 12 into the message as "12".
	''' </summary>
	Public Function vntUniversal(ByVal vlngFunction As Integer, ByRef rvntParams() As Object) As Object
		Select Case vlngFunction
			Case Else

		End Select

		Err.Raise(5, "abaEDI2RIImport EDI_RG120 (vntUniversal)", _
		  "Nicht unterstützte Funktion " & LTrim(Str(vlngFunction)) & "!")

		Return Nothing
	End Function

End Class
