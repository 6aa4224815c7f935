' Data of the total completion (GesamtFM): the completions of an order not yet used by a total completion, per
' month, and the date to book them on. The folder used it but did not define it; the reads are those of the
' retrograde total completion (021 GesamtFmRetrograd/SqlPps).
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports belnetor.OfficeLine.Integration

Public Class GesamtRMData

    Private Const SqlUnhandled As String =
        " FROM ELBELORPpsRueckmeldungen r LEFT JOIN abaPpsRueckmeldungenUserFields u" &
        " ON u.Mandant = r.Mandant AND u.RueckmeldungID = r.RueckmeldungID AND u.BatchID = r.BatchID" &
        " WHERE r.Mandant = @Mandant AND r.BelID = @BelID AND ISNULL(u.USER_IstVerwendetInGesamtFM, 0) = 0"

    ''' <summary>
    ''' With the monthly split: one position per month holding the good quantity of the unused completions (Typ 6)
    ''' of that month. Without it: one position for the current month with the order's actual quantity.
    ''' </summary>
    Public Shared Function GetUnhandledFms(ByVal man As Mandant, ByVal fa As Beleg, ByVal config As RetrogradConfigGesamtRM) As Dictionary(Of Integer, GesamtFMLagerPos)
        Dim result As New Dictionary(Of Integer, GesamtFMLagerPos)
        Dim ah = New ArtikelHelperOL(man, fa.Artikelnummer, fa.AuspraegungsHandle, New ApplicationStateInfo())
        If Not config.SplitFertigungsmengenProMonat Then
            result.Add(DateTime.Now.Month, GetNewLagerPos(fa, ah, fa.IstMenge))
            Return result
        End If
        Dim cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand("SELECT r.MengeGut AS Menge, MONTH(r.DatumZeitStart) AS Monat" & SqlUnhandled & " AND r.Typ = 6 ORDER BY MONTH(r.DatumZeitStart)")
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("BelID", GetType(Integer), fa.BelegHandle)
        Using reader As IGenericReader = cmd.ExecuteReader()
            While reader.Read
                Dim monat = ConversionHelper.ToInt32(reader("Monat"))
                If Not result.ContainsKey(monat) Then result.Add(monat, GetNewLagerPos(fa, ah, 0))
                result(monat).Menge += ConversionHelper.ToDecimal(reader("Menge"))
                result(monat).MengeBasis = ah.GetMengeBasis(result(monat).Menge, ArtikelMengenart.Basis)
            End While
        End Using
        Return result
    End Function

    ''' <summary>
    ''' The booking date of month <paramref name="monat"/>: now for the current date; otherwise one minute after the
    ''' (minute of the) last unused completion of that month (material completions only for LetzteMaterialrueckmeldung),
    ''' now when there is none.
    ''' </summary>
    Public Shared Function GetGesamtFmDatum(ByVal man As Mandant, ByVal fa As Beleg, ByVal config As RetrogradConfigGesamtRM, ByVal monat As Integer) As Date
        If config.DatumFuerRueckmeldung = DatumFuerRueckmeldung.AktuellesDatum Then Return DateTime.Now
        Dim sql = "SELECT TOP 1 r.DatumZeitStart" & SqlUnhandled & " AND MONTH(r.DatumZeitStart) = @Monat"
        If config.DatumFuerRueckmeldung = DatumFuerRueckmeldung.LetzteMaterialrueckmeldung Then sql &= " AND r.Typ = 6"
        Dim cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql & " ORDER BY r.DatumZeitStart DESC")
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("BelID", GetType(Integer), fa.BelegHandle)
        cmd.AppendInParameter("Monat", GetType(Integer), monat)
        Using reader As IGenericReader = cmd.ExecuteReader()
            While reader.Read
                Dim d = ConversionHelper.ToDateTime(reader("DatumZeitStart"))
                Return New DateTime(d.Year, d.Month, d.Day, d.Hour, d.Minute, 0).AddMinutes(1)
            End While
        End Using
        Return DateTime.Now
    End Function

    ''' <summary>A position on the order's place for its article with <paramref name="menge"/> (stock unit).</summary>
    Public Shared Function GetNewLagerPos(ByVal fa As Beleg, ByVal ah As ArtikelHelperOL, ByVal menge As Decimal) As GesamtFMLagerPos
        Dim result As New GesamtFMLagerPos With {.Artikelnummer = fa.Artikelnummer, .AuspraegungId = fa.AuspraegungsHandle, .PlatzHandle = fa.PlatzHandle, .Menge = menge}
        result.MengeBasis = ah.GetMengeBasis(menge, ArtikelMengenart.Basis)
        Return result
    End Function

End Class
