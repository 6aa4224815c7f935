' Holds the state that the members of clsMain share while they work on EDIFACT messages. It
' declares one WithEvents reference for each record type imported from the BE, Bestellung, IO, IL,
' IV, SR and ZA namespaces, general value slots exposed as properties, and private string buffers
' for partner, document and protocol data. Fixed-size arrays hold tax, discount and error values.
' No logic runs here, and each property only reads or writes its field without checks. Any member
' of clsMain can read or overwrite these values, so what they hold at a given moment depends on
' which routine last set them.
Imports belnetor.OfficeLine.Wawi.Edifact.IO
Imports belnetor.OfficeLine.Wawi.Edifact.IL
Imports belnetor.OfficeLine.Wawi.Edifact.SR
Imports belnetor.OfficeLine.Wawi.Edifact.ZA
Imports belnetor.OfficeLine.Wawi.Edifact.Bestellung
Imports belnetor.OfficeLine.Wawi.Edifact.BE
Imports belnetor.OfficeLine.Wawi.Edifact.IV
Partial Public Class clsMain

#Region " Satz - Properties "

    'Message - Nachrichtentypen
    Public WithEvents Be050Record As EDI_BE050
    ''' <summary>
    ''' WithEvents lets clsMain methods with a Handles clause naming this field react to the
    ''' object's events. Assigning a new instance moves those handlers to it, and assigning Nothing
    ''' detaches them.
    ''' </summary>
    Public WithEvents Be100Record As EDI_BE100
    Public WithEvents Be105Record As EDI_BE105
    Public WithEvents Be120Record As EDI_BE120
    Public WithEvents Be200Record As EDI_BE200
    Public WithEvents Be205Record As EDI_BE205
    Public WithEvents Be280Record As EDI_BE280
    ''' <summary>
    ''' These fields are Public, so code outside clsMain can replace them too. A replacement rewires
    ''' the Handles-bound handlers just as an assignment inside the class would.
    ''' </summary>
    Public WithEvents _best0 As EDI_Best0
    Public WithEvents _best50 As EDI_Best50
    Public WithEvents _best120 As EDI_Best120
    Public WithEvents _bestPos As EDI_BestPos
    Public WithEvents _bestPosText As EDI_BestPosText
    Public WithEvents _best110 As EDI_Best110
    Public WithEvents _best115 As EDI_Best115
    Public WithEvents _best130 As EDI_Best130
    Public WithEvents _best190 As EDI_Best190
    Public WithEvents _best290 As EDI_Best290

    Public WithEvents _IO050 As EDI_IO050
    Public WithEvents _IO100 As EDI_IO100
    Public WithEvents _IO110 As EDI_IO110
    Public WithEvents _IO115 As EDI_IO115
    Public WithEvents _IO120 As EDI_IO120
    Public WithEvents _IO200 As EDI_IO200
    Public WithEvents _IO210 As EDI_IO210
    Public WithEvents _IO220 As EDI_IO220
    Public WithEvents _IO300 As EDI_IO300

    Public WithEvents Il050Record As EDI_IL050
    Public WithEvents Il100Record As EDI_IL100
    Public WithEvents Il110Record As EDI_IL110
    Public WithEvents Il120Record As EDI_IL120
    Public WithEvents Il140Record As EDI_IL140
    Public WithEvents Il145Record As EDI_IL145
    Public WithEvents Il150Record As EDI_IL150
    Public WithEvents Il190Record As EDI_IL190
    Public WithEvents Il200Record As EDI_IL200
    Public WithEvents Il210Record As EDI_IL210
    Public WithEvents Il220Record As EDI_IL220
    Public WithEvents Il240Record As EDI_IL240
    Public WithEvents Il300Record As EDI_IL300

    Public WithEvents _IV050 As EDI_IV050
    Public WithEvents _IV100 As EDI_IV100
    Public WithEvents _IV105 As EDI_IV105
    Public WithEvents _IV120 As EDI_IV120
    Public WithEvents _IV200 As EDI_IV200
    Public WithEvents _IV225 As EDI_IV225

    Public WithEvents _SR050 As EDI_SR050
    Public WithEvents _SR100 As EDI_SR100
    Public WithEvents _SR105 As EDI_SR105
    Public WithEvents _SR120 As EDI_SR120
    Public WithEvents _SR200 As EDI_SR200

    Public WithEvents _ZA050 As EDI_ZA050
    Public WithEvents _ZA100 As EDI_ZA100
    Public WithEvents _ZA120 As EDI_ZA120
    Public WithEvents _ZA200 As EDI_ZA200
    Public WithEvents _ZA250 As EDI_ZA250
    Public WithEvents _ZA300 As EDI_ZA300

    ''' <summary>
    ''' The property passes the value straight to _Wert1Integer with no validation. As a Short it
    ''' holds only -32768 to 32767, so converting a larger number such as 40000 into it raises an
    ''' OverflowException.
    ''' </summary>
    Public Property Wert1Integer() As Short
        Get
            Return _Wert1Integer
        End Get
        Set(value As Short)
            _Wert1Integer = value
        End Set
    End Property
    Public Property Wert2Integer() As Short
        Get
            Return _Wert2Integer
        End Get
        Set(value As Short)
            _Wert2Integer = value
        End Set
    End Property
    Public Property Wert3Integer() As Short
        Get
            Return _Wert3Integer
        End Get
        Set(value As Short)
            _Wert3Integer = value
        End Set
    End Property
    ''' <summary>
    ''' Despite the name, the decimal slots are Double, a binary floating-point type. A value such
    ''' as 0.1 is stored only approximately, so sums built from these can differ slightly from the
    ''' exact Decimal arrays declared further down.
    ''' </summary>
    Public Property Wert1decimal() As Double
        Get
            Return _Wert1Decimal
        End Get
        Set(value As Double)
            _Wert1Decimal = value
        End Set
    End Property
    Public Property Wert2decimal() As Double
        Get
            Return _Wert2Decimal
        End Get
        Set(value As Double)
            _Wert2Decimal = value
        End Set
    End Property
    Public Property Wert3decimal() As Double
        Get
            Return _Wert3Decimal
        End Get
        Set(value As Double)
            _Wert3Decimal = value
        End Set
    End Property
    ''' <summary>
    ''' Both the field and the property are Public, so callers may skip the property; either path
    ''' changes the same string. The field starts empty, but the setter accepts Nothing, so readers
    ''' cannot count on a non-null value after an assignment.
    ''' </summary>
    Public _Wert1String As String = String.Empty
    Public Property Wert1String() As String
        Get
            Return _Wert1String
        End Get
        Set(value As String)
            _Wert1String = value
        End Set
    End Property
    Public _Wert2String As String = String.Empty
    Public Property Wert2String() As String
        Get
            Return _Wert2String
        End Get
        Set(value As String)
            _Wert2String = value
        End Set
    End Property
    Public _Wert3String As String = String.Empty
    Public Property Wert3String() As String
        Get
            Return _Wert3String
        End Get
        Set(value As String)
            _Wert3String = value
        End Set
    End Property
    Public _Wert4String As String = String.Empty
    Public Property Wert4String() As String
        Get
            Return _Wert4String
        End Get
        Set(value As String)
            _Wert4String = value
        End Set
    End Property
    Public _Wert5String As String = String.Empty
    Public Property Wert5String() As String
        Get
            Return _Wert5String
        End Get
        Set(value As String)
            _Wert5String = value
        End Set
    End Property
    Public _Wert6String As String = String.Empty
    Public Property Wert6String() As String
        Get
            Return _Wert6String
        End Get
        Set(value As String)
            _Wert6String = value
        End Set
    End Property
    Public _Wert7String As String = String.Empty
    Public Property Wert7String() As String
        Get
            Return _Wert7String
        End Get
        Set(value As String)
            _Wert7String = value
        End Set
    End Property
    Public _Wert8String As String = String.Empty
    Public Property Wert8String() As String
        Get
            Return _Wert8String
        End Get
        Set(value As String)
            _Wert8String = value
        End Set
    End Property
    Public _Wert9String As String = String.Empty
    Public Property Wert9String() As String
        Get
            Return _Wert9String
        End Get
        Set(value As String)
            _Wert9String = value
        End Set
    End Property
    Public _Wert10String As String = String.Empty
    Public Property Wert10String() As String
        Get
            Return _Wert10String
        End Get
        Set(value As String)
            _Wert10String = value
        End Set
    End Property

    ''' <summary>
    ''' Kennzeichen für Fehlertext im Protokoll
    ''' </summary>
    ''' <value>Fehlertext</value>
    ''' <returns>Fehlertext</returns>
    ''' <remarks>
    ''' Setzen des Fehlerschlüssels in der Hauptroutine - dann passt die Meldung in der Protokolldatei 
    ''' </remarks>
    Public _BE_Fehlertext As String = String.Empty


    ''' <summary>
    ''' Dim at class level declares Private fields, so these buffers are visible only to members of
    ''' clsMain. Each starts as an empty string, so a routine that reads one before another routine
    ''' has filled it gets "" rather than Nothing.
    ''' </summary>
    Dim _meigeneILN As String = String.Empty
    Dim _meigeneAPI As String = String.Empty
    Dim _mILNZahlungsleistender As String = String.Empty

    Dim _mUIDPartner As String = String.Empty
    Dim _mSteuernummerPartner As String = String.Empty

    Dim _mILNRgEmpfaenger As String = String.Empty
    Dim _mAbkommensdatum As String = String.Empty
    Dim _mReliNummer As String = String.Empty
    Dim _mLieferantenNR As String = String.Empty
    Dim _mLieferantenNRADR As String = String.Empty
    Dim _mBelegkennzeichen As String = String.Empty
    Dim _mDateiPfad As String = String.Empty
    Dim _mDateiname As String = String.Empty
    Dim _mProtokollkopf1 As String = String.Empty
    Dim _mReliZKD As String = String.Empty
    Dim _mRechnungsempfaengerKTO As String = String.Empty
    Dim _mKTO_FW As String = String.Empty
    Dim _mNameRest1 As String = String.Empty

    Dim _mLangtextRest1 As String = String.Empty
    Dim _mLangtextRest2 As String = String.Empty
    Dim _mLangtextRest3 As String = String.Empty
    Dim _mLangtextRest4 As String = String.Empty

    Dim _mPartnerName As String = String.Empty
    Dim _mProtokollName1 As String = String.Empty
    Dim _mWKZRgListe As String = String.Empty

    Dim _satzartergaenzung As String = String.Empty

    Dim _mILNReliEmpfaenger As String = String.Empty

    Dim _adressgruppe As String = String.Empty

    Dim _mRGRabatttext As String = String.Empty

    Dim _mUSER_FeldnameInTabelle As String = String.Empty

    Dim _merkenArtikelnummerFuerDLL As String = String.Empty
    Dim _kundennummer1 As String = String.Empty

    ''' <summary>
    ''' These Ust strings start empty like the rest, so any code that turns them into numbers has to
    ''' handle the empty case.
    ''' </summary>
    Dim _entgeltMinderungUstStammdaten As String = String.Empty
    Dim _entgeltMinderungUst As String = String.Empty
    Dim _entgeltMinderungUst1 As String = String.Empty
    Dim _entgeltMinderungUst2 As String = String.Empty
    Dim _entgeltMinderungUst3 As String = String.Empty
    Dim _entgeltMinderungUst4 As String = String.Empty
    Dim _entgeltMinderungUst5 As String = String.Empty

    ''' <summary> Formulararbeit in Wawi-Einstellungen und Änderung im EDI-Modul </summary>
    Dim _msarb As String = String.Empty

    Dim _belegkennzeichenAuftrag As String = String.Empty

    Dim _belegkennzeichenAuftragSQL As String = String.Empty

    Dim _mLiefNR100 As String = String.Empty

    Dim _KonditionGruppe As String = String.Empty

    Dim _KondBezeichnungListe As String = String.Empty

    Dim _KondBezeichnungGruppe As String = String.Empty

    Dim _crossdocking As String = String.Empty

    Dim _kennzeichenTeillieferung As String = String.Empty

    Dim _referenzBelegnummer As String = String.Empty
    Dim _belegkennzeichenLieferschein As String = String.Empty

    Dim _belegkennzeichenLieferscheinSQL As String = String.Empty

    Dim _referenzNummerAuftrag As String = String.Empty

    Dim _sTourPartnerGrundlagen As String = String.Empty

    Dim _sVersandartPartnergrundlagen As String = String.Empty

    Dim _sLieferantenNRPartnerGrundlagen As String = String.Empty

    Dim _MitarbeiterName As String = String.Empty
    Dim _MitarbeiterTel As String = String.Empty
    Dim _MitarbeiterFax As String = String.Empty
    Dim _MitarbeiterEmail As String = String.Empty

    ''' <summary>
    ''' Private here has the same effect as the Dim used on the neighbouring fields; the field is
    ''' reachable only from inside clsMain.
    ''' </summary>
    Private _ADRCode As String = String.Empty


    Dim _Feldname As String = String.Empty

#Region "Felder für Fehlerprotokoll"
    ''' <summary>
    ''' As with the Wert string slots, each protocol value is reachable through both the public
    ''' field and its property. The two always share one variable, so a write through either is seen
    ''' by both.
    ''' </summary>
    Public _PRArtikelnummer As String = String.Empty
    Public Property PRArtikelnummer() As String
        Get
            Return _PRArtikelnummer
        End Get
        Set(ByVal value As String)
            _PRArtikelnummer = value
        End Set
    End Property

    Public _PRMatchcode As String = String.Empty
    Public Property PRMatchcode() As String
        Get
            Return _PRMatchcode
        End Get
        Set(ByVal value As String)
            _PRMatchcode = value
        End Set
    End Property

    Public _PRArtikelgruppe As String = String.Empty
    Public Property PRArtikelgruppe() As String
        Get
            Return _PRArtikelgruppe
        End Get
        Set(ByVal value As String)
            _PRArtikelgruppe = value
        End Set
    End Property

    Public _PREANNummer As String = String.Empty
    Public Property PREANNummer() As String
        Get
            Return _PREANNummer
        End Get
        Set(ByVal value As String)
            _PREANNummer = value
        End Set
    End Property


    Public _PRAuspraegung1 As String = String.Empty
    Public Property PRAuspraegung1() As String
        Get
            Return _PRAuspraegung1
        End Get
        Set(ByVal value As String)
            _PRAuspraegung1 = value
        End Set
    End Property

    Public _PRAuspraegung2 As String = String.Empty
    Public Property PRAuspraegung2() As String
        Get
            Return _PRAuspraegung2
        End Get
        Set(ByVal value As String)
            _PRAuspraegung2 = value
        End Set
    End Property

    Public _PRBezeichnung1 As String = String.Empty
    Public Property PRBezeichnung1() As String
        Get
            Return _PRBezeichnung1
        End Get
        Set(ByVal value As String)
            _PRBezeichnung1 = value
        End Set
    End Property

    Public _PRBezeichnung2 As String = String.Empty
    Public Property PRBezeichnung2() As String
        Get
            Return _PRBezeichnung2
        End Get
        Set(ByVal value As String)
            _PRBezeichnung2 = value
        End Set
    End Property


    Public _PRHArtikelnummer As String = String.Empty
    Public Property PRHArtikelnummer() As String
        Get
            Return _PRHArtikelnummer
        End Get
        Set(ByVal value As String)
            _PRHArtikelnummer = value
        End Set
    End Property

    ''' <summary>
    ''' This property is a Short like the Wert integer slots, so the same -32768 to 32767 range
    ''' applies. It stores the value unchecked in _PRSteuerklasse.
    ''' </summary>
    Public Property PRSteuerklasse() As Short
        Get
            Return _PRSteuerklasse
        End Get
        Set(ByVal value As Short)
            _PRSteuerklasse = value
        End Set
    End Property

    Public Property PRPreiseinheitVK() As Short
        Get
            Return _PRPreiseinheitVK
        End Get
        Set(ByVal value As Short)
            _PRPreiseinheitVK = value
        End Set
    End Property

    Public _PRVerkaufsmengeneinheit As String = String.Empty

    ''' <summary>
    ''' This field starts at -1 rather than the 0 a Short would otherwise get, so a comparison with
    ''' 0 sees a non-zero value until something assigns it.
    ''' </summary>
    Public _PRMengenart As Short = -1

    Public _PRArtikelgruppenBezeichnung As String = String.Empty

    Public _sPRWkzVK As String = String.Empty
    Public _sPRWkzENDV As String = String.Empty

#End Region


    ''' <summary>
    ''' This field is Public with no wrapping property, so any caller can set it directly, including
    ''' to Nothing.
    ''' </summary>
    Public _protokollName As String = String.Empty


#End Region
    ''' <summary>
    ''' In VB, (4) is the upper bound, so each of these arrays has five elements, indices 0 to 4,
    ''' and index 5 throws an IndexOutOfRangeException. They are created once with the object and
    ''' keep their values until overwritten. As Decimal they hold amounts such as 0.10 exactly,
    ''' unlike the Double slots above.
    ''' </summary>
    Dim _ReliMwBetrag(4) As Decimal
    Dim _ReliMwPflichtBetrag(4) As Decimal
    Dim _Warenbetragswert(4) As Decimal
    ''' <summary>
    ''' _RGSteuercode stores Short values while _ReliSteuercode stores Integer. Copying a code of
    ''' 40000 from the Reli array into this one overflows, but values up to 32767 fit.
    ''' </summary>
    Dim _RGSteuercode(4) As Short
    Dim _RGRabattBetrag(4) As Decimal
    Dim _RGRabattBasis(4) As Decimal
    ''' <summary>
    ''' Felder und Struktur
    ''' </summary>
    ''' <remarks>Werden in bis jetzt allen Klassen gleichzeitig benötigt</remarks>
    Public _globalVersandeinheit As String = String.Empty
    ''' <summary>
    ''' Private and starting empty like the other buffers, so it reads as "" until a routine in
    ''' clsMain assigns it.
    ''' </summary>
    Dim _mNameUserEDIEANEinzel As String = String.Empty
    Dim _wkzMIGROS As String = String.Empty

    Public _dateinameTestreport As String = String.Empty
    Dim _testreport As String = String.Empty


    ''' <summary>
    ''' Bound 21 gives 22 Integer elements, indices 0 through 21. The language sets each to 0 when
    ''' the object is created, so an untouched slot reads 0.
    ''' </summary>
    Dim _EDIFehlerVektor(21) As Integer
    ''' <summary>
    ''' This array has the same five-slot layout, indices 0 to 4, as the Decimal tax arrays. An
    ''' index valid for _ReliMwBetrag is therefore valid here too.
    ''' </summary>
    Dim _ReliSteuercode(4) As Integer

End Class
