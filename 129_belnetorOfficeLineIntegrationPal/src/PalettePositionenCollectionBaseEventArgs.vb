' The event data of a change in a pallet's positions (defined by no folder; 019's PalettePositionenCollectionEventArgs
' derives from it).
Public Class PalettePositionenCollectionBaseEventArgs
    Inherits EventArgs

    Private ReadOnly _palettePosition As IPalettePosition

    Public Sub New(palettePosition As IPalettePosition)
        _palettePosition = palettePosition
    End Sub

    Public ReadOnly Property PalettePosition As IPalettePosition
        Get
            Return _palettePosition
        End Get
    End Property

End Class
