' The clause over the account analysis features that 182's COM face (gsKtoMerkmaleClause) asks for under this name: 088's
' ArtikelAnalysenMerkmaleKtoData.GetKtoMerkmaleClause builds it, with '*' as placeholder as 088's AnalysenMerkmalKtoSql has it.
Public Class AnalysenMerkmalKtoSql

    Public Shared Function KtoMerkmaleClause(man As Renlarex.OfficeLine.Engine.Mandant, ktoGruppe As String, kto As String, artikelGruppe As String, artikel As String, auspraegungId As Integer, ohnePlatzhalter As Boolean, Optional tableName As String = "") As String
        Return Sage100.Wawi.RENROZO.ChargenAnalysen.Data.ArtikelAnalysenMerkmaleKtoData.GetKtoMerkmaleClause(man, ktoGruppe, kto, artikelGruppe, artikel, auspraegungId, ohnePlatzhalter, True, If(String.IsNullOrEmpty(tableName), "", tableName & "."))
    End Function

End Class
