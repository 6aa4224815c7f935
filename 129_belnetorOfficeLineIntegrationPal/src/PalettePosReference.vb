' A reference to a pallet position's stock (Versandeinheit, Belegjahr, StID and, when sorted by batch, the batch) with
' the quantity available on it (defined by no folder; 019 and 020 name it as Integration.Paletten.PalettePosReference).
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine

''' <summary>
''' Holds one pallet position's stock. The constructor sets the identity fields and they never
''' change; batches, serial numbers, place, reservation and quantity stay settable. CollectionKey is
''' built from the identity on first read and then cached. Clone gives the copy its own batch,
''' serial and calculator collections. Merge folds another reference into this one.
''' GetPalettePosition finds the matching live position through the pallet data provider.
''' </summary>
Public Class PalettePosReference
    Implements IPalettePosReference

    Private ReadOnly _versandeinheit As String
    Private ReadOnly _belegJahr As Short
    Private ReadOnly _stId As Integer
    Private ReadOnly _artikelnummer As String
    Private ReadOnly _auspraegungId As Integer
    Private ReadOnly _charge As String
    ''' <summary>
    ''' Not ReadOnly because CollectionKey caches its built key here and its setter may replace it.
    ''' </summary>
    Private _collectionKey As String

    Public Sub New(versandeinheit As String, belegJahr As Short, stId As Integer, artikelnummer As String, auspraegungId As Integer, charge As String)
        _versandeinheit = versandeinheit
        _belegJahr = belegJahr
        _stId = stId
        _artikelnummer = artikelnummer
        _auspraegungId = auspraegungId
        ' A Nothing batch is stored as "" so the key always has four parts: versandeinheit "A1",
        ' belegJahr 7, stId 42 and charge Nothing give "A1:7:42:".
        _charge = If(charge, "")
    End Sub

    Public ReadOnly Property Versandeinheit As String Implements IPalettePosReference.Versandeinheit
        Get
            Return _versandeinheit
        End Get
    End Property
    Public ReadOnly Property BelegJahr As Short Implements IPalettePosReference.BelegJahr
        Get
            Return _belegJahr
        End Get
    End Property
    Public ReadOnly Property StId As Integer Implements IPalettePosReference.StId
        Get
            Return _stId
        End Get
    End Property
    Public ReadOnly Property Artikelnummer As String Implements IPalettePosReference.Artikelnummer
        Get
            Return _artikelnummer
        End Get
    End Property
    Public ReadOnly Property AuspraegungId As Integer Implements IPalettePosReference.AuspraegungId
        Get
            Return _auspraegungId
        End Get
    End Property
    Public ReadOnly Property Charge As String Implements IPalettePosReference.Charge
        Get
            Return _charge
        End Get
    End Property

    ''' <summary>Versandeinheit:Belegjahr:StID:Charge, the key 019's PalPosReferenceDataProvider looks references up by.</summary>
    Public Property CollectionKey As String Implements IPalettePosReference.CollectionKey
        Get
            ' The key is rebuilt only while the cache is Nothing or "", so setting CollectionKey
            ' to either makes the next read build it again from the fields. Any other value that
            ' was set is returned as it is, even if it no longer matches the fields.
            If String.IsNullOrEmpty(_collectionKey) Then _collectionKey = String.Format("{0}:{1}:{2}:{3}", _versandeinheit, _belegJahr, _stId, _charge)
            Return _collectionKey
        End Get
        Set(value As String)
            _collectionKey = value
        End Set
    End Property

    Public Property MHD As DateTime Implements IPalettePosReference.MHD
    ''' <summary>
    ''' Each instance starts with its own empty collection. Clone and ToLagerPos walk these, and
    ''' Merge adds to them.
    ''' </summary>
    Public Property SerienNrEintraege As New SeriennummernEintragCollection Implements IPalettePosReference.SerienNrEintraege
    Public Property Chargen As New ChargenEintragCollection Implements IPalettePosReference.Chargen
    Public Property PlatzId As Integer Implements IPalettePosReference.PlatzId
    Public Property BewegungsId As Integer Implements IPalettePosReference.BewegungsId
    Public Property HerstellungsDatum As DateTime Implements IPalettePosReference.HerstellungsDatum
    ''' <summary>The stock reserved on this reference: an empty position (quantity 0) until Reserve.</summary>
    Public Property ReservedLagerPos As New LagerPosition Implements IPalettePosReference.ReservedLagerPos
    ''' <summary>The base quantity on the position (or of the batch, when the batch is part of the key).</summary>
    Public Property MengeBasisBestand As Decimal
    ''' <summary>
    ''' Clone replaces this with MengeCalculator.Clone(), so a copy does not share the original's
    ''' calculator.
    ''' </summary>
    Public Property MengeCalculator As New belnetor.OfficeLine.Integration.MengeCalculator

    ''' <summary>Client infos travelling with the reference (020 passes them through its data container).</summary>
    Public Property Bag As Renlarex.OfficeLine.Shared.ParameterBag

    ''' <summary>Reserves the stock given by lagerPos on this reference.</summary>
    Public Sub Reserve(lagerPos As LagerPosition)
        ' Replaces any earlier reservation rather than adding to it.
        ' PalettePosReferenceCollection.Reserve passes a position from ToLagerPos whose quantity
        ' is capped at MengeBasisBestand.
        ReservedLagerPos = lagerPos
    End Sub

    ''' <summary>The stock of this reference as a stock position of its bin.</summary>
    Public Function ToLagerPos() As LagerPosition
        ' The new position carries the full stock in both Menge and MengeBasis. Callers that
        ' reserve less, as PalettePosReferenceCollection.Reserve does, lower both afterwards.
        Dim lp As New LagerPosition
        lp.PlatzHandle = PlatzId
        lp.MengeBasis = MengeBasisBestand
        lp.Menge = MengeBasisBestand
        For Each c As ChargenEintrag In Chargen
            ' Batches are cloned, so changing the position's batch quantities leaves this
            ' reference's batches as they were.
            lp.ChargenCollection.Add(c.Clone())
        Next
        For Each s As SeriennummernEintrag In SerienNrEintraege
            ' Serial entries are added as the same objects, not clones.
            lp.SeriennummernEintraege.Add(s)
        Next
        Return lp
    End Function

    Public Function Clone() As IPalettePosReference Implements IPalettePosReference.Clone
        ' MemberwiseClone copies every field, including the cached key, PlatzId, ReservedLagerPos
        ' and Bag. Those object references stay shared with the original, so the collections and
        ' the calculator are replaced below to detach them.
        Dim copy As PalettePosReference = DirectCast(MemberwiseClone(), PalettePosReference)
        copy.Chargen = New ChargenEintragCollection
        For Each c As ChargenEintrag In Chargen
            copy.Chargen.Add(c.Clone())
        Next
        copy.SerienNrEintraege = New SeriennummernEintragCollection
        For Each s As SeriennummernEintrag In SerienNrEintraege
            ' The new serial collection still holds the same entry objects as the original.
            copy.SerienNrEintraege.Add(s)
        Next
        copy.MengeCalculator = MengeCalculator.Clone()
        Return copy
    End Function

    ''' <summary>Takes over item's batches and serial numbers; with mergeBestand its quantity is added as well.</summary>
    Public Sub Merge(item As IPalettePosReference, mergeBestand As Boolean) Implements IPalettePosReference.Merge
        ' Batches are matched by name, ignoring case. Without an Exit For, the last matching own
        ' batch wins. Example: own "ab" holds 5 and item's "AB" holds 3; with mergeBestand the
        ' result is 8, without it the result stays 5.
        For Each c As ChargenEintrag In item.Chargen
            Dim own As ChargenEintrag = Nothing
            For Each o As ChargenEintrag In Chargen
                If String.Equals(o.Charge, c.Charge, StringComparison.OrdinalIgnoreCase) Then own = o
            Next
            If own Is Nothing Then
                ' An unknown batch is added as a clone whatever mergeBestand is, so its quantity
                ' arrives even when mergeBestand is False.
                Chargen.Add(c.Clone())
            ElseIf mergeBestand Then
                own.Menge += c.Menge
            End If
        Next
        For Each s As SeriennummernEintrag In item.SerienNrEintraege
            ' Serial entries are appended without a duplicate check, so merging the same item
            ' twice lists them twice.
            SerienNrEintraege.Add(s)
        Next
        Dim other As PalettePosReference = TryCast(item, PalettePosReference)
        ' MengeBasisBestand is added only when item is a PalettePosReference; any other
        ' implementation contributes only batches and serial entries.
        If mergeBestand AndAlso other IsNot Nothing Then MengeBasisBestand += other.MengeBasisBestand
    End Sub

    Public Function GetPalettePosition(man As Mandant, beleg As Beleg) As IPalettePosition Implements IPalettePosReference.GetPalettePosition
        ' Both overloads load the pallets through the provider and then search them with
        ' findPosition. The result is Nothing when no pallet position matches.
        Return findPosition(palettenProvider().GetPaletten(man, beleg, True))
    End Function

    Public Function GetPalettePosition(man As Mandant, belegPosition As BelegPosition) As IPalettePosition Implements IPalettePosReference.GetPalettePosition
        Return findPosition(palettenProvider().GetPaletten(man, belegPosition))
    End Function

    ' the pallet module's data provider (019), reached by name as the other folders reach it
    Private Shared Function palettenProvider() As IPalettenDataProvider
        ' The provider is created by name on every call and is not cached. DirectCast throws if
        ' the created object does not implement IPalettenDataProvider.
        Return DirectCast(belnetor.OfficeLine.Integration.ObjectFactory.Create("belnetor.OfficeLine.Wawi.RENROZO.Paletten, belnetor.OfficeLine.Wawi.RENROZO.Paletten.PalettenDataProvider"), IPalettenDataProvider)
    End Function

    ''' <summary>
    ''' Finds the first pallet with the same Versandeinheit and Belegjahr, then the first position
    ''' on it with this StID. The batch is not compared, so references that differ only in Charge
    ''' return the same position.
    ''' </summary>
    Private Function findPosition(paletten As PalettenCollectionBase) As IPalettePosition
        For Each pal As IPalette In paletten
            If pal.Versandeinheit = _versandeinheit AndAlso pal.Belegjahr = _belegJahr Then
                For Each pos As IPalettePosition In pal.Positionen
                    If pos.StID = _stId Then Return pos
                Next
            End If
        Next
        Return Nothing
    End Function

End Class
