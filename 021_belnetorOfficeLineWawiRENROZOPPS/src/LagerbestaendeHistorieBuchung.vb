' Holds one stock-history booking of an article feedback: its booking id, update mode, quantities
' in base and stock unit, and lazily created batch and serial-number lists. Mode and quantities
' can only be set from inside the assembly. The key is freely settable and is not derived here, so
' the caller must fill it. The keyed collection indexes bookings by that key and totals their
' quantities.
Imports System.Collections.ObjectModel
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Public Class LagerbestaendeHistorieBuchung
    Private _parent As ArtikelRueckmeldung
    Private _buchungsID As Integer
    Private _modus As RENROZO.Basic.abaPpsEnum.LagerAktualisierenHistorie
    Private _mengeBasis As Decimal
    Private _mengeLager As Decimal
    Private _collectionKey As String
    Private _chargen As ChargenEintragCollection
    Private _seriennummern As SeriennummernEintragCollection

#Region "Properties"

    Public ReadOnly Property Parent As ArtikelRueckmeldung
        Get
            Return _parent
        End Get
    End Property

    Public ReadOnly Property BuchungsID As Integer
        Get
            Return _buchungsID
        End Get
    End Property

    Public Property Modus As RENROZO.Basic.abaPpsEnum.LagerAktualisierenHistorie
        Get
            Return _modus
        End Get
        Friend Set(value As RENROZO.Basic.abaPpsEnum.LagerAktualisierenHistorie)
            _modus = value
        End Set
    End Property

    Public Property MengeBasis As Decimal
        Get
            Return _mengeBasis
        End Get
        Friend Set(value As Decimal)
            _mengeBasis = value
        End Set
    End Property

    Public Property MengeLager As Decimal
        Get
            Return _mengeLager
        End Get
        Friend Set(value As Decimal)
            _mengeLager = value
        End Set
    End Property

    ''' <summary>
    ''' This must be set before the booking is added to the collection, which reads it at insertion.
    ''' Changing it later does not re-index the item.
    ''' </summary>
    Public Property CollectionKey As String
        Get
            Return _collectionKey
        End Get
        Set(value As String)
            _collectionKey = value
        End Set
    End Property

    Public ReadOnly Property Chargen As ChargenEintragCollection
        Get
            ' Created on first access and reused afterwards, so callers can add entries without a
            ' null check.
            If _chargen Is Nothing Then
                _chargen = New ChargenEintragCollection()
            End If

            Return _chargen
        End Get
    End Property


    Public ReadOnly Property Seriennummern As SeriennummernEintragCollection
        Get
            ' Same lazy creation as Chargen: the property never returns Nothing.
            If _seriennummern Is Nothing Then
                _seriennummern = New SeriennummernEintragCollection()
            End If

            Return _seriennummern
        End Get
    End Property

#End Region

#Region "Consturctors"
    Public Sub New()

    End Sub

    Public Sub New(ByVal buchungsID As Integer, ByVal modus As RENROZO.Basic.abaPpsEnum.LagerAktualisierenHistorie, ByVal parent As ArtikelRueckmeldung)
        ' The parameterless constructor leaves parent, id and mode at their defaults.
        If parent Is Nothing Then Throw New ArgumentNullException("Artikel-Rückmeldung")
        _parent = parent
        _modus = modus
        _buchungsID = buchungsID
    End Sub
#End Region
End Class

Public Class LagerbestaendeHistorieBuchungCol
    Inherits KeyedCollection(Of String, LagerbestaendeHistorieBuchung)

#Region "Public Methods"
    Public Overloads Sub Add(ByVal item As LagerbestaendeHistorieBuchung)
        MyBase.Add(item)
    End Sub

    Public Shadows Sub Clear()
        MyBase.Clear()
    End Sub

    Protected Overrides Function GetKeyForItem(ByVal item As LagerbestaendeHistorieBuchung) As String
        Return item.CollectionKey
    End Function

    ''' <summary>
    ''' Sums MengeLager over every booking. An empty collection yields 0, and bookings of 5 and 2.5
    ''' give 7.5.
    ''' </summary>
    Public Function GesamtmengeLager() As Decimal
        Dim gesamtmenge As Decimal = 0

        For Each k As LagerbestaendeHistorieBuchung In Me
            gesamtmenge += k.MengeLager
        Next

        Return gesamtmenge
    End Function

    ''' <summary>
    ''' Works like GesamtmengeLager but over the base-unit quantity, so the two totals differ when
    ''' stock and base units differ.
    ''' </summary>
    Public Function GesamtmengeBasis() As Decimal
        Dim gesamtmenge As Decimal = 0

        For Each k As LagerbestaendeHistorieBuchung In Me
            gesamtmenge += k.MengeBasis
        Next

        Return gesamtmenge
    End Function

#End Region
End Class
