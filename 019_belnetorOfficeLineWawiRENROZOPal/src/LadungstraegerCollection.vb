' The load carriers (and layer separators) of a pallet or document (defined by no folder; 019 names it).
Imports belnetor.OfficeLine.Integration.Paletten
Public Class LadungstraegerCollection
    Inherits LadungstraegerCollectionBase

End Class
