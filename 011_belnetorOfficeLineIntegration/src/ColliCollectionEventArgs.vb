''' <summary>
''' Carries the Colli removed from a ColliCollection to ItemRemoved handlers through
''' PalettePositionColli.
''' </summary>
Public Class ColliCollectionEventArgs
    Inherits System.EventArgs

    Private _palPosColli As Colli

    Public Sub New(palettePositionColli As Colli)
        _palPosColli = palettePositionColli
    End Sub

    Public ReadOnly Property PalettePositionColli() As Colli
        Get
            Return _palPosColli
        End Get
    End Property
End Class
