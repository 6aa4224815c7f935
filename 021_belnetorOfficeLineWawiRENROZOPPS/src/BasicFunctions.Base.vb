' The helpers of the traceability basics (131) and of 011 (AppDate, ManJahr, CreateLagerPlatzBuchung,
' Get/SetDatumAutomatischeVerarbeitung ...) that 021's callers reach through this class, as 019's BasicFunctions does;
' and the stock of an article on a place, which no folder gives.
Imports System.Text
Imports Renlarex.OfficeLine.Data

Partial Public Class BasicFunctions
    Inherits belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions

    ''' <summary>
    ''' The stock of the article/variant on the place (ELBELORLagerplatzbestaende), 0 without a row.
    ''' </summary>
    Public Shared Function GetArtikelLagerplatzBestand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal artikelnummer As String, ByVal auspraegungID As Integer, ByVal platzID As Integer) As Decimal
        Dim sb As New StringBuilder()
        sb.Append("SELECT SUM(Bestand) As SumBestand FROM ELBELORLagerplatzbestaende WITH(Readuncommitted)")
        sb.Append(" WHERE Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID AND PlatzID = @PlatzID AND Mandant = @Mandant")
        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString())
        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        command.AppendInParameter("Artikelnummer", GetType(String), artikelnummer)
        command.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungID)
        command.AppendInParameter("PlatzID", GetType(Integer), platzID)
        Using rdr As IGenericReader = command.ExecuteReader
            If rdr.Read Then Return rdr.GetDecimal("SumBestand")
        End Using
        Return 0
    End Function

End Class
