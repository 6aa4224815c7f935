' Models one record as a mutable set of string, Short and Double fields, an error number with its
' text, a Short counter and a lazily created collection of user-defined fields. Values go in and
' come out unchanged through the property setters and getters. Clear restores the field defaults
' and swaps in a new empty collection, so one instance can be reused for the next record.
' User-defined fields are reached as a whole through UserProperties, or by name through the
' default indexed property, which touches only fields already present. vntUniversal takes a
' function code and a parameter array, and raises an error for every code.
Option Strict Off
Option Explicit On
Imports Renlarex.OfficeLine.Engine

''' <summary>
''' ComVisible(False) keeps this class out of what COM clients can see, whatever the assembly-level
''' setting.
''' </summary>
<System.Runtime.InteropServices.ComVisible(FALSE)> Public Class EDI_SR200

    ''' <summary>
    ''' Short fields start at 0 and Double fields at 0.0 by the language defaults, and Clear sets
    ''' them back to the same values.
    ''' </summary>
    Private _mPOS_NR As Short
    Private _mU_POS_ANZEIGER As String = String.Empty
    Private _mU_POS_NR As Short
    Private _mU_POS_ZUORDNUNG As String = String.Empty
    Private _mEAN_NR As String = String.Empty
    Private _mUPC_NR As String = String.Empty
    Private _mBY_ARTIKEL_NR As String = String.Empty
    Private _mSU_ARTIKEL_NR As String = String.Empty
    Private _mISBN_NR As String = String.Empty
    Private _mARTIKEL_BEZ_1 As String = String.Empty
    Private _mARTIKEL_BEZ_2 As String = String.Empty
    Private _mMENGE_BESTELL As Double
    Private _mMENGE_GRATIS As Double
    Private _mMENGEN_EINHEIT As String = String.Empty
    ''' <summary>
    ''' Unlike the other numeric fields, this one starts at -1 and Clear restores -1, so a 0 here is
    ''' a value a caller set rather than the untouched default.
    ''' </summary>
    Private _mMENGEN_ART As Short = -1
    Private _mLAGERFAEHIGKEIT As String = String.Empty
    Private _mART_BEZ_TYP As String = String.Empty
    Private _mART_EIGENSCH As String = String.Empty
    Private _mMENGE_QUALIF As String = String.Empty
    Private _mHANDLUNGSAUF As String = String.Empty
    Private _mPOS_NR_AUFTRAG As Short
    Private _mEINHEIT_TYP As String = String.Empty
    Private _mSTRUKTUR As String = String.Empty
    Private _mMENGE_GELIEF As Double
    Private _mLERRGUT As String = String.Empty
    ''' <summary>
    ''' Amounts are Double, so arithmetic on them is binary floating point. For example, 0.1 + 0.2
    ''' gives 0.30000000000000004, and any rounding to a fixed number of decimals is left to the
    ''' caller.
    ''' </summary>
    Private _mPOS_NETTO_BETR As Double
    Private _mPOS_BRUTTO_BETR As Double
    Private _mPOS_ZU_AB_GES As Double
    Private _mPOS_STEUER_BETR As Double
    Private _mPFANDARTIKEL As String = String.Empty
    Private _mELBELORArtikelnummer As String = String.Empty
    Private _mFehlernummer As Integer
    Private _mFehlerText As String = String.Empty


    ''' <summary>
    ''' Short counter that is stored as given and reset to 0 by Clear.
    ''' </summary>
    Private _mBelegezaehler As Short

    ''' <summary>
    ''' Starts as Nothing. It is created on first access through UserProperties or by Clear, which
    ''' is why the class reaches it through the property.
    ''' </summary>
    Private _mcolUserProperties As UserDefinedFieldCollection

    ''' <summary>
    ''' Resets every field to its starting value so the instance can be reused. Strings become
    ''' String.Empty, numbers become 0 except MENGEN_ART, and the error state is cleared.
    ''' </summary>
    Public Sub Clear()
        _mPOS_NR = 0
        _mU_POS_ANZEIGER = String.Empty
        _mU_POS_NR = 0
        _mU_POS_ZUORDNUNG = String.Empty
        _mEAN_NR = String.Empty
        _mUPC_NR = String.Empty
        _mBY_ARTIKEL_NR = String.Empty
        _mSU_ARTIKEL_NR = String.Empty
        _mISBN_NR = String.Empty
        _mARTIKEL_BEZ_1 = String.Empty
        _mARTIKEL_BEZ_2 = String.Empty
        _mMENGE_BESTELL = 0
        _mMENGE_GRATIS = 0
        _mMENGEN_EINHEIT = String.Empty
        ' -1 matches the field initializer, so a cleared instance and a newly constructed one
        ' agree on this value.
        _mMENGEN_ART = -1
        _mLAGERFAEHIGKEIT = String.Empty
        _mART_BEZ_TYP = String.Empty
        _mART_EIGENSCH = String.Empty
        _mMENGE_QUALIF = String.Empty
        _mHANDLUNGSAUF = String.Empty
        _mPOS_NR_AUFTRAG = 0
        _mEINHEIT_TYP = String.Empty
        _mSTRUKTUR = String.Empty
        _mMENGE_GELIEF = 0
        _mLERRGUT = String.Empty
        _mPOS_NETTO_BETR = 0
        _mPOS_BRUTTO_BETR = 0
        _mPOS_ZU_AB_GES = 0
        _mPOS_STEUER_BETR = 0
        _mPFANDARTIKEL = String.Empty
        _mELBELORArtikelnummer = String.Empty
        _mFehlernummer = 0
        _mFehlerText = String.Empty

        _mBelegezaehler = 0

        ' A fresh collection replaces the old one instead of emptying it, so copies made by
        ' EDI_SR200col.Add that share the old collection keep their fields.
        _mcolUserProperties = New UserDefinedFieldCollection
    End Sub

    Public Property Belegezaehler() As Short
        Get
            Belegezaehler = _mBelegezaehler
        End Get
        Set(ByVal Value As Short)
            _mBelegezaehler = Value
        End Set
    End Property
    ''' <summary>
    ''' This and the following properties pass values through unchanged. A caller converting a
    ''' number outside -32768 to 32767 to Short, for example 40000, gets an OverflowException before
    ''' the setter runs.
    ''' </summary>
    Public Property POS_NR() As Short
        Get
            POS_NR = _mPOS_NR
        End Get
        Set(ByVal Value As Short)
            _mPOS_NR = Value
        End Set
    End Property
    Public Property U_POS_ANZEIGER() As String
        Get
            U_POS_ANZEIGER = _mU_POS_ANZEIGER
        End Get
        Set(ByVal Value As String)
            _mU_POS_ANZEIGER = Value
        End Set
    End Property
    Public Property U_POS_NR() As Short
        Get
            U_POS_NR = _mU_POS_NR
        End Get
        Set(ByVal Value As Short)
            _mU_POS_NR = Value
        End Set
    End Property
    Public Property U_POS_ZUORDNUNG() As String
        Get
            U_POS_ZUORDNUNG = _mU_POS_ZUORDNUNG
        End Get
        Set(ByVal Value As String)
            _mU_POS_ZUORDNUNG = Value
        End Set
    End Property
    Public Property EAN_NR() As String
        Get
            EAN_NR = _mEAN_NR
        End Get
        Set(ByVal Value As String)
            _mEAN_NR = Value
        End Set
    End Property
    Public Property UPC_NR() As String
        Get
            UPC_NR = _mUPC_NR
        End Get
        Set(ByVal Value As String)
            _mUPC_NR = Value
        End Set
    End Property
    Public Property BY_ARTIKEL_NR() As String
        Get
            BY_ARTIKEL_NR = _mBY_ARTIKEL_NR
        End Get
        Set(ByVal Value As String)
            _mBY_ARTIKEL_NR = Value
        End Set
    End Property
    Public Property SU_ARTIKEL_NR() As String
        Get
            SU_ARTIKEL_NR = _mSU_ARTIKEL_NR
        End Get
        Set(ByVal Value As String)
            _mSU_ARTIKEL_NR = Value
        End Set
    End Property
    Public Property ISBN_NR() As String
        Get
            ISBN_NR = _mISBN_NR
        End Get
        Set(ByVal Value As String)
            _mISBN_NR = Value
        End Set
    End Property
    Public Property ARTIKEL_BEZ_1() As String
        Get
            ARTIKEL_BEZ_1 = _mARTIKEL_BEZ_1
        End Get
        Set(ByVal Value As String)
            _mARTIKEL_BEZ_1 = Value
        End Set
    End Property
    Public Property ARTIKEL_BEZ_2() As String
        Get
            ARTIKEL_BEZ_2 = _mARTIKEL_BEZ_2
        End Get
        Set(ByVal Value As String)
            _mARTIKEL_BEZ_2 = Value
        End Set
    End Property
    Public Property MENGE_BESTELL() As Double
        Get
            MENGE_BESTELL = _mMENGE_BESTELL
        End Get
        Set(ByVal Value As Double)
            _mMENGE_BESTELL = Value
        End Set
    End Property
    Public Property MENGE_GRATIS() As Double
        Get
            MENGE_GRATIS = _mMENGE_GRATIS
        End Get
        Set(ByVal Value As Double)
            _mMENGE_GRATIS = Value
        End Set
    End Property
    Public Property MENGEN_EINHEIT() As String
        Get
            Return _mMENGEN_EINHEIT
        End Get
        Set(ByVal Value As String)
            _mMENGEN_EINHEIT = Value
        End Set
    End Property
    Public Property MENGEN_ART() As Short
        Get
            Return _mMENGEN_ART
        End Get
        Set(ByVal Value As Short)
            _mMENGEN_ART = Value
        End Set
    End Property
    Public Property LAGERFAEHIGKEIT() As String
        Get
            LAGERFAEHIGKEIT = _mLAGERFAEHIGKEIT
        End Get
        Set(ByVal Value As String)
            _mLAGERFAEHIGKEIT = Value
        End Set
    End Property
    Public Property ART_BEZ_TYP() As String
        Get
            ART_BEZ_TYP = _mART_BEZ_TYP
        End Get
        Set(ByVal Value As String)
            _mART_BEZ_TYP = Value
        End Set
    End Property
    Public Property ART_EIGENSCH() As String
        Get
            ART_EIGENSCH = _mART_EIGENSCH
        End Get
        Set(ByVal Value As String)
            _mART_EIGENSCH = Value
        End Set
    End Property
    Public Property MENGE_QUALIF() As String
        Get
            MENGE_QUALIF = _mMENGE_QUALIF
        End Get
        Set(ByVal Value As String)
            _mMENGE_QUALIF = Value
        End Set
    End Property
    Public Property HANDLUNGSAUF() As String
        Get
            HANDLUNGSAUF = _mHANDLUNGSAUF
        End Get
        Set(ByVal Value As String)
            _mHANDLUNGSAUF = Value
        End Set
    End Property
    Public Property POS_NR_AUFTRAG() As Short
        Get
            POS_NR_AUFTRAG = _mPOS_NR_AUFTRAG
        End Get
        Set(ByVal Value As Short)
            _mPOS_NR_AUFTRAG = Value
        End Set
    End Property
    Public Property EINHEIT_TYP() As String
        Get
            EINHEIT_TYP = _mEINHEIT_TYP
        End Get
        Set(ByVal Value As String)
            _mEINHEIT_TYP = Value
        End Set
    End Property
    Public Property STRUKTUR() As String
        Get
            STRUKTUR = _mSTRUKTUR
        End Get
        Set(ByVal Value As String)
            _mSTRUKTUR = Value
        End Set
    End Property
    Public Property MENGE_GELIEF() As Double
        Get
            MENGE_GELIEF = _mMENGE_GELIEF
        End Get
        Set(ByVal Value As Double)
            _mMENGE_GELIEF = Value
        End Set
    End Property
    Public Property LERRGUT() As String
        Get
            LERRGUT = _mLERRGUT
        End Get
        Set(ByVal Value As String)
            _mLERRGUT = Value
        End Set
    End Property
    Public Property POS_NETTO_BETR() As Double
        Get
            POS_NETTO_BETR = _mPOS_NETTO_BETR
        End Get
        Set(ByVal Value As Double)
            _mPOS_NETTO_BETR = Value
        End Set
    End Property
    Public Property POS_BRUTTO_BETR() As Double
        Get
            POS_BRUTTO_BETR = _mPOS_BRUTTO_BETR
        End Get
        Set(ByVal Value As Double)
            _mPOS_BRUTTO_BETR = Value
        End Set
    End Property
    Public Property POS_ZU_AB_GES() As Double
        Get
            POS_ZU_AB_GES = _mPOS_ZU_AB_GES
        End Get
        Set(ByVal Value As Double)
            _mPOS_ZU_AB_GES = Value
        End Set
    End Property
    Public Property POS_STEUER_BETR() As Double
        Get
            POS_STEUER_BETR = _mPOS_STEUER_BETR
        End Get
        Set(ByVal Value As Double)
            _mPOS_STEUER_BETR = Value
        End Set
    End Property
    Public Property PFANDARTIKEL() As String
        Get
            PFANDARTIKEL = _mPFANDARTIKEL
        End Get
        Set(ByVal Value As String)
            _mPFANDARTIKEL = Value
        End Set
    End Property
    Public Property ELBELORArtikelnummer() As String
        Get
            ELBELORArtikelnummer = _mELBELORArtikelnummer
        End Get
        Set(ByVal Value As String)
            _mELBELORArtikelnummer = Value
        End Set
    End Property
    Public Property Fehlernummer() As Integer
        Get
            Fehlernummer = _mFehlernummer
        End Get
        Set(ByVal Value As Integer)
            _mFehlernummer = Value
        End Set
    End Property
    Public Property FehlerText() As String
        Get
            FehlerText = _mFehlerText
        End Get
        Set(ByVal Value As String)
            _mFehlerText = Value
        End Set
    End Property
    ''' <summary>
    ''' Creates an empty collection when none exists, so the getter never returns Nothing.
    ''' </summary>
    Public Property UserProperties() As UserDefinedFieldCollection
        Get
            If _mcolUserProperties Is Nothing Then
                _mcolUserProperties = New UserDefinedFieldCollection
            End If
            UserProperties = _mcolUserProperties
        End Get
        Set(ByVal Value As UserDefinedFieldCollection)
            ' Stores the given collection by reference, so the caller and this record share it.
            ' Assigning Nothing makes the next read create a new empty collection.
            _mcolUserProperties = Nothing
            _mcolUserProperties = Value
        End Set
    End Property
    ''' <summary>
    ''' Default indexed property, so rec("Name") reads or writes one user-defined field by name. A
    ''' name absent from the collection reads as DBNull.Value.
    ''' </summary>
    Default Public Property UserDefinedProperty(ByVal name As String) As Object
        Get
            Dim result As Object

            ' DBNull.Value is the result whenever the name is not found, including on a fresh
            ' instance whose collection has just been created empty.
            result = DBNull.Value
            If UserProperties.Contains(name) Then
                Dim xField1 As UserDefinedField

                xField1 = UserProperties.Item(name)
                result = xField1.Value
            End If
            UserDefinedProperty = result
        End Get
        Set(ByVal value As Object)
            ' Names not already in UserProperties are ignored on write: nothing is added and no
            ' error is raised.
            If UserProperties.Contains(name) Then
                Dim xField1 As UserDefinedField

                xField1 = UserProperties.Item(name)
                xField1.Value = value
            End If
        End Set
    End Property


    ''' <summary>
    ''' Entry point for numbered functions. The Select Case has only a Case Else branch, so every
    ''' value of vlngFunction, including 0 and negative numbers, raises error 5.
    ''' </summary>
    Function vntUniversal(ByVal vlngFunction As Integer, ByRef rvntParams() As Object) As Object
        Select Case vlngFunction

            Case Else
                ' Str puts a leading space before a non-negative number and LTrim removes it, so
                ' code 7 appears in the message as 7 followed by an exclamation mark. Err.Raise
                ' throws, and the caller receives error number 5 with the source text given here.
                Err.Raise(5, "OLInterface EDI_SR200 (vntUniversal)", "Nicht unterstützte Funktion " & LTrim(Str(vlngFunction)) & "!")
        End Select
        vntUniversal = Nothing
        Exit Function

    End Function


End Class
