' Holds one text segment of the invoice: a text code and up to five text parts, following the
' colon-separated Text1:Text2:Text3:Text4:Text5 layout shown in the summary, plus an error number,
' an error text and user-defined fields. Values are stored as given; nothing here splits, joins or
' limits the length of the texts. Clear resets an instance for reuse, and vntUniversal raises an
' error for every function number.
Option Explicit On

''' <summary>
''' EDIFACT Rechnung Segment 130 - Textzusatz
''' """FTX""" ZUSATZINFORMATION
''' Code  Erklärung/Text
''' 
''' TXX +AAA+++Erklärung/Text1:Text2:Text3:Text4:Text5'
''' """AAA""" Bestellinformationen
''' Code  Erklärung/Text
'''  Bezug-  DE/Verwendung ED/Status M
''' </summary>
Public Class EDI_RG130
#Region " Member-Variablen "
	''' <summary>
	''' The code qualifying the texts, such as AAA in the summary; it is stored verbatim and not
	''' checked against known codes.
	''' </summary>
	Private _mTextCode As String = String.Empty       ' Text-Code/Funktion           
	''' <summary>
	''' Text1 to Text5 are independent slots; an unused slot stays String.Empty, not Nothing.
	''' </summary>
	Private _mText1 As String = String.Empty          'Text 1
	Private _mText2 As String = String.Empty          'Text 2
	Private _mText3 As String = String.Empty          'Text 3
	Private _mText4 As String = String.Empty          'Text 4
	Private _mText5 As String = String.Empty          'Text 5
	Private _mFehlernummer As Integer      ' Fehlernummer
	Private _mFehlertext As String = String.Empty      ' Fehlertext
	Private _mcolUserProperties As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection ' User Defined Properties

#End Region
	''' <summary>
	''' Resets the code, all five texts and the error fields, and gives the instance a new empty
	''' user-defined collection instead of emptying the old one.
	''' </summary>
	Public Sub Clear()

		_mTextCode = String.Empty
		_mText1 = String.Empty
		_mText2 = String.Empty
		_mText3 = String.Empty
		_mText4 = String.Empty
		_mText5 = String.Empty
		_mcolUserProperties = New Renlarex.OfficeLine.Engine.UserDefinedFieldCollection()
		_mFehlernummer = 0
		_mFehlertext = String.Empty
	End Sub

#Region " Datenfeldeigenschaften "

	Public Property TextCode() As String
		Get
			Return _mTextCode
		End Get
		Set(ByVal Value As String)
			_mTextCode = Value
		End Set
	End Property


	Public Property Text1() As String
		Get
			Return _mText1
		End Get
		Set(ByVal Value As String)
			_mText1 = Value
		End Set
	End Property


	Public Property Text2() As String
		Get
			Return _mText2
		End Get
		Set(ByVal Value As String)
			_mText2 = Value
		End Set
	End Property


	Public Property Text3() As String
		Get
			Return _mText3
		End Get
		Set(ByVal Value As String)
			_mText3 = Value
		End Set
	End Property


	Public Property Text4() As String
		Get
			Return _mText4
		End Get
		Set(ByVal Value As String)
			_mText4 = Value
		End Set
	End Property


	Public Property Text5() As String
		Get
			Return _mText5
		End Get
		Set(ByVal Value As String)
			_mText5 = Value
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
	''' Creates an empty collection on first read, so the getter never returns Nothing.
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
	''' Reading an unknown name gives DBNull.Value; writing to one does nothing.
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
	''' The empty Case Else handles nothing, so every function number raises error 5 with the number
	''' in the message.
	''' </summary>
	Public Function vntUniversal(ByVal vlngFunction As Integer, ByRef rvntParams() As Object) As Object
		Select Case vlngFunction
			Case Else

		End Select

		Err.Raise(5, "abaEDI2RIImport EDI_RG130 (vntUniversal)", _
		  "Nicht unterstützte Funktion " & LTrim(Str(vlngFunction)) & "!")

		Return Nothing
	End Function
End Class
