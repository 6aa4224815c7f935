' The picking documents of a KomBelegManager, found by the CollectionKey of their result pallet (defined by no folder;
' 019 names it).
Imports belnetor.OfficeLine.Integration.Paletten
Public Class KomBelegeCollection
    Inherits KomBelegeCollectionBase

    Public Overloads Function Contains(ByVal key As String) As Boolean
        Return FindIndex(Function(k) DirectCast(k, KomBeleg).CollectionKey = key) >= 0
    End Function

    Default Public Overloads ReadOnly Property Item(ByVal key As String) As KomBeleg
        Get
            Return DirectCast(Find(Function(k) DirectCast(k, KomBeleg).CollectionKey = key), KomBeleg)
        End Get
    End Property

End Class
