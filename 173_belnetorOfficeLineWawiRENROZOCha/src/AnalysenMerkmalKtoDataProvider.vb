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

    ' The master-data rows (abaArtikelAnalysenMerkmaleKto) that 182's COM face loads, saves and deletes: 088's ArtikelAnalysenMerkmaleKtoData does it.
    Public Shared Function LoadKontoMerkmal(man As Renlarex.OfficeLine.Engine.Mandant, id As Integer) As abaAnalysenMerkmalKto
        Dim abf = Sage100.Wawi.RENROZO.ChargenAnalysen.Data.ArtikelAnalysenMerkmaleKtoData.Get(man, id, belnetor.RENROZO.Chargen.ChargenAnalysenEnum.AnalysenMerkmaleAbfBereich.AnaMerkmAbfBereichStamm)
        If abf Is Nothing Then Return Nothing
        Dim merkmal As New abaAnalysenMerkmalKto
        abaAnalysenMerkmalKto.ReadFromSage100ArtikelAnalysenMerkmaleKtoItemAbf(man, merkmal, abf)
        Return merkmal
    End Function

    Public Shared Sub SaveKtoMerkmal(man As Renlarex.OfficeLine.Engine.Mandant, merkmal As abaAnalysenMerkmalKto)
        Dim abf = merkmal.ToSage100ArtikelAnalysenMerkmaleKtoItemAbf(man)
        Sage100.Wawi.RENROZO.ChargenAnalysen.Data.ArtikelAnalysenMerkmaleKtoData.Save(man, abf)
        If merkmal.AbfBereich = abaEnum.AnalysenMerkmaleAbfBereich.AnaMerkmAbfBereichStamm Then merkmal.SetId(abf.ID)
    End Sub

    Public Shared Sub DeleteKtoMerkmal(man As Renlarex.OfficeLine.Engine.Mandant, merkmal As abaAnalysenMerkmalKto)
        Sage100.Wawi.RENROZO.ChargenAnalysen.Data.ArtikelAnalysenMerkmaleKtoData.Delete(man, merkmal.ToSage100ArtikelAnalysenMerkmaleKtoItemAbf(man))
    End Sub

    Public Shared Sub SaveKtoMerkmale(man As Renlarex.OfficeLine.Engine.Mandant, merkmale As abaAnalysenMerkmaleKto)
        For Each merkmal In merkmale
            SaveKtoMerkmal(man, merkmal)
        Next
    End Sub

    Public Shared Sub DeleteKtoMerkmale(man As Renlarex.OfficeLine.Engine.Mandant, merkmale As abaAnalysenMerkmaleKto)
        For Each merkmal In merkmale
            DeleteKtoMerkmal(man, merkmal)
        Next
    End Sub

End Class
