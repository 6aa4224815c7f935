' Holds one position record with hierarchy ids, position numbers, article identifiers and
' descriptions, a Double quantity and sales price, a Mengenart code starting at -1, and two Fehler
' fields, plus user-defined fields; a list type stores copies. A caller fills an instance and
' passes it to the list's Add, which builds a new instance field by field, so the caller may clear
' and reuse its own. The user-defined field collection is shared between source and copy, and
' clear replaces it rather than emptying it, so stored copies keep their values. The collection
' type is written fully qualified because the engine namespace is not imported.
Imports System
<System.Runtime.InteropServices.ComVisible(False)> Public Class EDI_IL200

#Region "Felder"
    Private _mIL_Belegezaehler As Int16
    Private _mIL_HierarchieID As String = String.Empty
    Private _mIL_HierarchieStammID As String = String.Empty
    Private _mIL_VERSION As String = String.Empty
    ''' <summary>
    ''' Positionsnummer and PosNummerAuftrag are separate Integers; nothing here ties one to the
    ''' other or checks for duplicates across records.
    ''' </summary>
    Private _mIL_Positionsnummer As Integer
    Private _mIL_PosNummerAuftrag As Integer
    ''' <summary>
    ''' EAN and UPC are strings, so leading zeros are kept and no length or check digit is
    ''' validated.
    ''' </summary>
    Private _mIL_EAN As String = String.Empty
    Private _mIL_UPC As String = String.Empty
    Private _mIL_ArtikelnummerKunde As String = String.Empty
    Private _mIL_ArtikelnummerLieferant As String = String.Empty
    Private _mIL_Artikelbezeichnung1 As String = String.Empty
    Private _mIL_Artikelbezeichnung2 As String = String.Empty
    ''' <summary>
    ''' Unlike the string MengeJeGebinde, this quantity is a Double, which cannot hold every decimal
    ''' fraction exactly: 0.1 is stored as the nearest binary value, so summed quantities can show
    ''' small rounding residue.
    ''' </summary>
    Private _mIL_Menge As Double
    Private _mIL_Mengeneinheit As String = String.Empty
    ''' <summary>
    ''' Starts at -1 and clear sets it back to -1, so a fresh or cleared record reads -1 rather than
    ''' 0.
    ''' </summary>
    Private _mIL_Mengenart As Int16 = -1
    Private _mIL_MengeJeGebinde As String = String.Empty
    ''' <summary>
    ''' Also a Double, so prices carry the same binary rounding behaviour as the quantity.
    ''' </summary>
    Private _mIL_Verkaufspreis As Double
    Private _mIL_Artikelvarinate As Integer
    Private _mIL_Fehlernummer As Integer
    Private _mIL_Fehlertext As String = String.Empty

    ''' <summary>
    ''' Left Nothing until the UserProperties getter or clear creates it.
    ''' </summary>
    Private _mcolUserProperties As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
#End Region


#Region "Methoden"

    ''' <summary>
    ''' Restores the initializer values, including -1 for Mengenart, except that the collection
    ''' becomes a new empty object instead of Nothing.
    ''' </summary>
    Public Sub clear()
        _mIL_Belegezaehler = 0
        _mIL_HierarchieID = String.Empty
        _mIL_HierarchieStammID = String.Empty
        _mIL_VERSION = String.Empty
        _mIL_Positionsnummer = 0
        _mIL_PosNummerAuftrag = 0
        _mIL_EAN = String.Empty
        _mIL_UPC = String.Empty
        _mIL_ArtikelnummerKunde = String.Empty
        _mIL_ArtikelnummerLieferant = String.Empty
        _mIL_Artikelbezeichnung1 = String.Empty
        _mIL_Artikelbezeichnung2 = String.Empty
        ' 0R is a Double literal, matching the field's type.
        _mIL_Menge = 0R
        _mIL_Mengeneinheit = String.Empty
        _mIL_Mengenart = -1
        _mIL_MengeJeGebinde = String.Empty
        _mIL_Verkaufspreis = 0R
        _mIL_Artikelvarinate = 0
        _mIL_Fehlernummer = 0
        _mIL_Fehlertext = String.Empty

        _mcolUserProperties = New Renlarex.OfficeLine.Engine.UserDefinedFieldCollection()
    End Sub

#End Region

#Region "Eigenschaften"

    ''' <summary>
    ''' Int16 holds -32768..32767; converting a larger Integer such as 40000 throws
    ''' OverflowException at the caller.
    ''' </summary>
    Public Property IL_Belegezaehler() As Int16
        Get
            Return _mIL_Belegezaehler
        End Get
        Set(ByVal value As Int16)
            _mIL_Belegezaehler = value
        End Set
    End Property
    Public Property IL_HierarchieID() As String
        Get
            Return _mIL_HierarchieID
        End Get
        Set(ByVal value As String)
            _mIL_HierarchieID = value
        End Set
    End Property

    Public Property IL_HierarchieStammID() As String
        Get
            Return _mIL_HierarchieStammID
        End Get
        Set(ByVal value As String)
            _mIL_HierarchieStammID = value
        End Set
    End Property
    Public Property IL_VERSION() As String
        Get
            Return _mIL_VERSION
        End Get
        Set(ByVal value As String)
            _mIL_VERSION = value
        End Set
    End Property

    Public Property IL_Positionsnummer() As Integer
        Get
            Return _mIL_Positionsnummer
        End Get
        Set(ByVal value As Integer)
            _mIL_Positionsnummer = value
        End Set
    End Property
    Public Property IL_PosNummerAuftrag() As Integer
        Get
            Return _mIL_PosNummerAuftrag
        End Get
        Set(ByVal value As Integer)
            _mIL_PosNummerAuftrag = value
        End Set
    End Property
    Public Property IL_EAN() As String
        Get
            Return _mIL_EAN
        End Get
        Set(ByVal value As String)
            _mIL_EAN = value
        End Set
    End Property

    Public Property IL_UPC() As String
        Get
            Return _mIL_UPC
        End Get
        Set(ByVal value As String)
            _mIL_UPC = value
        End Set
    End Property
    Public Property IL_ArtikelnummerKunde() As String
        Get
            Return _mIL_ArtikelnummerKunde
        End Get
        Set(ByVal value As String)
            _mIL_ArtikelnummerKunde = value
        End Set
    End Property
    Public Property IL_ArtikelnummerLieferant() As String
        Get
            Return _mIL_ArtikelnummerLieferant
        End Get
        Set(ByVal value As String)
            _mIL_ArtikelnummerLieferant = value
        End Set
    End Property
    Public Property IL_Artikelbezeichnung1() As String
        Get
            Return _mIL_Artikelbezeichnung1
        End Get
        Set(ByVal value As String)
            _mIL_Artikelbezeichnung1 = value
        End Set
    End Property
    Public Property IL_Artikelbezeichnung2() As String
        Get
            Return _mIL_Artikelbezeichnung2
        End Get
        Set(ByVal value As String)
            _mIL_Artikelbezeichnung2 = value
        End Set
    End Property

    ''' <summary>
    ''' Any Double is stored as given, including negative values or NaN; no check happens here.
    ''' </summary>
    Public Property IL_Menge() As Double
        Get
            Return _mIL_Menge
        End Get
        Set(ByVal value As Double)
            _mIL_Menge = value
        End Set
    End Property
    Public Property IL_Mengeneinheit() As String
        Get
            Return _mIL_Mengeneinheit
        End Get
        Set(ByVal value As String)
            _mIL_Mengeneinheit = value
        End Set
    End Property
    ''' <summary>
    ''' The setter stores any Int16, so -1 and every other value pass through unchecked.
    ''' </summary>
    Public Property IL_Mengenart() As Int16
        Get
            Return _mIL_Mengenart
        End Get
        Set(ByVal value As Int16)
            _mIL_Mengenart = value
        End Set
    End Property
    Public Property IL_MengeJeGebinde() As String
        Get
            Return _mIL_MengeJeGebinde
        End Get
        Set(ByVal value As String)
            _mIL_MengeJeGebinde = value
        End Set
    End Property
    Public Property IL_Verkaufspreis() As Double
        Get
            Return _mIL_Verkaufspreis
        End Get
        Set(ByVal value As Double)
            _mIL_Verkaufspreis = value
        End Set
    End Property
    Public Property IL_Artikelvarinate() As Integer
        Get
            Return _mIL_Artikelvarinate
        End Get
        Set(ByVal value As Integer)
            _mIL_Artikelvarinate = value
        End Set
    End Property

    Public Property IL_Fehlernummer() As Integer
        Get
            Return _mIL_Fehlernummer
        End Get
        Set(ByVal value As Integer)
            _mIL_Fehlernummer = value
        End Set
    End Property

    Public Property IL_Fehlertext() As String
        Get
            Return _mIL_Fehlertext
        End Get
        Set(ByVal value As String)
            _mIL_Fehlertext = value
        End Set
    End Property

    ''' <summary>
    ''' The getter never returns Nothing, because it creates an empty collection on first read; the
    ''' setter keeps the given reference, so that collection stays shared with whoever passed it.
    ''' </summary>
    Public Property UserProperties() As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
        Get

            If _mcolUserProperties Is Nothing Then
                _mcolUserProperties = New Renlarex.OfficeLine.Engine.UserDefinedFieldCollection()
            End If
            Return _mcolUserProperties
        End Get
        Set(ByVal value As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection)

            _mcolUserProperties = Nothing
            _mcolUserProperties = value

        End Set
    End Property

    ''' <summary>
    ''' For example, item("X") on an empty collection returns DBNull.Value, and assigning item("X")
    ''' is silently dropped because only existing fields are updated.
    ''' </summary>
    Default Public Property UserDefinedProperty(ByVal name As String) As Object

        Get
            Dim ret As Object = DBNull.Value

            If UserProperties.Contains(name) Then
                ret = UserProperties(name).Value

            End If

            Return ret
        End Get
        Set(ByVal value As Object)

            If UserProperties.Contains(name) Then
                UserProperties(name).Value = value

            End If
        End Set
    End Property

#End Region

End Class

<System.Runtime.InteropServices.ComVisible(False)> Public Class EDI_IL200Col : Inherits List(Of EDI_IL200)

    ''' <summary>
    ''' Copies twenty scalar fields into a fresh instance, so later changes to the argument do not
    ''' alter the stored item; ByRef is never used to reassign the caller's variable. This hides
    ''' List(Of T).Add, so AddRange, Insert or a base-typed reference store the instance itself. A
    ''' Nothing argument throws at the first property read.
    ''' </summary>
    Public Sub Add(ByRef ILx As EDI_IL200)
        Dim ILxx As New EDI_IL200
        ILxx.IL_Belegezaehler = ILx.IL_Belegezaehler
        ILxx.IL_HierarchieID = ILx.IL_HierarchieID
        ILxx.IL_HierarchieStammID = ILx.IL_HierarchieStammID
        ILxx.IL_VERSION = ILx.IL_VERSION
        ILxx.IL_Positionsnummer = ILx.IL_Positionsnummer
        ILxx.IL_PosNummerAuftrag = ILx.IL_PosNummerAuftrag
        ILxx.IL_EAN = ILx.IL_EAN
        ILxx.IL_UPC = ILx.IL_UPC
        ILxx.IL_ArtikelnummerKunde = ILx.IL_ArtikelnummerKunde
        ILxx.IL_ArtikelnummerLieferant = ILx.IL_ArtikelnummerLieferant
        ILxx.IL_Artikelbezeichnung1 = ILx.IL_Artikelbezeichnung1
        ILxx.IL_Artikelbezeichnung2 = ILx.IL_Artikelbezeichnung2
        ILxx.IL_Menge = ILx.IL_Menge
        ILxx.IL_Mengeneinheit = ILx.IL_Mengeneinheit
        ' A source that was never set still carries -1 here, so the copy keeps that start value.
        ILxx.IL_Mengenart = ILx.IL_Mengenart
        ILxx.IL_MengeJeGebinde = ILx.IL_MengeJeGebinde
        ILxx.IL_Verkaufspreis = ILx.IL_Verkaufspreis
        ILxx.IL_Artikelvarinate = ILx.IL_Artikelvarinate
        ILxx.IL_Fehlernummer = ILx.IL_Fehlernummer
        ILxx.IL_Fehlertext = ILx.IL_Fehlertext
        ' Reading the source's collection creates one if it had none; afterwards source and copy
        ' reference the same object, so indexer writes on either show in both.
        ILxx.UserProperties = ILx.UserProperties
        MyBase.Add(ILxx)
    End Sub

End Class
