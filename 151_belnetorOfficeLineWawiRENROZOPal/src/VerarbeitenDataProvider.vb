' Builds and runs the SQL for two pallet processing stages on abaPaletten and writes their outcome
' flags back. The scan stage selects printed, scanned and still unprocessed pallets, either per
' production order and label job or by a single Versandeinheit/Belegjahr key. It loads them
' through PalettenDataProvider, and Save1 records either the scan error or the saved header. The
' second stage takes pallets already marked scan-processed: getAuftrage4Execute2 lists their
' production orders, GetExecute2LagerPos sums one order's quantities, charges and serial numbers,
' and the two Update methods flag the collected pallet keys as done or failed. Both stages filter
' on -1/0 flag columns, so setting a flag here drops a pallet from later selections of that stage.
Imports System.Text
Imports Renlarex.Core.Tools.ConversionHelper
Imports Renlarex.Core.Tools.SqlStrings
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.OfficeLine.Erweiterungen.Chargen.ChargenEintraege
Imports belnetor.OfficeLine.Erweiterungen.Seriennummern
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic

''' <summary>
''' Holds only Shared members and no state; every SQL string is rebuilt per call from the Mandant
''' and the caller's filter values.
''' </summary>
Public Class VerarbeitenDataProvider

#Region "Private Methods"

    ''' <summary>
    ''' WHERE clause for the scan stage by production order. A faId of 0 or less drops the order
    ''' filter and selects across all orders of the Mandant.
    ''' </summary>
    Private Shared Function selectStringClause(ByVal man As Mandant, ByVal faId As Integer, ByVal jobId As Integer) As String
        Dim clause As New StringBuilder
        clause.AppendFormat("({0}.Mandant={1})", "abaPaletten", man.Id)
        If faId > 0 Then clause.AppendFormat(" AND ({0}.ProdAuftragNr = {1})", "abaPaletten", faId)
        ' The job filter is only added when both faId and jobId are positive, the same condition
        ' under which selectString joins abaPalettenEtikettenJobs, so the clause never names that
        ' table without the join.
        If faId > 0 And jobId > 0 Then clause.AppendFormat(" AND ({0}.PalettenJob = {1})", "abaPalettenEtikettenJobs", jobId)
        ' Only pallets whose print date lies after the zero date returned by Date.FromOADate(0)
        ' qualify, so pallets still carrying that zero value are skipped.
        clause.AppendFormat(" AND ({0}.GedrucktDatum > {1})", "abaPaletten", Renlarex.Core.Tools.DateTimeHelper.DateToSqlServer(Date.FromOADate(0)))
        ' A pallet counts as scanned either by a scan date after the zero date or by the
        ' manual-scan flag, so manually scanned pallets pass even without a scan date.
        clause.AppendFormat(" AND (({0}.GescanntDatum > {1}) OR ({0}.istManuellGescannt = -1))", "abaPaletten", Renlarex.Core.Tools.DateTimeHelper.DateToSqlServer(Date.FromOADate(0)))
        clause.AppendFormat(" AND ({0}.IstGeloescht = 0)", "abaPaletten")
        ' Both the done flag and the error flag must still be 0; Save1 sets the error flag, which
        ' keeps a failed pallet out of every later run until the flag is reset.
        clause.AppendFormat(" AND ({0}.IstScanVerarbeitet = 0)", "abaPaletten")
        clause.AppendFormat(" AND ({0}.IstScanVerarbeitetFehler = 0)", "abaPaletten")
        clause.AppendFormat(" AND ({0}.IstVerarbeitet2Fertigmeldung = 0)", "abaPaletten")
        ' AR 547083 Übernahme der UDF-Prüfung von der einfachen Rückmeldung
        If man.UserDefinedFieldManager.GetUserDefinedFields("ApplikatorPaletten") _
       .Contains("USER_IgnoreVerarbeiten") Then
            ' The subquery is only added when the USER_IgnoreVerarbeiten field exists on
            ' ApplikatorPaletten, since naming the column otherwise would make the statement fail.
            ' Pallets whose Versandeinheit has an applicator row with that field set to -1 are
            ' excluded.
            clause.AppendFormat(" AND not EXISTS(SELECT 1 FROM abaPalEtiApplikatorPaletten WHERE Versandeinheit = {0}.Versandeinheit and USER_IgnoreVerarbeiten = -1)", "abaPaletten")
        End If
        Return clause.ToString
    End Function
    ''' <summary>
    ''' WHERE clause for a single pallet key. Unlike the order-based overload it does not check
    ''' print or scan dates, the deleted flag or the Fertigmeldung flag, only that the scan step has
    ''' neither run nor failed.
    ''' </summary>
    Private Shared Function selectStringClause(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegJahr As Int16) As String
        Dim clause As New StringBuilder
        clause.AppendFormat("({0}.Mandant={1})", "abaPaletten", man.Id)
        ' String values pass through ToSqlString, while Mandant Id and Belegjahr are formatted
        ' directly as numbers.
        clause.AppendFormat(" AND ({0}.Versandeinheit = {1})", "abaPaletten", ToSqlString(versandeinheit))
        clause.AppendFormat(" AND ({0}.Belegjahr = {1})", "abaPaletten", belegJahr)
        clause.AppendFormat(" AND ({0}.IstScanVerarbeitet = 0)", "abaPaletten")
        clause.AppendFormat(" AND ({0}.IstScanVerarbeitetFehler = 0)", "abaPaletten")
        Return clause.ToString
    End Function

    ''' <summary>
    ''' Wraps a prebuilt WHERE clause into the full SELECT. The faId and jobId values here only
    ''' decide which joins are added, so they must match the values used to build the clause.
    ''' </summary>
    Private Shared Function selectString(ByVal faId As Integer, ByVal jobId As Integer, ByVal varianteProduktion As String, ByVal tblFa As String, ByVal clause As String) As String
        Dim selects As New StringBuilder
        selects.AppendFormat("SELECT {0}.Versandeinheit", "abaPaletten")
        selects.AppendFormat(", {0}.Belegjahr", "abaPaletten")
        selects.AppendFormat(", {0}.LagerplatzID", "abaPaletten")
        selects.AppendFormat(", {0}.ZielLagerplatzID", "abaPaletten")
        selects.AppendFormat(", {0}.Transporteinheit", "abaPaletten")
        selects.AppendFormat(", {0}.GescanntDatum", "abaPaletten")
        selects.AppendFormat(", {0}.IstInBestand", "abaPaletten")
        selects.AppendFormat(", {0}.IstGeloescht", "abaPaletten")
        selects.AppendFormat(", {0}.IstScanVerarbeitet", "abaPaletten")
        selects.AppendFormat(", {0}.IstVerarbeitet2Fertigmeldung", "abaPaletten")
        selects.AppendFormat(", {0}.IstManuellGescannt", "abaPaletten")
        selects.AppendFormat(", {0}.Herstellungsdatum", "abaPaletten")
        selects.AppendFormat(", {0}.SchichtID", "abaPaletten")
        selects.AppendFormat(", {0}.Schichtart", "abaPaletten")
        selects.AppendFormat(", {0}.Schichtnummer", "abaPaletten")

        ' ReadUnCommitted lets the read run without waiting on locks, at the price of possibly
        ' seeing rows of transactions not yet committed.
        selects.AppendFormat(" FROM {0} WITH (ReadUnCommitted)", "abaPaletten")
        If faId > 0 And jobId > 0 Then
            selects.AppendFormat(" INNER JOIN {0} WITH(ReadUncommitted) ", "abaPalettenEtikettenJobs")
            selects.AppendFormat(" ON ({0}.Mandant = {1}.Mandant)", "abaPalettenEtikettenJobs", "abaPaletten")
            selects.AppendFormat(" AND ({0}.ProdAuftragNr = {1}.ProdAuftragNr)", "abaPalettenEtikettenJobs", "abaPaletten")
            selects.AppendFormat(" AND ({0}.PalettenJob = {1}.PalettenEtikettenJob)", "abaPalettenEtikettenJobs", "abaPaletten")
        End If
        ' The order table is joined only for a production variant other than VAR_PROD_KEINE_PPS
        ' and only with a positive faId. Being an INNER JOIN, it also drops pallets whose
        ' ProdAuftragNr has no row in tblFa.
        If varianteProduktion <> abaEnum.VAR_PROD_KEINE_PPS And faId > 0 Then
            selects.AppendFormat(" INNER JOIN {0} WITH(ReadUncommitted)", tblFa)
            selects.AppendFormat("  ON ({0}.Mandant = {1}.Mandant)", tblFa, "abaPaletten")
            selects.AppendFormat("  AND ({0}.BelID = {1}.ProdAuftragNr)", tblFa, "abaPaletten")
        End If
        selects.AppendFormat(" WHERE {0}", clause)
        ' Orders rows by order, shift, transport unit and manufacturing date, so callers receive
        ' pallets of one order and shift grouped together.
        selects.AppendFormat(" ORDER BY {0}.ProdAuftragNr", "abaPaletten")
        selects.AppendFormat(", {0}.SchichtID", "abaPaletten")
        selects.AppendFormat(", {0}.Transporteinheit", "abaPaletten")
        selects.AppendFormat(", {0}.Herstellungsdatum", "abaPaletten")
        Return selects.ToString
    End Function

#End Region

#Region "Scan"

    ''' <summary>
    ''' Passes 0 for faId and jobId, so neither the job join nor the order-table join is added and
    ''' the query reads abaPaletten alone.
    ''' </summary>
    Public Shared Function Execute1Select(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegJahr As Int16, ByVal varianteProduktion As String, ByVal tblFa As String) As String
        Return VerarbeitenDataProvider.selectString(0, 0, varianteProduktion, tblFa, selectStringClause(man, versandeinheit, belegJahr))
    End Function

    ''' <summary>
    ''' The same faId and jobId go to both the clause builder and selectString, which keeps the
    ''' joined tables and the clause in step.
    ''' </summary>
    Public Shared Function Execute1Select(ByVal man As Mandant, ByVal faId As Integer, ByVal jobId As Integer, ByVal varianteProduktion As String, ByVal tblFa As String) As String
        Return VerarbeitenDataProvider.selectString(faId, jobId, varianteProduktion, tblFa, selectStringClause(man, faId, jobId))
    End Function

    ''' <summary>
    ''' Writes the scan-stage result for one pallet. With any error, only the error flag and the
    ''' error summary are stored, and the header is not saved; without errors, the header is saved
    ''' first and the manual-scan flag is set afterwards when requested.
    ''' </summary>
    Public Shared Sub Save1(ByVal man As Mandant, ByVal palette As Palette, ByVal IstManuellGescannt As Boolean)
        If palette.Errors.NumberOfErrors > 0 Then
            Dim update As New StringBuilder
            update.AppendFormat("UPDATE {0}", "abaPaletten")
            update.Append(" SET IstScanVerarbeitetFehler = -1")
            ' The combined error descriptions are stored as text so the reason stays readable on
            ' the pallet row.
            update.AppendFormat(", ScanVerarbeitetMeldung = {0}", ToSqlString(palette.Errors.GetDescriptionSummary))
            update.AppendFormat(" WHERE (Mandant = {0})", man.Id)
            update.AppendFormat(" AND (Versandeinheit = {0})", ToSqlString(palette.Versandeinheit))
            update.AppendFormat(" AND (BelegJahr = {0})", palette.Belegjahr)
            man.MainDevice.GenericConnection.ExecuteNonQuery(update.ToString)
        Else
            PalettenDataProvider.SaveKopf(man, palette)
            Dim update As New StringBuilder
            ' The manual-scan flag is only ever set to -1 here and never cleared, so passing False
            ' leaves an existing flag unchanged.
            If IstManuellGescannt Then
                update.AppendFormat("UPDATE {0}", "abaPaletten")
                update.Append(" SET IstManuellGescannt = -1")
                update.AppendFormat(" WHERE (Mandant = {0})", man.Id)
                update.AppendFormat(" AND (Versandeinheit = {0})", ToSqlString(palette.Versandeinheit))
                update.AppendFormat(" AND (BelegJahr = {0})", palette.Belegjahr)
                man.MainDevice.GenericConnection.ExecuteNonQuery(update.ToString)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads the single pallet with the given key into a new collection, without any of the flag
    ''' filters of the scan clause.
    ''' </summary>
    Private Shared Function getPaletten4Verarbeiten1(ByVal man As Mandant, ByVal versandeinheit As String, ByVal belegJahr As Int16) As PalettenCollection
        Dim paletten As New PalettenCollection(man)
        PalettenDataProvider.GetPalette(man, paletten, versandeinheit, belegJahr)
        Return paletten
    End Function

    ''' <summary>
    ''' Chooses between two sources: a non-empty versandeinheit loads just that pallet through the
    ''' private overload and ignores order and job. Otherwise the order/job query runs and each
    ''' returned key is loaded into the collection.
    ''' </summary>
    Public Shared Function getPaletten4Verarbeiten1(ByVal man As Mandant, ByVal varianteProduktion As String, ByVal faBelId As Int32, ByVal jobID As Int32, ByVal versandeinheit As String, ByVal belegJahr As Int16, ByVal lagerbewegungsart As String) As PalettenCollection
        Dim paletten As New PalettenCollection(man)
        Dim reader As IGenericReader = Nothing
        Try
            Dim tblFa As String = BasicFunctions.TableFertigungsauftraege(man, varianteProduktion)
            If String.IsNullOrEmpty(versandeinheit) Then
                reader = man.MainDevice.GenericConnection.ExecuteReader(VerarbeitenDataProvider.Execute1Select(man, faBelId, jobID, varianteProduktion, tblFa))
            Else
                ' Returning from inside Try still runs Finally, where the reader is still Nothing
                ' at this point.
                Return getPaletten4Verarbeiten1(man, versandeinheit, belegJahr)
            End If

            ' Each row only supplies the key; PalettenDataProvider.GetPalette loads the full
            ' pallet and adds it to the collection, in the query's sort order.
            While reader.Read
                PalettenDataProvider.GetPalette(man, paletten, Renlarex.Core.Tools.ConversionHelper.ToString(reader.Item("Versandeinheit")), ToInt16(reader.Item("BelegJahr")))
            End While
            Return paletten
        Catch
            ' Rethrows the original exception unchanged; the Finally block closes the reader on
            ' success and on failure alike.
            Throw
        Finally
            Tools.DisposeReader(reader)
        End Try
    End Function
#End Region

#Region "Execute2"

    ''' <summary>
    ''' Builds the second-stage query for one production order, or for all orders when faId is 0 or
    ''' less. It returns one row per pallet position, multiplied by its charge rows and
    ''' serial-number rows through the two LEFT JOINs.
    ''' </summary>
    Public Shared Function Execute2Select(ByVal man As Mandant, ByVal faId As Integer, ByVal varianteProduktion As String) As String
        Dim clause As New StringBuilder
        Dim selects As New StringBuilder
        Dim tblFa As String = BasicFunctions.TableFertigungsauftraege(man, varianteProduktion)
        clause.AppendFormat("({0}.Mandant = {1})", "abaPaletten", man.Id)
        If faId > 0 Then clause.AppendFormat("AND ({0}.ProdAuftragNr = {1})", "abaPaletten", faId)
        ' Only pallets whose scan step is done (-1) and whose Fertigmeldung has neither run nor
        ' failed are selected.
        clause.AppendFormat("AND ({0}.IstScanVerarbeitet = -1)", "abaPaletten")
        clause.AppendFormat("AND ({0}.IstVerarbeitet2Fertigmeldung = 0)", "abaPaletten")
        clause.AppendFormat("AND ({0}.IstVerarbeitet2FertigmeldungFehler = 0)", "abaPaletten")
        ' Pallets that already have any row in abaPalettenRueckmeldungen are left out entirely.
        clause.Append(" AND NOT EXISTS(SELECT 1 FROM abaPalettenRueckmeldungen t1 WITH (ReadUnCommitted)")
        clause.AppendFormat(" WHERE {0}.Mandant = t1.Mandant", "abaPaletten")
        clause.AppendFormat(" AND {0}.Versandeinheit = t1.Versandeinheit", "abaPaletten")
        clause.AppendFormat(" AND {0}.BelegJahr = t1.BelegJahr)", "abaPaletten")

        selects.AppendFormat("SELECT {0}.Versandeinheit", "abaPaletten")
        selects.AppendFormat(", {0}.Belegjahr", "abaPaletten")
        ' ISNULL falls back to the position's own Menge when no tracking row with EventTyp 11
        ' exists for that pallet; otherwise the tracking quantity takes precedence.
        selects.AppendFormat(", ISNULL((SELECT TOP (1) abaTrackingPalettenPos.Menge")
        selects.Append("        FROM abaTrackingPalettenPos WITH (ReadUnCommitted)")
        selects.Append("         INNER JOIN abaTrackingEvent WITH (ReadUnCommitted)")
        selects.Append("          ON abaTrackingEvent.TrackingID = abaTrackingPalettenPos.TrackingID")
        selects.AppendFormat("  WHERE(abaTrackingPalettenPos.Mandant = {0}.Mandant)", "abaPalettenPos")
        selects.AppendFormat("   AND abaTrackingPalettenPos.Versandeinheit = {0}.Versandeinheit", "abaPalettenPos")
        selects.AppendFormat("   AND abaTrackingPalettenPos.Belegjahr = {0}.Belegjahr", "abaPalettenPos")
        selects.AppendFormat("   AND abaTrackingEvent.EventTyp = 11), {0}.Menge) AS PalMenge", "abaPalettenPos")
        selects.AppendFormat(", ISNULL((SELECT TOP (1) abaTrackingPalettenPos.MengeBasis")
        selects.Append("        FROM abaTrackingPalettenPos WITH (ReadUnCommitted)")
        selects.Append("         INNER JOIN abaTrackingEvent WITH (ReadUnCommitted)")
        selects.Append("          ON abaTrackingEvent.TrackingID = abaTrackingPalettenPos.TrackingID")
        selects.AppendFormat("  WHERE(abaTrackingPalettenPos.Mandant = {0}.Mandant)", "abaPalettenPos")
        selects.AppendFormat("   AND abaTrackingPalettenPos.Versandeinheit = {0}.Versandeinheit", "abaPalettenPos")
        selects.AppendFormat("   AND abaTrackingPalettenPos.Belegjahr = {0}.Belegjahr", "abaPalettenPos")
        selects.AppendFormat("   AND abaTrackingEvent.EventTyp = 11), {0}.MengeBasis) AS PalMengeBasis", "abaPalettenPos")
        selects.AppendFormat(", {0}.MengeLagerUmrechnung AS PalMengeLagerUmrechnung", "abaPalettenPos")
        selects.AppendFormat(", {0}.MengeLagerNKS AS PalMengeLagerNKS", "abaPalettenPos")
        ' The charge quantity follows the same rule, falling back to abaPalettenPosChargen.Menge
        ' without a matching tracking row.
        selects.AppendFormat(", ISNULL((SELECT TOP (1) abaTrackingPalettenPosChargen.Menge")
        selects.Append("        FROM abaTrackingPalettenPosChargen WITH (ReadUnCommitted)")
        selects.Append("         INNER JOIN abaTrackingEvent WITH (ReadUnCommitted)")
        selects.Append("          ON abaTrackingEvent.TrackingID = abaTrackingPalettenPosChargen.TrackingID")
        selects.AppendFormat("  WHERE(abaTrackingPalettenPosChargen.Mandant = {0}.Mandant)", "abaPalettenPosChargen")
        selects.AppendFormat("   AND abaTrackingPalettenPosChargen.Versandeinheit = {0}.Versandeinheit", "abaPalettenPosChargen")
        selects.AppendFormat("   AND abaTrackingPalettenPosChargen.Belegjahr = {0}.Belegjahr", "abaPalettenPosChargen")
        selects.AppendFormat("   AND abaTrackingEvent.EventTyp = 11), {0}.Menge) AS ChargeMenge", "abaPalettenPosChargen")
        selects.AppendFormat(", {0}.Charge", "abaPalettenPosChargen")
        selects.AppendFormat(", {0}.Seriennummer", "abaPalettenPosSerienNr")
        selects.AppendFormat(", {0}.GescanntDatum", "abaPaletten")
        selects.AppendFormat(", {0}.IstInBestand", "abaPaletten")
        selects.AppendFormat(", {0}.IstGeloescht", "abaPaletten")
        selects.AppendFormat(", {0}.IstScanVerarbeitet", "abaPaletten")
        selects.AppendFormat(", {0}.IstVerarbeitet2Fertigmeldung", "abaPaletten")
        selects.AppendFormat(", {0}.MaschinenNr", "abaPaletten")
        selects.AppendFormat(", {0}.Herstellungsdatum", "abaPaletten")
        selects.AppendFormat(" FROM {0} WITH (READUNCOMMITTED)", "abaPaletten")
        selects.AppendFormat(" INNER JOIN {0} WITH (READUNCOMMITTED)", "abaPalettenPos")
        selects.AppendFormat("  ON ({0}.Mandant = {1}.Mandant)  ", "abaPalettenPos", "abaPaletten")
        selects.AppendFormat("  AND ({0}.Versandeinheit = {1}.Versandeinheit)", "abaPalettenPos", "abaPaletten")
        selects.AppendFormat("  AND ({0}.Belegjahr = {1}.Belegjahr)", "abaPalettenPos", "abaPaletten")
        ' LEFT JOINs keep positions without charges or serial numbers, which then return NULL in
        ' those columns.
        selects.AppendFormat(" LEFT JOIN {0} WITH (READUNCOMMITTED)", "abaPalettenPosChargen")
        selects.AppendFormat("  ON ({0}.Mandant = {1}.Mandant)", "abaPalettenPosChargen", "abaPalettenPos")
        selects.AppendFormat("  AND ({0}.Versandeinheit = {1}.Versandeinheit)", "abaPalettenPosChargen", "abaPalettenPos")
        selects.AppendFormat("  AND ({0}.Belegjahr = {1}.Belegjahr)", "abaPalettenPosChargen", "abaPalettenPos")
        selects.AppendFormat("  AND ({0}.StID = {1}.StID)", "abaPalettenPosChargen", "abaPalettenPos")
        selects.AppendFormat(" LEFT JOIN {0} WITH (READUNCOMMITTED)", "abaPalettenPosSerienNr")
        selects.AppendFormat("  ON ({0}.Versandeinheit = {1}.Versandeinheit)", "abaPalettenPosSerienNr", "abaPalettenPos")
        selects.AppendFormat("  AND ({0}.Belegjahr = {1}.Belegjahr)", "abaPalettenPosSerienNr", "abaPalettenPos")
        selects.AppendFormat("  AND ({0}.StID = {1}.StID)", "abaPalettenPosSerienNr", "abaPalettenPos")
        ' Here the order table is joined whenever the variant is not VAR_PROD_KEINE_PPS,
        ' regardless of faId.
        If varianteProduktion <> abaEnum.VAR_PROD_KEINE_PPS Then
            selects.AppendFormat(" INNER JOIN {0} WITH(ReadUncommitted)", tblFa)
            selects.AppendFormat("  ON ({0}.Mandant = {1}.Mandant)", tblFa, "abaPaletten")
            selects.AppendFormat("  AND ({0}.BelID = {1}.ProdAuftragNr)", tblFa, "abaPaletten")
        End If
        selects.AppendFormat(" WHERE {0}", clause.ToString)
        ' Sorting by order, Versandeinheit and Belegjahr puts all rows of a pallet next to each
        ' other, which GetExecute2LagerPos relies on to count each pallet's quantity only once.
        selects.AppendFormat(" ORDER BY {0}.ProdAuftragNr, {0}.Versandeinheit", "abaPaletten")
        selects.AppendFormat(", {0}.Belegjahr", "abaPaletten")
        Return selects.ToString
    End Function

    ''' <summary>
    ''' Lists the production orders that have pallets ready for the second stage, for the Mandant
    ''' and variant. It uses the same flag filters as Execute2Select but not the
    ''' abaPalettenRueckmeldungen check, so an order listed here can still yield an empty result
    ''' there.
    ''' </summary>
    Public Shared Function getAuftrage4Execute2(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal varianteProduktion As String) As List(Of Integer)
        Dim tblFa As String = BasicFunctions.TableFertigungsauftraege(man, varianteProduktion)
        Dim getFa As New StringBuilder
        getFa.AppendFormat("SELECT DISTINCT {0}.ProdAuftragNr", "abaPaletten")
        getFa.AppendFormat(" FROM {0} WITH (ReadUnCommitted)", "abaPaletten")
        If varianteProduktion <> abaEnum.VAR_PROD_KEINE_PPS Then
            getFa.AppendFormat(" INNER JOIN {0} WITH(ReadUncommitted)", tblFa)
            getFa.AppendFormat("  ON ({0}.Mandant = {1}.Mandant)", tblFa, "abaPaletten")
            getFa.AppendFormat("  AND ({0}.BelID = {1}.ProdAuftragNr)", tblFa, "abaPaletten")
        End If
        getFa.AppendFormat(" WHERE ({0}.Mandant = {1})", "abaPaletten", man.Id)
        getFa.AppendFormat(" AND ({0}.IstScanVerarbeitet = -1)", "abaPaletten")
        getFa.AppendFormat(" AND ({0}.IstVerarbeitet2Fertigmeldung = 0)", "abaPaletten")
        getFa.AppendFormat(" AND ({0}.IstVerarbeitet2FertigmeldungFehler = 0)", "abaPaletten")

        Dim faIDList As New List(Of Integer)
        Using reader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(getFa.ToString)
            While reader.Read
                ' DISTINCT already removes duplicates in SQL; the Contains check additionally
                ' keeps the list free of repeats on the client side.
                If Not faIDList.Contains(reader.GetInt32("ProdAuftragNr")) Then faIDList.Add(reader.GetInt32("ProdAuftragNr"))
            End While
        End Using
        Return faIDList
    End Function

    ''' <summary>
    ''' Folds the rows of Execute2Select into one stock position. Pallet quantities are counted once
    ''' per pallet, charges are merged on every row, serial numbers are added once each, and the
    ''' pallet keys are collected for the later status update.
    ''' </summary>
    Public Shared Function GetExecute2LagerPos(ByVal man As Mandant, ByVal faBelId As Int32, ByVal varianteProduktion As String) As LagerPositionWithPaletten
        Dim lagerPos As New LagerPositionWithPaletten
        Using reader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(VerarbeitenDataProvider.Execute2Select(man, faBelId, varianteProduktion), False)
            Dim versandeinheit As String = ""
            Dim belegJahr As Int16
            lagerPos.SeriennummernEintraege = New SeriennummernEintragCollection
            lagerPos.ChargenCollection = New ChargenEintragCollection
            ' Rows come in pallet order, so a pallet is new exactly when its key differs from the
            ' previous row's key. Example: rows A/C1, A/C2, B/C1 add A's and B's quantities once
            ' each, while all three rows feed the charges.
            While reader.Read
                'bereits gelesen und Lagermengen verarbeitet 
                Dim indexfound As Boolean = versandeinheit = Renlarex.Core.Tools.ConversionHelper.ToString(reader.Item("Versandeinheit")) And
                belegJahr = ToInt16(reader.Item("BelegJahr"))
                'literal (REAL), unter Berücksichtigung Umrechnungsfaktor und NKS
                versandeinheit = Renlarex.Core.Tools.ConversionHelper.ToString(reader.Item("Versandeinheit"))
                belegJahr = ToInt16(reader.Item("BelegJahr"))
                ' Quantities must only be added on a pallet's first row, since the charge and
                ' serial joins repeat the same position quantity on every following row.
                If Not indexfound Then 'Literalmenge nur bei 1. Satz berechnen
                    Dim palLagerUmrechnungsFaktor As Decimal = ToDecimal(reader.Item("PalMengeLagerUmrechnung"))
                    ' A stored factor of 0 is treated as 1 before it is handed to
                    ' ArtikelMengen.Transform.
                    If palLagerUmrechnungsFaktor = 0 Then palLagerUmrechnungsFaktor = 1
                    Dim palLagerNachkommastellen As Int16 = ToInt16(reader.Item("PalMengeLagerNKS"))
                    ' MengeBasis sums the raw base quantities, while Menge sums each pallet's
                    ' quantity transformed with that pallet's own factor and decimal places.
                    ' Pallets with different factors are thus converted individually before being
                    ' added.
                    lagerPos.MengeBasis = lagerPos.MengeBasis + ToDecimal(reader.Item("PalMengeBasis"))
                    lagerPos.Menge = lagerPos.Menge + ArtikelMengen.Transform(ToDecimal(reader.Item("PalMengeBasis")), palLagerUmrechnungsFaktor, False, palLagerNachkommastellen, 0)
                    lagerPos.PalettenKeys.Add(New PaletteKey(versandeinheit, belegJahr)) 'für Status-Flag-Update bei _OK
                End If
                'Chargen erfassen
                If Not String.IsNullOrEmpty(Renlarex.Core.Tools.ConversionHelper.ToString(reader.Item("Charge"))) Then
                    ' Runs on every row, so a charge repeated by several serial-number rows is
                    ' handed to Merge each time; Merge decides how entries with the same charge
                    ' combine.
                    Dim eintragC As New ChargenEintrag()
                    eintragC.Charge = Renlarex.Core.Tools.ConversionHelper.ToString(reader.Item("Charge"))
                    eintragC.Menge = ToDecimal(reader.Item("ChargeMenge"))
                    lagerPos.ChargenCollection.Merge(eintragC)
                End If
                'Seriennummern erfassen
                If Not String.IsNullOrEmpty(Renlarex.Core.Tools.ConversionHelper.ToString(reader.Item("Seriennummer"))) Then
                    Dim eintragS As New SeriennummernEintrag()
                    eintragS.Seriennummer = Renlarex.Core.Tools.ConversionHelper.ToString(reader.Item("Seriennummer"))
                    ' GetSerienNr returns Nothing for an unknown number, so each serial number is
                    ' added only once. This matters because a position with 2 charges and 3 serial
                    ' numbers yields 6 rows, each serial appearing twice.
                    If lagerPos.SeriennummernEintraege.GetSerienNr(eintragS.Seriennummer) Is Nothing Then
                        lagerPos.SeriennummernEintraege.Add(eintragS)
                    End If
                End If

            End While
        End Using

        Return lagerPos
    End Function
    ''' <summary>
    ''' Marks every collected pallet as done with one UPDATE per key. This removes them from later
    ''' Execute2Select and getAuftrage4Execute2 results; an empty key collection issues no
    ''' statement.
    ''' </summary>
    Public Shared Sub UpdateExecute2PalettenOK(ByVal man As Mandant, ByVal palettenkeys As PalettenKeys)
        For Each paleKey As PaletteKey In palettenkeys
            Dim update As New StringBuilder
            update.AppendFormat("UPDATE {0} SET IstVerarbeitet2Fertigmeldung = -1 ", "abaPaletten")
            update.AppendFormat(" WHERE (Mandant = {0})", man.Id)
            update.AppendFormat(" AND (Versandeinheit = {0})", ToSqlString(paleKey.Versandeinheit))
            update.AppendFormat(" AND (BelegJahr  = {0})", paleKey.BelegJahr)
            man.MainDevice.GenericConnection.ExecuteNonQuery(update.ToString)
        Next
    End Sub
    ''' <summary>
    ''' Sets the error flag on every collected pallet and stores the same error summary on each of
    ''' them, so all pallets of the failed position are excluded from later second-stage runs.
    ''' </summary>
    Public Shared Sub UpdateExecute2PalettenFailed(ByVal man As Mandant, ByVal palettenkeys As PalettenKeys, ByVal errors As ApplicationStateInfo)
        For Each paleKey As PaletteKey In palettenkeys
            Dim update As New StringBuilder
            update.AppendFormat("UPDATE {0}", "abaPaletten")
            update.Append(" SET IstVerarbeitet2FertigmeldungFehler = -1")
            update.AppendFormat(", Verarbeitet2FertigmeldungMeldung = {0}", ToSqlString(errors.GetDescriptionSummary))
            update.AppendFormat(" WHERE (Mandant = {0})", man.Id)
            update.AppendFormat(" AND (Versandeinheit = {0})", ToSqlString(paleKey.Versandeinheit))
            update.AppendFormat(" AND (BelegJahr  = {0})", paleKey.BelegJahr)
            man.MainDevice.GenericConnection.ExecuteNonQuery(update.ToString)
        Next
    End Sub

#End Region

End Class
