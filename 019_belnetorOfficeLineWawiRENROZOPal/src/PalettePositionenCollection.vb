' The positions of one pallet (defined by no folder; 019 names it): 129's PalettePositionenCollectionBase with the
' pallet they belong to.
Imports belnetor.OfficeLine.Integration.Paletten
Public Class PalettePositionenCollection
    Inherits PalettePositionenCollectionBase

    Private ReadOnly _parent As Palette

    Public Sub New(ByVal parent As Palette)
        _parent = parent
    End Sub

    Public ReadOnly Property Parent As Palette
        Get
            Return _parent
        End Get
    End Property

End Class
