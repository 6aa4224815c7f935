Imports Renlarex.OfficeLine.Engine

''' <summary>Context of a pallet position's quantity change (PalettePosition.SetMenge): the position and its base quantity before.</summary>
Public Class GARRITIXContextPalettePosition
    Inherits GarritixContextEngine

    Public Sub New(palettePosition As PalettePosition)
        Me.PalettePosition = palettePosition
    End Sub

    Public Property PalettePosition As PalettePosition
    Public Property MengeBasisOld As Decimal
End Class
