' Exposes the working state of clsMain as public properties. The state covers price data with
' separate VK and ENDV sets, indexed tax and amount stores, EDI and BE error counters, the current
' Beleg engine objects, partner and supplier numbers, condition values and employee contact
' strings. Nearly every getter returns its field as is and every setter stores what it is given,
' with no validation. The exceptions are the indexed amount setters, which convert Double to
' Decimal with CDec, and ReliSteuercode, which narrows on read. No property updates another, so
' totals, flags, counters and related fields stay consistent only if the calling code writes them
' together.
Option Explicit On

Imports System.Math
Imports Renlarex.OfficeLine.Engine.mod_startup
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Shared.eigenePosition
Imports Renlarex.OfficeLine.Shared.mod_BelegerfassungEinstellungen
Imports Renlarex.OfficeLine.Wawi.BelegEngine

Partial Public Class clsMain

  'Zuordnung Belege

  ' Neu NR: 3341

#Region "Getter/Setter"
  ''' <summary>
  ''' The PR-prefixed properties form a flat record of values. Each one only stores or returns its
  ''' own field, so filling them in as a consistent set is left to the caller.
  ''' </summary>
  Public Property PRVerkaufsmengeneinheit() As String
    Get
      Return _PRVerkaufsmengeneinheit
    End Get
    Set(ByVal Value As String)
      _PRVerkaufsmengeneinheit = Value
    End Set
  End Property

  ''' <summary>
  ''' Short range applies here. A value from an Integer source above 32767 throws OverflowException
  ''' when converted with CShort, so 40000 fails while 2 passes.
  ''' </summary>
  Public Property PRMengenart() As Short
    Get
      Return _PRMengenart
    End Get
    Set(ByVal Value As Short)
      _PRMengenart = Value
    End Set
  End Property

  ''' <summary>
  ''' This property is Short, while the matching ENDV property nPRNachkommastellenENDV is Integer.
  ''' Copying from the ENDV one into this one narrows and can overflow; copying the other way
  ''' cannot.
  ''' </summary>
  Public Property PRDezimalstellenVK() As Short
    Get
      Return _PRDezimalstellenVK
    End Get
    Set(ByVal Value As Short)
      _PRDezimalstellenVK = Value
    End Set
  End Property

  Public Property PRArtikelgruppenBezeichnung() As String
    Get
      Return _PRArtikelgruppenBezeichnung
    End Get
    Set(ByVal Value As String)
      _PRArtikelgruppenBezeichnung = Value
    End Set
  End Property

  ''' <summary>
  ''' This is Decimal, not Double, so an amount like 0.1 set here reads back exactly. The indexed
  ''' Reli and RG amounts further down pass through Double and do not share that guarantee.
  ''' </summary>
  Public Property cPREinzelpreisVK() As Decimal
    Get
      Return _cPREinzelpreisVK
    End Get
    Set(ByVal Value As Decimal)
      _cPREinzelpreisVK = Value
    End Set
  End Property

  ''' <summary>
  ''' Int32 is a value type, so assigning Nothing stores 0. A list ID of 0 therefore cannot be told
  ''' apart from an unassigned one by this property alone; the same holds for iPRListeIDENDV.
  ''' </summary>
  Public Property iPRListeIDVK() As Int32
    Get
      Return _iPRListeIDVK
    End Get
    Set(ByVal Value As Int32)
      _iPRListeIDVK = Value
    End Set
  End Property

  ''' <summary>
  ''' This property reads and writes _sPRWkzVK even though its name does not follow the field.
  ''' Searches for the field name miss uses through PRCurrencyCodeSales.
  ''' </summary>
  Public Property PRCurrencyCodeSales() As String
    Get
      Return _sPRWkzVK
    End Get
    Set(ByVal Value As String)
      _sPRWkzVK = Value
    End Set
  End Property

  ''' <summary>
  ''' Date is a value type, so assigning Nothing stores Date.MinValue (1 January 0001) rather than
  ''' an empty value. Callers testing for "no date" must compare against that.
  ''' </summary>
  Public Property dPreislisteVonVK() As Date
    Get
      Return _dPreislisteVonVK
    End Get
    Set(ByVal Value As Date)
      _dPreislisteVonVK = Value
    End Set
  End Property

  Public Property dPreislisteBisVK() As Date
    Get
      Return _dPreislisteBisVK
    End Get
    Set(ByVal Value As Date)
      _dPreislisteBisVK = Value
    End Set
  End Property

  ''' <summary>
  ''' This flag and dPreislisteBisVK are separate fields. Setting the date leaves the flag unchanged
  ''' and vice versa, so code that reads one must have set both.
  ''' </summary>
  Public Property bPreislisteBisVK() As Boolean
    Get
      Return _bPreislisteBisVK
    End Get
    Set(ByVal Value As Boolean)
      _bPreislisteBisVK = Value
    End Set
  End Property

  ''' <summary>
  ''' cSteuersatzcurVK and cSteuersatzcurENDV are independent of the class-wide Steuersatzcur
  ''' further down. Writing one never updates the others.
  ''' </summary>
  Public Property cSteuersatzcurVK() As Decimal
    Get
      Return _cSteuersatzcurVK
    End Get
    Set(ByVal Value As Decimal)
      _cSteuersatzcurVK = Value
    End Set
  End Property

  ''' <summary>
  ''' Each ENDV property mirrors a VK property above but has its own field, so the two sets can hold
  ''' different values. Nothing here copies values between them.
  ''' </summary>
  Public Property cPREinzelpreisENDV() As Decimal
    Get
      Return _cPREinzelpreisENDV
    End Get
    Set(ByVal Value As Decimal)
      _cPREinzelpreisENDV = Value
    End Set
  End Property

  Public Property iPRListeIDENDV() As Int32
    Get
      Return _iPRListeIDENDV
    End Get
    Set(ByVal Value As Int32)
      _iPRListeIDENDV = Value
    End Set
  End Property

  ''' <summary>
  ''' Unlike its VK counterpart PRCurrencyCodeSales, this property's name matches its field
  ''' _sPRWkzENDV.
  ''' </summary>
  Public Property sPRWkzENDV() As String
    Get
      Return _sPRWkzENDV
    End Get
    Set(ByVal Value As String)
      _sPRWkzENDV = Value
    End Set
  End Property

  Public Property dPreislisteVonENDV() As Date
    Get
      Return _dPreislisteVonENDV
    End Get
    Set(ByVal Value As Date)
      _dPreislisteVonENDV = Value
    End Set
  End Property

  Public Property dPreislisteBisENDV() As Date
    Get
      Return _dPreislisteBisENDV
    End Get
    Set(ByVal Value As Date)
      _dPreislisteBisENDV = Value
    End Set
  End Property

  ''' <summary>
  ''' The same rule applies as for bPreislisteBisVK: this flag is independent of dPreislisteBisENDV.
  ''' </summary>
  Public Property bPreislisteBisENDV() As Boolean
    Get
      Return _bPreislisteBisENDV
    End Get
    Set(ByVal Value As Boolean)
      _bPreislisteBisENDV = Value
    End Set
  End Property

  Public Property cSteuersatzcurENDV() As Decimal
    Get
      Return _cSteuersatzcurENDV
    End Get
    Set(ByVal Value As Decimal)
      _cSteuersatzcurENDV = Value
    End Set
  End Property

  ''' <summary>
  ''' bPRBruttopreisENDV and bPRRabattfaehigENDV become False when assigned Nothing. No VK
  ''' counterparts of these two flags exist among these properties.
  ''' </summary>
  Public Property bPRBruttopreisENDV() As Boolean
    Get
      Return _bPRBruttopreisENDV
    End Get
    Set(ByVal Value As Boolean)
      _bPRBruttopreisENDV = Value
    End Set
  End Property

  Public Property bPRRabattfaehigENDV() As Boolean
    Get
      Return _bPRRabattfaehigENDV
    End Get
    Set(ByVal Value As Boolean)
      _bPRRabattfaehigENDV = Value
    End Set
  End Property

  ''' <summary>
  ''' This property is Integer, while PRDezimalstellenVK is Short. A value such as 40000 fits here
  ''' but would overflow the VK one.
  ''' </summary>
  Public Property nPRNachkommastellenENDV() As Integer
    Get
      Return _nPRNachkommastellenENDV
    End Get
    Set(ByVal Value As Integer)
      _nPRNachkommastellenENDV = Value
    End Set
  End Property

  ''' <summary>
  ''' PRText1 to PRText3 are three separate String fields, not an array, so a loop over them has to
  ''' name each property. The getter returns Nothing unchanged if that was stored, so callers should
  ''' not assume an empty string.
  ''' </summary>
  Public Property PRText1() As String
    Get
      Return _PRText1
    End Get
    Set(ByVal Value As String)
      _PRText1 = Value
    End Set
  End Property

  Public Property PRText2() As String
    Get
      Return _PRText2
    End Get
    Set(ByVal Value As String)
      _PRText2 = Value
    End Set
  End Property

  Public Property PRText3() As String
    Get
      Return _PRText3
    End Get
    Set(ByVal Value As String)
      _PRText3 = Value
    End Set
  End Property

  Public Property PRURSPRUNGLAND() As String
    Get
      Return _PRURSPRUNGLAND
    End Get
    Set(ByVal Value As String)
      _PRURSPRUNGLAND = Value
    End Set
  End Property


  ''' <summary>
  ''' cPRWert1 and cPRWert2 are Decimal, so 0.1 + 0.2 gives exactly 0.3. As Double the same sum
  ''' would give 0.30000000000000004.
  ''' </summary>
  Public Property cPRWert1() As Decimal
    Get
      Return _cPRWert1
    End Get
    Set(ByVal Value As Decimal)
      _cPRWert1 = Value
    End Set
  End Property


  Public Property cPRWert2() As Decimal
    Get
      Return _cPRWert2
    End Get
    Set(ByVal Value As Decimal)
      _cPRWert2 = Value
    End Set
  End Property

#End Region

#Region "Getter/Setter"

  ''' <summary>
  ''' Default property: obj(i) and obj.EDIFehlerVektor(i) are the same call. An index outside the
  ''' array's current bounds throws IndexOutOfRangeException, and nothing here resizes the array.
  ''' </summary>
  Default Public Property EDIFehlerVektor(ByVal index As Short) As Int32
    Get
      Return _EDIFehlerVektor(index)
    End Get
    Set(ByVal Value As Int32)
      _EDIFehlerVektor(index) = Value
    End Set
  End Property

  ''' <summary>
  ''' No access modifier, so this and the other unmarked properties are Public by VB default. The
  ''' getter narrows Integer to Short with CShort. The setter widens Short to Integer and cannot
  ''' fail on range.
  ''' </summary>
  Property ReliSteuercode(ByVal index As Short) As Short
    Get
      ' A stored value above 32767 or below -32768 makes this getter throw OverflowException;
      ' 40000 fails, while 300 comes back as 300.
      Return CShort(_ReliSteuercode(index))
    End Get
    Set(ByVal Value As Short)
      _ReliSteuercode(index) = Value
    End Set
  End Property

  ''' <summary>
  ''' Double in, Decimal stored, Double out. CDec keeps at most 15 significant digits of the
  ''' Double: 0.1 stores exactly 0.1, while 1/3 stores 0.333333333333333. A Double beyond
  ''' Decimal's range, or NaN, makes CDec throw OverflowException.
  ''' </summary>
  Property ReliMwBetrag(ByVal index As Short) As Double
    Get
      ' The getter turns the stored value back into a Double, so the round trip can change it.
      ' Setting 0.1 + 0.2, which as Double is 0.30000000000000004, reads back as 0.3, and
      ' comparing with = against the value originally set then fails.
      Return _ReliMwBetrag(index)
    End Get
    Set(ByVal Value As Double)
      _ReliMwBetrag(index) = CDec(Value)
    End Set
  End Property

  ''' <summary>
  ''' Same Double-to-Decimal conversion and limits as ReliMwBetrag.
  ''' </summary>
  Property ReliMwPflichtBetrag(ByVal index As Short) As Double
    Get
      ' This uses its own store, separate from ReliMwBetrag. The same index into both only refers
      ' to matching entries if the caller fills them in step.
      Return _ReliMwPflichtBetrag(index)
    End Get
    Set(ByVal Value As Double)
      _ReliMwPflichtBetrag(index) = CDec(Value)
    End Set
  End Property

  ''' <summary>
  ''' Same Double-to-Decimal conversion and limits as ReliMwBetrag.
  ''' </summary>
  Property Warenbetragswert(ByVal index As Short) As Double
    Get
      Return _Warenbetragswert(index)
    End Get
    Set(ByVal Value As Double)
      ' For example, 19.99 as a Double is not exactly 19.99 in binary, but CDec rounds it to 15
      ' significant digits and stores 19.99.
      _Warenbetragswert(index) = CDec(Value)
    End Set
  End Property

  Property RGSteuercode(ByVal index As Short) As Short
    Get
      ' Unlike ReliSteuercode, the getter returns the stored value with no explicit CShort.
      Return _RGSteuercode(index)
    End Get
    Set(ByVal Value As Short)
      _RGSteuercode(index) = Value
    End Set
  End Property


  ''' <summary>
  ''' Same Double-to-Decimal conversion and limits as ReliMwBetrag; the sign is kept as passed.
  ''' </summary>
  Property RGRabattBetrag(ByVal index As Short) As Double
    Get
      Return _RGRabattBetrag(index)
    End Get
    Set(ByVal Value As Double)
      _RGRabattBetrag(index) = CDec(Value)
    End Set
  End Property


  ''' <summary>
  ''' Same Double-to-Decimal conversion and limits as ReliMwBetrag.
  ''' </summary>
  Property RGRabattBasis(ByVal index As Short) As Double
    Get
      Return _RGRabattBasis(index)
    End Get
    Set(ByVal Value As Double)
      ' Nothing here derives RGRabattBetrag from RGRabattBasis and RGRabattSatz. A basis of 200
      ' with RGRabattSatz 5 produces an RGRabattBetrag only if the caller computes and stores it.
      _RGRabattBasis(index) = CDec(Value)
    End Set
  End Property


  ''' <summary>
  ''' GlobalVersion and Programmversion are plain Short values. They are only stored, and no
  ''' comparison between them happens here.
  ''' </summary>
  Property GlobalVersion() As Short
    Get
      Return _globalVersion
    End Get
    Set(ByVal Value As Short)
      _globalVersion = Value
    End Set
  End Property

  Property Programmversion() As Short
    Get
      Return _programmversion
    End Get
    Set(ByVal Value As Short)
      _programmversion = Value
    End Set
  End Property

  ''' <summary>
  ''' ProtokollName and ProtokollName1 further down wrap two different fields, so writing one leaves
  ''' the other unchanged.
  ''' </summary>
  Property ProtokollName() As String
    Get
      Return _protokollName
    End Get
    Set(ByVal Value As String)
      _protokollName = Value
    End Set
  End Property

  Property GlobalVersandeinheit() As String
    Get
      Return _globalVersandeinheit
    End Get
    Set(ByVal Value As String)
      _globalVersandeinheit = Value
    End Set
  End Property

  Property NameUserEDIEANEinzel() As String
    Get
      Return _mNameUserEDIEANEinzel
    End Get
    Set(ByVal Value As String)
      _mNameUserEDIEANEinzel = Value
    End Set
  End Property


  Property testID() As Int32
    Get
      Return _mtestID
    End Get
    Set(ByVal Value As Int32)
      _mtestID = Value
    End Set
  End Property

  ''' <summary>
  ''' DateinummerTestreport and DateinameTestreport are independent; setting the name does not
  ''' update the number. TestreportSchreiben further down is a separate flag and changes neither.
  ''' </summary>
  Property DateinummerTestreport() As Short
    Get
      Return _dateinummerTestreport
    End Get
    Set(ByVal Value As Short)
      _dateinummerTestreport = Value
    End Set
  End Property

  Property DateinameTestreport() As String
    Get
      Return _dateinameTestreport
    End Get
    Set(ByVal Value As String)
      _dateinameTestreport = Value
    End Set
  End Property

  ''' <summary>
  ''' Plain Int32 without overflow guard; the field stays private, so this property is the only
  ''' outside write path.
  ''' </summary>
  Property EDIFehler() As Int32
    Get
      Return _mEDIFehler
    End Get
    Set(ByVal Value As Int32)
      _mEDIFehler = Value
    End Set
  End Property


  Property EDIFehlerSumme() As Int32
    Get
      ' The total is not computed from EDIFehler or EDIFehlerVektor; the setter stores whatever
      ' total is passed. A summing caller must add to the current value itself, e.g.
      ' EDIFehlerSumme = EDIFehlerSumme + EDIFehler. With VB's default overflow checking, this
      ' throws past 2,147,483,647.
      Return _mEDIFehlerSumme
    End Get
    Set(ByVal Value As Int32)
      _mEDIFehlerSumme = Value
    End Set
  End Property

  ''' <summary>
  ''' The property has the same name as its type. In expressions inside this class, the
  ''' unqualified name refers to the property, not the engine type.
  ''' </summary>
  Property Beleg() As Beleg
    Get
      Return _beleg
    End Get
    Set(ByVal Value As Beleg)
      _beleg = Value
    End Set
  End Property

  ''' <summary>
  ''' ZKD, Pos, Steuer, Zuschlag and Stck sit beside Beleg, and each setter replaces only its own
  ''' field. Swapping Beleg does not clear or refresh the others, so they may still hold what was
  ''' set for an earlier Beleg.
  ''' </summary>
  Property ZKD() As BelegZkd
    Get
      Return _zkd
    End Get
    Set(ByVal Value As BelegZkd)
      _zkd = Value
    End Set
  End Property

  Property Pos() As BelegPosition
    Get
      Return _pos
    End Get
    Set(ByVal Value As BelegPosition)
      _pos = Value
    End Set
  End Property

  Property Steuer() As BelegSteuer
    Get
      Return _steuer
    End Get
    Set(ByVal Value As BelegSteuer)
      _steuer = Value
    End Set
  End Property

  Property Zuschlag() As BelegZuschlag
    Get
      Return _zuschlag
    End Get
    Set(ByVal Value As BelegZuschlag)
      _zuschlag = Value
    End Set
  End Property

  Property Stck() As BelegStueckliste
    Get
      Return _stck
    End Get
    Set(ByVal Value As BelegStueckliste)
      _stck = Value
    End Set
  End Property

  Property UPOSKennzeichen() As Short
    Get
      Return _mUPOSKennzeichen
    End Get
    Set(ByVal Value As Short)
      _mUPOSKennzeichen = Value
    End Set
  End Property

  Property PosIndex() As Int32
    Get
      ' PosIndex is Int32, while aktuellePos, aktuelleStk and aktuellerZuschlag are Short. None is
      ' tied to Pos, Stck or Zuschlag, so the caller must keep counters and objects in step.
      ' Converting a PosIndex above 32767 into aktuellePos overflows.
      Return _mPosIndex
    End Get
    Set(ByVal Value As Int32)
      _mPosIndex = Value
    End Set
  End Property


  Property aktuellePos() As Short
    Get
      Return _aktuellePos
    End Get
    Set(ByVal Value As Short)
      _aktuellePos = Value
    End Set
  End Property

  Property aktuelleStk() As Short
    Get
      Return _aktuelleStk
    End Get
    Set(ByVal Value As Short)
      _aktuelleStk = Value
    End Set
  End Property

  Property aktuellerZuschlag() As Short
    Get
      Return _aktuellerZuschlag
    End Get
    Set(ByVal Value As Short)
      _aktuellerZuschlag = Value
    End Set
  End Property


  ''' <summary>
  ''' eigeneILN and eigeneAPI are plain strings with no length or digit check. Any text, including
  ''' Nothing, is stored as given.
  ''' </summary>
  Property eigeneILN() As String
    Get
      Return _meigeneILN
    End Get
    Set(ByVal Value As String)
      _meigeneILN = Value
    End Set
  End Property

  Property eigeneAPI() As String
    Get
      Return _meigeneAPI
    End Get
    Set(ByVal Value As String)
      _meigeneAPI = Value
    End Set
  End Property

  ''' <summary>
  ''' This is a scalar Double stored as passed, without the CDec rounding that the indexed amounts
  ''' above apply.
  ''' </summary>
  Property Relirabatt() As Double
    Get
      Return _mRelirabatt
    End Get
    Set(ByVal Value As Double)
      _mRelirabatt = Value
    End Set
  End Property

  ''' <summary>
  ''' ILNZahlungsleistender, ILNRgEmpfaenger and ILNReliEmpfaenger are three independent fields.
  ''' Setting one never fills in another, so an unset one stays unset even when the others hold
  ''' values.
  ''' </summary>
  Property ILNZahlungsleistender() As String
    Get
      Return _mILNZahlungsleistender
    End Get
    Set(ByVal Value As String)
      _mILNZahlungsleistender = Value
    End Set
  End Property


  ''' <summary>
  ''' UIDPartner and SteuernummerPartner are separate strings, and nothing here checks that either
  ''' one is set.
  ''' </summary>
  Property UIDPartner() As String
    Get
      Return _mUIDPartner
    End Get
    Set(ByVal Value As String)
      _mUIDPartner = Value
    End Set
  End Property

  Property SteuernummerPartner() As String
    Get
      Return _mSteuernummerPartner
    End Get
    Set(ByVal Value As String)
      _mSteuernummerPartner = Value
    End Set
  End Property

  Property ILNRgEmpfaenger() As String
    Get
      Return _mILNRgEmpfaenger
    End Get
    Set(ByVal Value As String)
      _mILNRgEmpfaenger = Value
    End Set
  End Property


  ''' <summary>
  ''' Abkommensnummer is Short, but Abkommensdatum is a String rather than a Date. No date parsing
  ''' or validation happens here, so later readers get whatever format the caller wrote.
  ''' </summary>
  Property Abkommensnummer() As Short
    Get
      Return _mAbkommensnummer
    End Get
    Set(ByVal Value As Short)
      _mAbkommensnummer = Value
    End Set
  End Property

  Property Abkommensdatum() As String
    Get
      Return _mAbkommensdatum
    End Get
    Set(ByVal Value As String)
      _mAbkommensdatum = Value
    End Set
  End Property

  Property ReliNummer() As String
    Get
      Return _mReliNummer
    End Get
    Set(ByVal Value As String)
      _mReliNummer = Value
    End Set
  End Property

  ''' <summary>
  ''' ReliEndbetrag is a scalar Double, not derived from the indexed ReliMwBetrag values. Entries of
  ''' 100 and 50 yield 150 here only after the caller sets it.
  ''' </summary>
  Property ReliEndbetrag() As Double
    Get
      Return _mReliEndbetrag
    End Get
    Set(ByVal Value As Double)
      _mReliEndbetrag = Value
    End Set
  End Property

  ''' <summary>
  ''' LieferantenNR, LieferantenNRADR, LiefNR100 and sLieferantenNRPartnerGrundlagen are four
  ''' separate string fields. None falls back to another, so which one a caller reads decides the
  ''' result.
  ''' </summary>
  Property LieferantenNR() As String
    Get
      Return _mLieferantenNR
    End Get
    Set(ByVal Value As String)
      _mLieferantenNR = Value
    End Set
  End Property

  Property LieferantenNRADR() As String
    Get
      Return _mLieferantenNRADR
    End Get
    Set(ByVal Value As String)
      _mLieferantenNRADR = Value
    End Set
  End Property

  Property Belegkennzeichen() As String
    Get
      Return _mBelegkennzeichen
    End Get
    Set(ByVal Value As String)
      _mBelegkennzeichen = Value
    End Set
  End Property

  ''' <summary>
  ''' DateiPfad and Dateiname are stored apart, and no separator handling or Path.Combine happens
  ''' here. Joining them is up to the caller.
  ''' </summary>
  Property DateiPfad() As String
    Get
      Return _mDateiPfad
    End Get
    Set(ByVal Value As String)
      _mDateiPfad = Value
    End Set
  End Property

  Property Dateiname() As String
    Get
      Return _mDateiname
    End Get
    Set(ByVal Value As String)
      _mDateiname = Value
    End Set
  End Property


  Property Protokollkopf1() As String
    Get
      Return _mProtokollkopf1
    End Get
    Set(ByVal Value As String)
      _mProtokollkopf1 = Value
    End Set
  End Property

  ''' <summary>
  ''' ReliZKD is a String and is unrelated to the ZKD property, which holds a BelegZkd. Setting one
  ''' does not affect the other.
  ''' </summary>
  Property ReliZKD() As String
    Get
      Return _mReliZKD
    End Get
    Set(ByVal Value As String)
      _mReliZKD = Value
    End Set
  End Property

  Property RechnungsempfaengerKTO() As String
    Get
      Return _mRechnungsempfaengerKTO
    End Get
    Set(ByVal Value As String)
      _mRechnungsempfaengerKTO = Value
    End Set
  End Property

  Property KTO_FW() As String
    Get
      Return _mKTO_FW
    End Get
    Set(ByVal Value As String)
      _mKTO_FW = Value
    End Set
  End Property

  Property NameRest1() As String
    Get
      Return _mNameRest1
    End Get
    Set(ByVal Value As String)
      _mNameRest1 = Value
    End Set
  End Property

  ''' <summary>
  ''' LiefListGesamtPaletten is Double, while GesamtAnzahlPalettenListe is Int32. Converting with
  ''' CInt rounds half to even, so 2.5 becomes 2 and 3.5 becomes 4.
  ''' </summary>
  Property LiefListGesamtPaletten() As Double
    Get
      Return _mLiefListGesamtPaletten
    End Get
    Set(ByVal Value As Double)
      _mLiefListGesamtPaletten = Value
    End Set
  End Property

  Property LiefListGesamtmenge() As Double
    Get
      Return _mLiefListGesamtmenge
    End Get
    Set(ByVal Value As Double)
      _mLiefListGesamtmenge = Value
    End Set
  End Property

  ''' <summary>
  ''' LiefAnzPositionen and LiefAnzTextPositionen are Short counters. With VB's default overflow
  ''' checking, an increment past 32767 throws OverflowException instead of wrapping.
  ''' </summary>
  Property LiefAnzPositionen() As Short
    Get
      Return _mLiefAnzPositionen
    End Get
    Set(ByVal Value As Short)
      _mLiefAnzPositionen = Value
    End Set
  End Property

  Property LiefAnzTextPositionen() As Short
    Get
      Return _mLiefAnzTextPositionen
    End Get
    Set(ByVal Value As Short)
      _mLiefAnzTextPositionen = Value
    End Set
  End Property

  ''' <summary>
  ''' LangtextRest1 to LangtextRest4 are four fixed fields, so at most four pieces fit and further
  ''' text has no place in these properties.
  ''' </summary>
  Property LangtextRest1() As String
    Get
      Return _mLangtextRest1
    End Get
    Set(ByVal Value As String)
      _mLangtextRest1 = Value
    End Set
  End Property

  Property LangtextRest2() As String
    Get
      Return _mLangtextRest2
    End Get
    Set(ByVal Value As String)
      _mLangtextRest2 = Value
    End Set
  End Property

  Property LangtextRest3() As String
    Get
      Return _mLangtextRest3
    End Get
    Set(ByVal Value As String)
      _mLangtextRest3 = Value
    End Set
  End Property

  Property LangtextRest4() As String
    Get
      Return _mLangtextRest4
    End Get
    Set(ByVal Value As String)
      _mLangtextRest4 = Value
    End Set
  End Property

  Property PartnerName() As String
    Get
      Return _mPartnerName
    End Get
    Set(ByVal Value As String)
      _mPartnerName = Value
    End Set
  End Property

  Property ProtokollName1() As String
    Get
      Return _mProtokollName1
    End Get
    Set(ByVal Value As String)
      _mProtokollName1 = Value
    End Set
  End Property


  Property WKZRgListe() As String
    Get
      Return _mWKZRgListe
    End Get
    Set(ByVal Value As String)
      _mWKZRgListe = Value
    End Set
  End Property

  ''' <summary>
  ''' Belegezaehler is Short, so Belegezaehler += 1 at 32767 throws under default overflow checks.
  ''' </summary>
  Property Belegezaehler() As Short
    Get
      Return _mBelegezaehler
    End Get
    Set(ByVal Value As Short)
      _mBelegezaehler = Value
    End Set
  End Property

  ''' <summary>
  ''' Rabattstufe and Rabatt are both Short and are unrelated to the Double RGRabattSatz. Converting
  ''' 12.5 through CShort stores 12, and 13.5 stores 14.
  ''' </summary>
  Property Rabattstufe() As Short
    Get
      Return _rabattstufe
    End Get
    Set(ByVal Value As Short)
      _rabattstufe = Value
    End Set
  End Property

  Property Satzartergaenzung() As String
    Get
      Return _satzartergaenzung
    End Get
    Set(ByVal Value As String)
      _satzartergaenzung = Value
    End Set
  End Property


  Property ILNReliEmpfaenger() As String
    Get
      Return _mILNReliEmpfaenger
    End Get
    Set(ByVal Value As String)
      _mILNReliEmpfaenger = Value
    End Set
  End Property

  Property Adressgruppe() As String
    Get
      Return _adressgruppe
    End Get
    Set(ByVal Value As String)
      _adressgruppe = Value
    End Set
  End Property


  Property RGRabattSatz() As Double
    Get
      Return _mRGRabattSatz
    End Get
    Set(ByVal Value As Double)
      _mRGRabattSatz = Value
    End Set
  End Property

  Property RGRabatttext() As String
    Get
      Return _mRGRabatttext
    End Get
    Set(ByVal Value As String)
      _mRGRabatttext = Value
    End Set
  End Property

  Property USER_FeldnameInTabelle() As String
    Get
      Return _mUSER_FeldnameInTabelle
    End Get
    Set(ByVal Value As String)
      _mUSER_FeldnameInTabelle = Value
    End Set
  End Property

  ''' <summary>
  ''' AnzahlPalettenfuerArtikel, GesamtAnzahlPalettenListe and GesamtAnzahlPalettenLieferschein are
  ''' independent Int32 fields. Neither total is summed from the per-article count here.
  ''' </summary>
  Property AnzahlPalettenfuerArtikel() As Int32
    Get
      Return _mAnzahlPalettenfuerArtikel
    End Get
    Set(ByVal Value As Int32)
      _mAnzahlPalettenfuerArtikel = Value
    End Set
  End Property

  Property GesamtAnzahlPalettenListe() As Int32
    Get
      Return _mGesamtAnzahlPalettenListe
    End Get
    Set(ByVal Value As Int32)
      _mGesamtAnzahlPalettenListe = Value
    End Set
  End Property

  Property GesamtAnzahlPalettenLieferschein() As Int32
    Get
      Return _mGesamtAnzahlPalettenLieferschein
    End Get
    Set(ByVal Value As Int32)
      _mGesamtAnzahlPalettenLieferschein = Value
    End Set
  End Property


  Property PositionsnummerTeilcharge() As Int32
    Get
      Return _mPositionsnummerTeilcharge
    End Get
    Set(ByVal Value As Int32)
      _mPositionsnummerTeilcharge = Value
    End Set
  End Property

  Property PalIDGlobal() As Int32
    Get
      Return _palIDGlobal
    End Get
    Set(ByVal Value As Int32)
      _palIDGlobal = Value
    End Set
  End Property


  Property MerkenArtikelnummerFuerDLL() As String
    Get
      Return _merkenArtikelnummerFuerDLL
    End Get
    Set(ByVal Value As String)
      _merkenArtikelnummerFuerDLL = Value
    End Set
  End Property


  Property Kundennummer1() As String
    Get
      Return _kundennummer1
    End Get
    Set(ByVal Value As String)
      _kundennummer1 = Value
    End Set
  End Property


  ''' <summary>
  ''' EntgeltMinderungUstStammdaten, EntgeltMinderungUst and EntgeltMinderungUst1 to
  ''' EntgeltMinderungUst5 are seven String fields, not numbers. Any numeric use must convert them
  ''' first, and each is set separately with no indexed access.
  ''' </summary>
  Property EntgeltMinderungUstStammdaten() As String
    Get
      Return _entgeltMinderungUstStammdaten
    End Get
    Set(ByVal Value As String)
      _entgeltMinderungUstStammdaten = Value
    End Set
  End Property

  Property EntgeltMinderungUst() As String
    Get
      Return _entgeltMinderungUst
    End Get
    Set(ByVal Value As String)
      _entgeltMinderungUst = Value
    End Set
  End Property


  Property EntgeltMinderungUst1() As String
    Get
      Return _entgeltMinderungUst1
    End Get
    Set(ByVal Value As String)
      _entgeltMinderungUst1 = Value
    End Set
  End Property

  Property EntgeltMinderungUst2() As String
    Get
      Return _entgeltMinderungUst2
    End Get
    Set(ByVal Value As String)
      _entgeltMinderungUst2 = Value
    End Set
  End Property

  Property EntgeltMinderungUst3() As String
    Get
      Return _entgeltMinderungUst3
    End Get
    Set(ByVal Value As String)
      _entgeltMinderungUst3 = Value
    End Set
  End Property

  Property EntgeltMinderungUst4() As String
    Get
      Return _entgeltMinderungUst4
    End Get
    Set(ByVal Value As String)
      _entgeltMinderungUst4 = Value
    End Set
  End Property

  Property EntgeltMinderungUst5() As String
    Get
      Return _entgeltMinderungUst5
    End Get
    Set(ByVal Value As String)
      _entgeltMinderungUst5 = Value
    End Set
  End Property


  ''' <summary>
  ''' Wraps _msarb despite the different name; searches for either name alone miss the other.
  ''' </summary>
  Property SarbValue() As String
    Get
      Return _msarb
    End Get
    Set(value As String)
      _msarb = value
    End Set
  End Property

  Property Testkennzeichen() As Short
    Get
      Return _testkennzeichen
    End Get
    Set(value As Short)
      _testkennzeichen = value
    End Set
  End Property


  ''' <summary>
  ''' Setting BelegkennzeichenAuftrag does not derive BelegkennzeichenAuftragSQL, so the two can
  ''' disagree; the same holds for the Lieferschein pair further down.
  ''' </summary>
  Property BelegkennzeichenAuftrag() As String
    Get
      Return _belegkennzeichenAuftrag
    End Get
    Set(value As String)
      _belegkennzeichenAuftrag = value
    End Set
  End Property

  Property BelegkennzeichenAuftragSQL() As String
    Get
      Return _belegkennzeichenAuftragSQL
    End Get
    Set(value As String)
      _belegkennzeichenAuftragSQL = value
    End Set
  End Property


  Property LiefNR100() As String
    Get
      Return _mLiefNR100
    End Get
    Set(value As String)
      _mLiefNR100 = value
    End Set
  End Property
  Property KonditionenExistMerken() As Boolean
    Get
      Return _konditionenExistMerken
    End Get
    Set(value As Boolean)
      _konditionenExistMerken = value
    End Set
  End Property

  Property KonditionenStufe() As Short
    Get
      Return _konditionenStufe
    End Get
    Set(value As Short)
      _konditionenStufe = value
    End Set
  End Property

  Property AnzahlArtikelpositionen() As Short
    Get
      Return _anzahlArtikelpositionen
    End Get
    Set(value As Short)
      _anzahlArtikelpositionen = value
    End Set
  End Property

  ''' <summary>
  ''' SummeKonditionenJePosition and SummeKonditionenJeBeleg are independent Decimal totals, and
  ''' nothing adds one into the other. Positions of 2.50 and 1.25 give a document sum of 3.75 only
  ''' once the caller accumulates it.
  ''' </summary>
  Property SummeKonditionenJePosition() As Decimal
    Get
      Return _summeKonditionenJePosition
    End Get
    Set(value As Decimal)
      _summeKonditionenJePosition = value
    End Set
  End Property

  Property SummeKonditionenJeBeleg() As Decimal
    Get
      Return _summeKonditionenJeBeleg
    End Get
    Set(value As Decimal)
      _summeKonditionenJeBeleg = value
    End Set
  End Property

  ''' <summary>
  ''' Condition values are Decimal end to end, so unlike the indexed amount properties no Double
  ''' conversion or 15-digit rounding happens here.
  ''' </summary>
  Property KondBasis As Decimal
    Get
      Return _KondBasis
    End Get
    Set(value As Decimal)
      _KondBasis = value
    End Set
  End Property

  ''' <summary>
  ''' KondBetrag is not computed from KondBasis and KonditionSatz. A basis of 80 with KonditionSatz
  ''' 10 leads to a KondBetrag only when the caller stores it.
  ''' </summary>
  Property KondBetrag() As Decimal
    Get
      Return _KondBetrag
    End Get
    Set(value As Decimal)
      _KondBetrag = value
    End Set
  End Property

  Property KonditionSatz() As Decimal
    Get
      Return _KonditionSatz
    End Get
    Set(value As Decimal)
      _KonditionSatz = value
    End Set
  End Property

  ''' <summary>
  ''' KondEbene is Int64, wider than the other counters here. Assigning it to a Short such as
  ''' KonditionenStufe overflows above 32767.
  ''' </summary>
  Property KondEbene() As Int64
    Get
      Return _KondEbene
    End Get
    Set(value As Int64)
      _KondEbene = value
    End Set
  End Property

  Property KonditionGruppe() As String
    Get
      Return _KonditionGruppe
    End Get
    Set(value As String)
      _KonditionGruppe = value
    End Set
  End Property

  Property KondBezeichnungListe() As String
    Get
      Return _KondBezeichnungListe
    End Get
    Set(value As String)
      _KondBezeichnungListe = value
    End Set
  End Property

  Property KondBezeichnungGruppe() As String
    Get
      Return _KondBezeichnungGruppe
    End Get
    Set(value As String)
      _KondBezeichnungGruppe = value
    End Set
  End Property


  Property Rabatt() As Short
    Get
      Return _rabatt
    End Get
    Set(ByVal Value As Short)
      _rabatt = Value
    End Set
  End Property

  Property Steuersatzcur() As Decimal
    Get
      Return _mSteuersatzcur
    End Get
    Set(ByVal Value As Decimal)
      _mSteuersatzcur = Value
    End Set
  End Property

  Property TestreportSchreiben() As Boolean
    Get
      Return _testreportSchreiben
    End Get
    Set(ByVal Value As Boolean)
      _testreportSchreiben = Value
    End Set
  End Property

  ''' <summary>
  ''' This index is Short like the EDIFehlerVektor index, but nothing here keeps it within that
  ''' store's bounds. obj(EDIFehlerIndex) is valid only while it points inside.
  ''' </summary>
  Property EDIFehlerIndex() As Short
    Get
      Return _mEDIFehlerIndex
    End Get
    Set(ByVal Value As Short)
      _mEDIFehlerIndex = Value
    End Set
  End Property

  Property Crossdocking() As String
    Get
      Return _crossdocking
    End Get
    Set(ByVal Value As String)
      _crossdocking = Value
    End Set
  End Property

  ''' <summary>
  ''' This is a Double stored without rounding, unlike the CDec-converted indexed amounts.
  ''' </summary>
  Property ddBestellmenge() As Double
    Get
      Return _mddBestellmenge
    End Get
    Set(ByVal Value As Double)
      _mddBestellmenge = Value
    End Set
  End Property

  Property KennzeichenTeillieferung() As String
    Get
      Return _kennzeichenTeillieferung
    End Get
    Set(ByVal Value As String)
      _kennzeichenTeillieferung = Value
    End Set
  End Property

  Property ReferenzBelegnummer() As String
    Get
      Return _referenzBelegnummer
    End Get
    Set(ByVal Value As String)
      _referenzBelegnummer = Value
    End Set
  End Property

  Property BelegkennzeichenLieferschein() As String
    Get
      Return _belegkennzeichenLieferschein
    End Get
    Set(ByVal Value As String)
      _belegkennzeichenLieferschein = Value
    End Set
  End Property

  Property BelegkennzeichenLieferscheinSQL() As String
    Get
      Return _belegkennzeichenLieferscheinSQL
    End Get
    Set(ByVal Value As String)
      _belegkennzeichenLieferscheinSQL = Value
    End Set
  End Property

  Property ReferenzNummerAuftrag() As String
    Get
      Return _referenzNummerAuftrag
    End Get
    Set(ByVal Value As String)
      _referenzNummerAuftrag = Value
    End Set
  End Property

  Property sTourPartnerGrundlagen() As String
    Get
      Return _sTourPartnerGrundlagen
    End Get
    Set(ByVal Value As String)
      _sTourPartnerGrundlagen = Value
    End Set
  End Property

  ''' <summary>
  ''' The field _sVersandartPartnergrundlagen is spelled with a lower-case g. VB identifiers are
  ''' case-insensitive, so this and _sVersandartPartnerGrundlagen name the same field.
  ''' </summary>
  Property sVersandartPartnerGrundlagen() As String
    Get
      Return _sVersandartPartnergrundlagen
    End Get
    Set(ByVal Value As String)
      _sVersandartPartnergrundlagen = Value
    End Set
  End Property

  Property sLieferantenNRPartnerGrundlagen() As String
    Get
      Return _sLieferantenNRPartnerGrundlagen
    End Get
    Set(ByVal Value As String)
      _sLieferantenNRPartnerGrundlagen = Value
    End Set
  End Property


  ''' <summary>
  ''' Despite its m prefix this is a public property, not a field; it wraps _mUSERGewichte.
  ''' </summary>
  Property mUSERGewichte() As Boolean
    Get
      Return _mUSERGewichte
    End Get
    Set(ByVal Value As Boolean)
      _mUSERGewichte = Value
    End Set
  End Property

  ' Neu NR: 3341

  Property MitarbeiterName() As String
    Get
      ' MitarbeiterName, MitarbeiterTel, MitarbeiterFax and MitarbeiterEmail are four separate
      ' strings with no format check.
      Return _MitarbeiterName
    End Get
    Set(ByVal Value As String)
      _MitarbeiterName = Value
    End Set
  End Property

  Property MitarbeiterTel() As String
    Get
      Return _MitarbeiterTel
    End Get
    Set(ByVal Value As String)
      _MitarbeiterTel = Value
    End Set
  End Property

  Property MitarbeiterFax() As String
    Get
      Return _MitarbeiterFax
    End Get
    Set(ByVal Value As String)
      _MitarbeiterFax = Value
    End Set
  End Property

  Property MitarbeiterEmail() As String
    Get
      Return _MitarbeiterEmail
    End Get
    Set(ByVal Value As String)
      _MitarbeiterEmail = Value
    End Set
  End Property

  ' Neu NR: 3721
  Property BE_FehlerSumme() As Int64
    Get
      ' Int64 counter without range check; see the note on _BE_FehlerSumme about narrowing into
      ' the Int32 EDI counters.
      Return _BE_FehlerSumme
    End Get
    Set(ByVal Value As Int64)
      _BE_FehlerSumme = Value
    End Set
  End Property

  Property BE_Fehler() As Int64
    Get
      ' BE_Fehler is not added into BE_FehlerSumme here; that total changes only when the caller
      ' sets it.
      Return _BE_Fehler
    End Get
    Set(ByVal Value As Int64)
      _BE_Fehler = Value
    End Set
  End Property

  Property BE_Fehlertext() As String
    Get
      ' BE_Fehlertext is independent of BE_Fehler, so a non-zero BE_Fehler does not imply that a
      ' text has been set.
      Return _BE_Fehlertext
    End Get
    Set(ByVal Value As String)
      _BE_Fehlertext = Value
    End Set
  End Property

  Property bWarenempfIstAuftraggeber() As Boolean
    Get
      ' This flag becomes False when assigned Nothing, and setting it changes no address or
      ' partner field in this class.
      Return _bWarenempfIstAuftraggeber
    End Get
    Set(ByVal Value As Boolean)
      _bWarenempfIstAuftraggeber = Value
    End Set
  End Property

#End Region

End Class
