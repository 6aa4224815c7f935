' Pallet stock references keyed by their CollectionKey (defined by no folder; 019 and 020 name it as
' Integration.Paletten.PalettePosReferenceCollection).
Public Class PalettePosReferenceCollection
    Inherits PalettePosReferenceCollectionBase

    Public Overloads Function Contains(key As String) As Boolean
        Return FindIndex(Function(r) r.CollectionKey = key) >= 0
    End Function

    Default Public Overloads ReadOnly Property Item(key As String) As PalettePosReference
        Get
            Return DirectCast(Find(Function(r) r.CollectionKey = key), PalettePosReference)
        End Get
    End Property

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
