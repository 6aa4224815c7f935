Imports Renlarex.OfficeLine.Wawi.LagerEngine

''' <summary>
''' One material usage of a production order to be fed back: position, article, stock quantity and
''' the storage places it comes from.
''' </summary>
Public Class abaRueckmeldungSn
    Public Property FaBelId As Integer
    Public Property FaBelPosId As Integer
    Public Property Artikelnummer As String
    Public Property AuspraegungID As Integer
    Public Property MengeLager As Decimal
    Public Property Lagerplaetze As New LagerPositionCollection()
End Class
