' Pallet stock references keyed by their CollectionKey (defined by no folder; 019 and 020 name it as
' Integration.Paletten.PalettePosReferenceCollection).
Public Class PalettePosReferenceCollection
    Inherits PalettePosReferenceCollectionBase

    ''' <summary>Removes the references that match (097 calls it with a predicate).</summary>
    Public Overloads Function Remove(match As Predicate(Of IPalettePosReference)) As Integer
        Return RemoveAll(match)
    End Function

    Public Overloads Function Contains(key As String) As Boolean
        Return FindIndex(Function(r) r.CollectionKey = key) >= 0
    End Function

    Default Public Overloads ReadOnly Property Item(key As String) As PalettePosReference
        Get
            Return DirectCast(Find(Function(r) r.CollectionKey = key), PalettePosReference)
        End Get
    End Property

    ''' <summary>Set when the references were chosen by hand (not by the stock sort).</summary>
    Public Property IstManuell As Boolean

    ''' <summary>The base quantity reserved on all references.</summary>
    Public ReadOnly Property MengeBasisReserved As Decimal
        Get
            Dim sum As Decimal = 0
            For Each r As IPalettePosReference In Me
                If r.ReservedLagerPos IsNot Nothing Then sum += r.ReservedLagerPos.MengeBasis
            Next
            Return sum
        End Get
    End Property

    ''' <summary>Reserves mengeBasis on the references in their order, each up to its stock.</summary>
    Public Sub Reserve(ByVal mengeBasis As Decimal)
        Dim rest As Decimal = mengeBasis
        For Each r As PalettePosReference In Me
            Dim lp As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition = r.ToLagerPos()
            lp.MengeBasis = Math.Min(rest, r.MengeBasisBestand)
            lp.Menge = lp.MengeBasis
            r.Reserve(lp)
            rest -= lp.MengeBasis
        Next
    End Sub

    ''' <summary>Reserves the whole stock of every reference.</summary>
    Public Sub ReserveAll()
        For Each r As PalettePosReference In Me
            r.Reserve(r.ToLagerPos())
        Next
    End Sub

    ''' <summary>Adds the references of items; one whose key is already here is merged into it (mergeBestand: its quantity too).</summary>
    Public Sub Merge(items As PalettePosReferenceCollectionBase, mergeBestand As Boolean)
        For Each r As IPalettePosReference In items
            If Contains(r.CollectionKey) Then
                Item(r.CollectionKey).Merge(r, mergeBestand)
            Else
                Add(r)
            End If
        Next
    End Sub

End Class
