' Builds the SQL commands for production orders, their feedback rows and storage-place stock
' snapshots, and runs a few update statements itself. Most public functions return an
' IGenericCommand created on the Mandant's main connection, filtered by man.Id, which the caller
' executes. A stock snapshot is written by several insert commands that share one ID: the main
' stock insert comes first, and the batch, serial and pallet inserts add detail rows under the
' same ID. The pallet insert only writes where matching main rows already exist. Booking-history
' writes join a private SQL text builder to a fill routine that supplies parameters with the same
' names. The GesamtFM routines select, mark and reset a per-feedback flag.
Imports System.Text
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic.abaPpsEnum
Imports Renlarex.Core.Tools.DateTimeHelper
Imports Renlarex.Core.Tools.ConversionHelper
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Data


''' <summary>
''' The class has no fields and its members are all Shared, so calls share no state. Each method
''' that takes a Mandant uses man.Id for the Mandant filter and man.MainDevice.GenericConnection to
''' build or run its SQL.
''' </summary>
Public Class SqlPps

#Region "Definiere Select-Statments"

    ''' <summary>
    ''' Lists KHKIFAuftraege rows that no production order memo names yet, sorted by delivery date.
    ''' Each optional filter is added only when its input is set: an empty article bound, or a date
    ''' that IsValidDate rejects, leaves that side of the range open.
    ''' </summary>
    Public Shared Function IFAuftraegeSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal artikelnummerVon As String, ByVal artikelnummerBis As String, ByVal lieferdatumVon As Date, ByVal lieferdatumBis As Date, ByVal nurArtikelMitRessListe As Boolean) As IGenericCommand
        Dim sb As New StringBuilder
        sb.Append("SELECT BelID")
        sb.Append(", Artikelnummer")
        sb.Append(", AuspraegungID")
        sb.Append(", MengeBasis")
        sb.Append(", Liefertermin")
        sb.Append(" FROM KHKIFAuftraege WITH (ReadUnCommitted)")
        sb.Append(" WHERE Mandant = @Mandant")
        ' A row is left out as soon as any ELBELORPpsFaBelege memo of the same Mandant contains
        ' "Interner FA #" followed by this BelID. Only the first 4096 characters of a memo are
        ' searched, because of the varchar(4096) conversion.
        sb.Append("  AND NOT EXISTS (SELECT 1 FROM ELBELORPpsFaBelege WITH (ReadUnCommitted)")
        sb.Append("              WHERE ELBELORPpsFaBelege.Mandant = KHKIFAuftraege.Mandant")
        ' The appended space gives an ID at the very end of a memo a following character for
        ' [^0-9] to match, and [^0-9] stops one ID from matching a longer one. Example: the memo
        ' "Interner FA #12" is searched as "Interner FA #12 ". BelID 12 matches through the
        ' trailing space. BelID 1 does not match, because the character after "#1" is "2".
        sb.Append("   			   AND CONVERT(varchar(4096), ELBELORPpsFaBelege.Memo) + ' ' LIKE '%Interner FA #' + CONVERT(varchar(100), KHKIFAuftraege.BelID) + '[^0-9]%')")

        ' With this switch on, a row is kept only when ELBELORPpsRessourcenkopf has a header for
        ' the same article and the same variant.
        If nurArtikelMitRessListe Then
            sb.Append("  AND EXISTS (SELECT 1 FROM ELBELORPpsRessourcenkopf WITH (ReadUnCommitted)")
            sb.Append("              WHERE ELBELORPpsRessourcenkopf.Mandant = KHKIFAuftraege.Mandant")
            sb.Append("   			   AND ELBELORPpsRessourcenkopf.Artikelnummer = KHKIFAuftraege.Artikelnummer")
            sb.Append("    		   AND ELBELORPpsRessourcenkopf.AuspraegungID = KHKIFAuftraege.AuspraegungID)")
        End If

        ' Each condition here must match its parameter condition below. A clause whose parameter
        ' is not appended refers to an undeclared SQL variable, and the statement then fails when
        ' it runs.
        If Not String.IsNullOrEmpty(artikelnummerVon) Then sb.Append("  AND Artikelnummer >= @ArtikelnummerVon")
        If Not String.IsNullOrEmpty(artikelnummerBis) Then sb.Append("  AND Artikelnummer <= @ArtikelnummerBis")
        ' Both sides are converted to style 102 text (yyyy.mm.dd), which drops the time of day. A
        ' fixed-width, year-first string therefore compares in date order. Example: a delivery at
        ' 15:30 on the Bis day still passes, because only the day part is compared.
        If IsValidDate(lieferdatumVon) Then sb.Append("  AND CONVERT(VARCHAR(10), CONVERT(DATETIME, Liefertermin, 102), 102) >= CONVERT(VARCHAR(10), CONVERT(DATETIME, @LieferterminVon, 102), 102)")
        If IsValidDate(lieferdatumBis) Then sb.Append("  AND CONVERT(VARCHAR(10), CONVERT(DATETIME, Liefertermin, 102), 102) <= CONVERT(VARCHAR(10), CONVERT(DATETIME, @LieferterminBis, 102), 102)")

        sb.Append(" ORDER BY Liefertermin")

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        If Not String.IsNullOrEmpty(artikelnummerVon) Then cmd.AppendInParameter("ArtikelnummerVon", GetType(String), artikelnummerVon)
        If Not String.IsNullOrEmpty(artikelnummerBis) Then cmd.AppendInParameter("ArtikelnummerBis", GetType(String), artikelnummerBis)
        If IsValidDate(lieferdatumVon) Then cmd.AppendInParameter("LieferterminVon", GetType(Date), lieferdatumVon)
        If IsValidDate(lieferdatumBis) Then cmd.AppendInParameter("LieferterminBis", GetType(Date), lieferdatumBis)
        Return cmd
    End Function

    ''' <summary>
    ''' Returns the feedback rows of Typ 6 for one production order whose
    ''' USER_IstVerwendetInGesamtFM flag is not set. Each row gives its good quantity as Menge and
    ''' the month of its start time as Monat. MarkRmToGesamtFM sets the flag on a row, which drops
    ''' it from this list. ResetGesamtFmKennzeichen clears the flag on every Typ 6 row of the order,
    ''' which brings them all back.
    ''' </summary>
    Public Shared Function GesamtFmMonatMengeProMonat(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal faBelID As Integer) As IGenericCommand
        Dim sb As New StringBuilder
        sb.Append("SELECT ELBELORPpsRueckmeldungen.RueckmeldungID")
        sb.Append(", ELBELORPpsRueckmeldungen.MengeGut AS Menge")
        sb.Append(", MONTH(ELBELORPpsRueckmeldungen.DatumZeitStart) AS Monat")
        sb.Append(" FROM ELBELORPpsRueckmeldungen WITH (ReadUnCommitted)")
        ' With an inner join, a feedback row that has no abaPpsRueckmeldungenUserFields row for
        ' the same Mandant, RueckmeldungID and BatchID is never returned.
        sb.Append(" INNER JOIN abaPpsRueckmeldungenUserFields WITH (ReadUnCommitted)")
        sb.Append("	ON abaPpsRueckmeldungenUserFields.Mandant = ELBELORPpsRueckmeldungen.Mandant")
        sb.Append("	AND abaPpsRueckmeldungenUserFields.RueckmeldungID = ELBELORPpsRueckmeldungen.RueckmeldungID")
        sb.Append("	AND abaPpsRueckmeldungenUserFields.BatchID = ELBELORPpsRueckmeldungen.BatchID")
        sb.Append(" WHERE ELBELORPpsRueckmeldungen.Mandant = @Mandant")
        sb.Append("  AND ELBELORPpsRueckmeldungen.BelID = @BelID")
        sb.Append("  AND ELBELORPpsRueckmeldungen.Typ = 6")
        ' A NULL flag counts as 0, so a row that has never been marked is included. Only a value
        ' other than 0, such as the -1 written by MarkRmToGesamtFM, excludes it.
        sb.Append("  AND ISNULL(abaPpsRueckmeldungenUserFields.USER_IstVerwendetInGesamtFM, 0) = 0")
        ' MONTH yields only 1 to 12 and no year. Rows from the same month of different years
        ' therefore get the same Monat and sort together.
        sb.Append(" ORDER BY MONTH(ELBELORPpsRueckmeldungen.DatumZeitStart)")
        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)
        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        command.AppendInParameter("BelID", GetType(Integer), faBelID)
        Return command
    End Function

    ''' <summary>
    ''' Unlike most members, this returns plain SQL text rather than a command, and the caller must
    ''' run it. Every column of the single production order row is selected.
    ''' </summary>
    Public Shared Function FaDetailsSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal faBelID As Integer) As String
        Dim sb As New StringBuilder
        sb.Append("SELECT * FROM ELBELORPpsFaBelege WITH (READUNCOMMITTED)")
        ' Both values are formatted straight into the text instead of being bound as parameters.
        ' Both are numbers, so the text holds only digits and a possible minus sign.
        sb.AppendFormat(" WHERE Mandant = {0}", man.Id)
        sb.AppendFormat(" AND BelID = {0}", faBelID)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Reads the unit settings of an article by article number alone: lot factor, decimal places
    ''' for stock and base units, and the unit names, plus two flag columns. The filter has no
    ''' variant column.
    ''' </summary>
    Public Shared Function ArtikelDetailsSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal artikelnummer As String) As IGenericCommand
        Dim sb As New StringBuilder
        sb.Append("SELECT Matchcode")
        sb.Append(", UmrechnungsFaktorLME")
        sb.Append(", DezimalstellenLager")
        sb.Append(", DezimalstellenBasis")
        sb.Append(", Lagermengeneinheit")
        sb.Append(", Basismengeneinheit")
        sb.Append(", Chargenpflicht")
        sb.Append(", Nachweispflicht")
        sb.Append(" FROM ELBELORArtikel WITH (ReadUnCommitted)")
        sb.Append(" WHERE Mandant = @Mandant")
        sb.Append("  AND Artikelnummer = @Artikelnummer")

        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)
        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        command.AppendInParameter("Artikelnummer", GetType(String), artikelnummer)
        Return command
    End Function

    ''' <summary>
    ''' Reads the batch rows of one stock snapshot. The snapshot ID is
    ''' artikelRueckmeldung.HistorieID, narrowed to its place, article and variant.
    ''' LagerbestaendeChargenHistorischSaveCommand fills these rows.
    ''' </summary>
    Public Shared Function HistorieChargenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal artikelRueckmeldung As ArtikelRueckmeldung) As IGenericCommand
        Dim sb As New StringBuilder
        sb.Append("SELECT Charge")
        sb.Append(", Bestand")
        sb.Append(", BestandBerechnet")
        sb.Append(" FROM abaLagerplatzbestaendeHistorieChargen WITH (ReadUnCommitted)")
        sb.Append(" WHERE Mandant = @Mandant")
        sb.Append("  AND Artikelnummer = @Artikelnummer")
        sb.Append("  AND AuspraegungID = @AuspraegungID")
        sb.Append("  AND PlatzID = @PlatzID")
        sb.Append("  AND ID = @ID")

        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)
        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        command.AppendInParameter("Artikelnummer", GetType(String), artikelRueckmeldung.Artikelnummer)
        command.AppendInParameter("AuspraegungID", GetType(Integer), artikelRueckmeldung.AuspraegungID)
        command.AppendInParameter("PlatzID", GetType(Integer), artikelRueckmeldung.PlatzID)
        command.AppendInParameter("ID", GetType(Integer), artikelRueckmeldung.HistorieID)
        Return command
    End Function

    ''' <summary>
    ''' Like HistorieChargenSelect, but over the serial-number rows of the snapshot, which
    ''' LagerbestaendeSerienNrHistorischSaveCommand fills with Bestand 1 per serial.
    ''' </summary>
    Public Shared Function HistorieSerienNrSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal artikelRueckmeldung As ArtikelRueckmeldung) As IGenericCommand
        Dim sb As New StringBuilder
        sb.Append("SELECT Seriennummer")
        sb.Append(", Bestand")
        sb.Append(", BestandBerechnet")
        sb.Append(" FROM abaLagerplatzbestaendeHistorieSerienNr WITH (ReadUnCommitted)")
        sb.Append(" WHERE Mandant = @Mandant")
        sb.Append("  AND Artikelnummer = @Artikelnummer")
        sb.Append("  AND AuspraegungID = @AuspraegungID")
        sb.Append("  AND PlatzID = @PlatzID")
        sb.Append("  AND ID = @ID")

        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)
        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        command.AppendInParameter("Artikelnummer", GetType(String), artikelRueckmeldung.Artikelnummer)
        command.AppendInParameter("AuspraegungID", GetType(Integer), artikelRueckmeldung.AuspraegungID)
        command.AppendInParameter("PlatzID", GetType(Integer), artikelRueckmeldung.PlatzID)
        command.AppendInParameter("ID", GetType(Integer), artikelRueckmeldung.HistorieID)
        Return command
    End Function

    ''' <summary>
    ''' Unlike the two reads above, there is no filter on the snapshot ID. Booking rows stored under
    ''' any ID for this place, article and variant come back, one per Modus and BuchungsID.
    ''' </summary>
    Public Shared Function HistorieBuchungenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal artikelRueckmeldung As ArtikelRueckmeldung) As IGenericCommand
        Dim sb As New StringBuilder
        sb.Append("SELECT Modus")
        sb.Append(", BuchungsID")
        sb.Append(", MengeBasis")
        sb.Append(", MengeLager")
        sb.Append(" FROM abaLagerplatzbestaendeHistorieBuchungen WITH (ReadUnCommitted)")
        sb.Append(" WHERE Mandant = @Mandant")
        sb.Append("  AND Artikelnummer = @Artikelnummer")
        sb.Append("  AND AuspraegungID = @AuspraegungID")
        sb.Append("  AND PlatzID = @PlatzID")

        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)
        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        command.AppendInParameter("Artikelnummer", GetType(String), artikelRueckmeldung.Artikelnummer)
        command.AppendInParameter("AuspraegungID", GetType(Integer), artikelRueckmeldung.AuspraegungID)
        command.AppendInParameter("PlatzID", GetType(Integer), artikelRueckmeldung.PlatzID)
        Return command
    End Function

    ''' <summary>
    ''' Reads the batch quantities stored for one booking. The booking is identified by BuchungsID
    ''' together with Modus, the same pair that the booking-history writers use as part of their
    ''' key.
    ''' </summary>
    Public Shared Function HistorieBuchungenChargenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal artikelRueckmeldung As ArtikelRueckmeldung, ByVal buchungsID As Integer, ByVal modus As LagerAktualisierenHistorie) As IGenericCommand
        Dim sb As New StringBuilder
        sb.Append("SELECT Charge")
        sb.Append(", Menge")
        sb.Append(" FROM abaLagerplatzbestaendeHistorieBuchungenChargen WITH (ReadUnCommitted)")
        sb.Append(" WHERE Mandant = @Mandant")
        sb.Append("  AND Artikelnummer = @Artikelnummer")
        sb.Append("  AND AuspraegungID = @AuspraegungID")
        sb.Append("  AND PlatzID = @PlatzID")
        sb.Append("  AND BuchungsID = @BuchungsID")
        sb.Append("  AND Modus = @Modus")

        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)
        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        command.AppendInParameter("Artikelnummer", GetType(String), artikelRueckmeldung.Artikelnummer)
        command.AppendInParameter("AuspraegungID", GetType(Integer), artikelRueckmeldung.AuspraegungID)
        command.AppendInParameter("PlatzID", GetType(Integer), artikelRueckmeldung.PlatzID)
        command.AppendInParameter("BuchungsID", GetType(Integer), buchungsID)
        ' The enum is converted to Short with ToInt16, to match the Short parameter type declared
        ' for Modus.
        command.AppendInParameter("Modus", GetType(Short), ToInt16(modus))
        Return command
    End Function

    ''' <summary>
    ''' The serial-number counterpart of HistorieBuchungenChargenSelect, for the same booking key of
    ''' place, article, variant, BuchungsID and Modus.
    ''' </summary>
    Public Shared Function HistorieBuchungenSerienNrSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal artikelRueckmeldung As ArtikelRueckmeldung, ByVal buchungsID As Integer, ByVal modus As LagerAktualisierenHistorie) As IGenericCommand
        Dim sb As New StringBuilder
        sb.Append("SELECT Seriennummer")
        sb.Append(" FROM abaLagerplatzbestaendeHistorieBuchungenSerienNr WITH (ReadUnCommitted)")
        sb.Append(" WHERE Mandant = @Mandant")
        sb.Append("  AND Artikelnummer = @Artikelnummer")
        sb.Append("  AND AuspraegungID = @AuspraegungID")
        sb.Append("  AND PlatzID = @PlatzID")
        sb.Append("  AND BuchungsID = @BuchungsID")
        sb.Append("  AND Modus = @Modus")

        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)
        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        command.AppendInParameter("Artikelnummer", GetType(String), artikelRueckmeldung.Artikelnummer)
        command.AppendInParameter("AuspraegungID", GetType(Integer), artikelRueckmeldung.AuspraegungID)
        command.AppendInParameter("PlatzID", GetType(Integer), artikelRueckmeldung.PlatzID)
        command.AppendInParameter("BuchungsID", GetType(Integer), buchungsID)
        command.AppendInParameter("Modus", GetType(Short), ToInt16(modus))
        Return command
    End Function
    ''' <summary>
    ''' Deletes the booking-history rows with Modus 0 whose BuchungsID equals
    ''' rm.RueckmeldungsHandle, under every snapshot ID, place and article of the Mandant. It
    ''' touches only abaLagerplatzbestaendeHistorieBuchungen. Batch and serial rows in the Chargen
    ''' and SerienNr booking tables with the same BuchungsID stay in place.
    ''' </summary>
    Public Shared Function HistorieBuchungenDelete(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal rm As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung) As IGenericCommand
        Dim sb As New StringBuilder
        sb.Append("DELETE FROM abaLagerplatzbestaendeHistorieBuchungen")
        sb.Append(" WHERE Mandant = @Mandant")
        sb.Append("  AND BuchungsID = @BuchungsID")
        sb.Append("  AND Modus = 0")

        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)
        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        command.AppendInParameter("BuchungsID", GetType(Integer), rm.RueckmeldungsHandle)
        Return command
    End Function
    ''' <summary>
    ''' Returns one row per production order that had LAGEREINGANG feedback in the window between
    ''' the two dates. Each row holds the summed good quantity as FertigMenge, the order's
    ''' IstBeendet, and as MaMenge the MATERIALENTNAHME quantity booked in the same window for the
    ''' given article and variant. Example: receipts of 5 and 3 and withdrawals of 2 and 4 give
    ''' FertigMenge 8 and MaMenge 6.
    ''' </summary>
    Public Shared Function FertigungsMengeSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal artikelnummer As String, ByVal auspraegungid As Integer, ByVal letzteLeerung As Date, ByVal aktuelleLeerung As Date) As IGenericCommand
        Dim sb As New StringBuilder
        sb.Append("SELECT DISTINCT ELBELORPpsRueckmeldungen.BelID")
        sb.Append(", SUM(ISNULL(ELBELORPpsRueckmeldungen.MengeGut, 0)) AS FertigMenge")
        sb.Append(" , ELBELORPpsRueckmeldungen.Mandant")
        sb.Append(" , ELBELORPpsFaBelege.IstBeendet")
        ' This correlated subquery runs for each order group. ISNULL turns "no withdrawal in the
        ' window" into 0, so an order with no withdrawal there still has a numeric MaMenge.
        sb.Append(", ISNULL((SELECT SUM(t2.Menge) FROM ELBELORPpsRueckmeldungen t2 WITH (ReadUnCommitted)")
        sb.Append(" WHERE t2.Mandant = ELBELORPpsRueckmeldungen.Mandant")
        sb.Append("  AND t2.BelID = ELBELORPpsRueckmeldungen.BelID")
        sb.Append("  AND t2.Typ = @RueckmeldungsTypMa")
        ' The dates are formatted into the text by DateToAdo rather than bound as parameters.
        ' BETWEEN includes both ends. A row stamped exactly at aktuelleLeerung counts in this
        ' window, and again in the next one if that value is passed as letzteLeerung.
        sb.AppendFormat("  AND t2.DatumZeitStart BETWEEN {0} AND {1}", DateToAdo(letzteLeerung, True), DateToAdo(aktuelleLeerung, True))
        sb.Append("  AND t2.Artikelnummer = @Artikelnummer")
        sb.Append("  AND t2.AuspraegungID = @AuspraegungID)")
        sb.Append(", 0) AS MaMenge")
        sb.Append(" FROM ELBELORPpsRueckmeldungen WITH (ReadUnCommitted)")
        sb.Append("  INNER JOIN ELBELORPpsFaBelege WITH (ReadUnCommitted)")
        sb.Append("   ON ELBELORPpsFaBelege.Mandant = ELBELORPpsRueckmeldungen.Mandant")
        sb.Append("   AND ELBELORPpsFaBelege.BelID = ELBELORPpsRueckmeldungen.BelID")
        sb.Append(" WHERE (ELBELORPpsRueckmeldungen.Mandant = @Mandant)")
        sb.Append("  AND (ELBELORPpsRueckmeldungen.Typ = @RueckmeldungsTyp)")
        sb.AppendFormat("  AND ELBELORPpsRueckmeldungen.DatumZeitStart BETWEEN {0} AND {1}", DateToAdo(letzteLeerung, True), DateToAdo(aktuelleLeerung, True))
        ' This EXISTS has no date condition. An order qualifies when it has ever had a
        ' MATERIALENTNAHME row for the article and variant, even if MaMenge comes out 0 for this
        ' window.
        sb.Append("  AND EXISTS (SELECT 1 FROM ELBELORPpsRueckmeldungen t1 WITH (ReadUnCommitted)")
        sb.Append("              WHERE ELBELORPpsRueckmeldungen.Mandant = t1.Mandant")
        sb.Append("               AND ELBELORPpsRueckmeldungen.BelID = t1.BelID")
        sb.Append("               AND t1.Artikelnummer = @Artikelnummer")
        sb.Append("               AND t1.AuspraegungID = @AuspraegungID")
        sb.Append("               AND t1.Typ = @RueckmeldungsTypMa)")
        ' Mandant is fixed by the WHERE clause and IstBeendet belongs to the order, so grouping by
        ' these three columns yields one row per BelID.
        sb.Append(" GROUP BY ELBELORPpsRueckmeldungen.BelID")
        sb.Append(" , ELBELORPpsRueckmeldungen.Mandant")
        sb.Append(" , ELBELORPpsFaBelege.IstBeendet")

        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)
        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        command.AppendInParameter("Artikelnummer", GetType(String), artikelnummer)
        command.AppendInParameter("AuspraegungID", GetType(String), auspraegungid)
        ' The feedback types come from the RueckMeldungsTyp enum and are bound as Short. The main
        ' rows and the subqueries therefore use the same two values.
        command.AppendInParameter("RueckmeldungsTyp", GetType(Short), CShort(RueckMeldungsTyp.LAGEREINGANG))
        command.AppendInParameter("RueckmeldungsTypMa", GetType(Short), CShort(RueckMeldungsTyp.MATERIALENTNAHME))
        Return command
    End Function
    ''' <summary>
    ''' Lists the production orders whose BelID lies in the inclusive range. Orders without Typ 6
    ''' feedback come first. The others follow in order of their feedback RueckmeldungID.
    ''' </summary>
    Public Shared Function FertigungsauftraegeSortedByFmSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal belIDFrom As Integer, ByVal belIDTo As Integer) As IGenericCommand
        Dim sb As New StringBuilder
        sb.Append("SELECT ELBELORPpsFaBelege.BelID")
        sb.Append(" FROM ELBELORPpsFaBelege WITH (ReadUnCommitted)")
        ' With a LEFT JOIN, orders without Typ 6 feedback are kept, with a NULL RueckmeldungID. An
        ' order with several Typ 6 rows appears once per row. Example: an order with feedback 40
        ' and 41 is returned twice.
        sb.Append("  LEFT JOIN ELBELORPpsRueckmeldungen WITH (ReadUnCommitted)")
        sb.Append("   ON ELBELORPpsRueckmeldungen.Mandant = ELBELORPpsFaBelege.Mandant")
        sb.Append("   AND ELBELORPpsRueckmeldungen.BelID = ELBELORPpsFaBelege.BelID")
        sb.Append("   AND ELBELORPpsRueckmeldungen.Typ = 6")
        sb.Append(" WHERE ELBELORPpsFaBelege.Mandant = @Mandant")
        sb.Append("  AND ELBELORPpsFaBelege.BelID >= @BelIDFrom AND ELBELORPpsFaBelege.BelID <= @BelIdTo")
        ' NULL becomes -1, which sorts below any stored RueckmeldungID. Example: order 7 with no
        ' feedback comes before order 5 with feedback 40.
        sb.Append(" ORDER BY ISNULL(ELBELORPpsRueckmeldungen.RueckmeldungID, -1)")


        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)
        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        command.AppendInParameter("BelIDFrom", GetType(Integer), belIDFrom)
        command.AppendInParameter("BelIDTo", GetType(Integer), belIDTo)
        Return command
    End Function

    ''' <summary>
    ''' Writes the stock snapshot under the ID tan. The snapshot holds one row per place, article
    ''' and variant, stamped with the current time and the variant's MittlererEK. Only storage
    ''' locations whose USER_HistLagerbestaendeSpeichern is -1 are included. Call it before
    ''' LagerbestaendeHistorischPalettenSaveCommand with the same tan, because that insert looks up
    ''' these rows.
    ''' </summary>
    Public Shared Function LagerbestaendeHistorischSaveCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal tan As Integer) As IGenericCommand
        Dim sb As New StringBuilder
        sb.Append("INSERT INTO abaLagerplatzbestaendeHistorie")
        sb.Append("(")
        sb.Append("  ID")
        sb.Append(", Mandant")
        sb.Append(", PlatzID")
        sb.Append(", Artikelnummer")
        sb.Append(", AuspraegungID")
        sb.Append(", Datum")
        sb.Append(", Bestand")
        sb.Append(", MittlererEK")
        sb.Append(")")
        sb.Append(" SELECT @ID")
        sb.Append(", ELBELORLagerplatzbestaende.Mandant")
        sb.Append(", ELBELORLagerplatzbestaende.PlatzID")
        sb.Append(", ELBELORLagerplatzbestaende.Artikelnummer")
        sb.Append(", ELBELORLagerplatzbestaende.AuspraegungID")
        sb.Append(", @Datum")
        ' Several stock rows for the same place, article and variant add up to one row. Example:
        ' stock rows of 4 and 6 give Bestand 10.
        sb.Append(", SUM(ELBELORLagerplatzbestaende.Bestand)")
        sb.Append(", ELBELORArtikelVarianten.MittlererEK")
        sb.Append(" FROM ELBELORLagerplatzbestaende WITH (ReadUnCommitted)")
        sb.Append("  INNER JOIN ELBELORLagerorte WITH (ReadUnCommitted)")
        sb.Append("   ON ELBELORLagerplatzbestaende.Mandant = ELBELORLagerorte.Mandant")
        sb.Append("   AND ELBELORLagerplatzbestaende.Lagerkennung = ELBELORLagerorte.Lagerkennung")
        ' The inner join leaves out stock whose article and variant have no row in
        ' ELBELORArtikelVarianten.
        sb.Append("  INNER JOIN ELBELORArtikelVarianten WITH (ReadUnCommitted)")
        sb.Append("   ON ELBELORLagerplatzbestaende.Mandant = ELBELORArtikelVarianten.Mandant")
        sb.Append("   AND ELBELORLagerplatzbestaende.Artikelnummer = ELBELORArtikelVarianten.Artikelnummer")
        sb.Append("   AND ELBELORLagerplatzbestaende.AuspraegungID = ELBELORArtikelVarianten.AuspraegungID")
        sb.Append(" WHERE ELBELORLagerplatzbestaende.Mandant = @Mandant")
        ' A NULL flag counts as 0, so storage locations that were never flagged are skipped. The
        ' batch, serial and pallet inserts use the same condition.
        sb.Append("  AND ISNULL(ELBELORLagerorte.USER_HistLagerbestaendeSpeichern, 0) = -1")
        sb.Append(" GROUP BY ELBELORLagerplatzbestaende.Mandant")
        sb.Append(" , ELBELORLagerplatzbestaende.PlatzID")
        sb.Append(" , ELBELORLagerplatzbestaende.Artikelnummer")
        sb.Append(" , ELBELORLagerplatzbestaende.AuspraegungID")
        sb.Append(" , ELBELORArtikelVarianten.MittlererEK")

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("ID", GetType(Integer), tan)
        ' The snapshot time comes from the clock of the machine that builds the command, not from
        ' the database server.
        cmd.AppendInParameter("Datum", GetType(Date), Date.Now)
        Return cmd
    End Function

    ''' <summary>
    ''' Batch quantities of the snapshot, summed per place and batch. Batches without a row in
    ''' ELBELORChargen are left out. The price is USER_EK, or 0 when that is NULL.
    ''' </summary>
    Public Shared Function LagerbestaendeChargenHistorischSaveCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal tan As Integer) As IGenericCommand
        ' Each batch row is reached through the BestandsID of its stock row. Example: two batch
        ' rows of batch K on the same place with Menge 4 and 6 become one row with Bestand 10.
        Dim sb As New StringBuilder
        sb.Append("INSERT INTO abaLagerplatzbestaendeHistorieChargen")
        sb.Append("(")
        sb.Append("  ID")
        sb.Append(", Mandant")
        sb.Append(", PlatzID")
        sb.Append(", Artikelnummer")
        sb.Append(", AuspraegungID")
        sb.Append(", Charge")
        sb.Append(", Bestand")
        sb.Append(", Chargenpreis")
        sb.Append(")")
        sb.Append(" SELECT @ID")
        sb.Append(", ELBELORLagerplatzbestaende.Mandant")
        sb.Append(", ELBELORLagerplatzbestaende.PlatzID")
        sb.Append(", ELBELORLagerplatzbestaende.Artikelnummer")
        sb.Append(", ELBELORLagerplatzbestaende.AuspraegungID")
        sb.Append(", ELBELORLagerplatzbestaendeChargen.Charge")
        sb.Append(", SUM(ELBELORLagerplatzbestaendeChargen.Menge)")
        sb.Append(", ISNULL(ELBELORChargen.USER_EK, 0)")
        sb.Append(" FROM ELBELORLagerplatzbestaende WITH (ReadUnCommitted)")
        sb.Append("  INNER JOIN ELBELORLagerplatzbestaendeChargen WITH (ReadUnCommitted)")
        sb.Append("   ON ELBELORLagerplatzbestaende.Mandant = ELBELORLagerplatzbestaendeChargen.Mandant")
        sb.Append("   AND ELBELORLagerplatzbestaende.BestandsID = ELBELORLagerplatzbestaendeChargen.BestandsID")
        ' The batch master is matched on article number and batch only, not on variant. The same
        ' batch name under two variants therefore finds the same ELBELORChargen row.
        sb.Append("  INNER JOIN ELBELORChargen WITH (ReadUnCommitted)")
        sb.Append("   ON ELBELORChargen.Mandant = ELBELORLagerplatzbestaende.Mandant")
        sb.Append("   AND ELBELORChargen.Artikel = ELBELORLagerplatzbestaende.Artikelnummer")
        sb.Append("   AND ELBELORChargen.Charge = ELBELORLagerplatzbestaendeChargen.Charge")
        sb.Append("  INNER JOIN ELBELORLagerorte WITH (ReadUnCommitted)")
        sb.Append("   ON ELBELORLagerplatzbestaende.Mandant = ELBELORLagerorte.Mandant")
        sb.Append("   AND ELBELORLagerplatzbestaende.Lagerkennung = ELBELORLagerorte.Lagerkennung")
        sb.Append(" WHERE ELBELORLagerplatzbestaende.Mandant = @Mandant")
        sb.Append("  AND ISNULL(ELBELORLagerorte.USER_HistLagerbestaendeSpeichern, 0) = -1")
        sb.Append(" GROUP BY ELBELORLagerplatzbestaende.Mandant")
        sb.Append(" , ELBELORLagerplatzbestaende.PlatzID")
        sb.Append(" , ELBELORLagerplatzbestaende.Artikelnummer")
        sb.Append(" , ELBELORLagerplatzbestaende.AuspraegungID")
        sb.Append(" , ELBELORLagerplatzbestaendeChargen.Charge")
        sb.Append(", ISNULL(ELBELORChargen.USER_EK, 0)")

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("ID", GetType(Integer), tan)
        Return cmd
    End Function

    ''' <summary>
    ''' Writes one snapshot row for each serial number found in flagged stock, under the ID tan,
    ''' without grouping.
    ''' </summary>
    Public Shared Function LagerbestaendeSerienNrHistorischSaveCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal tan As Integer) As IGenericCommand
        Dim sb As New StringBuilder
        sb.Append("INSERT INTO abaLagerplatzbestaendeHistorieSerienNr")
        sb.Append("(")
        sb.Append("  ID")
        sb.Append(", Mandant")
        sb.Append(", PlatzID")
        sb.Append(", Artikelnummer")
        sb.Append(", AuspraegungID")
        sb.Append(", Seriennummer")
        sb.Append(", Bestand")
        sb.Append(")")
        sb.Append(" SELECT @ID")
        sb.Append(", ELBELORLagerplatzbestaende.Mandant")
        sb.Append(", ELBELORLagerplatzbestaende.PlatzID")
        sb.Append(", ELBELORLagerplatzbestaende.Artikelnummer")
        sb.Append(", ELBELORLagerplatzbestaende.AuspraegungID")
        sb.Append(", ELBELORLagerplatzbestaendeSerienNr.Seriennummer")
        ' Bestand is always the constant 1, one unit per serial number row.
        sb.Append(", 1")
        sb.Append(" FROM ELBELORLagerplatzbestaende WITH (ReadUnCommitted)")
        sb.Append("  INNER JOIN ELBELORLagerplatzbestaendeSerienNr WITH (ReadUnCommitted)")
        sb.Append("   ON ELBELORLagerplatzbestaende.Mandant = ELBELORLagerplatzbestaendeSerienNr.Mandant")
        sb.Append("   AND ELBELORLagerplatzbestaende.BestandsID = ELBELORLagerplatzbestaendeSerienNr.BestandsID")
        sb.Append("  INNER JOIN ELBELORLagerorte WITH (ReadUnCommitted)")
        sb.Append("   ON ELBELORLagerplatzbestaende.Mandant = ELBELORLagerorte.Mandant")
        sb.Append("   AND ELBELORLagerplatzbestaende.Lagerkennung = ELBELORLagerorte.Lagerkennung")
        sb.Append(" WHERE ELBELORLagerplatzbestaende.Mandant = @Mandant")
        sb.Append("  AND ISNULL(ELBELORLagerorte.USER_HistLagerbestaendeSpeichern, 0) = -1")

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("ID", GetType(Integer), tan)
        Return cmd
    End Function
    ''' <summary>
    ''' Writes, under the ID tan, the pallets that are in stock on places of flagged storage
    ''' locations. Each pallet gets one row per article and variant it holds. The row needs a
    ''' positive summed base quantity and a matching main snapshot row with the same ID.
    ''' </summary>
    Public Shared Function LagerbestaendeHistorischPalettenSaveCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal tan As Integer) As IGenericCommand
        Dim sb As New StringBuilder
        sb.Append("INSERT INTO abaLagerplatzbestaendeHistoriePaletten")
        sb.Append("(")
        sb.Append("  ID")
        sb.Append(", Mandant")
        sb.Append(", PlatzID")
        sb.Append(", Artikelnummer")
        sb.Append(", AuspraegungID")
        sb.Append(", Versandeinheit")
        sb.Append(", Belegjahr")
        sb.Append(")")
        sb.Append(" SELECT @ID")
        sb.Append(", abaPaletten.Mandant")
        sb.Append(", abaPaletten.LagerplatzID")
        sb.Append(", abaPalettenPos.Artikelnummer")
        sb.Append(", abaPalettenPos.AuspraegungID")
        sb.Append(", abaPaletten.Versandeinheit")
        sb.Append(", abaPaletten.Belegjahr")
        sb.Append(" FROM abaPaletten WITH (ReadUnCommitted)")
        ' The pallet's place is joined to ELBELORLagerplaetze to reach its storage location,
        ' because the USER_HistLagerbestaendeSpeichern flag is kept on ELBELORLagerorte.
        sb.Append("  INNER JOIN ELBELORLagerplaetze WITH (ReadUnCommitted)")
        sb.Append("   ON ELBELORLagerplaetze.Mandant = abaPaletten.Mandant")
        sb.Append("   AND ELBELORLagerplaetze.PlatzID = abaPaletten.LagerplatzID")
        sb.Append("  INNER JOIN ELBELORLagerorte WITH (ReadUnCommitted)")
        sb.Append("   ON ELBELORLagerplaetze.Mandant = ELBELORLagerorte.Mandant")
        sb.Append("   AND ELBELORLagerplaetze.Lagerkennung = ELBELORLagerorte.Lagerkennung")
        sb.Append("  INNER JOIN abaPalettenPos WITH (ReadUnCommitted)")
        sb.Append("   ON abaPalettenPos.Mandant = abaPaletten.Mandant")
        sb.Append("   AND abaPalettenPos.Versandeinheit = abaPaletten.Versandeinheit")
        sb.Append("   AND abaPalettenPos.Belegjahr = abaPaletten.Belegjahr")
        sb.Append(" WHERE abaPaletten.Mandant = @Mandant")
        sb.Append("  AND ISNULL(abaPaletten.IstInBestand, 0) = -1")
        sb.Append("  AND ISNULL(ELBELORLagerorte.USER_HistLagerbestaendeSpeichern, 0) = -1")
        ' This check reads rows written by LagerbestaendeHistorischSaveCommand under the same @ID.
        ' If that insert has not run yet, no pallet rows are written.
        sb.Append("  AND EXISTS (SELECT 1 FROM abaLagerplatzbestaendeHistorie WITH (ReadUnCommitted)")
        sb.Append("              WHERE abaLagerplatzbestaendeHistorie.Mandant = abaPaletten.Mandant")
        sb.Append("               AND abaLagerplatzbestaendeHistorie.PlatzID = abaPaletten.LagerplatzID")
        sb.Append("               AND abaLagerplatzbestaendeHistorie.Artikelnummer = abaPalettenPos.Artikelnummer")
        sb.Append("               AND abaLagerplatzbestaendeHistorie.AuspraegungID = abaPalettenPos.AuspraegungID")
        sb.Append("               AND abaLagerplatzbestaendeHistorie.ID = @ID")
        sb.Append("               AND abaLagerplatzbestaendeHistorie.Mandant = @Mandant")
        sb.Append("             )")
        sb.Append(" GROUP BY abaPaletten.Mandant")
        sb.Append(" , abaPaletten.LagerplatzID")
        sb.Append(" , abaPalettenPos.Artikelnummer")
        sb.Append(" , abaPalettenPos.AuspraegungID")
        sb.Append(" , abaPaletten.Versandeinheit")
        sb.Append(" , abaPaletten.Belegjahr")
        ' Positions are summed per pallet, article and variant. Example: positions of +5 and -5
        ' for the same article give 0, so that pallet is not recorded for the article.
        sb.Append(" HAVING SUM(abaPalettenPos.MengeBasis) > 0")

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("ID", GetType(Integer), tan)
        Return cmd
    End Function

    ''' <summary>
    ''' Each booking-history writer pairs a private builder, which produces the SQL text, with a
    ''' fill routine, which binds the parameters it names. The overloads for a
    ''' belnetorLagerplatzBuchung and for a Rueckmeldung share that text and differ only in where
    ''' the key values come from.
    ''' </summary>
    Public Shared Function LagerbestaendeHistorischBuchungSaveCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal lagerplatzBuchung As belnetor.OfficeLine.Integration.belnetorLagerplatzBuchung) As IGenericCommand
        Dim sb As StringBuilder = LagerbestaendeHistorischBuchungSaveCommand()

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)
        lagerbestaendeHistorischBuchungFillCommand(man, lagerplatzBuchung, cmd)
        Return cmd
    End Function

    ''' <summary>
    ''' Writes or updates the batch quantity of one booking under the snapshot ID taken from the
    ''' booking's ArtikelRueckmeldung.
    ''' </summary>
    Public Shared Function LagerbestaendeHistorischBuchungChargeSaveCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal lagerplatzBuchung As belnetor.OfficeLine.Integration.belnetorLagerplatzBuchung, ByVal charge As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag) As IGenericCommand
        Dim sb As StringBuilder = LagerbestaendeHistorischBuchungChargeSaveCommand()

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)
        lagerbestaendeHistorischBuchungChargeFillCommand(man, lagerplatzBuchung, charge, cmd)
        Return cmd
    End Function

    ''' <summary>
    ''' The Rueckmeldung variant of the batch writer. It takes its place from rm.LagerplatzHandle
    ''' and its BuchungsID from rm.RueckmeldungsHandle.
    ''' </summary>
    Public Shared Function LagerbestaendeHistorischBuchungChargeSaveCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal rm As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung, ByVal charge As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag) As IGenericCommand
        Dim sb As StringBuilder = LagerbestaendeHistorischBuchungChargeSaveCommand()

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)
        lagerbestaendeHistorischBuchungChargeFillCommand(man, rm, charge, cmd)
        Return cmd
    End Function

    ''' <summary>
    ''' Inserts one serial number for a booking. An existing row with the same key is left
    ''' unchanged.
    ''' </summary>
    Public Shared Function LagerbestaendeHistorischBuchungSerienNrSaveCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal lagerplatzBuchung As belnetor.OfficeLine.Integration.belnetorLagerplatzBuchung, ByVal serienNr As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintrag) As IGenericCommand
        Dim sb As StringBuilder = LagerbestaendeHistorischBuchungSerienNrSaveCommand()

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)
        lagerbestaendeHistorischBuchungSerienNrFillCommand(man, lagerplatzBuchung, serienNr, cmd)
        Return cmd
    End Function

    Public Shared Function LagerbestaendeHistorischBuchungSerienNrSaveCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal rm As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung, ByVal serienNr As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintrag) As IGenericCommand
        Dim sb As StringBuilder = LagerbestaendeHistorischBuchungSerienNrSaveCommand()

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)
        lagerbestaendeHistorischBuchungSerienNrFillCommand(man, rm, serienNr, cmd)
        Return cmd
    End Function

    ''' <summary>
    ''' Writes or updates the base and stock quantities of a Rueckmeldung in the booking history.
    ''' The base quantity is converted from the stock quantity.
    ''' </summary>
    Public Shared Function LagerbestaendeHistorischBuchungSaveCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal rm As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung) As IGenericCommand
        Dim sb As StringBuilder = LagerbestaendeHistorischBuchungSaveCommand()

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)
        lagerbestaendeHistorischBuchungFillCommand(man, rm, cmd)
        Return cmd
    End Function

    ''' <summary>
    ''' Lists the in-stock pallets on the feedback's place that hold a positive base quantity of its
    ''' article and variant. A pallet with two such positions appears twice.
    ''' </summary>
    Public Shared Function PalettenAusserBestandLagerbuchungSelectCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal artikelrueckmeldung As ArtikelRueckmeldung) As IGenericCommand
        Dim sb As New StringBuilder
        sb.Append(" SELECT abaPaletten.Versandeinheit, abaPaletten.Belegjahr")
        sb.Append(" FROM abaPaletten WITH (ReadUnCommitted)")
        sb.Append("  INNER JOIN ELBELORLagerplaetze WITH (ReadUnCommitted)")
        sb.Append("   ON abaPaletten.LagerplatzID = ELBELORLagerplaetze.PlatzID")
        sb.Append("   AND abaPaletten.Mandant = ELBELORLagerplaetze.Mandant")
        sb.Append("  INNER JOIN abaPalettenPos WITH (ReadUnCommitted)")
        sb.Append("   ON abaPaletten.Mandant = abaPalettenPos.Mandant")
        sb.Append("   AND abaPaletten.Versandeinheit = abaPalettenPos.Versandeinheit")
        sb.Append("   AND abaPaletten.Belegjahr = abaPalettenPos.Belegjahr")
        sb.Append(" WHERE abaPaletten.Mandant = @Mandant")
        sb.Append("  AND abaPaletten.LagerplatzID = @LagerplatzID")
        sb.Append("  AND abaPalettenPos.Artikelnummer = @Artikelnummer")
        sb.Append("  AND abaPalettenPos.AuspraegungID = @AuspraegungID")
        sb.Append("  AND ISNULL(abaPaletten.IstInBestand, 0) = -1")
        sb.Append("  AND abaPalettenPos.MengeBasis > 0")
        ' The oldest production date comes first. Callers that walk the rows in order therefore
        ' reach earlier pallets first.
        sb.Append(" ORDER BY abaPaletten.Herstellungsdatum")

        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)
        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        command.AppendInParameter("Artikelnummer", GetType(String), artikelrueckmeldung.Artikelnummer)
        command.AppendInParameter("AuspraegungID", GetType(Integer), artikelrueckmeldung.AuspraegungID)
        command.AppendInParameter("LagerplatzID", GetType(Integer), artikelrueckmeldung.PlatzID)
        Return command
    End Function

    ''' <summary>
    ''' Lists the pallets recorded under one snapshot ID that are still in stock and that are still
    ''' on the place where they were recorded. Their main snapshot row must have BestandBerechnet
    ''' equal to 0.
    ''' </summary>
    Public Shared Function LagerbestaendeHistorischPalettenAusserBestandSelectCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal historieID As Integer) As IGenericCommand
        Dim sb As New StringBuilder
        sb.Append("SELECT abaPaletten.Versandeinheit")
        sb.Append(", abaPaletten.Belegjahr")
        sb.Append(" FROM abaPaletten WITH (ReadUnCommitted)")
        sb.Append("  INNER JOIN abaLagerplatzbestaendeHistoriePaletten WITH (ReadUnCommitted)")
        sb.Append("   ON abaLagerplatzbestaendeHistoriePaletten.Mandant = abaPaletten.Mandant")
        sb.Append("   AND abaLagerplatzbestaendeHistoriePaletten.Versandeinheit = abaPaletten.Versandeinheit")
        sb.Append("   AND abaLagerplatzbestaendeHistoriePaletten.Belegjahr = abaPaletten.Belegjahr")
        ' The join also requires the pallet's current place to match the recorded one. A pallet
        ' moved since the snapshot is not returned.
        sb.Append("   AND abaLagerplatzbestaendeHistoriePaletten.PlatzID = abaPaletten.LagerplatzID")
        sb.Append("  INNER JOIN abaLagerplatzbestaendeHistorie WITH (ReadUnCommitted)")
        sb.Append("   ON abaLagerplatzbestaendeHistoriePaletten.Mandant = abaLagerplatzbestaendeHistorie.Mandant")
        sb.Append("   AND abaLagerplatzbestaendeHistoriePaletten.ID = abaLagerplatzbestaendeHistorie.ID")
        sb.Append("   AND abaLagerplatzbestaendeHistoriePaletten.PlatzID = abaLagerplatzbestaendeHistorie.PlatzID")
        sb.Append("   AND abaLagerplatzbestaendeHistoriePaletten.Artikelnummer = abaLagerplatzbestaendeHistorie.Artikelnummer")
        sb.Append("   AND abaLagerplatzbestaendeHistoriePaletten.AuspraegungID = abaLagerplatzbestaendeHistorie.AuspraegungID")
        sb.Append(" WHERE abaLagerplatzbestaendeHistoriePaletten.Mandant = @Mandant")
        sb.Append("  AND abaLagerplatzbestaendeHistoriePaletten.ID = @ID")
        sb.Append("  AND ISNULL(abaPaletten.IstInBestand, 0) = -1")
        ' BestandBerechnet is compared without ISNULL, so snapshot rows with NULL there are
        ' excluded as well.
        sb.Append("  AND abaLagerplatzbestaendeHistorie.BestandBerechnet = 0")

        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)
        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        command.AppendInParameter("ID", GetType(Integer), historieID)
        Return command
    End Function

#End Region

#Region "Definiere Insert-Statments"

    ''' <summary>
    ''' Produces an upsert statement. If no row has the full key, it inserts one. Otherwise it
    ''' overwrites only MengeBasis and MengeLager on the existing row. Calling it twice for the same
    ''' booking and snapshot therefore leaves one row with the latest quantities.
    ''' </summary>
    Private Shared Function LagerbestaendeHistorischBuchungSaveCommand() As StringBuilder
        Dim sb As New StringBuilder
        ' The same condition serves the existence check and the UPDATE, so both address exactly
        ' the rows the INSERT would create.
        Dim where As String = "Mandant = @Mandant AND ID = @ID AND BuchungsID = @BuchungsID AND Modus=@Modus AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID AND PlatzID = @PlatzID"
        sb.AppendFormat(" IF NOT EXISTS(SELECT 1 FROM abaLagerplatzbestaendeHistorieBuchungen WHERE {0})", where)
        sb.Append(" BEGIN ")
        sb.Append(" INSERT INTO abaLagerplatzbestaendeHistorieBuchungen ( ")
        ' The templates are formatted once with an empty prefix, giving column names, and once
        ' with "@", giving parameter names. Example: "{0}ID , {0}Mandant" becomes "ID , Mandant"
        ' and "@ID , @Mandant", so the columns and the values stay in the same order.
        sb.Append(String.Format(lagerbestaendeHistorischBuchungPrimaryKeySqlInsertCommandTemplate(), ""))
        sb.Append(String.Format(lagerbestaendeHistorischBuchungSqlInsertCommandTemplate(), ""))
        sb.Append(") VALUES (")
        sb.Append(String.Format(lagerbestaendeHistorischBuchungPrimaryKeySqlInsertCommandTemplate(), "@"))
        sb.Append(String.Format(lagerbestaendeHistorischBuchungSqlInsertCommandTemplate(), "@"))
        sb.Append(")")
        sb.Append(" END ")
        sb.Append(" ELSE ")
        sb.Append(" BEGIN ")
        sb.Append("     UPDATE abaLagerplatzbestaendeHistorieBuchungen  ")
        sb.Append("     SET MengeBasis = @MengeBasis")
        sb.Append("     , MengeLager = @MengeLager ")
        sb.AppendFormat("     WHERE {0}", where)
        sb.Append(" END ")
        Return sb
    End Function

    ''' <summary>
    ''' The batch counterpart of the upsert. The key adds Charge, and an existing row gets only its
    ''' Menge overwritten.
    ''' </summary>
    Private Shared Function LagerbestaendeHistorischBuchungChargeSaveCommand() As StringBuilder
        Dim sb As New StringBuilder
        Dim where As String = "Mandant = @Mandant AND ID = @ID AND BuchungsID = @BuchungsID AND Modus=@Modus AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID AND PlatzID = @PlatzID AND Charge = @Charge"
        sb.AppendFormat(" IF NOT EXISTS(SELECT 1 FROM abaLagerplatzbestaendeHistorieBuchungenChargen WHERE {0})", where)
        sb.Append(" BEGIN ")
        sb.Append(" INSERT INTO abaLagerplatzbestaendeHistorieBuchungenChargen ( ")
        sb.Append(String.Format(lagerbestaendeHistorischBuchungPrimaryKeySqlInsertCommandTemplate(), ""))
        sb.Append(String.Format(lagerbestaendeHistorischBuchungChargeSqlInsertCommandTemplate(), ""))
        sb.Append(") VALUES (")
        sb.Append(String.Format(lagerbestaendeHistorischBuchungPrimaryKeySqlInsertCommandTemplate(), "@"))
        sb.Append(String.Format(lagerbestaendeHistorischBuchungChargeSqlInsertCommandTemplate(), "@"))
        sb.Append(")")
        sb.Append(" END ")
        sb.Append(" ELSE ")
        sb.Append(" BEGIN ")
        sb.Append("     UPDATE abaLagerplatzbestaendeHistorieBuchungenChargen  ")
        sb.Append("     SET Menge = @Menge")
        sb.AppendFormat("     WHERE {0}", where)
        sb.Append(" END ")
        Return sb
    End Function

    ''' <summary>
    ''' Has no ELSE branch. A serial number carries no quantity, so an existing row with the same
    ''' key is simply left as it is.
    ''' </summary>
    Private Shared Function LagerbestaendeHistorischBuchungSerienNrSaveCommand() As StringBuilder
        Dim sb As New StringBuilder
        Dim where As String = "Mandant = @Mandant AND ID = @ID AND BuchungsID = @BuchungsID AND Modus=@Modus AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID AND PlatzID = @PlatzID AND Seriennummer = @Seriennummer"
        sb.AppendFormat(" IF NOT EXISTS(SELECT 1 FROM abaLagerplatzbestaendeHistorieBuchungenSerienNr WHERE {0})", where)
        sb.Append(" BEGIN ")
        sb.Append(" INSERT INTO abaLagerplatzbestaendeHistorieBuchungenSerienNr ( ")
        sb.Append(String.Format(lagerbestaendeHistorischBuchungPrimaryKeySqlInsertCommandTemplate(), ""))
        sb.Append(String.Format(lagerbestaendeHistorischBuchungSerienNrSqlInsertCommandTemplate(), ""))
        sb.Append(") VALUES (")
        sb.Append(String.Format(lagerbestaendeHistorischBuchungPrimaryKeySqlInsertCommandTemplate(), "@"))
        sb.Append(String.Format(lagerbestaendeHistorischBuchungSerienNrSqlInsertCommandTemplate(), "@"))
        sb.Append(")")
        sb.Append(" END ")
        Return sb
    End Function

    ''' <summary>
    ''' Lists the seven key columns shared by all three booking-history tables. The value templates
    ''' after it begin with ", " to continue the list. The text goes through String.Format, so it
    ''' must contain no braces other than {0}.
    ''' </summary>
    Private Shared Function lagerbestaendeHistorischBuchungPrimaryKeySqlInsertCommandTemplate() As String
        Dim sb As New StringBuilder
        sb.Append("{0}ID ")
        sb.Append(", {0}Mandant")
        sb.Append(", {0}PlatzID")
        sb.Append(", {0}Artikelnummer")
        sb.Append(", {0}AuspraegungID")
        sb.Append(", {0}Modus")
        sb.Append(", {0}BuchungsID")
        Return sb.ToString
    End Function

    Private Shared Function lagerbestaendeHistorischBuchungSqlInsertCommandTemplate() As String
        Dim sb As New StringBuilder
        sb.Append(", {0}MengeBasis")
        sb.Append(", {0}MengeLager")
        Return sb.ToString
    End Function

    Private Shared Function lagerbestaendeHistorischBuchungChargeSqlInsertCommandTemplate() As String
        Dim sb As New StringBuilder
        sb.Append(", {0}Charge")
        sb.Append(", {0}Menge")
        Return sb.ToString
    End Function

    Private Shared Function lagerbestaendeHistorischBuchungSerienNrSqlInsertCommandTemplate() As String
        Dim sb As New StringBuilder
        sb.Append(", {0}Seriennummer")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Takes the snapshot ID and place from the ArtikelRueckmeldung stored on the booking, and
    ''' takes the article, variant and BuchungsID from the booking itself.
    ''' </summary>
    Private Shared Sub lagerbestaendeHistorischBuchungPrimaryKeyFillCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal lagerplatzBuchung As belnetor.OfficeLine.Integration.belnetorLagerplatzBuchung, ByVal command As IGenericCommand)
        ' The booking must carry an ArtikelRueckmeldung under this GARRITIX property. DirectCast
        ' throws for a value of another type, and a Nothing value makes reading HistorieID
        ' throw.
        Dim artikelRueckmeldung As ArtikelRueckmeldung = DirectCast(lagerplatzBuchung.GarritixProperties.ObjectValues(My.Resources.GarritixPropertyAbaArtikelRueckmeldung), ArtikelRueckmeldung)

        command.AppendInParameter("ID", GetType(Integer), artikelRueckmeldung.HistorieID)
        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        command.AppendInParameter("PlatzID", GetType(Integer), artikelRueckmeldung.PlatzID)
        command.AppendInParameter("Artikelnummer", GetType(String), lagerplatzBuchung.Artikelnummer)
        command.AppendInParameter("AuspraegungID", GetType(Integer), lagerplatzBuchung.AuspraegungsHandle)
        ' Rows written here carry BuchungsModus. The Rueckmeldung overload writes
        ' RueckmeldungsModus, so equal handles from the two sources still form different keys.
        command.AppendInParameter("Modus", GetType(Integer), CShort(LagerAktualisierenHistorie.BuchungsModus))
        command.AppendInParameter("BuchungsID", GetType(Integer), lagerplatzBuchung.BuchungsHandle)
    End Sub

    ''' <summary>
    ''' Takes the place, article, variant and BuchungsID from the Rueckmeldung itself. Only the
    ''' snapshot ID comes from its ArtikelRueckmeldung. BuchungsID is rm.RueckmeldungsHandle, the
    ''' same value HistorieBuchungenDelete matches on.
    ''' </summary>
    Private Shared Sub lagerbestaendeHistorischBuchungPrimaryKeyFillCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal rm As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung, ByVal command As IGenericCommand)
        Dim artikelRueckmeldung As ArtikelRueckmeldung = DirectCast(rm.GarritixProperties.ObjectValues(My.Resources.GarritixPropertyAbaArtikelRueckmeldung), ArtikelRueckmeldung)

        command.AppendInParameter("ID", GetType(Integer), artikelRueckmeldung.HistorieID)
        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        command.AppendInParameter("PlatzID", GetType(Integer), rm.LagerplatzHandle)
        command.AppendInParameter("Artikelnummer", GetType(String), rm.Artikelnummer)
        command.AppendInParameter("AuspraegungID", GetType(Integer), rm.AuspraegungsHandle)
        command.AppendInParameter("Modus", GetType(Integer), CShort(LagerAktualisierenHistorie.RueckmeldungsModus))
        command.AppendInParameter("BuchungsID", GetType(Integer), rm.RueckmeldungsHandle)
    End Sub

    ''' <summary>
    ''' The Rueckmeldung only carries a stock-unit quantity, rm.Menge. The base quantity is
    ''' therefore derived by ArtikelHelperOL.GetMengeBasis for the article and variant, treating
    ''' rm.Menge as a Lager quantity.
    ''' </summary>
    Private Shared Sub lagerbestaendeHistorischBuchungFillCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal rm As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung, ByVal command As IGenericCommand)
        lagerbestaendeHistorischBuchungPrimaryKeyFillCommand(man, rm, command)

        Dim artikelHelper As New belnetor.OfficeLine.Integration.ArtikelHelperOL(man, rm.Artikelnummer, rm.AuspraegungsHandle, rm.Errors)
        command.AppendInParameter("MengeBasis", GetType(Decimal), artikelHelper.GetMengeBasis(rm.Menge, Renlarex.OfficeLine.Engine.ArtikelMengenart.Lager))
        command.AppendInParameter("MengeLager", GetType(Decimal), rm.Menge)
    End Sub

    ''' <summary>
    ''' A lagerplatz booking already carries both quantities, so they are bound as they are, without
    ''' conversion.
    ''' </summary>
    Private Shared Sub lagerbestaendeHistorischBuchungFillCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal lagerplatzBuchung As belnetor.OfficeLine.Integration.belnetorLagerplatzBuchung, ByVal command As IGenericCommand)
        lagerbestaendeHistorischBuchungPrimaryKeyFillCommand(man, lagerplatzBuchung, command)
        command.AppendInParameter("MengeBasis", GetType(Decimal), lagerplatzBuchung.MengeBasis)
        command.AppendInParameter("MengeLager", GetType(Decimal), lagerplatzBuchung.MengeLager)
    End Sub

    ''' <summary>
    ''' The batch fill routines bind the shared key and then Charge and Menge from the batch entry.
    ''' This covers the two names that the batch upsert adds.
    ''' </summary>
    Private Shared Sub lagerbestaendeHistorischBuchungChargeFillCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal lagerplatzBuchung As belnetor.OfficeLine.Integration.belnetorLagerplatzBuchung, ByVal charge As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag, ByVal command As IGenericCommand)
        lagerbestaendeHistorischBuchungPrimaryKeyFillCommand(man, lagerplatzBuchung, command)
        command.AppendInParameter("Charge", GetType(String), charge.Charge)
        command.AppendInParameter("Menge", GetType(Decimal), charge.Menge)
    End Sub

    Private Shared Sub lagerbestaendeHistorischBuchungChargeFillCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal rm As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung, ByVal charge As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag, ByVal command As IGenericCommand)
        lagerbestaendeHistorischBuchungPrimaryKeyFillCommand(man, rm, command)
        command.AppendInParameter("Charge", GetType(String), charge.Charge)
        command.AppendInParameter("Menge", GetType(Decimal), charge.Menge)
    End Sub

    ''' <summary>
    ''' The serial fill routines bind the shared key plus Seriennummer, the only column the serial
    ''' insert adds.
    ''' </summary>
    Private Shared Sub lagerbestaendeHistorischBuchungSerienNrFillCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal lagerplatzBuchung As belnetor.OfficeLine.Integration.belnetorLagerplatzBuchung, ByVal serienNr As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintrag, ByVal command As IGenericCommand)
        lagerbestaendeHistorischBuchungPrimaryKeyFillCommand(man, lagerplatzBuchung, command)
        command.AppendInParameter("Seriennummer", GetType(String), serienNr.Seriennummer)
    End Sub

    Private Shared Sub lagerbestaendeHistorischBuchungSerienNrFillCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal rm As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung, ByVal serienNr As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintrag, ByVal command As IGenericCommand)
        lagerbestaendeHistorischBuchungPrimaryKeyFillCommand(man, rm, command)
        command.AppendInParameter("Seriennummer", GetType(String), serienNr.Seriennummer)
    End Sub
    ''' <summary>
    ''' Sums Menge over the Typ 2 feedback rows of the order whose USER_Nachstellung flag is -1, and
    ''' runs the query at once.
    ''' </summary>
    Public Shared Function GetMengeNachstellung(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal faBelId As Integer) As Decimal
        Dim sb As StringBuilder = New StringBuilder
        sb.Append("SELECT SUM(Menge) Menge")
        sb.Append(" FROM ELBELORPpsRueckmeldungen")
        sb.Append(" INNER JOIN abaPpsRueckmeldungenUserFields")
        sb.Append("	ON abaPpsRueckmeldungenUserFields.Mandant = ELBELORPpsRueckmeldungen.Mandant")
        sb.Append("	AND abaPpsRueckmeldungenUserFields.RueckmeldungID = ELBELORPpsRueckmeldungen.RueckmeldungID")
        sb.Append("	AND abaPpsRueckmeldungenUserFields.BatchID = ELBELORPpsRueckmeldungen.BatchID")
        ' Both numbers are formatted into the text, so the statement needs no parameters and runs
        ' through ExecuteReader directly.
        sb.AppendFormat("  WHERE ELBELORPpsRueckmeldungen.Mandant = {0} AND ELBELORPpsRueckmeldungen.BelId = {1}", man.Id, faBelId)
        sb.Append(" AND ELBELORPpsRueckmeldungen.Typ = 2")
        sb.Append(" AND abaPpsRueckmeldungenUserFields.USER_Nachstellung = -1")

        Dim result As Decimal
        Using reader = man.MainDevice.GenericConnection.ExecuteReader(sb.ToString)
            ' A SUM over no matching rows still yields one row holding NULL. The result is then
            ' whatever ToDecimal returns for that value. If no row is read at all, result keeps
            ' its default of 0.
            If reader.Read Then
                result = ToDecimal(reader("Menge"))
            End If
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Runs one of two updates. For a positive faBelId, it adds menge to USER_IstMengeGesamtFM of
    ''' that order, with NULL counted as 0 (example: 10 plus 5 gives 15). For zero or a negative id,
    ''' it copies IstMenge into USER_IstMengeGesamtFM for every order of the Mandant and ignores
    ''' menge.
    ''' </summary>
    Public Shared Sub UpdateFaIstMengeGesamtFM(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal faBelId As Integer, ByVal menge As Decimal)
        Dim sb As StringBuilder = New StringBuilder
        sb.Append("UPDATE KHKPPSFaBelege")
        If faBelId > 0 Then
            sb.Append(" SET USER_IstMengeGesamtFM = ISNULL(USER_IstMengeGesamtFM, 0) + @Menge")
        Else
            sb.Append(" SET USER_IstMengeGesamtFM = ISNULL(IstMenge, 0)")
        End If
        sb.Append(" WHERE Mandant = @Mandant")
        If faBelId > 0 Then sb.Append("  AND BelId = @BelId")


        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString)
        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        ' The Menge and BelId parameters are added under the same faBelId > 0 test as their
        ' clauses. The statement for all orders references neither.
        If faBelId > 0 Then command.AppendInParameter("Menge", GetType(Decimal), menge)
        If faBelId > 0 Then command.AppendInParameter("BelId", GetType(Integer), faBelId)
        Try
            command.ExecuteNonQuery()
        Catch ex As Exception
            Throw
        End Try

    End Sub
    ''' <summary>
    ''' Sets the order's USER_IstMengeGesamtFM to 0 and clears the GesamtFM flag on all of its Typ 6
    ''' feedback. After this, GesamtFmMonatMengeProMonat returns every such row again.
    ''' </summary>
    Public Shared Sub ResetGesamtFmKennzeichen(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal faBelId As Integer)
        Dim sb As StringBuilder = New StringBuilder
        sb.Append("UPDATE KHKPPSFaBelege SET USER_IstMengeGesamtFM = 0 WHERE Mandant = @Mandant AND BelId = @BelId")
        ' Both updates travel in one text, separated by the semicolon, and share the @Mandant and
        ' @BelId parameters.
        sb.Append(";")
        sb.Append("UPDATE abaPpsRueckmeldungenUserFields SET USER_IstVerwendetInGesamtFM = 0 ")
        sb.Append(" FROM abaPpsRueckmeldungenUserFields")
        sb.Append(" INNER JOIN ELBELORPpsRueckmeldungen")
        sb.Append("	ON abaPpsRueckmeldungenUserFields.Mandant = ELBELORPpsRueckmeldungen.Mandant")
        sb.Append("	AND abaPpsRueckmeldungenUserFields.RueckmeldungID = ELBELORPpsRueckmeldungen.RueckmeldungID")
        sb.Append("	AND abaPpsRueckmeldungenUserFields.BatchID = ELBELORPpsRueckmeldungen.BatchID")
        sb.Append(" WHERE ELBELORPpsRueckmeldungen.Typ = 6 AND ELBELORPpsRueckmeldungen.Mandant = @Mandant AND ELBELORPpsRueckmeldungen.BelId = @BelId")


        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString)
        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        command.AppendInParameter("BelId", GetType(Integer), faBelId)
        Try
            command.ExecuteNonQuery()
        Catch ex As Exception
            Throw
        End Try

    End Sub
    ''' <summary>
    ''' Sets the GesamtFM flag to -1 for one feedback ID, so GesamtFmMonatMengeProMonat no longer
    ''' returns it. The update applies to every BatchID of that RueckmeldungID, and it changes
    ''' nothing unless the feedback has Typ 6.
    ''' </summary>
    Public Shared Sub MarkRmToGesamtFM(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal rueckmeldungID As Integer)
        Dim sb As StringBuilder = New StringBuilder
        sb.Append("UPDATE abaPpsRueckmeldungenUserFields SET USER_IstVerwendetInGesamtFM = -1 ")
        sb.Append(" FROM abaPpsRueckmeldungenUserFields")
        sb.Append(" INNER JOIN ELBELORPpsRueckmeldungen")
        sb.Append("	ON abaPpsRueckmeldungenUserFields.Mandant = ELBELORPpsRueckmeldungen.Mandant")
        sb.Append("	AND abaPpsRueckmeldungenUserFields.RueckmeldungID = ELBELORPpsRueckmeldungen.RueckmeldungID")
        sb.Append("	AND abaPpsRueckmeldungenUserFields.BatchID = ELBELORPpsRueckmeldungen.BatchID")
        sb.Append(" WHERE ELBELORPpsRueckmeldungen.Typ = 6 AND ELBELORPpsRueckmeldungen.Mandant = @Mandant AND ELBELORPpsRueckmeldungen.RueckmeldungID = @RueckmeldungID")

        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString)
        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        command.AppendInParameter("RueckmeldungID", GetType(Integer), rueckmeldungID)
        Try
            command.ExecuteNonQuery()
        Catch ex As Exception
            Throw
        End Try

    End Sub
    ''' <summary>
    ''' Marks one place of a production order position as empty, which removes it from the list that
    ''' FaBelPosPpsMaterialHerkunftFuerEntnahmenSelectCommand returns. The Reset counterpart puts it
    ''' back.
    ''' </summary>
    Public Shared Sub FaBelPosMaterialHerkunftFuerEntnahmenSetLagerplatzLeer(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal faBelID As Integer, ByVal faBelPosID As Integer, ByVal platzID As Integer)
        Dim sb As StringBuilder = New StringBuilder
        sb.Append("UPDATE abaPpsFaBelegePositionenLager SET LagerplatzLeer = -1 WHERE Mandant = @Mandant AND BelID = @BelID AND BelPosID = @BelPosID AND PlatzID = @PlatzID")

        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString)
        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        command.AppendInParameter("BelID", GetType(Integer), faBelID)
        command.AppendInParameter("BelPosID", GetType(Integer), faBelPosID)
        command.AppendInParameter("PlatzID", GetType(Integer), platzID)
        Try
            command.ExecuteNonQuery()
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Sets LagerplatzLeer back to 0 for the same key, so the place is listed again by the select
    ''' below.
    ''' </summary>
    Public Shared Sub FaBelPosPpsMaterialHerkunftFuerEntnahmenResetLagerplatzLeer(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal faBelID As Integer, ByVal faBelPosID As Integer, ByVal platzID As Integer)
        Dim sb As StringBuilder = New StringBuilder
        sb.Append("UPDATE abaPpsFaBelegePositionenLager SET LagerplatzLeer = 0 WHERE Mandant = @Mandant AND BelID = @BelID AND BelPosID = @BelPosID AND PlatzID = @PlatzID")

        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString)
        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        command.AppendInParameter("BelID", GetType(Integer), faBelID)
        command.AppendInParameter("BelPosID", GetType(Integer), faBelPosID)
        command.AppendInParameter("PlatzID", GetType(Integer), platzID)
        Try
            command.ExecuteNonQuery()
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns each non-empty place of the position once, ordered by its smallest PlatzIndex.
    ''' Example: place 3 with indexes 2 and 5 and place 8 with index 1 give 8, then 3. Rows whose
    ''' LagerplatzLeer is NULL are not listed.
    ''' </summary>
    Public Shared Function FaBelPosPpsMaterialHerkunftFuerEntnahmenSelectCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal faBelID As Integer, ByVal faBelPosID As Integer) As IGenericCommand
        Dim sb As StringBuilder = New StringBuilder
        sb.Append("SELECT PlatzID FROM abaPpsFaBelegePositionenLager WHERE Mandant = @Mandant AND BelID = @BelID AND BelPosID = @BelPosID AND LagerplatzLeer = 0")
        sb.Append(" GROUP BY PlatzID")
        sb.Append(" ORDER BY MIN(PlatzIndex)")

        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)
        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        command.AppendInParameter("BelID", GetType(Integer), faBelID)
        command.AppendInParameter("BelPosID", GetType(Integer), faBelPosID)
        Return command
    End Function

    ''' <summary>
    ''' Passes Nothing as the BelID list, so no BelID restriction is added.
    ''' </summary>
    Public Shared Function FertigungsauftraegeSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal Artikelnummer As String, ByVal AuspraegungID As Integer, ByVal order As String, ByVal MitBegonneneFa As Boolean) As IGenericCommand
        Return FertigungsauftraegeSelect(man, Artikelnummer, AuspraegungID, order, MitBegonneneFa, Nothing)
    End Function

    ''' <summary>
    ''' Lists the open production orders for an article and variant. Open means IstBeendet 0 and a
    ''' Fertigungmenge other than 0. Started orders are included only when MitBegonneneFa is True.
    ''' Each row carries two comma lists, of the sales documents and of the production orders behind
    ''' it.
    ''' </summary>
    Public Shared Function FertigungsauftraegeSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal Artikelnummer As String, ByVal AuspraegungID As Integer, ByVal order As String, ByVal MitBegonneneFa As Boolean, ByVal belIdList As IList(Of Integer)) As IGenericCommand
        Dim sb As New StringBuilder
        sb.Append("SELECT ELBELORPpsFaBelege.BelID, ELBELORPpsFaBelege.Sollstarttermin, ELBELORPpsFaBelege.Sollendtermin,ELBELORPpsFaBelege.Fertigungmenge,ELBELORPpsFaBelege.Istmenge")
        ' Both clauses begin with ", " and refer to ELBELORPpsFaBelege by its plain name. The FROM
        ' below must therefore keep that table unaliased.
        sb.AppendFormat("{0}", FaSelectClauseVk())
        sb.AppendFormat("{0}", FaSelectClausePps())
        sb.Append(" FROM ELBELORPpsFaBelege WITH (ReadUnCommitted)")
        sb.Append(" WHERE ELBELORPpsFaBelege.Mandant = @Mandant")
        sb.Append("  AND ELBELORPpsFaBelege.Artikelnummer = @Artikelnummer")
        sb.Append("  AND ELBELORPpsFaBelege.AuspraegungID = @AuspraegungID")
        sb.Append("  AND ELBELORPpsFaBelege.Fertigungmenge <> 0")

        If MitBegonneneFa = False Then
            sb.Append("  AND ELBELORPpsFaBelege.IstBegonnen = 0")
        End If
        sb.Append("  AND ELBELORPpsFaBelege.IstBeendet = 0")

        ' A Nothing or empty list adds no condition, so an "IN ()" with nothing inside is never
        ' produced.
        If belIdList IsNot Nothing AndAlso belIdList.Any Then
            Dim includeSelectClause As String = String.Empty
            belIdList.ToList.ForEach(Sub(i As Integer)
                                         If Len(includeSelectClause) > 0 Then
                                             includeSelectClause = includeSelectClause & ","
                                         End If
                                         ' The IDs are joined with commas into the text. Example:
                                         ' 4, 9 and 12 give "BelID IN (4,9,12)".
                                         includeSelectClause = includeSelectClause & i
                                     End Sub)
            sb.Append(String.Format("  AND ELBELORPpsFaBelege.BelID IN ({0})", includeSelectClause))
        End If

        ' The order text is placed unchanged after ORDER BY, so it must be valid SQL for this
        ' query.
        If Not String.IsNullOrWhiteSpace(order) Then
            sb.AppendFormat(" ORDER BY {0}", order)
        End If

        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)
        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        command.AppendInParameter("Artikelnummer", GetType(String), Artikelnummer)
        command.AppendInParameter("AuspraegungID", GetType(String), AuspraegungID)

        Return command
    End Function

    ''' <summary>
    ''' Comma list of the sales documents behind the order, as year-number, for cause type 0
    ''' rows with RueckmeldungID 0. It refers to the outer ELBELORPpsFaBelege without an alias, so
    ''' it only works inside a query over that table.
    ''' </summary>
    Public Shared Function FaSelectClauseVk() As String
        Dim sb As New StringBuilder
        ' FOR XML PATH('') concatenates ", 2023-15" and ", 2023-16" into ", 2023-15, 2023-16".
        ' STUFF then removes the first character, giving " 2023-15, 2023-16" with a leading space.
        ' With no match, the column is NULL.
        sb.Append(", (SELECT STUFF((")
        sb.Append(" SELECT ', ' as ""text()"", CONVERT(varchar(4), KHKVKBelege.Belegjahr) + '-' + CONVERT(varchar(10), KHKVKBelege.Belegnummer)as ""text()""")
        sb.Append(" FROM ELBELORPpsFaBelegeBedarfverursacher")
        sb.Append("	INNER JOIN KHKVKBelegePositionen")
        sb.Append("	ON ELBELORPpsFaBelegeBedarfverursacher.Mandant = KHKVKBelegePositionen.Mandant")
        sb.Append("	AND ELBELORPpsFaBelegeBedarfverursacher.VerursacherID = KHKVKBelegePositionen.BelPosID")
        sb.Append("	INNER JOIN KHKVKBelege")
        sb.Append("	ON KHKVKBelege.Mandant = KHKVKBelegePositionen.Mandant")
        sb.Append("	AND KHKVKBelege.BelID = KHKVKBelegePositionen.BelID")
        sb.Append("	WHERE ELBELORPpsFaBelegeBedarfverursacher.RueckmeldungID = 0")
        sb.Append("	AND ELBELORPpsFaBelegeBedarfverursacher.Verursachertyp = 0")
        sb.Append("	AND ELBELORPpsFaBelegeBedarfverursacher.Mandant = ELBELORPpsFaBelege.Mandant")
        sb.Append("	AND ELBELORPpsFaBelegeBedarfverursacher.BelID = ELBELORPpsFaBelege.BelID")
        sb.Append(" ORDER BY VerursacherID")
        sb.Append(" FOR XML PATH('')")
        sb.Append("	), 1, 1, '')")
        sb.Append(" ) AS VerursacherVerkauf")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Builds a column, VerursacherProduktion, listing the BelIDs of the other production orders
    ''' whose positions are causes of type 70 with RueckmeldungID 0. The list is ordered by
    ''' VerursacherID. Like FaSelectClauseVk, it refers to the outer ELBELORPpsFaBelege without an
    ''' alias.
    ''' </summary>
    Public Shared Function FaSelectClausePps() As String
        Dim sb As New StringBuilder
        sb.Append(", (SELECT STUFF((")
        ' The alias tPpsFa keeps the inner order table apart from the outer ELBELORPpsFaBelege
        ' that the correlation lines below refer to.
        sb.Append(" SELECT ', ' as ""text()"", tPpsFa.BelID as ""text()""")
        sb.Append(" FROM ELBELORPpsFaBelegeBedarfverursacher")
        sb.Append("	INNER JOIN ELBELORPpsFaBelegePositionen tPpsFaPos")
        sb.Append(" ON ELBELORPpsFaBelegeBedarfverursacher.Mandant = tPpsFaPos.Mandant")
        sb.Append("	AND ELBELORPpsFaBelegeBedarfverursacher.VerursacherID = tPpsFaPos.BelPosID")
        sb.Append("	INNER JOIN ELBELORPpsFaBelege tPpsFa")
        sb.Append("	ON tPpsFa.Mandant = tPpsFaPos.Mandant")
        sb.Append("	AND tPpsFa.BelID = tPpsFaPos.BelID")
        sb.Append("	WHERE ELBELORPpsFaBelegeBedarfverursacher.RueckmeldungID = 0")
        sb.Append("	AND ELBELORPpsFaBelegeBedarfverursacher.Verursachertyp = 70")
        sb.Append("	AND ELBELORPpsFaBelegeBedarfverursacher.Mandant = ELBELORPpsFaBelege.Mandant")
        sb.Append("	AND ELBELORPpsFaBelegeBedarfverursacher.BelID = ELBELORPpsFaBelege.BelID")
        sb.Append(" ORDER BY ELBELORPpsFaBelegeBedarfverursacher.VerursacherID")
        sb.Append(" FOR XML PATH('')")
        ' As in FaSelectClauseVk, only the comma is removed. Example: ", 4, 9" becomes " 4, 9".
        sb.Append("), 1, 1, '')")
        sb.Append(" ) AS VerursacherProduktion")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Inserts one main snapshot row from the feedback's own values: HistorieID, place, article,
    ''' variant, HistorieIdDatum and BestandAlt as Bestand. Only MittlererEK is read from
    ''' ELBELORArtikelVarianten.
    ''' </summary>
    Public Shared Function GetInsertArtikelRueckmeldungCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal item As ArtikelRueckmeldung) As IGenericCommand

        Dim sb As New StringBuilder
        sb.Append("INSERT INTO abaLagerplatzbestaendeHistorie")
        sb.Append(" ([ID]")
        sb.Append(" ,Mandant")
        sb.Append(" ,[PlatzID]")
        sb.Append(" ,[Artikelnummer]")
        sb.Append(" ,[AuspraegungID]")
        sb.Append(" ,[Datum]")
        sb.Append(" ,[Bestand]")
        sb.Append(" ,[MittlererEK])")
        sb.Append(" select  @ID")
        sb.Append(" ,@Mandant")
        sb.Append(" ,@PlatzID")
        sb.Append(" ,@Artikelnummer")
        sb.Append(" ,@AuspraegungID")
        sb.Append(" ,@Datum")
        sb.Append(" ,@Bestand")
        ' The values come through a SELECT on the variant table. When the article and variant have
        ' no row there, nothing is inserted.
        sb.Append(" , MittlererEK  FROM ELBELORArtikelVarianten WHERE Mandant = @Mandant And Artikelnummer = @Artikelnummer and AuspraegungId = @AuspraegungID")


        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("ID", GetType(Integer), item.HistorieID)
        cmd.AppendInParameter("PlatzID", GetType(Integer), item.PlatzID)
        cmd.AppendInParameter("Artikelnummer", GetType(String), item.Artikelnummer)
        cmd.AppendInParameter("AuspraegungID", GetType(Integer), item.AuspraegungID)
        cmd.AppendInParameter("Datum", GetType(DateTime), item.HistorieIdDatum)
        cmd.AppendInParameter("Bestand", GetType(Decimal), item.BestandAlt)

        Return cmd

    End Function
#End Region

End Class
