' Holds one segment 115 record of the invoice import as string properties for codes, names, street
' lines, postcode, town, country, tax numbers, contact and account data, plus an error number, an
' error text and a collection of user-defined fields. The properties only store and return what
' they are given; nothing here validates, trims or converts a value. Clear puts every field back
' to its starting state so one instance can be filled again for the next segment. The default
' indexer reads and writes user-defined fields by name through the lazily created UserProperties
' collection, and vntUniversal raises an error for any function number.
Option Explicit On

''' <summary>
''' EDIFACT Rechnung Segment 115
''' </summary>
Public Class EDI_RG115

#Region " Member-Variablen "
	''' <summary>
	''' Every string field starts as String.Empty rather than Nothing, so readers can compare or
	''' concatenate without a null check, unless a caller later assigns Nothing through a setter.
	''' </summary>
	Private _mADR_CODE As String = String.Empty     'ADR-Code
	Private _mILN As String = String.Empty          'InternationLocationNo
	Private _mNAME1 As String = String.Empty        'Name1
	Private _mNAME2 As String = String.Empty        'Name2
	Private _mNAME3 As String = String.Empty        'Name3
	Private _mStrasse1 As String = String.Empty     'Straße 1
	Private _mStrasse2 As String = String.Empty     'Straße 2
	Private _mStrasse3 As String = String.Empty     'Straße 3
	Private _mPostleitzahl As String = String.Empty '    Postleitzahl
	Private _mORT As String = String.Empty          'Ort
	Private _mLAND As String = String.Empty         'Land
	Private _mUmsatzsteuerID As String = String.Empty 'Umsatzsteuer-ID
	Private _mSteuernummer As String = String.Empty   'Steuer-Nummer
	Private _minterneID As String = String.Empty    ' interneID (Bezeichnung)
	Private _mexterneID As String = String.Empty    ' externeID (Bezeichnung)
	Private _mABTEILUNG As String = String.Empty    ' Abteilung
	Private _mBEARBEITER As String = String.Empty   ' Bearbeiter
	Private _mVerbindungsCode As String = String.Empty   ' Verbindung Code
	Private _mVerbindung As String = String.Empty   ' Verbindung
	Private _mKontonummer As String = String.Empty   ' Kontonummer
	Private _mELBELORKonto As String = String.Empty       ' ELBELOR-Konto

	''' <summary>
	''' Starts at 0, and Clear sets it back to 0; inside this class only its setter and Clear change
	''' it.
	''' </summary>
	Private _mFehlernummer As Integer    ' Fehlernummer
	Private _mFehlerText As String = String.Empty      ' Fehlertext
	''' <summary>
	''' Stays Nothing after construction until the UserProperties getter or Clear creates it, which
	''' is why the indexer goes through UserProperties and never reads this field directly.
	''' </summary>
	Private _mcolUserProperties As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection ' User Defined Properties

#End Region

	''' <summary>
	''' Resets every field to its initial value so the instance can be reused. The user-defined
	''' collection is replaced by a new empty one rather than emptied, so an earlier holder of the
	''' old collection, such as an entry stored by EDI_RG115col.Add, keeps its fields.
	''' </summary>
	Public Sub Clear()
		_mADR_CODE = String.Empty
		_mILN = String.Empty
		_mNAME1 = String.Empty
		_mNAME2 = String.Empty
		_mNAME3 = String.Empty
		_mStrasse1 = String.Empty
		_mStrasse2 = String.Empty
		_mStrasse3 = String.Empty
		_mPostleitzahl = String.Empty
		_mORT = String.Empty
		_mLAND = String.Empty
		_mUmsatzsteuerID = String.Empty
		_mSteuernummer = String.Empty
		_minterneID = String.Empty
		_mexterneID = String.Empty
		_mABTEILUNG = String.Empty
		_mBEARBEITER = String.Empty
		_mVerbindungsCode = String.Empty
		_mVerbindung = String.Empty
		_mKontonummer = String.Empty
		' A freshly constructed instance has Nothing here while a cleared one already owns an
		' empty collection; through UserProperties both look the same.
		_mcolUserProperties = New Renlarex.OfficeLine.Engine.UserDefinedFieldCollection()
		_mELBELORKonto = String.Empty
		_mFehlernummer = 0
		_mFehlerText = String.Empty
	End Sub

#Region " Datenfeldeigenschaften "
	Public Property ADR_CODE() As String
		Get
			Return _mADR_CODE
		End Get
		Set(ByVal Value As String)
			_mADR_CODE = Value
		End Set
	End Property

	Public Property ILN() As String
		Get
			Return _mILN
		End Get
		Set(ByVal Value As String)
			_mILN = Value
		End Set
	End Property

	Public Property NAME1() As String
		Get
			Return _mNAME1
		End Get
		Set(ByVal Value As String)
			_mNAME1 = Value
		End Set
	End Property

	Public Property NAME2() As String
		Get
			Return _mNAME2
		End Get
		Set(ByVal Value As String)
			_mNAME2 = Value
		End Set

	End Property

	Public Property NAME3() As String
		Get
			Return _mNAME3
		End Get
		Set(ByVal Value As String)
			_mNAME3 = Value
		End Set
	End Property

	Public Property Strasse1() As String
		Get
			Return _mStrasse1
		End Get
		Set(ByVal Value As String)
			_mStrasse1 = Value
		End Set

	End Property

	Public Property Strasse2() As String
		Get
			Return _mStrasse2
		End Get
		Set(ByVal Value As String)
			_mStrasse2 = Value
		End Set

	End Property

	Public Property Strasse3() As String
		Get
			Return _mStrasse3
		End Get
		Set(ByVal Value As String)
			_mStrasse3 = Value
		End Set
	End Property

	Public Property Postleitzahl() As String
		Get
			Return _mPostleitzahl
		End Get
		Set(ByVal Value As String)
			_mPostleitzahl = Value
		End Set
	End Property


	Public Property ORT() As String
		Get
			Return _mORT
		End Get
		Set(ByVal Value As String)
			_mORT = Value
		End Set
	End Property

	Public Property LAND() As String
		Get
			Return _mLAND
		End Get
		Set(ByVal Value As String)
			_mLAND = Value
		End Set
	End Property


	Public Property UmsatzsteuerID() As String
		Get
			Return _mUmsatzsteuerID
		End Get
		Set(ByVal Value As String)
			_mUmsatzsteuerID = Value
		End Set
	End Property


	Public Property Steuernummer() As String
		Get
			Return _mSteuernummer
		End Get
		Set(ByVal Value As String)
			_mSteuernummer = Value
		End Set
	End Property


	Public Property interneID() As String
		Get
			Return _minterneID
		End Get
		Set(ByVal Value As String)
			_minterneID = Value
		End Set
	End Property


	Public Property externeID() As String
		Get
			Return _mexterneID
		End Get
		Set(ByVal Value As String)
			_mexterneID = Value
		End Set
	End Property

	Public Property ABTEILUNG() As String
		Get
			Return _mABTEILUNG
		End Get
		Set(ByVal Value As String)
			_mABTEILUNG = Value
		End Set
	End Property

	Public Property BEARBEITER() As String
		Get
			Return _mBEARBEITER
		End Get
		Set(ByVal Value As String)
			_mBEARBEITER = Value
		End Set
	End Property

	Public Property VerbindungsCode() As String
		Get
			Return _mVerbindungsCode
		End Get
		Set(ByVal Value As String)
			_mVerbindungsCode = Value
		End Set
	End Property

	Public Property Verbindung() As String
		Get
			Return _mVerbindung
		End Get
		Set(ByVal Value As String)
			_mVerbindung = Value
		End Set
	End Property

	Public Property Kontonummer() As String
		Get
			Return _mKontonummer
		End Get
		Set(ByVal Value As String)
			_mKontonummer = Value
		End Set
	End Property

	Public Property ELBELORKonto() As String
		Get
			Return _mELBELORKonto
		End Get
		Set(ByVal Value As String)
			_mELBELORKonto = Value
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


	Public Property FehlerText() As String
		Get
			Return _mFehlerText
		End Get
		Set(ByVal Value As String)
			_mFehlerText = Value
		End Set
	End Property


	''' <summary>
	''' Never returns Nothing: the first read creates an empty collection. Assigning Nothing is
	''' accepted, and the next read then creates a fresh empty collection; any other assigned
	''' collection is stored as given.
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
	''' Default indexer, so record("name") reaches a user-defined field directly. Reading an unknown
	''' name returns DBNull.Value instead of failing, so callers must test for DBNull. Writing to an
	''' unknown name is silently dropped: fields are never added here and must already exist in
	''' UserProperties.
	''' </summary>
	Default Public Property UserDefinedProperty(ByVal name As String) As Object
		Get
			Dim vntReturnValue As Object = System.DBNull.Value
			' Contains is tested first, so the collection's indexer is only asked for names it
			' holds.
			If Me.UserProperties.Contains(name) Then
				Dim objField As Renlarex.OfficeLine.Engine.UserDefinedField = Me.UserProperties(name)
				vntReturnValue = objField.Value
			End If
			Return vntReturnValue
		End Get
		Set(ByVal Value As Object)
			' Same guard as the getter; this is where writes to unknown names fall through without
			' effect.
			If Me.UserProperties.Contains(name) Then
				Dim objField As Renlarex.OfficeLine.Engine.UserDefinedField = Me.UserProperties(name)
				objField.Value = Value
			End If
		End Set
	End Property

#End Region

	''' <summary>
	''' Takes a function number and a parameter array but handles no number: the Select Case has
	''' only an empty Case Else, so control always reaches Err.Raise.
	''' </summary>
	Public Function vntUniversal(ByVal vlngFunction As Integer, ByRef rvntParams() As Object) As Object
		Select Case vlngFunction
			Case Else

		End Select

		' Raises error 5 with this class as source. Str puts a leading space before a non-negative
		' number and LTrim removes it, so function 7 produces "Nicht unterstützte Funktion 7!" and
		' -3 produces "Nicht unterstützte Funktion -3!".
		Err.Raise(5, "abaEDI2RIImport EDI_RG115 (vntUniversal)", _
		  "Nicht unterstützte Funktion " & LTrim(Str(vlngFunction)) & "!")

		Return Nothing
	End Function
End Class
