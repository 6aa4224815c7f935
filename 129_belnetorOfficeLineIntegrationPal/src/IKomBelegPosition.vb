''' <summary>
''' Position of a picking document, linked to the pallet position the goods go to.
''' </summary>
Public Interface IKomBelegPosition

    ''' <summary>
    ''' Ziel-Palettenposition
    ''' </summary>
    Property ZielPalettePosition() As IPalettePosition

End Interface
