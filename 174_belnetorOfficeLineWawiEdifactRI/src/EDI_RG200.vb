' Holds one record of item-level values as plain fields behind read-write properties, together
' with a bag of named user-defined fields and a reserved extension entry point. Callers fill the
' properties, and Clear puts every field back to its starting value so that one instance can be
' refilled for the next record. Mengenart is the one numeric field that starts at, and resets to,
' -1 instead of 0. The user-defined collection is created on the first read of UserProperties, and
' the default indexed property reads or writes single entries of it by name. vntUniversal accepts
' no function code and always raises an error.
Imports Renlarex.OfficeLine

''' <summary>
''' None of the setters validate or convert. Whatever the caller assigns is stored and returned
''' unchanged, including Nothing for a String, which replaces the String.Empty default, or a
''' negative quantity or amount.
''' </summary>
Public Class EDI_RG200
    Private _mPositionsnummer As Integer
    Private _mUnterpositionsnummer As Integer
    Private _mEAN_Fakturiereinheit As String = String.Empty
    Private _mUPC_Fakturiereinheit As String = String.Empty
    Private _mArtikelnummerdesKunden As String = String.Empty
    Private _mArtikelnummerdesLieferanten As String = String.Empty
    Private _mProduktWarengruppe As String = String.Empty
    Private _mArtikelbezeichnung1 As String = String.Empty
    Private _mArtikelbezeichnung2 As String = String.Empty
    Private _mArtikelgroesse As String = String.Empty
    Private _mArtikelfarbe As String = String.Empty
    Private _mArtikelsorte As String = String.Empty
    Private _mArtikelHandelsklasse As String = String.Empty
    Private _mBerechneteMenge As Double
    Private _mMengeneinheit As String = String.Empty
    ''' <summary>
    ''' -1 is the unset marker for this field, unlike the 0 used by every other numeric field. Clear
    ''' restores -1 as well, so the initializer and Clear must stay in step if either changes.
    ''' </summary>
    Private _mMengenart As Short = -1
    Private _mgelieferteMenge As Double
    Private _mGratisMenge As Double
    Private _mMengejeGebinde As Double
    Private _mWaehrung As String = String.Empty
    ''' <summary>
    ''' Stored exactly as assigned. The class does not say whether a rate is a percentage such as 19
    ''' or a fraction such as 0.19, and it computes no tax from it.
    ''' </summary>
    Private _mMWStSatzdesArtikels As Double
    Private _mNettoStueckpreis As Double
    Private _mBruttoStueckpreis As Double
    Private _mVerkaufspreisjeEinheit As Double
    Private _mAktionspreisjeEinheit As Double
    Private _mKatalogListenpreisjeEinheit As Double
    Private _mPreisbasis As Integer
    ''' <summary>
    ''' The value and amount fields are never computed here from price times quantity or from the
    ''' tax rate. Each is stored as given, so nothing in this class checks that NettoWarenwert,
    ''' BruttoWarenwert and GesamtsteuerbetragjePosition agree with one another.
    ''' </summary>
    Private _mNettoWarenwert As Double
    Private _mBruttoWarenwert As Double
    Private _mVerkaufswert As Double
    Private _mSchwundbetrag As Double
    Private _mSummeArtikelzuUndAbschlaege As Double
    Private _mGesamtsteuerbetragjePosition As Double
    Private _mKennzeichenLeergut As String = String.Empty
    ''' <summary>
    ''' Integer, unlike the Double quantities, so a fractional number of packages cannot be held
    ''' here.
    ''' </summary>
    Private _mAnzahlVerpackungen As Integer
    Private _mKennzeichenGebinde As String = String.Empty
    Private _mKennzeichenFakturiereinheit As String = String.Empty
    Private _mNummerderAktionsvariante As String = String.Empty
    Private _mZolltarifnummer As String = String.Empty
    Private _mSerienNummer As String = String.Empty
    Private _mChargenNummer As String = String.Empty

    Private _mELBELORArtikelnummer As String = String.Empty
    ''' <summary>
    ''' Fehlernummer and FehlerText start at 0 and String.Empty, and no code in this class sets
    ''' them. They carry only what a caller assigns.
    ''' </summary>
    Private _mFehlernummer As Integer
    Private _mFehlerText As String = String.Empty
    ''' <summary>
    ''' Starts as Nothing. The UserProperties getter creates the collection on first access, so code
    ''' should read it through that property rather than through the field.
    ''' </summary>
    Private _mcolUserProperties As Engine.UserDefinedFieldCollection

    ''' <summary>
    ''' Restores every field to its initial value so one instance can be reused for the next record.
    ''' The user-defined collection is replaced with a new instance rather than emptied. Any other
    ''' object still holding the old reference keeps its entries, including the copy that
    ''' EDI_RG200col.Add stores, because Add hands that copy the same collection reference.
    ''' </summary>
    Public Sub Clear()
        ' Numeric fields go back to 0 except _mMengenart, which returns to its -1 unset marker.
        _mPositionsnummer = 0
        _mUnterpositionsnummer = 0
        _mEAN_Fakturiereinheit = String.Empty
        _mUPC_Fakturiereinheit = String.Empty
        _mArtikelnummerdesKunden = String.Empty
        _mArtikelnummerdesLieferanten = String.Empty
        _mProduktWarengruppe = String.Empty
        _mArtikelbezeichnung1 = String.Empty
        _mArtikelbezeichnung2 = String.Empty
        _mArtikelgroesse = String.Empty
        _mArtikelfarbe = String.Empty
        _mArtikelsorte = String.Empty
        _mArtikelHandelsklasse = String.Empty
        _mBerechneteMenge = 0
        _mMengeneinheit = String.Empty
        _mMengenart = -1
        _mgelieferteMenge = 0
        _mGratisMenge = 0
        _mMengejeGebinde = 0
        _mWaehrung = String.Empty
        _mMWStSatzdesArtikels = 0
        _mNettoStueckpreis = 0
        _mBruttoStueckpreis = 0
        _mVerkaufspreisjeEinheit = 0
        _mAktionspreisjeEinheit = 0
        _mKatalogListenpreisjeEinheit = 0
        _mPreisbasis = 0
        _mNettoWarenwert = 0
        _mBruttoWarenwert = 0
        _mVerkaufswert = 0
        _mSchwundbetrag = 0
        _mSummeArtikelzuUndAbschlaege = 0
        _mGesamtsteuerbetragjePosition = 0
        _mKennzeichenLeergut = String.Empty
        _mAnzahlVerpackungen = 0
        _mKennzeichenGebinde = String.Empty
        _mKennzeichenFakturiereinheit = String.Empty
        _mNummerderAktionsvariante = String.Empty
        _mZolltarifnummer = String.Empty
        _mSerienNummer = String.Empty
        _mChargenNummer = String.Empty
        ' The field initializer leaves this Nothing, while Clear builds a collection at once.
        ' Either way, the next read of UserProperties yields a fresh collection.
        _mcolUserProperties = New Engine.UserDefinedFieldCollection
        _mELBELORArtikelnummer = String.Empty
        _mFehlernummer = 0
        _mFehlerText = String.Empty
    End Sub
    ''' <summary>
    ''' Plain integer with no range check. 0 is both its initial value and its value after Clear.
    ''' </summary>
    Public Property Positionsnummer() As Integer
        Get
            Return _mPositionsnummer
        End Get
        Set(ByVal value As Integer)
            _mPositionsnummer = value
        End Set
    End Property
    Public Property Unterpositionsnummer() As Integer
        Get
            Return _mUnterpositionsnummer
        End Get
        Set(ByVal value As Integer)
            _mUnterpositionsnummer = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as text character for character. No length, digit or check test is made.
    ''' </summary>
    Public Property EAN_Fakturiereinheit() As String
        Get
            Return _mEAN_Fakturiereinheit
        End Get
        Set(ByVal value As String)
            _mEAN_Fakturiereinheit = value
        End Set
    End Property
    Public Property UPC_Fakturiereinheit() As String
        Get
            Return _mUPC_Fakturiereinheit
        End Get
        Set(ByVal value As String)
            _mUPC_Fakturiereinheit = value
        End Set
    End Property
    Public Property ArtikelnummerdesKunden() As String
        Get
            Return _mArtikelnummerdesKunden
        End Get
        Set(ByVal value As String)
            _mArtikelnummerdesKunden = value
        End Set
    End Property
    Public Property ArtikelnummerdesLieferanten() As String
        Get
            Return _mArtikelnummerdesLieferanten
        End Get
        Set(ByVal value As String)
            _mArtikelnummerdesLieferanten = value
        End Set
    End Property
    Public Property ProduktWarengruppe() As String
        Get
            Return _mProduktWarengruppe
        End Get
        Set(ByVal value As String)
            _mProduktWarengruppe = value
        End Set
    End Property
    Public Property Artikelbezeichnung1() As String
        Get
            Return _mArtikelbezeichnung1
        End Get
        Set(ByVal value As String)
            _mArtikelbezeichnung1 = value
        End Set
    End Property
    Public Property Artikelbezeichnung2() As String
        Get
            Return _mArtikelbezeichnung2
        End Get
        Set(ByVal value As String)
            _mArtikelbezeichnung2 = value
        End Set
    End Property
    Public Property Artikelgroesse() As String
        Get
            Return _mArtikelgroesse
        End Get
        Set(ByVal value As String)
            _mArtikelgroesse = value
        End Set
    End Property
    Public Property Artikelfarbe() As String
        Get
            Return _mArtikelfarbe
        End Get
        Set(ByVal value As String)
            _mArtikelfarbe = value
        End Set
    End Property
    Public Property Artikelsorte() As String
        Get
            Return _mArtikelsorte
        End Get
        Set(ByVal value As String)
            _mArtikelsorte = value
        End Set
    End Property
    Public Property ArtikelHandelsklasse() As String
        Get
            Return _mArtikelHandelsklasse
        End Get
        Set(ByVal value As String)
            _mArtikelHandelsklasse = value
        End Set
    End Property
    ''' <summary>
    ''' Quantities and amounts are Double, so sums over many records can carry binary rounding. No
    ''' rounding is applied here.
    ''' </summary>
    Public Property BerechneteMenge() As Double
        Get
            Return _mBerechneteMenge
        End Get
        Set(ByVal value As Double)
            _mBerechneteMenge = value
        End Set
    End Property
    Public Property Mengeneinheit() As String
        Get
            Return _mMengeneinheit
        End Get
        Set(ByVal value As String)
            _mMengeneinheit = value
        End Set
    End Property
    ''' <summary>
    ''' Returns -1 until a caller assigns a value. A test for "not set" should therefore compare
    ''' with -1, not 0.
    ''' </summary>
    Public Property Mengenart() As Short
        Get
            Return _mMengenart
        End Get
        Set(ByVal value As Short)
            _mMengenart = value
        End Set
    End Property
    Public Property gelieferteMenge() As Double
        Get
            Return _mgelieferteMenge
        End Get
        Set(ByVal value As Double)
            _mgelieferteMenge = value
        End Set
    End Property
    Public Property GratisMenge() As Double
        Get
            Return _mGratisMenge
        End Get
        Set(ByVal value As Double)
            _mGratisMenge = value
        End Set
    End Property
    Public Property MengejeGebinde() As Double
        Get
            Return _mMengejeGebinde
        End Get
        Set(ByVal value As Double)
            _mMengejeGebinde = value
        End Set
    End Property
    Public Property Waehrung() As String
        Get
            Return _mWaehrung
        End Get
        Set(ByVal value As String)
            _mWaehrung = value
        End Set
    End Property
    Public Property MWStSatzdesArtikels() As Double
        Get
            Return _mMWStSatzdesArtikels
        End Get
        Set(ByVal value As Double)
            _mMWStSatzdesArtikels = value
        End Set
    End Property
    Public Property NettoStueckpreis() As Double
        Get
            Return _mNettoStueckpreis
        End Get
        Set(ByVal value As Double)
            _mNettoStueckpreis = value
        End Set
    End Property
    Public Property BruttoStueckpreis() As Double
        Get
            Return _mBruttoStueckpreis
        End Get
        Set(ByVal value As Double)
            _mBruttoStueckpreis = value
        End Set
    End Property
    Public Property VerkaufspreisjeEinheit() As Double
        Get
            Return _mVerkaufspreisjeEinheit
        End Get
        Set(ByVal value As Double)
            _mVerkaufspreisjeEinheit = value
        End Set
    End Property
    Public Property AktionspreisjeEinheit() As Double
        Get
            Return _mAktionspreisjeEinheit
        End Get
        Set(ByVal value As Double)
            _mAktionspreisjeEinheit = value
        End Set
    End Property
    Public Property KatalogListenpreisjeEinheit() As Double
        Get
            Return _mKatalogListenpreisjeEinheit
        End Get
        Set(ByVal value As Double)
            _mKatalogListenpreisjeEinheit = value
        End Set
    End Property
    ''' <summary>
    ''' Integer that defaults to 0. Nothing here divides by it, so a 0 is stored without complaint,
    ''' and any consumer that divides a price by it has to handle that case itself.
    ''' </summary>
    Public Property Preisbasis() As Integer
        Get
            Return _mPreisbasis
        End Get
        Set(ByVal value As Integer)
            _mPreisbasis = value
        End Set
    End Property
    Public Property NettoWarenwert() As Double
        Get
            Return _mNettoWarenwert
        End Get
        Set(ByVal value As Double)
            _mNettoWarenwert = value
        End Set
    End Property
    Public Property BruttoWarenwert() As Double
        Get
            Return _mBruttoWarenwert
        End Get
        Set(ByVal value As Double)
            _mBruttoWarenwert = value
        End Set
    End Property
    Public Property Verkaufswert() As Double
        Get
            Return _mVerkaufswert
        End Get
        Set(ByVal value As Double)
            _mVerkaufswert = value
        End Set
    End Property
    Public Property Schwundbetrag() As Double
        Get
            Return _mSchwundbetrag
        End Get
        Set(ByVal value As Double)
            _mSchwundbetrag = value
        End Set
    End Property
    Public Property SummeArtikelzuUndAbschlaege() As Double
        Get
            Return _mSummeArtikelzuUndAbschlaege
        End Get
        Set(ByVal value As Double)
            _mSummeArtikelzuUndAbschlaege = value
        End Set
    End Property
    ''' <summary>
    ''' Stored on its own. It is not summed from other fields or checked against them.
    ''' </summary>
    Public Property GesamtsteuerbetragjePosition() As Double
        Get
            Return _mGesamtsteuerbetragjePosition
        End Get
        Set(ByVal value As Double)
            _mGesamtsteuerbetragjePosition = value
        End Set
    End Property
    ''' <summary>
    ''' Flag fields in this class are Strings, not Booleans. String.Empty is their unset value, and
    ''' no set of allowed codes is enforced.
    ''' </summary>
    Public Property KennzeichenLeergut() As String
        Get
            Return _mKennzeichenLeergut
        End Get
        Set(ByVal value As String)
            _mKennzeichenLeergut = value
        End Set
    End Property
    Public Property AnzahlVerpackungen() As Integer
        Get
            Return _mAnzahlVerpackungen
        End Get
        Set(ByVal value As Integer)
            _mAnzahlVerpackungen = value
        End Set
    End Property
    Public Property KennzeichenGebinde() As String
        Get
            Return _mKennzeichenGebinde
        End Get
        Set(ByVal value As String)
            _mKennzeichenGebinde = value
        End Set
    End Property
    Public Property KennzeichenFakturiereinheit() As String
        Get
            Return _mKennzeichenFakturiereinheit
        End Get
        Set(ByVal value As String)
            _mKennzeichenFakturiereinheit = value
        End Set
    End Property
    Public Property NummerderAktionsvariante() As String
        Get
            Return _mNummerderAktionsvariante
        End Get
        Set(ByVal value As String)
            _mNummerderAktionsvariante = value
        End Set
    End Property
    Public Property Zolltarifnummer() As String
        Get
            Return _mZolltarifnummer
        End Get
        Set(ByVal value As String)
            _mZolltarifnummer = value
        End Set
    End Property
    Public Property SerienNummer() As String
        Get
            Return _mSerienNummer
        End Get
        Set(ByVal value As String)
            _mSerienNummer = value
        End Set
    End Property
    Public Property ChargenNummer() As String
        Get
            Return _mChargenNummer
        End Get
        Set(ByVal value As String)
            _mChargenNummer = value
        End Set
    End Property

    Public Property ELBELORArtikelnummer() As String
        Get
            Return _mELBELORArtikelnummer
        End Get
        Set(ByVal value As String)
            _mELBELORArtikelnummer = value
        End Set
    End Property
    Public Property Fehlernummer() As Integer
        Get
            Return _mFehlernummer
        End Get
        Set(ByVal value As Integer)
            _mFehlernummer = value
        End Set
    End Property
    Public Property FehlerText() As String
        Get
            Return _mFehlerText
        End Get
        Set(ByVal value As String)
            _mFehlerText = value
        End Set
    End Property
    ''' <summary>
    ''' The getter creates the collection on first read, so it never returns Nothing, even on a
    ''' fresh instance. The setter stores the reference it is given. Assigning Nothing makes the
    ''' next read create a new empty collection, and assigning another record's collection makes
    ''' both records share that one object.
    ''' </summary>
    Public Property UserProperties() As Engine.UserDefinedFieldCollection
        Get
            If _mcolUserProperties Is Nothing Then _mcolUserProperties = New Engine.UserDefinedFieldCollection
            Return _mcolUserProperties
        End Get
        Set(ByVal value As Engine.UserDefinedFieldCollection)
            _mcolUserProperties = Nothing
            _mcolUserProperties = value
        End Set
    End Property
    '''<summary>
    ''' Returns If it exist the Userdefinedproperty of name
    ''' </summary>
    ''' <param name="name"></param>
    ''' <value>Value which should be setting</value>
    ''' <returns></returns>
    Public Default Property UserDefinedProperty(ByVal name As String) As Object
        Get
            ' An unknown name yields DBNull.Value instead of raising an error. A known name
            ' returns the stored value as it is, which may itself be Nothing, so the two cases
            ' stay distinguishable.
            Dim vnt As Object = System.DBNull.Value
            ' Contains is checked before indexing, so a missing name never reaches the
            ' collection's indexer.
            If UserProperties.Contains(name) Then
                Dim item As Engine.UserDefinedField = UserProperties(name)
                vnt = item.Value
            End If
            Return vnt

        End Get
        Set(ByVal value As Object)
            ' Setting an unknown name does nothing: no entry is added and no error is raised.
            ' Example: item("X") = 5, when X is not in UserProperties, leaves the collection
            ' unchanged, and a later read of item("X") returns DBNull.Value.
            If UserProperties.Contains(name) Then
                Dim item As Engine.UserDefinedField = UserProperties(name)
                item.Value = value
            End If
        End Set
    End Property

    '* Universelle Methode zur Bereitstellung erweiterter Funktionen
    '* ohne Eingriff in das Klassenmodell.
    '* Rückgabewerte je nach Zweck als Variant oder Object typisieren!
    Public Function vntUniversal(ByVal vlngFunction As Integer, ByRef rvntParams() As Object) As Object
        '** Immer mit Error-Handler arbeiten und ggf. selbst auf Fehlerfälle reagieren!
        Select Case vlngFunction
            ' With no other Case branch, every function code lands here. Every call therefore
            ' raises run-time error 5 and returns nothing, and rvntParams is never read.
            Case Else
                 ' Str puts a leading space before a non-negative number, and LTrim removes it.
                 ' Code 7 becomes " 7" and then "7", so the message ends in "Funktion 7!". For -3,
                 ' Str gives "-3" with no space to remove.
                 Err.Raise(5, "abaEDI2RIImport EDI_RG200 (vntUniversal)", "Nicht unterstützte Funktion " & LTrim(Str(vlngFunction)) & "!")
        End Select
     End Function

End Class
