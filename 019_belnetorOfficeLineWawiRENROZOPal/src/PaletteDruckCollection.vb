' The label print jobs of a pallet manager (defined by no folder; 019 names it), one per PaletteDruck.ToString.
Imports belnetor.OfficeLine.Integration.Paletten
Public Class PaletteDruckCollection
    Inherits PaletteDruckCollectionBase

    ''' <summary>
    ''' True when a print order with this key (its ToString) is in the collection.
    ''' </summary>
    Public Overloads Function Contains(key As String) As Boolean
        Return Exists(Function(d) d.ToString() = key)
    End Function

End Class
