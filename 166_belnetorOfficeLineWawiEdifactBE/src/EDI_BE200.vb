' Holds one EDI_BE200 record, made up of Short counters, Double quantities and amounts, string
' codes and texts, a Fehlernummer and FehlerText pair, and a collection of user-defined fields; a
' list type for such records sits alongside. Values move in and out only through plain get/set
' properties. Clear returns every field to its starting value, with MENGEN_ART going back to -1
' rather than 0, and installs a fresh field collection. The default indexer reads and writes
' user-defined field values by name. EDI_BE200col.Add copies each property into a new record
' before storing it, sharing only the collection reference with the source.
Imports System.Collections.Generic
Imports Renlarex.OfficeLine.Engine
Imports System.Runtime.InteropServices

''' <summary>
''' ComVisible(False) hides the type from COM clients. A new instance has 0 in every numeric field
''' except MENGEN_ART, String.Empty in every string field, and no field collection yet.
''' </summary>
<ComVisible(False)> Public Class EDI_BE200
    ''' <summary>
    ''' POS_NR, U_POS_NR and POS_NR_AUFTRAG are Short, so they hold -32768 to 32767. Converting a
    ''' larger Integer such as 40000 into one of them raises an OverflowException at the conversion,
    ''' before the setter runs.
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

    ''' <summary>
    ''' Quantities are Double and start at 0. No property checks the sign or relates MENGE_BESTELL,
    ''' MENGE_GRATIS and MENGE_GELIEF to one another.
    ''' </summary>
    Private _mMENGE_BESTELL As Double
    Private _mMENGE_GRATIS As Double
    Private _mMENGEN_EINHEIT As String = String.Empty
    ''' <summary>
    ''' Starts at -1, unlike the other numeric fields, so an untouched record reports -1 here, not
    ''' 0.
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
    ''' Amounts are stored exactly as set, and none of the four is derived from the others here.
    ''' Keeping POS_NETTO_BETR, POS_ZU_AB_GES, POS_STEUER_BETR and POS_BRUTTO_BETR consistent is
    ''' left to whoever fills them.
    ''' </summary>
    Private _mPOS_NETTO_BETR As Double
    Private _mPOS_BRUTTO_BETR As Double
    Private _mPOS_ZU_AB_GES As Double
    Private _mPOS_STEUER_BETR As Double

    Private _mPFANDARTIKEL As String = String.Empty
    Private _mELBELORArtikelnummer As String = String.Empty

    Private _mFehlernummer As Integer
    Private _mFehlerText As String = String.Empty

    ' weitere Userdefined Felder
    Private _mcolUserProperties As UserDefinedFieldCollection

    ''' <summary>
    ''' Leaves every field at its declared initial value, including MENGEN_ART at -1 and no field
    ''' collection.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Must write the same values as the field initializers so that a cleared record matches a new
    ''' one; the only non-zero default is MENGEN_ART.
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
        ' Same -1 as the declaration, so change both together.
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

        ' Replaces the collection rather than emptying it. A record stored earlier by
        ' EDI_BE200col.Add that shares the old collection keeps its user-defined fields.
        _mcolUserProperties = New UserDefinedFieldCollection

    End Sub


    ''' <summary>
    ''' A pass-through like the other scalar properties, with no range, sign or format check and no
    ''' link to U_POS_NR or POS_NR_AUFTRAG.
    ''' </summary>
    Public Property POS_NR() As Short
        Get
            Return _mPOS_NR
        End Get
        Set(ByVal Value As Short)
            _mPOS_NR = Value
        End Set
    End Property

    Public Property U_POS_ANZEIGER() As String
        Get
            Return _mU_POS_ANZEIGER
        End Get
        Set(ByVal Value As String)
            _mU_POS_ANZEIGER = Value
        End Set
    End Property

    Public Property U_POS_NR() As Short
        Get
            Return _mU_POS_NR
        End Get
        Set(ByVal Value As Short)
            _mU_POS_NR = Value
        End Set
    End Property

    Public Property U_POS_ZUORDNUNG() As String
        Get
            Return _mU_POS_ZUORDNUNG
        End Get
        Set(ByVal Value As String)
            _mU_POS_ZUORDNUNG = Value
        End Set
    End Property


    Public Property EAN_NR() As String
        Get
            Return _mEAN_NR
        End Get
        Set(ByVal Value As String)
            _mEAN_NR = Value
        End Set
    End Property

    Public Property UPC_NR() As String
        Get
            Return _mUPC_NR
        End Get
        Set(ByVal Value As String)
            _mUPC_NR = Value
        End Set
    End Property

    Public Property BY_ARTIKEL_NR() As String
        Get
            Return _mBY_ARTIKEL_NR
        End Get
        Set(ByVal Value As String)
            _mBY_ARTIKEL_NR = Value
        End Set
    End Property

    Public Property SU_ARTIKEL_NR() As String
        Get
            Return _mSU_ARTIKEL_NR
        End Get
        Set(ByVal Value As String)
            _mSU_ARTIKEL_NR = Value
        End Set
    End Property

    Public Property ISBN_NR() As String
        Get
            Return _mISBN_NR
        End Get
        Set(ByVal Value As String)
            _mISBN_NR = Value
        End Set
    End Property

    Public Property ARTIKEL_BEZ_1() As String
        Get
            Return _mARTIKEL_BEZ_1
        End Get
        Set(ByVal Value As String)
            _mARTIKEL_BEZ_1 = Value
        End Set
    End Property

    Public Property ARTIKEL_BEZ_2() As String
        Get
            Return _mARTIKEL_BEZ_2
        End Get
        Set(ByVal Value As String)
            _mARTIKEL_BEZ_2 = Value
        End Set
    End Property

    Public Property MENGE_BESTELL() As Double
        Get
            Return _mMENGE_BESTELL
        End Get
        Set(ByVal Value As Double)
            _mMENGE_BESTELL = Value
        End Set
    End Property

    Public Property MENGE_GRATIS() As Double
        Get
            Return _mMENGE_GRATIS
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
            Return _mLAGERFAEHIGKEIT
        End Get
        Set(ByVal Value As String)
            _mLAGERFAEHIGKEIT = Value
        End Set
    End Property


    Public Property ART_BEZ_TYP() As String
        Get
            Return _mART_BEZ_TYP
        End Get
        Set(ByVal Value As String)
            _mART_BEZ_TYP = Value
        End Set
    End Property

    Public Property ART_EIGENSCH() As String
        Get
            Return _mART_EIGENSCH
        End Get
        Set(ByVal Value As String)
            _mART_EIGENSCH = Value
        End Set
    End Property

    Public Property MENGE_QUALIF() As String
        Get
            Return _mMENGE_QUALIF
        End Get
        Set(ByVal Value As String)
            _mMENGE_QUALIF = Value
        End Set
    End Property

    Public Property HANDLUNGSAUF() As String
        Get
            Return _mHANDLUNGSAUF
        End Get
        Set(ByVal Value As String)
            _mHANDLUNGSAUF = Value
        End Set
    End Property

    Public Property POS_NR_AUFTRAG() As Short
        Get
            Return _mPOS_NR_AUFTRAG
        End Get
        Set(ByVal Value As Short)
            _mPOS_NR_AUFTRAG = Value
        End Set
    End Property

    Public Property EINHEIT_TYP() As String
        Get
            Return _mEINHEIT_TYP
        End Get
        Set(ByVal Value As String)
            _mEINHEIT_TYP = Value
        End Set
    End Property

    Public Property STRUKTUR() As String
        Get
            Return _mSTRUKTUR
        End Get
        Set(ByVal Value As String)
            _mSTRUKTUR = Value
        End Set
    End Property

    Public Property MENGE_GELIEF() As Double
        Get
            Return _mMENGE_GELIEF
        End Get
        Set(ByVal Value As Double)
            _mMENGE_GELIEF = Value
        End Set
    End Property

    Public Property LERRGUT() As String
        Get
            Return _mLERRGUT
        End Get
        Set(ByVal Value As String)
            _mLERRGUT = Value
        End Set
    End Property

    Public Property POS_NETTO_BETR() As Double
        Get
            Return _mPOS_NETTO_BETR
        End Get
        Set(ByVal Value As Double)
            _mPOS_NETTO_BETR = Value
        End Set
    End Property

    Public Property POS_BRUTTO_BETR() As Double
        Get
            Return _mPOS_BRUTTO_BETR
        End Get
        Set(ByVal Value As Double)
            _mPOS_BRUTTO_BETR = Value
        End Set
    End Property

    Public Property POS_ZU_AB_GES() As Double
        Get
            Return _mPOS_ZU_AB_GES
        End Get
        Set(ByVal Value As Double)
            _mPOS_ZU_AB_GES = Value
        End Set
    End Property

    Public Property POS_STEUER_BETR() As Double
        Get
            Return _mPOS_STEUER_BETR
        End Get
        Set(ByVal Value As Double)
            _mPOS_STEUER_BETR = Value
        End Set
    End Property

    Public Property PFANDARTIKEL() As String
        Get
            Return _mPFANDARTIKEL
        End Get
        Set(ByVal Value As String)
            _mPFANDARTIKEL = Value
        End Set
    End Property

    Public Property ELBELORArtikelnummer() As String
        Get
            Return _mELBELORArtikelnummer
        End Get
        Set(ByVal Value As String)
            _mELBELORArtikelnummer = Value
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
    ''' Creates and keeps a new collection when none exists, so it never returns Nothing and callers
    ''' need no null check.
    ''' </summary>
    Public Property UserProperties() As UserDefinedFieldCollection
        Get
            If _mcolUserProperties Is Nothing Then _mcolUserProperties = New UserDefinedFieldCollection
            Return _mcolUserProperties
        End Get
        Set(ByVal Value As UserDefinedFieldCollection)
            ' Stores the given reference, not a copy. Nothing is accepted and makes the next Get
            ' build a new collection.
            _mcolUserProperties = Nothing
            _mcolUserProperties = Value
        End Set
    End Property

    ''' <summary>
    ''' Default property: line("name") gets or sets a user-defined field's value by name via
    ''' UserProperties.
    ''' </summary>
    Default Public Property UserDefinedProperty(ByVal name As String) As Object
        Get
            ' For a name the collection does not report as present, the getter returns
            ' DBNull.Value; for example, line("missing") gives DBNull.Value rather than Nothing.
            Dim udp As Object = DBNull.Value
            If Me.UserProperties.Contains(name) Then
                Dim f As UserDefinedField = Me.UserProperties(name)
                udp = f.Value
            End If
            Return udp
        End Get
        Set(ByVal Value As Object)
            ' Setting an unknown name is ignored without error. A field must already be in
            ' UserProperties before this setter can change it.
            If Me.UserProperties.Contains(name) Then
                Dim f As UserDefinedField = Me.UserProperties(name)
                f.Value = Value
            End If
        End Set
    End Property

End Class

''' <summary>
''' A list of EDI_BE200 whose Add stores a copy, so the caller can keep reusing and clearing its own
''' instance after adding it.
''' </summary>
<ComVisible(False)> Public Class EDI_BE200col
    Inherits List(Of EDI_BE200)

    ''' <summary>
    ''' This hides List.Add rather than overriding it, since that method is not overridable. Only
    ''' calls through an EDI_BE200col reference copy the record; calls through a List(Of EDI_BE200)
    ''' variable, Insert, AddRange or the indexer store the caller's object. A bestx of Nothing
    ''' throws NullReferenceException on the first property read and adds nothing.
    ''' </summary>
    Public Overloads Sub Add(ByRef bestx As EDI_BE200)
        Dim B As EDI_BE200 = New EDI_BE200

        B.ART_BEZ_TYP = bestx.ART_BEZ_TYP
        B.ART_EIGENSCH = bestx.ART_EIGENSCH
        B.ARTIKEL_BEZ_1 = bestx.ARTIKEL_BEZ_1
        B.ARTIKEL_BEZ_2 = bestx.ARTIKEL_BEZ_2
        B.BY_ARTIKEL_NR = bestx.BY_ARTIKEL_NR
        B.EAN_NR = bestx.EAN_NR
        B.EINHEIT_TYP = bestx.EINHEIT_TYP
        B.HANDLUNGSAUF = bestx.HANDLUNGSAUF
        B.ISBN_NR = bestx.ISBN_NR
        B.LAGERFAEHIGKEIT = bestx.LAGERFAEHIGKEIT
        B.LERRGUT = bestx.LERRGUT
        B.MENGE_BESTELL = bestx.MENGE_BESTELL
        B.MENGE_GELIEF = bestx.MENGE_GELIEF
        B.MENGE_GRATIS = bestx.MENGE_GRATIS
        B.MENGE_QUALIF = bestx.MENGE_QUALIF
        B.MENGEN_EINHEIT = bestx.MENGEN_EINHEIT
        B.MENGEN_ART = bestx.MENGEN_ART
        B.POS_NETTO_BETR = bestx.POS_NETTO_BETR
        B.POS_NR = bestx.POS_NR
        B.POS_NR_AUFTRAG = bestx.POS_NR_AUFTRAG
        B.STRUKTUR = bestx.STRUKTUR
        B.SU_ARTIKEL_NR = bestx.SU_ARTIKEL_NR
        B.U_POS_ANZEIGER = bestx.U_POS_ANZEIGER
        B.U_POS_NR = bestx.U_POS_NR
        B.U_POS_ZUORDNUNG = bestx.U_POS_ZUORDNUNG
        B.UPC_NR = bestx.UPC_NR
        B.POS_BRUTTO_BETR = bestx.POS_BRUTTO_BETR
        B.POS_ZU_AB_GES = bestx.POS_ZU_AB_GES
        B.POS_STEUER_BETR = bestx.POS_STEUER_BETR
        B.PFANDARTIKEL = bestx.PFANDARTIKEL
        B.ELBELORArtikelnummer = bestx.ELBELORArtikelnummer
        ' Only the reference is copied, so B and bestx share one collection. Adding or removing
        ' fields through either record changes both, until one of them calls Clear or assigns
        ' UserProperties. Reading bestx.UserProperties here creates a collection on bestx if it
        ' had none.
        B.UserProperties = bestx.UserProperties
        B.Fehlernummer = bestx.Fehlernummer
        B.FehlerText = bestx.FehlerText

        ' The list holds B, never bestx, so later scalar changes to bestx leave this entry as it
        ' was.
        MyBase.Add(B)
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

End Class
