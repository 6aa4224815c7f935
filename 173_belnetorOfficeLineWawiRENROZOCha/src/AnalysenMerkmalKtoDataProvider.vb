' The quality characteristics stored for a document position, which abaAnalysenMerkmaleKto.InitForBelegPosition loads through
' AnalysenMerkmalKtoDataProvider and no folder defines: 088's ArtikelAnalysenMerkmaleKtoData reads the purchase or sales table
' (by the position's capture) for the position, and each row becomes an abaAnalysenMerkmalKto as 173 reads 088's items.
Public Class AnalysenMerkmalKtoDataProvider

    Public Shared Function GetBelegPositionMerkmale(man As Renlarex.OfficeLine.Engine.Mandant, pos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition) As IEnumerable(Of abaAnalysenMerkmalKto)
        Dim bereich = If(pos.Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Verkauf, belnetor.RENROZO.Chargen.ChargenAnalysenEnum.AnalysenMerkmaleAbfBereich.AnaMerkmAbfBereichVerkauf, belnetor.RENROZO.Chargen.ChargenAnalysenEnum.AnalysenMerkmaleAbfBereich.AnaMerkmAbfBereichEinkauf)
        Return Sage100.Wawi.RENROZO.ChargenAnalysen.Data.ArtikelAnalysenMerkmaleKtoData.GetList(man, pos.Handle, 0, bereich).Select(
            Function(abf)
                Dim merkmal As New abaAnalysenMerkmalKto
                abaAnalysenMerkmalKto.ReadFromSage100ArtikelAnalysenMerkmaleKtoItemAbf(man, merkmal, abf)
                Return merkmal
            End Function)
    End Function

End Class
