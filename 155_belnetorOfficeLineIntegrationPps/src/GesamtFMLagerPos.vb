' The stock position of one total completion (GesamtFM): the order's article, target place and the quantity of one
' month. The folder used it but did not define it.
Imports belnetor.OfficeLine.Integration

Public Class GesamtFMLagerPos
    Inherits LagerPositionWithArtikel
End Class
