' The label print jobs of a pallet manager (defined by no folder; 019 names it), one per PaletteDruck.ToString.
Imports belnetor.OfficeLine.Integration.Paletten
Public Class PaletteDruckCollection
    Inherits PaletteDruckCollectionBase

End Class
