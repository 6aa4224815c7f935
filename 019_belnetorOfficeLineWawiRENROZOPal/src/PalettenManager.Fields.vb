' The list of pallets PalettenManager saves again on Execute (_palettenUpdateOnExecute), which its constructors fill
' and no piece of the class declares.
Partial Public Class PalettenManager

    Private _palettenUpdateOnExecute As List(Of Palette)

End Class
