' Shared lookups and one update, all run against a Mandant's main device. They cover whether a
' palette exists, an update built by SqlUiPaletten, an article's PlatzID, the first commissioning
' storage location and an article variant found by EAN. No state is kept, so the calls may come in
' any order.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Engine
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Devices

Namespace DataAccess
Public Class UiPalettenDataProvider
    Friend Shared Sub UpdateImportDatum(man As Mandant, importId As Integer)
        man.MainDevice.GenericConnection.ExecuteNonQuery(
                SqlUiPaletten.UpdateImportDatum(man, importId))
    End Sub

    Friend Shared Function PaletteExists(man As Mandant, versandeinheit As Long, belegjahr As Short) As Boolean
        Dim whereClause As String = SqlUiPaletten.GetPaletteClause(man, versandeinheit, belegjahr)
        ' Checks only whether some abaPaletten row matches the clause from GetPaletteClause, and
        ' reads no row data.
        Return man.MainDevice.GenericConnection.Lookup.RowExists("Versandeinheit", "abaPaletten", whereClause.ToString())
    End Function

    Friend Shared Function GetArtikelHauptlagerplatzId(man As Mandant, artikel As String) As Integer
        ' Only the article number goes through ToSqlString. man.Id is formatted in directly, so
        ' Mandant 3 gives "... AND Mandant=3".
        Dim whereClause As String = String.Format("Artikelnummer={0} AND Mandant={1}",
            Renlarex.Core.Tools.SqlStrings.ToSqlString(artikel), man.Id)

        Return man.MainDevice.Lookup.GetInt32("PlatzID", "ELBELORArtikel", whereClause)
    End Function

    Friend Shared Function GetKommissionierLagerplatzId(man As Mandant) As Integer
        Dim kommissionierlager_ids As List(Of Integer) = LagerIntegration.GetKommissionierLagerplaetze(man, True, False, True, Nothing)
        ' An empty list yields 0, the Integer default; otherwise the first ID in list order is
        ' returned.
        Return kommissionierlager_ids.FirstOrDefault()
    End Function

    Friend Shared Function GetArtikelVariantenItemByEannummer(man As Mandant, eanNummer As String) As ArtikelVariantenItem
        Dim qpl As New QueryParameterList
        qpl.AddClauseParameter("Mandant", man.Id)
        qpl.AddClauseParameter("EANNummer", eanNummer)
        Return man.MainDevice.Entities.ArtikelVarianten.GetItem(qpl)
    End Function

End Class
End Namespace
