' A LagerPosition subclass that also carries an article number, a variant ID (AuspraegungId), a
' text and a key. FromLagerPosition and Clone copy a position into this type and give the copy new
' batch and serial collection objects, so adding to or removing from them leaves the source's
' lists alone. Substruct and Merge delegate to LagerPositionExtensions. Substruct wraps the result
' again with the article data of its argument.
Imports Renlarex.OfficeLine.Pps.Ressourcenliste
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.OfficeLine.Integration.Extensions.ChargenEintragCollection

''' <summary>
''' Erweiterung der LagerPosition um Artikel und Attribute
''' </summary>
Public Class LagerPositionWithArtikel
    Inherits LagerPosition

    ''' <summary>
    ''' Starts with empty batch and serial collections, so callers can add entries without null
    ''' checks.
    ''' </summary>
    Public Sub New()
        ChargenCollection = New ChargenEintragCollection
        SeriennummernEintraege = New SeriennummernEintragCollection
    End Sub

    Public Shared Function FromLagerPosition(artikel As String, auspraegungId As Integer, lagerPos As LagerPosition) As LagerPositionWithArtikel
        Dim lpWithArt = New LagerPositionWithArtikel With {
                    .Artikelnummer = artikel,
                    .AuspraegungId = auspraegungId,
                    .Menge = lagerPos.Menge,
                    .MengeBasis = lagerPos.MengeBasis,
                    .PlatzHandle = lagerPos.PlatzHandle,
                    .ChargenCollection = lagerPos.ChargenCollection.Clone,
                    .SeriennummernEintraege = New SeriennummernEintragCollection}
        ' Serial entries are added into a new collection, while batches are taken through Clone.
        lpWithArt.SeriennummernEintraege.AddRange(lagerPos.SeriennummernEintraege)
        Return lpWithArt
    End Function

    Property Artikelnummer As String

    Public Property AuspraegungId As Integer

    Property Text As String

    Property Key As String

    ''' <summary>
    ''' Unlike FromLagerPosition, this also copies Bestand, Text and Kurzbezeichnung, and it
    ''' tolerates null collections on the source; Key is not copied.
    ''' </summary>
    Public Function Clone() As LagerPositionWithArtikel
        Dim lagerPos As New LagerPositionWithArtikel
        lagerPos.Artikelnummer = Me.Artikelnummer
        lagerPos.AuspraegungId = Me.AuspraegungId
        lagerPos.Bestand = Me.Bestand
        lagerPos.MengeBasis = Me.MengeBasis
        lagerPos.Menge = Me.Menge
        lagerPos.Text = Me.Text
        lagerPos.PlatzHandle = Me.PlatzHandle
        lagerPos.Kurzbezeichnung = Me.Kurzbezeichnung
        lagerPos.ChargenCollection = New ChargenEintragCollection
        If Me.ChargenCollection IsNot Nothing Then lagerPos.ChargenCollection = Me.ChargenCollection.Clone
        lagerPos.SeriennummernEintraege = New SeriennummernEintragCollection
        If Me.SeriennummernEintraege IsNot Nothing Then lagerPos.SeriennummernEintraege.AddRange(Me.SeriennummernEintraege)

        Return lagerPos
    End Function

    Public Overloads Function Substruct(lagerPos As LagerPositionWithArtikel, Optional allowNegativ As Boolean = False, Optional allowNotExisting As Boolean = False) As LagerPositionWithArtikel
        Dim newLagerposWithArtikel As LagerPositionWithArtikel = LagerPositionExtensions.Substruct(Me, lagerPos, allowNegativ, allowNotExisting)

        ' The result takes Artikelnummer and AuspraegungId from the argument, not from Me.
        Return FromLagerPosition(lagerPos.Artikelnummer, lagerPos.AuspraegungId, newLagerposWithArtikel)
    End Function

    Public Overloads Function Merge(lagerPos As LagerPositionWithArtikel) As LagerPositionWithArtikel
        Return LagerPositionExtensions.Merge(Me, lagerPos)
    End Function

End Class
