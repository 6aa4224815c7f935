' Holds the totals of one record as plain mutable values: a position count, three parallel rate
' slots of six figures each, overall totals, a currency code, an error number and text, and
' user-defined fields. Every property simply stores and returns its backing field, and none is
' computed from another. The overall totals are therefore not kept in step with the three slots by
' this class. Clear restores the empty state, and the default indexer reads or writes fields by
' name only when the collection already holds them.
Option Explicit On

Public Class EDI_RG400
	#Region "Private member variables"

		
	Private _mAnzahlPositionen   As Int32
	''' <summary>
	''' Figures for rate slot 1; slots 2 and 3 below repeat the same six values, and a slot is tied
	''' to a rate only through what the caller stores in its MwStSatz field.
	''' </summary>
	Private _mMwStSatz1   As Double
	Private _mWarenbetragMwStSatz1   As Double
	Private _mBetragZuAbschlaegeMwStSatz1   As Double
	Private _mSteuerpflichtigerBetragMwStSatz1   As Double
	Private _mMwStBetrag1   As Double
	Private _mGesamtverkaufswertMwStSatz1   As Double
	Private _mMwStSatz2   As Double
	Private _mWarenbetragMwStSatz2   As Double
	Private _mBetragZuAbschlaegeMwStSatz2   As Double
	Private _mSteuerpflichtigerBetragMwStSatz2   As Double
	Private _mMwStBetrag2   As Double
	Private _mGesamtverkaufswertMwStSatz2   As Double
	Private _mMwStSatz3   As Double
	Private _mWarenbetragMwStSatz3   As Double
	Private _mBetragZuAbschlaegeMwStSatz3   As Double
	Private _mSteuerpflichtigerBetragMwStSatz3   As Double
	Private _mMwStBetrag3   As Double
	Private _mGesamtverkaufswertMwStSatz3   As Double
	''' <summary>
	''' Overall figures, stored independently of the slot fields above: changing a slot value never
	''' updates these, so a caller wanting them to agree has to set both.
	''' </summary>
	Private _mGesamtverkaufswert   As Double
	Private _mgesamterMwStBetrag   As Double
	Private _mGesamtbetragderZuAbschlaege   As Double
	Private _mgesamtersteuerpflichtigerBetrag   As Double
	Private _mSkontofaehigerBetrag   As Double
	Private _mRechnungsendwert   As Double
	Private _mgesamterLeergutbetrag   As Double
	''' <summary>
	''' Starts as an empty string, so Waehrung reads as empty text rather than Nothing until
	''' assigned.
	''' </summary>
	Private _mWaehrung   As String			= System.String.Empty
	Private _mFehlernummer   As Int32
	Private _mFehlerText   As String				= System.String.Empty
	''' <summary>
	''' Stays Nothing until the first read through UserProperties or a call to Clear; both paths put
	''' a new empty collection here.
	''' </summary>
	Private _mcolUserProperties   As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
	#End Region ' Private member variables

	#Region "Con-/destructor"

		#End Region ' Con-/destructor

	#Region "Methods"

	''' <summary>
	''' Resets every number to 0, the currency and error text to empty and the error number to 0,
	''' matching a new instance. The field collection is replaced, not emptied, so a reference
	''' obtained earlier from UserProperties keeps its old entries but is detached from this object.
	''' </summary>
	Public Sub Clear()

		
	_mAnzahlPositionen = 0
	_mMwStSatz1 = 0
	_mWarenbetragMwStSatz1 = 0
	_mBetragZuAbschlaegeMwStSatz1 = 0
	_mSteuerpflichtigerBetragMwStSatz1 = 0
	_mMwStBetrag1 = 0
	_mGesamtverkaufswertMwStSatz1 = 0
	_mMwStSatz2 = 0
	_mWarenbetragMwStSatz2 = 0
	_mBetragZuAbschlaegeMwStSatz2 = 0
	_mSteuerpflichtigerBetragMwStSatz2 = 0
	_mMwStBetrag2 = 0
	_mGesamtverkaufswertMwStSatz2 = 0
	_mMwStSatz3 = 0
	_mWarenbetragMwStSatz3 = 0
	_mBetragZuAbschlaegeMwStSatz3 = 0
	_mSteuerpflichtigerBetragMwStSatz3 = 0
	_mMwStBetrag3 = 0
	_mGesamtverkaufswertMwStSatz3 = 0
	_mGesamtverkaufswert = 0
	_mgesamterMwStBetrag = 0
	_mGesamtbetragderZuAbschlaege = 0
	_mgesamtersteuerpflichtigerBetrag = 0
	_mSkontofaehigerBetrag = 0
	_mRechnungsendwert = 0
	_mgesamterLeergutbetrag = 0
	_mWaehrung = System.String.Empty
		_mcolUserProperties = New Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
		_mFehlernummer = 0
		_mFehlerText = System.String.Empty

	End Sub
	#End Region ' Methods

	#Region "Properties"

	Public Property AnzahlPositionen As Int32
		Get
			Return _mAnzahlPositionen
		End Get
		Set(Value As Int32)
			_mAnzahlPositionen = Value
		End Set
	End Property
	
	''' <summary>
	''' A slot whose rate is 0 cannot be told apart from a slot never filled, since 0 is also what
	''' construction and Clear leave.
	''' </summary>
	Public Property MwStSatz1 As Double
		Get
			Return _mMwStSatz1
		End Get
		Set(Value As Double)
			_mMwStSatz1 = Value
		End Set
	End Property
	
	Public Property WarenbetragMwStSatz1 As Double
		Get
			Return _mWarenbetragMwStSatz1
		End Get
		Set(Value As Double)
			_mWarenbetragMwStSatz1 = Value
		End Set
	End Property
	
	Public Property BetragZuAbschlaegeMwStSatz1 As Double
		Get
			Return _mBetragZuAbschlaegeMwStSatz1
		End Get
		Set(Value As Double)
			_mBetragZuAbschlaegeMwStSatz1 = Value
		End Set
	End Property
	
	Public Property SteuerpflichtigerBetragMwStSatz1 As Double
		Get
			Return _mSteuerpflichtigerBetragMwStSatz1
		End Get
		Set(Value As Double)
			_mSteuerpflichtigerBetragMwStSatz1 = Value
		End Set
	End Property
	
	Public Property MwStBetrag1 As Double
		Get
			Return _mMwStBetrag1
		End Get
		Set(Value As Double)
			_mMwStBetrag1 = Value
		End Set
	End Property
	
	Public Property GesamtverkaufswertMwStSatz1 As Double
		Get
			Return _mGesamtverkaufswertMwStSatz1
		End Get
		Set(Value As Double)
			_mGesamtverkaufswertMwStSatz1 = Value
		End Set
	End Property
	
	Public Property MwStSatz2 As Double
		Get
			Return _mMwStSatz2
		End Get
		Set(Value As Double)
			_mMwStSatz2 = Value
		End Set
	End Property
	
	Public Property WarenbetragMwStSatz2 As Double
		Get
			Return _mWarenbetragMwStSatz2
		End Get
		Set(Value As Double)
			_mWarenbetragMwStSatz2 = Value
		End Set
	End Property
	
	Public Property BetragZuAbschlaegeMwStSatz2 As Double
		Get
			Return _mBetragZuAbschlaegeMwStSatz2
		End Get
		Set(Value As Double)
			_mBetragZuAbschlaegeMwStSatz2 = Value
		End Set
	End Property
	
	Public Property SteuerpflichtigerBetragMwStSatz2 As Double
		Get
			Return _mSteuerpflichtigerBetragMwStSatz2
		End Get
		Set(Value As Double)
			_mSteuerpflichtigerBetragMwStSatz2 = Value
		End Set
	End Property
	
	Public Property MwStBetrag2 As Double
		Get
			Return _mMwStBetrag2
		End Get
		Set(Value As Double)
			_mMwStBetrag2 = Value
		End Set
	End Property
	
	Public Property GesamtverkaufswertMwStSatz2 As Double
		Get
			Return _mGesamtverkaufswertMwStSatz2
		End Get
		Set(Value As Double)
			_mGesamtverkaufswertMwStSatz2 = Value
		End Set
	End Property
	
	Public Property MwStSatz3 As Double
		Get
			Return _mMwStSatz3
		End Get
		Set(Value As Double)
			_mMwStSatz3 = Value
		End Set
	End Property
	
	Public Property WarenbetragMwStSatz3 As Double
		Get
			Return _mWarenbetragMwStSatz3
		End Get
		Set(Value As Double)
			_mWarenbetragMwStSatz3 = Value
		End Set
	End Property
	
	Public Property BetragZuAbschlaegeMwStSatz3 As Double
		Get
			Return _mBetragZuAbschlaegeMwStSatz3
		End Get
		Set(Value As Double)
			_mBetragZuAbschlaegeMwStSatz3 = Value
		End Set
	End Property
	
	Public Property SteuerpflichtigerBetragMwStSatz3 As Double
		Get
			Return _mSteuerpflichtigerBetragMwStSatz3
		End Get
		Set(Value As Double)
			_mSteuerpflichtigerBetragMwStSatz3 = Value
		End Set
	End Property
	
	Public Property MwStBetrag3 As Double
		Get
			Return _mMwStBetrag3
		End Get
		Set(Value As Double)
			_mMwStBetrag3 = Value
		End Set
	End Property
	
	Public Property GesamtverkaufswertMwStSatz3 As Double
		Get
			Return _mGesamtverkaufswertMwStSatz3
		End Get
		Set(Value As Double)
			_mGesamtverkaufswertMwStSatz3 = Value
		End Set
	End Property
	
	''' <summary>
	''' Set independently of GesamtverkaufswertMwStSatz1 to 3; e.g. setting those to 100, 50 and 0
	''' leaves this at whatever was last assigned, not 150.
	''' </summary>
	Public Property Gesamtverkaufswert As Double
		Get
			Return _mGesamtverkaufswert
		End Get
		Set(Value As Double)
			_mGesamtverkaufswert = Value
		End Set
	End Property
	
	Public Property gesamterMwStBetrag As Double
		Get
			Return _mgesamterMwStBetrag
		End Get
		Set(Value As Double)
			_mgesamterMwStBetrag = Value
		End Set
	End Property
	
	''' <summary>
	''' The property name is spelled with ä while its backing field uses ae; both name the same
	''' single value.
	''' </summary>
	Public Property GesamtbetragderZuAbschläge As Double
		Get
			Return _mGesamtbetragderZuAbschlaege
		End Get
		Set(Value As Double)
			_mGesamtbetragderZuAbschlaege = Value
		End Set
	End Property
	
	Public Property gesamtersteuerpflichtigerBetrag As Double
		Get
			Return _mgesamtersteuerpflichtigerBetrag
		End Get
		Set(Value As Double)
			_mgesamtersteuerpflichtigerBetrag = Value
		End Set
	End Property
	
	Public Property SkontofaehigerBetrag As Double
		Get
			Return _mSkontofaehigerBetrag
		End Get
		Set(Value As Double)
			_mSkontofaehigerBetrag = Value
		End Set
	End Property
	
	Public Property Rechnungsendwert As Double
		Get
			Return _mRechnungsendwert
		End Get
		Set(Value As Double)
			_mRechnungsendwert = Value
		End Set
	End Property
	
	Public Property gesamterLeergutbetrag As Double
		Get
			Return _mgesamterLeergutbetrag
		End Get
		Set(Value As Double)
			_mgesamterLeergutbetrag = Value
		End Set
	End Property
	
	''' <summary>
	''' Free text with no format or length check; an empty string means not set.
	''' </summary>
	Public Property Waehrung() As String
		Get
			Return _mWaehrung
		End Get
		Set(Value As String)
			_mWaehrung = Value
		End Set
	End Property
	
	''' <summary>
	''' Only stored here: within this class nothing but Clear writes the error number, resetting it
	''' to 0, and vntUniversal raises an error instead of recording one here.
	''' </summary>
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
			' A Nothing passed in does not stay visible, because the getter replaces it with an
			' empty collection on the next read.
			_mcolUserProperties = Nothing
			_mcolUserProperties = Value
		End Set
	End Property

	''' <summary>
	''' Default property, so record("Name") reads a user-defined field. Example: with an empty
	''' collection record("X") returns DBNull.Value and record("X") = 5 changes nothing, because
	''' both accessors first check Contains.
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

	''' <summary>
	''' Dispatch by function number with no implemented cases: every value, including 0 and negative
	''' numbers, falls into Case Else.
	''' </summary>
	Public Function vntUniversal(vlngFunction As Int32, ByRef rvntParams As Object()) As Object

		Select Case vlngFunction

		Case Else
			' Raises error 5 with this class named as the source; the number passes through Str
			' and LTrim, so 12 yields "Nicht unterstützte Funktion 12!" and -3 yields "Nicht
			' unterstützte Funktion -3!".
			Err.Raise(5, "xyzEDI2RIImport EDI_RG400 (vntUniversal)", "Nicht unterstützte Funktion " & LTrim(Str(vlngFunction)) & "!")

		End Select
		Return Nothing
	End Function
	#End Region ' Universal Method
End Class
