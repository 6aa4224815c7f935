' Converts quantities between an article's base unit and its stock, sales and sales-package units,
' using three conversion factors and per-unit decimal places held as public state. GetMengeBasis
' and GetMenge are the two directions of the same conversion, passing True or False respectively
' to ArtikelMengen.Transform. Both read the factors through their properties, so unset factors
' behave as 1. Clone copies all settings into a separate calculator.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared

''' <summary>
''' Represents a helper object for amount calculations to work with different units of measure.
''' </summary>
Public Class MengeCalculator

    Private _umrechnungsfaktorLME As Decimal
    Private _umrechnungsfaktorVK As Decimal
    Private _umrechnungsfaktorVPVK As Decimal

    Public DezimalstellenBasis As Short
    Public DezimalstellenLager As Short
    Public DezimalstellenVK As Short

    Public Basismengeneinheit As String
    Public Lagermengeneinheit As String
    Public Verkaufsmengeneinheit As String
    Public VerpackungseinheitVK As String

    ''' <summary>
    ''' Umrechnungsfaktor L⇒Me
    ''' </summary>
    Public Property UmrechnungsfaktorLME() As Decimal
        Get
            ' A factor of 0 means unset; the getter stores and returns 1 instead, so a zero factor
            ' is never handed to the conversion.
            If _umrechnungsfaktorLME = 0 Then _umrechnungsfaktorLME = 1
            Return _umrechnungsfaktorLME
        End Get
        Set(ByVal Value As Decimal)
            _umrechnungsfaktorLME = Value
        End Set
    End Property

    ''' <summary>
    ''' Umrechnungsfaktor A⇒V
    ''' </summary>
    Public Property UmrechnungsfaktorVK() As Decimal
        Get
            If _umrechnungsfaktorVK = 0 Then _umrechnungsfaktorVK = 1
            Return _umrechnungsfaktorVK
        End Get
        Set(ByVal Value As Decimal)
            _umrechnungsfaktorVK = Value
        End Set
    End Property

    ''' <summary>
    ''' Umrechnungsfaktor V⇒VPE
    ''' </summary>
    Public Property UmrechnungsfaktorVPVK() As Decimal
        Get
            If _umrechnungsfaktorVPVK = 0 Then _umrechnungsfaktorVPVK = 1
            Return _umrechnungsfaktorVPVK
        End Get
        Set(ByVal Value As Decimal)
            _umrechnungsfaktorVPVK = Value
        End Set
    End Property

    ''' <summary>
    ''' Each If is tested in turn rather than as Else branches; a mengeart matching none of the four
    ''' cases leaves the result at its default 0.
    ''' </summary>
    Public Function GetMengeBasis(ByVal menge As Decimal, ByVal mengeart As ArtikelMengenart) As Decimal
        Dim mengeBasis As Decimal

        If mengeart = ArtikelMengenart.Basis Then mengeBasis = menge
        ' Stock quantities use the stock decimal places, while sales and package quantities both
        ' use DezimalstellenVK.
        If mengeart = ArtikelMengenart.Lager Then mengeBasis = ArtikelMengen.Transform(menge, UmrechnungsfaktorLME, True, DezimalstellenLager, 0)
        If mengeart = ArtikelMengenart.VK Then mengeBasis = ArtikelMengen.Transform(menge, UmrechnungsfaktorVK, True, DezimalstellenVK, 0)
        ' Package units go through the sales unit, so the factors combine: with
        ' UmrechnungsfaktorVK 12 and UmrechnungsfaktorVPVK 5, Transform receives 60.
        If mengeart = ArtikelMengenart.VPVK Then mengeBasis = ArtikelMengen.Transform(menge, UmrechnungsfaktorVK * UmrechnungsfaktorVPVK, True, DezimalstellenVK, 0)

        Return mengeBasis
    End Function

    Public Function GetMenge(ByVal mengeBasis As Decimal, ByVal mengeart As ArtikelMengenart) As Decimal
        Dim menge As Decimal

        If mengeart = ArtikelMengenart.Basis Then menge = mengeBasis
        ' Mirrors GetMengeBasis case for case, with the same factors and decimal places, differing
        ' only in passing False to Transform.
        If mengeart = ArtikelMengenart.Lager Then menge = ArtikelMengen.Transform(mengeBasis, UmrechnungsfaktorLME, False, DezimalstellenLager, 0)
        If mengeart = ArtikelMengenart.VK Then menge = ArtikelMengen.Transform(mengeBasis, UmrechnungsfaktorVK, False, DezimalstellenVK, 0)
        If mengeart = ArtikelMengenart.VPVK Then menge = ArtikelMengen.Transform(mengeBasis, UmrechnungsfaktorVK * UmrechnungsfaktorVPVK, False, DezimalstellenVK, 0)

        Return menge
    End Function

    Public Function Clone() As MengeCalculator
        Dim result As New MengeCalculator

        result.DezimalstellenBasis = Me.DezimalstellenBasis
        result.DezimalstellenLager = Me.DezimalstellenLager
        result.DezimalstellenVK = Me.DezimalstellenVK

        result.Basismengeneinheit = Me.Basismengeneinheit
        result.Lagermengeneinheit = Me.Lagermengeneinheit
        result.Verkaufsmengeneinheit = Me.Verkaufsmengeneinheit
        result.VerpackungseinheitVK = Me.VerpackungseinheitVK

        ' Copying through the properties means a zero factor arrives in the clone as 1, and
        ' reading it also sets the source's field to 1.
        result.UmrechnungsfaktorLME = Me.UmrechnungsfaktorLME
        result.UmrechnungsfaktorVK = Me.UmrechnungsfaktorVK
        result.UmrechnungsfaktorVPVK = Me.UmrechnungsfaktorVPVK

        Return result
    End Function
End Class
