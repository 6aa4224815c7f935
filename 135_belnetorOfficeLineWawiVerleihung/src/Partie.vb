' A lot ("Partie") of a document position with its accounting data (belnetor.OfficeLine.Wawi.Verleihung.Partie),
' which no folder of the first commit holds: quantity from the position's lots (abaVerleihBelegPositionenPartie),
' accounts and unit prices of the lot master (abaVerleihPartie), article text from ELBELORArtikel.
Public Class Partie
    Public Property Artikelnummer As String
    Public Property Partie As String
    Public Property ArtikelBez As String
    Public Property Menge As Decimal
    Public Property KontoGP As String
    Public Property GegenKontoGP As String
    Public Property EinzelpreisGP As Decimal
    Public Property KontoFraht As String
    Public Property GegenKontoFraht As String
    Public Property EinzelpreisFraht As Decimal
    ''' <summary>Transaction number of the posting of the goods value (0 = none).</summary>
    Public Property FibuTanGP As Integer
    ''' <summary>Transaction number of the freight posting (0 = none).</summary>
    Public Property FibuTanFraht As Integer
End Class
