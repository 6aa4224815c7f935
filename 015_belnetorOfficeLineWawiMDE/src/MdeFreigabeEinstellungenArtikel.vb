''' <summary>
''' Holds one article-level release setting: the mandant, article number, variant ID or article
''' group it applies to, plus its mode, active flag and comment.
''' </summary>
Public Class MdeFreigabeEinstellungenArtikel

    Public Property Kennzeichen As String
    Public Property Mandant As Short
    Public Property Artikelnummer As String
    Public Property AuspraegungId As Integer
    Public Property Artikelgruppe As String
    Public Property Modus As MdeEnum.MdeFreigabeModusArtikel
    Public Property Aktiv As Boolean
    Public Property Kommentar As String

End Class
