Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools

''' <summary>
''' Stock positions on the article lines of an Abf document (Beleg): one article line per article
''' and variant, one stock entry per storage bin on it.
''' </summary>
Public Class AbfBelegIntegration

    ''' <summary>
    ''' Adds the stock position to the article line of its article and variant; a document without
    ''' such a line gets a new one. On a bin the line already has, quantities, batches and serial
    ''' numbers are merged into that entry.
    ''' </summary>
    Public Shared Sub Add2Beleg(ByVal man As Mandant, ByVal beleg As Beleg, ByVal lagerPos As LagerPositionWithArtikel)
        Dim pos As BelegPosition = findArtikelPosition(beleg, lagerPos.Artikelnummer, lagerPos.AuspraegungId, 0)
        If pos Is Nothing Then
            pos = New BelegPosition(beleg)
            If Not pos.Initialize(Positionstyp.Artikel) OrElse Not pos.SetArtikel(lagerPos.Artikelnummer, lagerPos.AuspraegungId) Then
                Throw New OfficeLineException(String.Format("Artikel {0} kann nicht in den Beleg übernommen werden.", lagerPos.Artikelnummer))
            End If
            beleg.Positionen.Add(pos)
        End If
        If pos.Lagerplatz Is Nothing Then pos.Lagerplatz = New LagerPositionCollection
        LagerIntegration.AddLagerPos(pos.Lagerplatz, lagerPos)
        pos.MengeBasis += lagerPos.MengeBasis
        pos.RefreshMenge(True, 0)
    End Sub

    ''' <summary>
    ''' The article line of the article and variant that holds stock on the given bin; Nothing when
    ''' the document has none.
    ''' </summary>
    Public Shared Function GetAbfBelegPosition(ByVal man As Mandant, ByVal beleg As Beleg, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal lagerplatzId As Integer) As BelegPosition
        Return findArtikelPosition(beleg, artikelnummer, auspraegungId, lagerplatzId)
    End Function

    ' lagerplatzId 0: any bin.
    Private Shared Function findArtikelPosition(ByVal beleg As Beleg, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal lagerplatzId As Integer) As BelegPosition
        For Each pos As BelegPosition In beleg.Positionen
            If pos.Positionstyp <> Positionstyp.Artikel OrElse pos.Artikelnummer <> artikelnummer OrElse pos.AuspraegungId <> auspraegungId Then Continue For
            If lagerplatzId = 0 Then Return pos
            If pos.Lagerplatz Is Nothing Then Continue For
            For Each lp As LagerPosition In pos.Lagerplatz
                If lp.PlatzHandle = lagerplatzId Then Return pos
            Next
        Next
        Return Nothing
    End Function

End Class
