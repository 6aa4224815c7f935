''' <summary>
''' Event arguments carrying one PalettePosition, which the constructor passes unchanged to the base
''' class.
''' </summary>
Public Class PalettePositionenCollectionEventArgs
    Inherits belnetor.OfficeLine.Integration.Paletten.PalettePositionenCollectionBaseEventArgs

    Public Sub New(palettePosition As PalettePosition)
        MyBase.New(palettePosition)
    End Sub
End Class
