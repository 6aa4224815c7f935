' Reads the stock quantities of one stock position from the database and saves lists of stock
' bookings. The quantities come either from a storage place or from a pallet position, and the
' read can be limited to the batches listed on the input position. GetLagerBestand and
' GetPalettenBestand each build parameterized SQL with one @ChargeN placeholder per input batch
' and copy the input's key fields into a new result. If any batch rows come back, their total
' replaces the quantity. The extension module derives zeroed, negated or negative-only clones of a
' position. SaveBuchungen creates its job before the first booking, stamps the job handle into
' each booking and stops at the first failed save.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.Core.Tools.ConversionHelper
Imports belnetor.OfficeLine.Integration
Imports System.Text

''' <summary>
''' Each function here starts from lagerPos.Clone() and then changes the clone's fields, returning
''' the clone instead of assigning to lagerPos.
''' </summary>
Friend Module LagerPositionExitensions
    ''' <summary>
    ''' Lagerposition mit Mengen 0 zurückgeben
    ''' </summary>
    ''' <param name="lagerPos"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Function ResetMenge(ByVal lagerPos As LagerPositionWithArtikel) As LagerPositionWithArtikel
        Dim lpResult As LagerPositionWithArtikel = lagerPos.Clone()
        lpResult.MengeBasis = 0
        lpResult.Menge = 0
        ' Batch and serial entries are cleared as well, so the zero quantity is not contradicted
        ' by leftover entries.
        lpResult.ChargenCollection.Clear()
        lpResult.SeriennummernEintraege.Clear()
        Return lpResult      'Eine echte Kopie zurückgeben
    End Function

    ''' <summary>
    ''' Negativen Chargen-Subset einer Lagerposition zurückgeben.
    ''' Falls keine Chargen für die Lagerposition enthalten sind: Lager-Position zurückgeben.
    ''' </summary>
    ''' <param name="lagerPos"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Function NegativeSubSet(ByVal lagerPos As LagerPositionWithArtikel) As LagerPositionWithArtikel
        ' A position without batches is only returned whole when its base quantity is negative.
        ' Otherwise it falls through, keeps no batch entries and ends in the reset branch unless
        ' the empty total is negative.
        If lagerPos.ChargenCollection.Count = 0 AndAlso lagerPos.MengeBasis < 0 Then
            Return lagerPos.Clone()
        End If
        Dim lpResult As LagerPositionWithArtikel = lagerPos.Clone()
        lpResult.ChargenCollection.Clear()
        ' Example: batches A = -3, B = 5, C = -2 keep only A and C, so the result's quantities
        ' become the total of those two entries.
        For Each chgEintr In lagerPos.ChargenCollection.Where(Function(x) x.Menge < 0)
            ' New entries carry only Charge and Menge; any other data on the source entry is not
            ' copied.
            lpResult.ChargenCollection.Add(New ChargenEintrag() With {.Charge = chgEintr.Charge, .Menge = chgEintr.Menge})
        Next
        lpResult.MengeBasis = lpResult.ChargenCollection.TotalMenge
        ' Menge is set equal to MengeBasis here with no conversion factor applied.
        lpResult.Menge = lpResult.MengeBasis
        'Zur Sicherheit: bei positiven Mengen auf 0 zurücksetzen
        If lpResult.MengeBasis >= 0 Then
            ' If no negative batch was found, the clone is zeroed so the subset never reports a
            ' positive quantity.
            lpResult = lpResult.ResetMenge()
        End If
        Return lpResult      'Eine echte Kopie mit negativen Charge-Enträgen zurückgeben
    End Function

    ''' <summary>
    ''' Negative Lagerposition zurückgeben.
    ''' </summary>
    ''' <param name="lagerPos"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Function Negate(ByVal lagerPos As LagerPositionWithArtikel) As LagerPositionWithArtikel
        ' Flips the sign of both quantities and of every batch entry on the clone, e.g. MengeBasis
        ' 4 becomes -4. Serial number entries are left as they are.
        Dim lpResult As LagerPositionWithArtikel = lagerPos.Clone()
        lpResult.MengeBasis = -lpResult.MengeBasis
        lpResult.Menge = -lpResult.Menge
        For Each ce As ChargenEintrag In lpResult.ChargenCollection
            ce.Menge = -ce.Menge
        Next
        Return lpResult
    End Function

End Module

Public Class LagerHelper

    ''' <summary>
    ''' Lagerbestand (Menge) zu einer Lagerposition aus der Datenbank lesen.
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="lagerPos"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetLagerBestand(ByVal man As Mandant, ByVal lagerPos As LagerPositionWithArtikel) As LagerPositionWithArtikel

        ' The query groups by place and batch, so it returns one row per batch, or a single row
        ' with NULL batch when the LEFT JOIN finds none. The readuncommitted hints read without
        ' waiting on locks and can see uncommitted rows.
        Dim sql As New StringBuilder
        sql.Append("SELECT b.Artikelnummer, b.AuspraegungID, b.PlatzID")
        sql.Append(" , SUM(b.Bestand) AS Bestand, bc.Charge, SUM(bc.Menge) AS Menge")
        sql.Append(" , MIN(a.UmrechnungsFaktorLME) AS UmrechnungsFaktorLME, MIN(a.DezimalstellenLager) AS DezimalstellenLager, MIN(a.Chargenpflicht) AS Chargenpflicht")
        sql.Append(" FROM ELBELORLagerplatzbestaende b with (readuncommitted)")
        sql.Append(" INNER JOIN ELBELORArtikel a with (readuncommitted)")
        sql.Append(vbTab & "ON b.Mandant = a.Mandant AND b.Artikelnummer = a.Artikelnummer")
        sql.Append(" LEFT JOIN ELBELORLagerplatzbestaendeChargen bc  with (readuncommitted)")
        sql.Append(vbTab & "ON b.Mandant = bc.Mandant AND b.BestandsID = bc.BestandsID")
        sql.Append(" WHERE b.Mandant = @Mandant AND b.Artikelnummer = @Artikelnummer AND b.AuspraegungId = @AuspraegungId AND b.PlatzID = @PlatzID")
        ' Because the IN filter is on the LEFT JOINed batch column, giving batches also drops rows
        ' without a batch. Only rows for the listed batches come back.
        If lagerPos.ChargenCollection.Count > 0 Then
            Dim chargenParameter As New List(Of String)
            For idx As Integer = 0 To lagerPos.ChargenCollection.Count - 1
                chargenParameter.Add("@Charge" & idx.ToString())
            Next
            sql.AppendFormat(" AND bc.Charge IN ({0})", String.Join(", ", chargenParameter))
        End If
        sql.Append(" GROUP BY b.Mandant, b.Artikelnummer, b.AuspraegungID, b.PlatzID, bc.Charge")

        ' Parameter names must match the placeholders built above, including one ChargeN per input
        ' batch in the same index order.
        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Artikelnummer", GetType(String), lagerPos.Artikelnummer)
        cmd.AppendInParameter("AuspraegungId", GetType(Integer), lagerPos.AuspraegungId)
        cmd.AppendInParameter("PlatzID", GetType(Integer), lagerPos.PlatzHandle)
        For idx As Integer = 0 To lagerPos.ChargenCollection.Count - 1
            cmd.AppendInParameter("Charge" & idx.ToString(), GetType(String), lagerPos.ChargenCollection(idx).Charge)
        Next
        ' The result is built fresh from the input's key fields only. If the query returns no
        ' rows, its quantities keep their default values.
        Dim lagerPosResult As New LagerPositionWithArtikel()
        lagerPosResult.Artikelnummer = lagerPos.Artikelnummer
        lagerPosResult.AuspraegungId = lagerPos.AuspraegungId
        lagerPosResult.PlatzHandle = lagerPos.PlatzHandle
        lagerPosResult.ChargenCollection = New ChargenEintragCollection()
        lagerPosResult.SeriennummernEintraege = New SeriennummernEintragCollection()
        Using dr As IGenericReader = cmd.ExecuteReader
            While dr.Read
                ' A missing or zero conversion factor is treated as 1, so MengeBasis then equals
                ' Menge.
                Dim uf As Decimal = ToDecimal(dr("UmrechnungsFaktorLME"))
                If uf = 0 Then uf = 1
                ' Each row overwrites Bestand, Menge and MengeBasis, so after the loop they hold
                ' the values of the last row read.
                lagerPosResult.Bestand = ToDecimal(dr("Bestand"))
                lagerPosResult.Menge = lagerPosResult.Bestand
                ' Example: a stock of 10 with factor 2.5 gives MengeBasis 25.
                lagerPosResult.MengeBasis = lagerPosResult.Menge * uf
                If Not dr.IsDBNull("Charge") Then
                    Dim chgEintrag As New ChargenEintrag() With {.Charge = Renlarex.Core.Tools.ConversionHelper.ToString(dr("Charge")), .Menge = ToDecimal(dr("Menge"))}
                    lagerPosResult.ChargenCollection.Add(chgEintrag)
                End If
            End While
        End Using
        ' When batch rows were read, both quantities are replaced by the batch total, e.g. batches
        ' of 3 and 4 give 7. Bestand keeps the last row's value.
        If lagerPosResult.ChargenCollection.Count > 0 Then
            lagerPosResult.MengeBasis = lagerPosResult.ChargenCollection.TotalMenge
            lagerPosResult.Menge = lagerPosResult.MengeBasis
        End If
        Return lagerPosResult
    End Function

    ''' <summary>
    ''' Palettenbestand (Menge) zu einer Lagerposition aus der Datenbank lesen.
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="lagerPos"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetPalettenBestand(ByVal man As Mandant, ByVal lagerPos As LagerPositionWithArtikel, ByVal versandeinheit As Long, ByVal belegjahr As Short, ByVal stId As Integer) As LagerPositionWithArtikel

        ' Pallet positions are joined to their pallet header and article, and only pallets with
        ' IstInBestand = -1 are counted. The place is in the GROUP BY, so rows are split per
        ' storage place as well as per batch.
        Dim sql As New StringBuilder
        sql.Append("SELECT pp.Artikelnummer, pp.AuspraegungID, p.LagerplatzID")
        sql.Append(" , pp.Versandeinheit, pp.Belegjahr, pp.StId")
        sql.Append(" , SUM(pp.MengeBasis) AS BestandBasis")
        ' Each base quantity is divided by the article's factor, e.g. base 20 with factor 4 gives
        ' 5. When the smallest factor (NULL counted as 0) is 0, the plain base sum is used to
        ' avoid dividing by zero.
        sql.Append(" , CASE MIN(ISNULL(a.UmrechnungsFaktorLME, 0)) WHEN 0 THEN SUM(pp.MengeBasis) ELSE SUM(pp.MengeBasis / ISNULL(a.UmrechnungsFaktorLME, 0)) END AS BestandLME")
        sql.Append(" , ppc.Charge, SUM(ppc.Menge) AS MengeCharge")
        sql.Append(" , MIN(a.UmrechnungsFaktorLME) AS UmrechnungsFaktorLME, MIN(a.DezimalstellenLager) AS DezimalstellenLager, MIN(a.Chargenpflicht) AS Chargenpflicht")
        sql.Append(" FROM abaPaletten p with (readuncommitted)")
        sql.Append(" INNER JOIN abaPalettenPos pp with (readuncommitted)")
        sql.Append(" " & vbTab & "ON pp.Mandant = p.Mandant AND pp.Versandeinheit = p.Versandeinheit AND pp.Belegjahr = p.Belegjahr")
        sql.Append(" INNER JOIN ELBELORArtikel a with (readuncommitted)")
        sql.Append(" " & vbTab & "ON a.Mandant = pp.Mandant AND a.Artikelnummer = pp.Artikelnummer")
        sql.Append(" LEFT JOIN abaPalettenPosChargen ppc  with (readuncommitted)")
        sql.Append(" " & vbTab & "ON ppc.Mandant = pp.Mandant AND ppc.Versandeinheit = pp.Versandeinheit AND ppc.Belegjahr = pp.Belegjahr AND ppc.StID = pp.StID")
        sql.Append(" WHERE pp.Mandant = @Mandant AND pp.Artikelnummer = @Artikelnummer AND pp.AuspraegungId = @AuspraegungId")
        sql.Append(" AND pp.Versandeinheit = @Versandeinheit AND pp.Belegjahr = @Belegjahr AND pp.StID = @StID")
        sql.Append(" AND p.IstInBestand = -1")
        ' Same batch placeholder scheme as in GetLagerBestand. Filtering on the LEFT JOINed
        ' ppc.Charge drops pallet rows without a batch whenever batches are given.
        If lagerPos.ChargenCollection.Count > 0 Then
            Dim chargenParameter As New List(Of String)
            For idx As Integer = 0 To lagerPos.ChargenCollection.Count - 1
                chargenParameter.Add("@Charge" & idx.ToString())
            Next
            sql.AppendFormat(" AND ppc.Charge IN ({0})", String.Join(", ", chargenParameter))
        End If
        sql.Append(" GROUP BY pp.Mandant, pp.Artikelnummer, pp.AuspraegungID, p.LagerplatzID, pp.Versandeinheit, pp.Belegjahr, pp.StId, ppc.Charge")

        ' No PlatzID parameter is bound here; PlatzHandle is copied from the input without being
        ' used to filter.
        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Artikelnummer", GetType(String), lagerPos.Artikelnummer)
        cmd.AppendInParameter("AuspraegungId", GetType(Integer), lagerPos.AuspraegungId)
        cmd.AppendInParameter("Versandeinheit", GetType(Long), versandeinheit)
        cmd.AppendInParameter("Belegjahr", GetType(Short), belegjahr)
        cmd.AppendInParameter("StID", GetType(Integer), stId)
        For idx As Integer = 0 To lagerPos.ChargenCollection.Count - 1
            cmd.AppendInParameter("Charge" & idx.ToString(), GetType(String), lagerPos.ChargenCollection(idx).Charge)
        Next
        Dim lagerPosResult As New LagerPositionWithArtikel()
        lagerPosResult.Artikelnummer = lagerPos.Artikelnummer
        lagerPosResult.AuspraegungId = lagerPos.AuspraegungId
        lagerPosResult.PlatzHandle = lagerPos.PlatzHandle
        lagerPosResult.ChargenCollection = New ChargenEintragCollection()
        lagerPosResult.SeriennummernEintraege = New SeriennummernEintragCollection()
        Using dr As IGenericReader = cmd.ExecuteReader
            While dr.Read
                ' Bestand and Menge take the converted value and MengeBasis the unconverted one;
                ' each row overwrites the previous one.
                lagerPosResult.Bestand = ToDecimal(dr("BestandLME"))
                lagerPosResult.Menge = lagerPosResult.Bestand
                lagerPosResult.MengeBasis = ToDecimal(dr("BestandBasis"))
                If Not dr.IsDBNull("Charge") Then
                    Dim chgEintrag As New ChargenEintrag() With {.Charge = Renlarex.Core.Tools.ConversionHelper.ToString(dr("Charge")), .Menge = ToDecimal(dr("MengeCharge"))}
                    lagerPosResult.ChargenCollection.Add(chgEintrag)
                End If
            End While
        End Using
        ' As in GetLagerBestand, a batch total replaces both quantities, so Menge then holds the
        ' base-unit total rather than the converted value.
        If lagerPosResult.ChargenCollection.Count > 0 Then
            lagerPosResult.MengeBasis = lagerPosResult.ChargenCollection.TotalMenge
            lagerPosResult.Menge = lagerPosResult.MengeBasis
        End If
        Return lagerPosResult
    End Function

    ''' <summary>
    ''' Lagerbuchungen speichern
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="belegdatum"></param>
    ''' <param name="belegJahr"></param>
    ''' <param name="lagerjob"></param>
    ''' <param name="buchungen"></param>
    ''' <param name="errors"></param>
    ''' <remarks></remarks>
    Public Shared Sub SaveBuchungen(ByVal man As Mandant, ByVal belegdatum As Date, ByVal belegJahr As Short, ByVal lagerjob As LagerJob, ByVal buchungen As List(Of belnetorLagerplatzBuchung), ByVal errors As ApplicationStateInfo)
        ' An empty list does nothing and creates no job.
        For Each buchung As belnetorLagerplatzBuchung In buchungen
            ' The job is created on the first booking and reused for all later ones. Because
            ' lagerjob is passed ByVal, a job created here is not handed back to the caller.
            If lagerjob Is Nothing Then
                lagerjob = New LagerJob(man, belegdatum, belegJahr)
                With lagerjob
                    .Erfassungsdatum = belegdatum
                    .Benutzer = man.Benutzer.Name
                    .Standardtext = "Buchungen für interne Fertigungsaufträge (Online-Produktion)"
                End With
            End If
            ' Buchung gleich abspeichern
            buchung.Message = New Message()
            AddHandler buchung.Message.MessageBox, AddressOf BasicFunctions.Message_MessageBox
            ' The job handle is written into the booking's GARRITIX properties before Save, so it is
            ' stored together with the booking.
            buchung.GarritixProperties.IntegerValues("belnetorLagerJobID") = lagerjob.JobHandle

            ' When Save returns False, the outcome is recorded under code 5400: as an error if the
            ' booking holds errors, otherwise as a warning. Exit Sub then stops the loop, so the
            ' remaining bookings are not attempted.
            If Not buchung.Save(buchung.HerkunftsLagerPlatz, buchung.ZielLagerPlatz, lagerjob, True, False, True, True, False) Then
                ' Debug.Print only writes in builds with DEBUG defined; the entry in errors is
                ' what reaches the caller.
                Debug.Print("Lagerbuchung speichern fehlgeschlagen: " & buchung.Errors.GetDescriptionSummary())
                If buchung.Errors.NumberOfErrors > 0 Then
                    errors.AppendError(5400, "Lagerbuchung speichern fehlgeschlagen: " & buchung.Errors.GetDescriptionSummary())
                Else
                    errors.AppendWarning(5400, "Lagerbuchung fehlgeschlagen: " & buchung.Errors.GetDescriptionSummary())
                End If
                Exit Sub
            End If

            ' A booking that saved but still carries entries in Errors is reported as a warning,
            ' and the loop continues.
            If buchung.Errors.Count > 0 Then
                errors.AppendWarning(5400, "Lagerbuchung fehlgeschlagen: " & buchung.Errors.GetDescriptionSummary())
            End If
        Next
    End Sub
End Class
