' Holds the header and totals of one record as plain mutable values: identifier strings, three
' rate slots of four figures each, overall amounts, a currency code, several dates kept as text,
' an error number and text, and user-defined fields. Each property stores and returns its backing
' field, so no figure is derived or validated and the overall amounts are never recomputed from
' the slots. Clear returns everything to empty. The default indexer reads and writes only
' user-defined fields already present in the collection.
Option Explicit On

Public Class EDI_RG990
	#Region "Private member variables"

		''' <summary>
		''' These identifier strings start as empty, so they read as empty text, not Nothing, unless
		''' a caller assigns Nothing.
		''' </summary>
		Private _mArtderRechnungsliste   As String			= System.String.Empty
	Private _mRechnungslistennummer   As String			= System.String.Empty
	Private _mRechnungslistendatum   As String			= System.String.Empty
	Private _mAbkommenNummer   As String			= System.String.Empty
	Private _mILNdesLieferanten   As String			= System.String.Empty
	Private _mILNdesRechnungslistenEmpfaengers   As String			= System.String.Empty
	Private _mILNdesZahlungsempfaengers   As String			= System.String.Empty
	Private _mILNdesZahlungsleistenden   As String			= System.String.Empty
	''' <summary>
	''' Rate slot 1 holds a rate and three amounts; slots 2 and 3 repeat the pattern, four values
	''' per slot rather than the six of EDI_RG400.
	''' </summary>
	Private _mMwStSatz1   As Double
	Private _mMwStpflichtigerBetragMwStSatz1   As Double
	Private _mMwStBetragMwStSatz1   As Double
	Private _mRechnungslistenendbetragMwStSatz1   As Double
	Private _mMwStSatz2   As Double
	Private _mMwStpflichtigerBetragMwStSatz2   As Double
	Private _mMwStBetragMwStSatz2   As Double
	Private _mRechnungslistenendbetragMwStSatz2   As Double
	Private _mMwStSatz3   As Double
	Private _mMwStpflichtigerBetragMwStSatz3   As Double
	Private _mMwStBetragMwStSatz3   As Double
	Private _mRechnungslistenendbetragMwStSatz3   As Double
	''' <summary>
	''' Overall amounts, independent of the slot fields: setting RechnungslistenendbetragMwStSatz1
	''' to 100 leaves Rechnungslistenendbetrag unchanged.
	''' </summary>
	Private _mgesamterZahlungsbetrag   As Double
	Private _mgesamterMwStBetrag   As Double
	Private _mgesamtersteuerpflichtigerBetrag   As Double
	Private _mRechnungslistenendbetrag   As Double
	Private _mWaehrung   As String			= System.String.Empty
	Private _mAPILieferant   As String			= System.String.Empty
	''' <summary>
	''' Dates here and in Rechnungslistendatum are plain strings: nothing parses or checks them, so
	''' any format the caller supplies comes back unchanged and an empty string stands for unset.
	''' </summary>
	Private _mFaelligkeitsdatum   As String			= System.String.Empty
	Private _mKonditionsdatum   As String			= System.String.Empty
	Private _mValutadatum   As String			= System.String.Empty
	Private _mFehlernummer   As Int32
	Private _mFehlerText   As String				= System.String.Empty
	''' <summary>
	''' Nothing until UserProperties is first read or Clear runs, either of which installs a new
	''' empty collection.
	''' </summary>
	Private _mcolUserProperties   As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
	#End Region ' Private member variables

	#Region "Con-/destructor"

		#End Region ' Con-/destructor

	#Region "Methods"

	''' <summary>
	''' Zeroes all amounts, empties every string including the dates and the currency, clears the
	''' error state and installs a new field collection. Fields present before the call are gone
	''' from this object, so later named reads return DBNull.Value until the new collection receives
	''' them.
	''' </summary>
	Public Sub Clear()

		_mArtderRechnungsliste = System.String.Empty
	_mRechnungslistennummer = System.String.Empty
	_mRechnungslistendatum = System.String.Empty
	_mAbkommenNummer = System.String.Empty
	_mILNdesLieferanten = System.String.Empty
	_mILNdesRechnungslistenEmpfaengers = System.String.Empty
	_mILNdesZahlungsempfaengers = System.String.Empty
	_mILNdesZahlungsleistenden = System.String.Empty
	_mMwStSatz1 = 0
	_mMwStpflichtigerBetragMwStSatz1 = 0
	_mMwStBetragMwStSatz1 = 0
	_mRechnungslistenendbetragMwStSatz1 = 0
	_mMwStSatz2 = 0
	_mMwStpflichtigerBetragMwStSatz2 = 0
	_mMwStBetragMwStSatz2 = 0
	_mRechnungslistenendbetragMwStSatz2 = 0
	_mMwStSatz3 = 0
	_mMwStpflichtigerBetragMwStSatz3 = 0
	_mMwStBetragMwStSatz3 = 0
	_mRechnungslistenendbetragMwStSatz3 = 0
	_mgesamterZahlungsbetrag = 0
	_mgesamterMwStBetrag = 0
	_mgesamtersteuerpflichtigerBetrag = 0
	_mRechnungslistenendbetrag = 0
	_mWaehrung = System.String.Empty
	_mAPILieferant = System.String.Empty
	_mFaelligkeitsdatum = System.String.Empty
	_mKonditionsdatum = System.String.Empty
	_mValutadatum = System.String.Empty
		' A new collection instead of Nothing, so UserProperties read straight after Clear returns
		' this instance without a lazy creation.
		_mcolUserProperties = New Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
		_mFehlernummer = 0
		_mFehlerText = System.String.Empty

	End Sub
	#End Region ' Methods

	#Region "Properties"

	Public Property ArtderRechnungsliste() As String
		Get
			Return _mArtderRechnungsliste
		End Get
		Set(Value As String)
			_mArtderRechnungsliste = Value
		End Set
	End Property
	
	Public Property Rechnungslistennummer() As String
		Get
			Return _mRechnungslistennummer
		End Get
		Set(Value As String)
			_mRechnungslistennummer = Value
		End Set
	End Property
	
	Public Property Rechnungslistendatum() As String
		Get
			Return _mRechnungslistendatum
		End Get
		Set(Value As String)
			_mRechnungslistendatum = Value
		End Set
	End Property
	
	Public Property AbkommenNummer() As String
		Get
			Return _mAbkommenNummer
		End Get
		Set(Value As String)
			_mAbkommenNummer = Value
		End Set
	End Property
	
	Public Property ILNdesLieferanten() As String
		Get
			Return _mILNdesLieferanten
		End Get
		Set(Value As String)
			_mILNdesLieferanten = Value
		End Set
	End Property
	
	Public Property ILNdesRechnungslistenEmpfaengers() As String
		Get
			Return _mILNdesRechnungslistenEmpfaengers
		End Get
		Set(Value As String)
			_mILNdesRechnungslistenEmpfaengers = Value
		End Set
	End Property
	
	Public Property ILNdesZahlungsempfaengers() As String
		Get
			Return _mILNdesZahlungsempfaengers
		End Get
		Set(Value As String)
			_mILNdesZahlungsempfaengers = Value
		End Set
	End Property
	
	Public Property ILNdesZahlungsleistenden() As String
		Get
			Return _mILNdesZahlungsleistenden
		End Get
		Set(Value As String)
			_mILNdesZahlungsleistenden = Value
		End Set
	End Property
	
	''' <summary>
	''' As in the other slots, a rate of 0 is the same value construction and Clear leave, so it
	''' also marks an unfilled slot.
	''' </summary>
	Public Property MwStSatz1 As Double
		Get
			Return _mMwStSatz1
		End Get
		Set(Value As Double)
			_mMwStSatz1 = Value
		End Set
	End Property
	
	Public Property MwStpflichtigerBetragMwStSatz1 As Double
		Get
			Return _mMwStpflichtigerBetragMwStSatz1
		End Get
		Set(Value As Double)
			_mMwStpflichtigerBetragMwStSatz1 = Value
		End Set
	End Property
	
	Public Property MwStBetragMwStSatz1 As Double
		Get
			Return _mMwStBetragMwStSatz1
		End Get
		Set(Value As Double)
			_mMwStBetragMwStSatz1 = Value
		End Set
	End Property
	
	Public Property RechnungslistenendbetragMwStSatz1 As Double
		Get
			Return _mRechnungslistenendbetragMwStSatz1
		End Get
		Set(Value As Double)
			_mRechnungslistenendbetragMwStSatz1 = Value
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
	
	Public Property MwStpflichtigerBetragMwStSatz2 As Double
		Get
			Return _mMwStpflichtigerBetragMwStSatz2
		End Get
		Set(Value As Double)
			_mMwStpflichtigerBetragMwStSatz2 = Value
		End Set
	End Property
	
	Public Property MwStBetragMwStSatz2 As Double
		Get
			Return _mMwStBetragMwStSatz2
		End Get
		Set(Value As Double)
			_mMwStBetragMwStSatz2 = Value
		End Set
	End Property
	
	Public Property RechnungslistenendbetragMwStSatz2 As Double
		Get
			Return _mRechnungslistenendbetragMwStSatz2
		End Get
		Set(Value As Double)
			_mRechnungslistenendbetragMwStSatz2 = Value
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
	
	Public Property MwStpflichtigerBetragMwStSatz3 As Double
		Get
			Return _mMwStpflichtigerBetragMwStSatz3
		End Get
		Set(Value As Double)
			_mMwStpflichtigerBetragMwStSatz3 = Value
		End Set
	End Property
	
	Public Property MwStBetragMwStSatz3 As Double
		Get
			Return _mMwStBetragMwStSatz3
		End Get
		Set(Value As Double)
			_mMwStBetragMwStSatz3 = Value
		End Set
	End Property
	
	Public Property RechnungslistenendbetragMwStSatz3 As Double
		Get
			Return _mRechnungslistenendbetragMwStSatz3
		End Get
		Set(Value As Double)
			_mRechnungslistenendbetragMwStSatz3 = Value
		End Set
	End Property
	
	''' <summary>
	''' Set independently of the per-slot amounts; nothing here checks that it matches them.
	''' </summary>
	Public Property gesamterZahlungsbetrag As Double
		Get
			Return _mgesamterZahlungsbetrag
		End Get
		Set(Value As Double)
			_mgesamterZahlungsbetrag = Value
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
	
	Public Property gesamtersteuerpflichtigerBetrag As Double
		Get
			Return _mgesamtersteuerpflichtigerBetrag
		End Get
		Set(Value As Double)
			_mgesamtersteuerpflichtigerBetrag = Value
		End Set
	End Property
	
	Public Property Rechnungslistenendbetrag As Double
		Get
			Return _mRechnungslistenendbetrag
		End Get
		Set(Value As Double)
			_mRechnungslistenendbetrag = Value
		End Set
	End Property
	
	''' <summary>
	''' Free text with no validation; empty until a caller assigns it.
	''' </summary>
	Public Property Waehrung() As String
		Get
			Return _mWaehrung
		End Get
		Set(Value As String)
			_mWaehrung = Value
		End Set
	End Property
	
	Public Property APILieferant() As String
		Get
			Return _mAPILieferant
		End Get
		Set(Value As String)
			_mAPILieferant = Value
		End Set
	End Property
	
	Public Property Faelligkeitsdatum() As String
		Get
			Return _mFaelligkeitsdatum
		End Get
		Set(Value As String)
			_mFaelligkeitsdatum = Value
		End Set
	End Property
	
	Public Property Konditionsdatum() As String
		Get
			Return _mKonditionsdatum
		End Get
		Set(Value As String)
			_mKonditionsdatum = Value
		End Set
	End Property
	
	Public Property Valutadatum() As String
		Get
			Return _mValutadatum
		End Get
		Set(Value As String)
			_mValutadatum = Value
		End Set
	End Property
	
	''' <summary>
	''' Only Clear writes this inside the class, resetting it to 0; vntUniversal raises an error and
	''' leaves it untouched.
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
			' If Value is Nothing, the getter builds a new empty collection on the next read, so
			' UserProperties still never returns Nothing.
			_mcolUserProperties = Nothing
			_mcolUserProperties = Value
		End Set
	End Property

	''' <summary>
	''' Default property: record("Name") reads or writes a user-defined field. Example: with no
	''' field "X", record("X") returns DBNull.Value and record("X") = "A" leaves the collection as
	''' it was.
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
			' Writes succeed only for names already in the collection; this accessor never adds a
			' field.
			If UserProperties.Contains(name) Then
				Dim colField   As Renlarex.OfficeLine.Engine.UserDefinedField = UserProperties(name)
				colField.Value = Value
			End If
		End Set
	End Property
	#End Region ' Properties

	#Region "Universal Method"

	''' <summary>
	''' Function-number dispatch with no handled cases, so every number reaches Case Else.
	''' </summary>
	Public Function vntUniversal(vlngFunction As Int32, ByRef rvntParams As Object()) As Object

		Select Case vlngFunction

		Case Else
			' Error 5 with this class named as the source; LTrim drops the space Str puts before a
			' non-negative number, so 4 gives "Nicht unterstützte Funktion 4!".
			Err.Raise(5, "xyzEDI2RIImport EDI_RG990 (vntUniversal)", "Nicht unterstützte Funktion " & LTrim(Str(vlngFunction)) & "!")

		End Select
		Return Nothing
	End Function
	#End Region ' Universal Method
End Class
