' The pallets of a document, document position, parts list line, stock booking, production feedback or parent pallet
' (defined by no folder; 019, 016 and 020 name it): 129's PalettenCollectionBase keyed by CollectionKey, with the owner
' it was read for.
Imports belnetor.OfficeLine.Integration.Paletten
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared

Public Class PalettenCollection
    Inherits PalettenCollectionBase

    Private ReadOnly _man As Mandant
    Private ReadOnly _parent As Object
    Private ReadOnly _errors As ApplicationStateInfo

    Public Sub New(ByVal man As Mandant)
        Me.New(man, Nothing, Nothing)
    End Sub

    ''' <summary>parent: the object the pallets belong to (Beleg, BelegPosition, BelegStueckliste, LagerplatzBuchung,
    ''' Rueckmeldung or the parent Palette); errors: where problems are reported (a new one when Nothing).</summary>
    Public Sub New(ByVal man As Mandant, ByVal parent As Object, ByVal errors As ApplicationStateInfo)
        _man = man
        _parent = parent
        _errors = If(errors, New ApplicationStateInfo)
    End Sub

    Public ReadOnly Property Parent As Object
        Get
            Return _parent
        End Get
    End Property

    Public ReadOnly Property Errors As ApplicationStateInfo
        Get
            Return _errors
        End Get
    End Property

    ''' <summary>The pallet under key, as 019's Palette.</summary>
    Default Public Overloads ReadOnly Property Item(ByVal key As String) As Palette
        Get
            Return DirectCast(MyBase.Item(key), Palette)
        End Get
    End Property

    ''' <summary>A collection of the same owner holding a copy of each pallet (a snapshot of the loaded state).</summary>
    Public Function Clone() As PalettenCollection
        Dim copy As New PalettenCollection(_man, _parent, _errors)
        For Each p As Palette In Me
            copy.Add(p.Clone())
        Next
        Return copy
    End Function

    ''' <summary>True when both hold the same pallets (by CollectionKey) with equal contents (Palette.Equals); 020 compares a
    ''' position's pallets with those of its last save by this, so an unchanged position is not booked again.</summary>
    Public Overloads Function Equals(ByVal other As PalettenCollection) As Boolean
        If other Is Nothing OrElse other.Count <> Count Then Return False
        For Each p As Palette In Me
            If Not other.Contains(p.CollectionKey) OrElse Not p.Equals(other(p.CollectionKey)) Then Return False
        Next
        Return True
    End Function

    ''' <summary>The stock references of all positions of all pallets (see Palette.ToPalPosReferenceCollection).</summary>
    Public Function ToPalPosReferenceCollection(ByVal sortPaletten As abaEnumPal.PalettenPosRefSortEnum) As PalettePosReferenceCollection
        Dim result As New PalettePosReferenceCollection
        For Each p As Palette In Me
            result.Merge(p.ToPalPosReferenceCollection(sortPaletten), True)
        Next
        Return result
    End Function

    ''' <summary>The load carriers of all pallets (with those of their child pallets when mitChildPaletten).</summary>
    Public Function GetLadungstraegerCollection(ByVal mitChildPaletten As Boolean) As LadungstraegerCollection
        Dim result As New LadungstraegerCollection
        For Each p As Palette In Me
            result.Merge(p.GetLadungstraegerCollection(mitChildPaletten))
        Next
        Return result
    End Function

    ''' <summary>Adds a copy of each pallet to target, except those target already holds (020 copies a source
    ''' document's pallets to the document made from it).</summary>
    Public Sub CopyTo(ByVal target As PalettenCollection)
        For Each p As Palette In Me
            If Not target.Contains(p.CollectionKey) Then target.Add(p.Clone())
        Next
    End Sub

    ''' <summary>The Kennzeichen of the carrier all pallets stand on; empty when none has one or they differ.</summary>
    Public ReadOnly Property Ladungstraeger As String
        Get
            Dim kennzeichen = (From p As Palette In Me Select If(p.Ladungstraeger Is Nothing, "", p.Ladungstraeger.Kennzeichen)).Distinct().ToList()
            If kennzeichen.Count <> 1 Then Return ""
            Return kennzeichen(0)
        End Get
    End Property

    ''' <summary>The length of the carrier all pallets stand on; 0 when none has one or the lengths differ.</summary>
    Public ReadOnly Property LadungstraegerLaenge As Decimal
        Get
            Dim laengen = (From p As Palette In Me Select If(p.Ladungstraeger Is Nothing, 0D, p.Ladungstraeger.Laenge)).Distinct().ToList()
            If laengen.Count <> 1 Then Return 0D
            Return laengen(0)
        End Get
    End Property

End Class
