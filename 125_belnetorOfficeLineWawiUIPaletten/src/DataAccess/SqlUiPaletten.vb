' Own missing logic: the SQL texts of the pallet import (the twin of 171's SqlUiAbsatz and 121's SqlUIBelege) for the
' staging table abaUIPaletten, stored pallets (abaPaletten) and the article lookups by EAN (ELBELORArtikel user fields).
' The callers take a statement or a clause as text, so numbers are formatted and texts quoted with SqlStrings.ToSqlString.
Imports System.Text
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine

Namespace DataAccess
Public Class SqlUiPaletten

    ''' <summary>The staging rows of one import, in file order (ID), which the NVE grouping follows.</summary>
    Friend Shared Function UiRecordSelect(ByVal man As Mandant, ByVal importId As Integer) As String
        Return String.Format("SELECT * FROM abaUIPaletten WITH (READUNCOMMITTED) WHERE {0} ORDER BY ID", GetClause(man, importId))
    End Function

    ''' <summary>Stamps the rows of the import with the time the pallets were imported.</summary>
    Friend Shared Function UpdateImportDatum(ByVal man As Mandant, ByVal importId As Integer) As String
        Return String.Format("UPDATE abaUIPaletten SET PalettenImportDatum = {0} WHERE {1}", DateTimeHelper.DateToAdo(Now, True), GetClause(man, importId))
    End Function

    Private Shared Function GetClause(ByVal man As Mandant, ByVal importId As Integer) As String
        Return String.Format("(Mandant={0}) AND (ImportID={1})", man.Id, importId)
    End Function

    ''' <summary>The stored pallet with this NVE and year.</summary>
    Friend Shared Function GetPaletteClause(ByVal man As Mandant, ByVal versandeinheit As Long, ByVal belegjahr As Short) As String
        Return String.Format("(Mandant={0}) AND (Versandeinheit={1}) AND (Belegjahr={2})", man.Id, versandeinheit, belegjahr)
    End Function

    Friend Shared Function GetArtikelnummerClause(ByVal man As Mandant, ByVal artikelnummer As String) As String
        Return String.Format("(Mandant={0}) AND (Artikelnummer={1})", man.Id, SqlStrings.ToSqlString(artikelnummer))
    End Function

    Friend Shared Function GetArtikelByEanHandelseinheitIndustrieClause(ByVal man As Mandant, ByVal eanNummer As String) As String
        Return GetArtikelByEanClause(man, UiPalettenKonstanten.Benutzerfelder.Artikel.UserEanHandelseinheitIndustrie, eanNummer)
    End Function

    Friend Shared Function GetArtikelByEanHandelseinheitClause(ByVal man As Mandant, ByVal eanNummer As String) As String
        Return GetArtikelByEanClause(man, UiPalettenKonstanten.Benutzerfelder.Artikel.UserEanHandelseinheit, eanNummer)
    End Function

    Friend Shared Function GetArtikelByEanVerbrauchereinheitClause(ByVal man As Mandant, ByVal eanNummer As String) As String
        Return GetArtikelByEanClause(man, UiPalettenKonstanten.Benutzerfelder.Artikel.UserEanVerbrauchereinheit, eanNummer)
    End Function

    Private Shared Function GetArtikelByEanClause(ByVal man As Mandant, ByVal feld As String, ByVal eanNummer As String) As String
        Return String.Format("(Mandant={0}) AND ({1}={2})", man.Id, feld, SqlStrings.ToSqlString(eanNummer))
    End Function

End Class
End Namespace
