' Reads production feedback postings of types 2 and 7 with BatchId 0 for one article and variant
' in a date range, and groups the joined rows into ArtikelRM objects, one per posting and storage
' place, each holding its batch entries. GetRMList gets its query from getSelectCommand, reads the
' rows in the query's sort order and calls initNewArtikelRm whenever the posting id or the place
' changes. The ProposeFaAllLager flag of the passed ArtikelRueckmeldung decides whether only one
' place is read. A separate function finds the day of the most recent stock history snapshot
' before a given date.
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.OfficeLine.Integration.Extensions
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.Core.Tools

Public Class ArtikelRMData

    ''' <summary>
    ''' The passed ArtikelRueckmeldung supplies the decimal places and conversion factor for every
    ''' created ArtikelRM, and also the all-places flag. No matching rows give an empty list, and
    ''' the list follows the query order, highest RueckmeldungId first.
    ''' </summary>
    Public Shared Function GetRMList(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal platzId As Integer, ByVal dateFrom As Date, ByVal dateTo As Date, ByVal artikelRm As RENROZO.PPS.ArtikelRueckmeldung) As ArtikelRMList
        Dim list As New ArtikelRMList
        Dim cmd As IGenericCommand = getSelectCommand(man, artikel, auspraegungId, platzId, dateFrom, dateTo, artikelRm.ProposeFaAllLager)
        Using reader As IGenericReader = cmd.ExecuteReader
            Dim artikelRm1 As ArtikelRM = Nothing
            ' Rows arrive sorted by RueckmeldungId and PlatzId, so all rows of one posting and place
            ' are adjacent. A new ArtikelRM starts only when the id or the place changes. Further
            ' rows of the same posting and place only add batches.
            Do While reader.Read
                If artikelRm1 Is Nothing Then
                    artikelRm1 = initNewArtikelRm(reader, list, artikelRm)
                ElseIf artikelRm1.RueckmeldungId <> ConversionHelper.ToInt32(reader("RueckmeldungId")) OrElse artikelRm1.LagerPosition.PlatzHandle <> ConversionHelper.ToInt32(reader("PlatzId")) Then
                    artikelRm1 = initNewArtikelRm(reader, list, artikelRm)
                End If
                ' The left join yields a null Charge for places without batches. Such a row still
                ' creates its ArtikelRM but adds no batch entry.
                If Not String.IsNullOrWhiteSpace(ConversionHelper.ToString(reader("Charge"))) Then
                    artikelRm1.LagerPosition.ChargenCollection.Add(New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag() With {
                        .Charge = ConversionHelper.ToString(reader("Charge")),
                        .Menge = ConversionHelper.ToDecimal(reader("ChargeMenge"))
                    })
                End If
            Loop
        End Using
        Return list
    End Function

    ''' <summary>
    ''' The storage place and quantity come from the first row read for a posting and place.
    ''' </summary>
    Private Shared Function initNewArtikelRm(ByVal reader As IGenericReader, ByVal list As ArtikelRMList, ByVal artikelRm As RENROZO.PPS.ArtikelRueckmeldung) As ArtikelRM
        Dim newArtikelRm As New ArtikelRM(artikelRm.DezimalstellenBasis, artikelRm.DezimalstellenLager, artikelRm.UmrechnungsfaktorLME)
        newArtikelRm.RueckmeldungId = ConversionHelper.ToInt32(reader("RueckmeldungId"))
        newArtikelRm.FaBelId = ConversionHelper.ToInt32(reader("BelId"))
        newArtikelRm.RueckmeldungTyp = ConversionHelper.ToInt32(reader("Typ"))
        newArtikelRm.Artikel = ConversionHelper.ToString(reader("Artikelnummer"))
        newArtikelRm.AuspraegungId = ConversionHelper.ToInt32(reader("AuspraegungID"))
        newArtikelRm.DatumZeitStart = ConversionHelper.ToDateTime(reader("DatumZeitstart"))

        newArtikelRm.LagerPosition.PlatzHandle = ConversionHelper.ToInt32(reader("PlatzId"))
        ' Every batch row repeats the place quantity, so it is taken once here and not summed.
        newArtikelRm.LagerPosition.Menge = ConversionHelper.ToDecimal(reader("LagerMenge"))
        list.Add(newArtikelRm)
        Return newArtikelRm
    End Function

    ''' <summary>
    ''' Grouping in GetRMList depends on the ORDER BY built here, because it compares each row only
    ''' with the previous ArtikelRM.
    ''' </summary>
    Private Shared Function getSelectCommand(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal platzId As Integer, ByVal dateFrom As Date, ByVal dateTo As Date, ByVal allLager As Boolean) As IGenericCommand
        Dim sqlsb As New Text.StringBuilder
        sqlsb.Append(" select r.BelId, r.RueckmeldungId, r.Typ")
        sqlsb.Append(" , r.Artikelnummer, r.AuspraegungID, r.DatumZeitstart")
        sqlsb.Append(" , rl.PlatzId, rl.Menge LagerMenge, rc.Charge, rc.Menge ChargeMenge")
        ' The readuncommitted hints let the query read rows that other transactions have not yet
        ' committed.
        sqlsb.Append(" from ELBELORPpsRueckmeldungen r with (readuncommitted)")
        sqlsb.Append(" inner join ELBELORPpsRueckmeldungenLager rl with (readuncommitted)")
        sqlsb.Append(" on r.Mandant = rl.Mandant")
        sqlsb.Append(" and r.RueckmeldungId = rl.RueckmeldungId")
        sqlsb.Append(" and r.BatchID = rl.BatchID")
        ' Both inner joins drop postings that have no place row or whose PlatzId has no entry in
        ' ELBELORLagerplaetze.
        sqlsb.Append(" inner join ELBELORLagerplaetze l with (readuncommitted)")
        sqlsb.Append(" on rl.Mandant = l.Mandant")
        sqlsb.Append(" and rl.PlatzId = l.PlatzId ")
        sqlsb.Append(" left join ELBELORPpsRueckmeldungenChargen rc with (readuncommitted)")
        sqlsb.Append(" on rl.Mandant = rc.Mandant")
        sqlsb.Append(" and rl.RueckmeldungId = rc.RueckmeldungId")
        sqlsb.Append(" and rl.BatchID = rc.BatchID")
        sqlsb.Append(" and rl.PlatzID = rc.PlatzID")
        sqlsb.Append(" where r.Mandant = @Mandant and r.typ in (2, 7) and r.BatchId = 0")
        sqlsb.Append(" and r.Artikelnummer = @Artikelnummer and r.AuspraegungID = @AuspraegungID ")
        ' When allLager is true, @platzId is still added below but the text does not reference it.
        If Not allLager Then sqlsb.Append(" and rl.PlatzID = @platzId ")
        ' Both bounds are inclusive and compare full date and time values.
        sqlsb.Append(" AND r.DatumZeitstart >= CONVERT(datetime, @dateFrom)")
        sqlsb.Append(" AND r.DatumZeitstart <= CONVERT(datetime, @dateTo)")
        sqlsb.Append(" order by r.RueckmeldungId desc, rl.PlatzId ")

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlsb.ToString)
        cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
        cmd.AppendInParameter("Artikelnummer", GetType(String), artikel)
        cmd.AppendInParameter("AuspraegungID", GetType(Int32), auspraegungId)
        cmd.AppendInParameter("platzId", GetType(Int32), platzId)
        cmd.AppendOaDateTimeInParameter("dateFrom", dateFrom)
        cmd.AppendOaDateTimeInParameter("dateTo", dateTo)
        Return cmd
    End Function

    ''' <summary>
    ''' A snapshot row counts only if its calendar day is strictly before the day of dateTo, and the
    ''' top row by descending id wins. Without such a row the result is dateTo minus six months.
    ''' Either way the time part is cut to midnight.
    ''' </summary>
    Public Shared Function GetDateFrom4LagerbestandHistorieSnapshot(ByVal man As Mandant, ByVal dateTo As Date) As Date
        Dim dateFrom4LagerbestandHistorieSnapshot As Date = dateTo.AddMonths(-6)
        Dim sqlsb As New Text.StringBuilder
        ' Style 102 turns each date into a yyyy.mm.dd string, so comparing the strings compares
        ' days in order and ignores time.
        sqlsb.Append(" select top 1 Datum from abaLagerplatzbestaendeHistorie where Mandant = @Mandant and CONVERT(VARCHAR(10), CONVERT(DATETIME, Datum, 102), 102) < CONVERT(VARCHAR(10), CONVERT(DATETIME, @datefrom, 102), 102) order by id desc")
        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlsb.ToString)
        cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
        ' The @dateFrom parameter receives dateTo, which is the date snapshots must precede.
        cmd.AppendInParameter("dateFrom", GetType(Date), dateTo)

        Using reader As IGenericReader = cmd.ExecuteReader()
            Do While reader.Read
                dateFrom4LagerbestandHistorieSnapshot = reader.GetDateTime("Datum")
            Loop
        End Using
        dateFrom4LagerbestandHistorieSnapshot = New Date(dateFrom4LagerbestandHistorieSnapshot.Year, dateFrom4LagerbestandHistorieSnapshot.Month, dateFrom4LagerbestandHistorieSnapshot.Day)
        Return dateFrom4LagerbestandHistorieSnapshot
    End Function

End Class
