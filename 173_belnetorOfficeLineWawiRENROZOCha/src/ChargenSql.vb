' Builds SQL text and IGenericCommand objects that read and write batch (Charge) data for a
' client: pallet quantities, batch rows, analysis IDs, a machine number column, production cost
' roll-ups and planned batches on production order positions. Every builder takes the Mandant and
' creates its command through man.MainDevice.GenericConnection, binding man.Id as a Short
' "Mandant" parameter where parameters are used. ChargenClause is the shared filter for
' ELBELORChargen, and ChargenSelect, chargenArbeitspatzSelectCommand and
' chargeArbeitspatzSetzenCommand embed its DynamicSql text as their WHERE part. The functions only
' build commands; executing them and reading the results is left to the callers.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.Engine
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.Shared.Core.Tools
Imports Renlarex.Core.Tools
Imports System.Text

Public Class ChargenSql

    ''' <summary>
    ''' Returns a command that sums the batch quantity booked on pallet positions for one article,
    ''' variant and batch. Pallets join to their positions on Mandant, Versandeinheit and Belegjahr,
    ''' and positions join to their batch rows on the same keys plus StID. Only pallets with Aktiv =
    ''' -1 and IstGeloescht = 0 count. Because the query is a plain SUM with no GROUP BY, it returns
    ''' one row, and Menge is NULL when no batch row matches.
    ''' </summary>
    Friend Shared Function ChargePalettenMengeSelectCommand(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String) As IGenericCommand
        Dim sb As Text.StringBuilder
        Dim sqlCmd As IGenericCommand

        sb = New Text.StringBuilder

        ' Kopfdaten
        sb.Append("SELECT SUM(tPPCh.Menge) AS Menge")

        ' The table names are passed as format arguments, so the aliases tP, tPP and tPPCh used in
        ' the join and WHERE conditions must stay in step with these three AppendFormat calls.
        sb.AppendFormat(" FROM {0} tP WITH (ReadUncommitted)", "abaPaletten")
        sb.AppendFormat(" INNER JOIN {0}  tPP WITH (ReadUncommitted)", "abaPalettenPos")

        sb.Append(" ON (tPP.Mandant = tP.Mandant)")
        sb.Append("  AND (tPP.Versandeinheit = tP.Versandeinheit)")
        sb.Append("  AND (tPP.Belegjahr = tP.Belegjahr)")

        sb.AppendFormat(" INNER JOIN {0} tPPCh WITH (ReadUncommitted)", "abaPalettenPosChargen")

        sb.Append(" ON (tPPCh.Mandant = tPP.Mandant)")
        sb.Append("  AND (tPPCh.Versandeinheit = tPP.Versandeinheit)")
        sb.Append("  AND (tPPCh.Belegjahr = tPP.Belegjahr)")
        sb.Append("  AND (tPPCh.StID = tPP.StID)")

        sb.Append(" WHERE tP.Mandant=@Mandant")
        sb.Append(" AND tPP.Artikelnummer=@Artikelnummer")
        sb.Append(" AND tPP.AuspraegungID=@AuspraegungID")
        sb.Append(" AND tPPCh.Charge=@Charge")
        sb.Append(" AND tP.Aktiv=-1")
        sb.Append(" AND tP.IstGeloescht=0")

        ' The parameter names bound below must match the @ placeholders in the text exactly; the
        ' command carries four of them.
        sqlCmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString())
        sqlCmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        sqlCmd.AppendInParameter("Artikelnummer", GetType(String), artikel)
        sqlCmd.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
        sqlCmd.AppendInParameter("Charge", GetType(String), charge)

        Return sqlCmd
    End Function

    ''' <summary>
    ''' Overload that unpacks a ChargenItem into article number, variant ID and batch and delegates
    ''' to the four-argument version.
    ''' </summary>
    Public Shared Function ChargenClause(ByVal man As Mandant, ByVal chargenItem As ChargenItem) As String
        Return ChargenClause(man, chargenItem.Artikelnummer, chargenItem.AuspraegungID, chargenItem.Charge)
    End Function

    ''' <summary>
    ''' Builds the WHERE fragment for ELBELORChargen on Mandant, Artikel, AuspraegungID and Charge
    ''' and returns it as the DynamicSql string of a temporary command rather than returning the
    ''' command itself. That table names its article column Artikel, as the ELBELORChargen
    ''' subqueries in the cost query also show, which is why this clause does not use Artikelnummer.
    ''' </summary>
    Public Shared Function ChargenClause(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String) As String
        Dim sb As StringBuilder = New StringBuilder
        Dim sqlCmd As IGenericCommand

        sb.Append("Mandant = @Mandant AND Artikel = @Artikel AND AuspraegungID = @AuspraegungID AND Charge = @Charge")

        sqlCmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString())
        sqlCmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        sqlCmd.AppendInParameter("Artikel", GetType(String), artikel)
        sqlCmd.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
        sqlCmd.AppendInParameter("Charge", GetType(String), charge)

        ' Only the DynamicSql text leaves this method; the command object and its parameter
        ' collection go no further, so callers receive a string to splice into their own SQL.
        Return sqlCmd.DynamicSql
    End Function

    ''' <summary>
    ''' Selects all columns of the matching ELBELORChargen rows, returned as SQL text for the caller
    ''' to run.
    ''' </summary>
    Friend Shared Function ChargenSelect(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String) As String
        Dim sb As StringBuilder = New StringBuilder
        sb.AppendFormat("SELECT * FROM ELBELORChargen WITH (ReadUncommitted) WHERE {0}", ChargenClause(man, artikel, auspraegungId, charge))
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Returns a command listing AnalysenID values of the analyses recorded for one article,
    ''' variant, batch and analysis reference, joined to abaAnalysenMerkmale on Mandant and
    ''' MerkmalID. With merkmalMitBelegdruck set, an EXISTS filter keeps only features that
    ''' abaArtikelAnalysenMerkmale marks with MitBelegdruck &lt;&gt; 0 for the same article and
    ''' variant.
    ''' </summary>
    Friend Shared Function ChargenAnalysenIdSelectCommand(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String, ByVal analysenReferenz As String, ByVal merkmalMitBelegdruck As Boolean) As IGenericCommand
        Dim sb As StringBuilder = New StringBuilder
        Dim sqlCmd As IGenericCommand

        ' A null or empty reference is replaced by the literal "EMPTY" before binding, so the
        ' AnalysenReferenz equality filter always receives a non-empty string.
        If String.IsNullOrEmpty(analysenReferenz) Then analysenReferenz = "EMPTY"

        sb.Append("SELECT dalnoViaAnalysen.AnalysenID")
        sb.Append(" FROM dalnoViaAnalysen WITH(ReadUncommitted)")
        sb.Append(" INNER JOIN abaAnalysenMerkmale WITH(ReadUncommitted)")
        sb.Append("  ON (abaAnalysenMerkmale.Mandant = dalnoViaAnalysen.Mandant)")
        sb.Append("  AND (abaAnalysenMerkmale.MerkmalID = dalnoViaAnalysen.MerkmalID)")
        sb.Append(" WHERE (dalnoViaAnalysen.Mandant = @Mandant)")
        sb.Append(" AND (dalnoViaAnalysen.Artikelnummer = @Artikelnummer)")
        sb.Append(" AND (dalnoViaAnalysen.AuspraegungID = @AuspraegungID)")
        sb.Append(" AND (dalnoViaAnalysen.Charge = @Charge)")
        sb.Append(" AND (dalnoViaAnalysen.AnalysenReferenz = @AnalysenReferenz)")
        If merkmalMitBelegdruck Then
            sb.Append(" AND EXISTS ( ")
            sb.Append(" SELECT 1 FROM abaArtikelAnalysenMerkmale WITH(ReadUncommitted)")
            sb.Append("  WHERE (abaArtikelAnalysenMerkmale.Mandant = dalnoViaAnalysen.Mandant)")
            sb.Append("  AND (abaArtikelAnalysenMerkmale.Artikelnummer = dalnoViaAnalysen.Artikelnummer)")
            sb.Append("  AND (abaArtikelAnalysenMerkmale.AuspraegungID = dalnoViaAnalysen.AuspraegungID)")
            sb.Append("  AND (abaArtikelAnalysenMerkmale.MerkmalID = dalnoViaAnalysen.MerkmalID)")
            sb.Append("  AND (abaArtikelAnalysenMerkmale.MitBelegdruck <> 0)")
            sb.Append(" ) ")
        End If
        ' Sorting runs by group, then WiederholungsID with NULL treated as 0, then the feature's
        ' AnzeigeIndex, Bezeichnung and Datum. Because the first four sort keys are fixed by the
        ' WHERE filter, the effective order starts at MerkmalGruppe.
        sb.Append(" ORDER BY dalnoViaAnalysen.Artikelnummer")
        sb.Append(", dalnoViaAnalysen.AuspraegungID")
        sb.Append(", dalnoViaAnalysen.Charge")
        sb.Append(", dalnoViaAnalysen.AnalysenReferenz")
        sb.Append(", dalnoViaAnalysen.MerkmalGruppe")
        sb.Append(", ISNULL(dalnoViaAnalysen.WiederholungsID, 0)")
        sb.Append(", abaAnalysenMerkmale.AnzeigeIndex")
        sb.Append(", dalnoViaAnalysen.Bezeichnung")
        sb.Append(", dalnoViaAnalysen.Datum")

        sqlCmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString())
        sqlCmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        sqlCmd.AppendInParameter("Artikelnummer", GetType(String), artikel)
        sqlCmd.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
        sqlCmd.AppendInParameter("Charge", GetType(String), charge)
        sqlCmd.AppendInParameter("AnalysenReferenz", GetType(String), analysenReferenz)

        Return sqlCmd
    End Function

    ''' <summary>
    ''' Returns a command that reads only USER_MaschinenNr of the matching batch row. No parameters
    ''' are appended here; the WHERE part comes entirely from ChargenClause's DynamicSql text.
    ''' </summary>
    Friend Shared Function chargenArbeitspatzSelectCommand(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String) As IGenericCommand
        Dim sbWhere As StringBuilder = New StringBuilder
        Dim sb As StringBuilder = New StringBuilder
        Dim sqlCmd As IGenericCommand

        sbWhere.Append(ChargenClause(man, artikel, auspraegungId, charge))
        sb.AppendFormat("SELECT {0} FROM ELBELORChargen WITH (ReadUncommitted) WHERE {1}", "USER_MaschinenNr", sbWhere.ToString())

        sqlCmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString())
        Return sqlCmd
    End Function

    ''' <summary>
    ''' Returns an UPDATE command that sets USER_MaschinenNr on the batch rows matched by
    ''' ChargenClause. The new value goes into the SET clause as text produced by
    ''' SqlStrings.ToSqlString, not as a bound parameter.
    ''' </summary>
    Friend Shared Function chargeArbeitspatzSetzenCommand(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String, ByVal arbeitspatz As String) As IGenericCommand
        Dim sqlCmd As IGenericCommand
        Dim sb As StringBuilder = New StringBuilder

        sb.Append("UPDATE ELBELORChargen")
        sb.AppendFormat(" SET {0} = {1}", "USER_MaschinenNr", SqlStrings.ToSqlString(arbeitspatz))
        sb.Append(" FROM ELBELORChargen")
        sb.Append(" WHERE ")
        sb.Append(ChargenClause(man, artikel, auspraegungId, charge))

        sqlCmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), True)
        Return sqlCmd
    End Function

#Region "Einsatzkosten"

	''' <summary>
	''' Cost roll-up for one production order document: passes the BelID and blank batch keys, so
	''' the shared builder filters by BelID.
	''' </summary>
	Public Shared Function ChargenEinsatzKostenSelect(ByVal man As Mandant, ByVal faBelID As Integer) As IGenericCommand
		Return ChargenEinsatzKostenSelect(man, faBelID, "", 0, "")
	End Function

	''' <summary>
	''' Cost roll-up located by batch: passes faBelID 0, so the shared builder searches for the
	''' production order that booked this article, variant and batch.
	''' </summary>
	Public Shared Function ChargenEinsatzKostenSelect(ByVal man As Mandant, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal charge As String) As IGenericCommand
		Return ChargenEinsatzKostenSelect(man, 0, artikelnummer, auspraegungId, charge)
	End Function

	''' <summary>
	''' Builds the cost query over production feedback rows (ELBELORPpsRueckmeldungen). An inner
	''' derived table v2 computes, per feedback and batch row, a resource key, hours and one cost
	''' column per category. The outer query labels the Typ code, looks up a Matchcode for the
	''' resource and sums all values per Typ, BelID, Mandant, Ressource and Charge, ordered by Typ.
	''' </summary>
	Private Shared Function ChargenEinsatzKostenSelect(ByVal man As Mandant, ByVal faBelID As Integer, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal charge As String) As IGenericCommand
        Dim sqlCmd As IGenericCommand
        Dim sb As StringBuilder = New StringBuilder

        ' The CASE turns each Typ code 1 to 8 into a two-letter label; any other code yields NULL
        ' as TypBezeichnung.
        sb.Append("SELECT Typ")
        sb.Append(", CASE Typ WHEN 1 THEN 'AP'")
        sb.Append("           WHEN 2 THEN 'MA'")
        sb.Append("           WHEN 3 THEN 'KO'")
        sb.Append("           WHEN 4 THEN 'FF'")
        sb.Append("           WHEN 5 THEN 'SS'")
        sb.Append("           WHEN 6 THEN 'FM'")
        sb.Append("           WHEN 7 THEN 'VS'")
        sb.Append("           WHEN 8 THEN 'WZ'")
        sb.Append(" END AS TypBezeichnung")
        sb.Append(", BelID")
        sb.Append(", Ressource")
        ' Matchcode is fetched by correlated subquery from the table that fits the Typ: work
        ' places for 1 and 5, articles for 2, 4, 6 and 7, tools for 8, and the fixed text 'Kosten'
        ' for 3. A code with no row in its lookup table gives NULL.
        sb.Append(", CASE WHEN Typ IN (1, 5) THEN (SELECT Matchcode FROM ELBELORPpsArbeitsplaetze WHERE Mandant = v2.Mandant AND Arbeitsplatznummer = v2.Ressource)")
        sb.Append(vbTab & "   WHEN Typ IN (3) THEN 'Kosten'")
        sb.Append("       WHEN Typ IN (2, 4, 6, 7) THEN (SELECT Matchcode FROM ELBELORArtikel WHERE Mandant = v2.Mandant AND Artikelnummer = v2.Ressource)")
        sb.Append("       WHEN Typ IN (8) THEN (SELECT Matchcode FROM ELBELORPpsWerkzeuge WHERE Mandant = v2.Mandant AND Werkzeugnummer = v2.Ressource)")
        sb.Append("  END AS Matchcode")
        sb.Append(", Charge")
        sb.Append(", SUM(USER_KostenArbeitsplatz) AS USER_KostenArbeitsplatz")
        sb.Append(", SUM(USER_KostenMaterial) AS USER_KostenMaterial")
        sb.Append(", SUM(USER_KostenKosten) AS USER_KostenKosten")
        sb.Append(", SUM(USER_KostenFremdfertigung) AS USER_KostenFremdfertigung")
        sb.Append(", SUM(USER_KostenStillStand) AS USER_KostenStillStand")
        sb.Append(", SUM(USER_KostenVerschnitt) AS USER_KostenVerschnitt")
        sb.Append(", SUM(USER_KostenWerkzeug) AS USER_KostenWerkzeug")
        sb.Append(", SUM(AnzahlStundenArbeitsplatz) AS AnzahlStundenArbeitsplatz")
        sb.Append(", SUM(AnzahlStundenStillstand) AS AnzahlStundenStillstand")

        sb.Append(" FROM (")

        sb.Append(" SELECT ELBELORPpsRueckmeldungen.Typ")
		sb.Append(", ELBELORPpsRueckmeldungen.RueckmeldungID")
        sb.Append(", ELBELORPpsRueckmeldungen.BelID")
        sb.Append(", ELBELORPpsRueckmeldungen.Mandant")
        ' Ressource picks the key column matching the Typ. CASE takes the first WHEN that matches,
        ' so Typ 5 resolves to Arbeitsplatznummer through the first branch.
        sb.Append(", CASE WHEN ELBELORPpsRueckmeldungen.Typ IN (1, 5) THEN ELBELORPpsRueckmeldungen.Arbeitsplatznummer")
        sb.Append("       WHEN ELBELORPpsRueckmeldungen.Typ IN (2, 4, 5, 6, 7) THEN ELBELORPpsRueckmeldungen.Artikelnummer")
        sb.Append("       WHEN ELBELORPpsRueckmeldungen.Typ IN (8) THEN ELBELORPpsRueckmeldungen.Werkzeugnummer")
		sb.Append(vbTab & "   WHEN ELBELORPpsRueckmeldungen.Typ IN (3) THEN 'Kosten'")
        sb.Append("  END AS Ressource")
        ' Feedback rows without a batch row come through the LEFT JOIN with Charge NULL and are
        ' grouped under '*'. The cost CASEs below still test the raw joined column, not this
        ' alias.
        sb.Append(", ISNULL(ELBELORPpsRueckmeldungenChargen.Charge, '*') AS Charge")
        ' Hours are the start-to-end difference in seconds divided by 3600 and cast to money; for
        ' example 5400 seconds gives 1.5. Only Typ 1 counts as work place hours and only Typ 5 as
        ' downtime hours; every other row contributes 0.
        sb.Append(", CASE WHEN ELBELORPpsRueckmeldungen.Typ IN (1) THEN CONVERT(money, (DATEDIFF(SECOND, ELBELORPpsRueckmeldungen.DatumZeitStart, ELBELORPpsRueckmeldungen.DatumZeitEnde) / 60.00) / 60.00) ELSE 0 END AS AnzahlStundenArbeitsplatz")
        sb.Append(", CASE WHEN ELBELORPpsRueckmeldungen.Typ IN (5) THEN CONVERT(money, (DATEDIFF(SECOND, ELBELORPpsRueckmeldungen.DatumZeitStart, ELBELORPpsRueckmeldungen.DatumZeitEnde) / 60.00) / 60.00) ELSE 0 END AS AnzahlStundenStillstand")
        ' Each cost column follows one pattern. The row's own Typ takes its amount from the
        ' feedback. A Typ 2 row with a batch instead takes that category's per-unit cost from the
        ' consumed batch in ELBELORChargen and multiplies it by the batch row quantity, or by the
        ' feedback quantity when the batch quantity is NULL. This carries the batch's earlier cost
        ' split into the new production order. For example, a per-unit work place cost of 2.50
        ' times a batch quantity of 4 gives 10.00.
        sb.Append(", CASE WHEN ELBELORPpsRueckmeldungen.Typ = 1")
        sb.Append("            THEN (ISNULL(ELBELORPpsRueckmeldungen.IstLokostenBetriebGes, 0) + ISNULL(ELBELORPpsRueckmeldungen.IstApkostenBetriebGes, 0))")
        sb.Append("       WHEN ELBELORPpsRueckmeldungen.Typ = 2 AND ISNULL(ELBELORPpsRueckmeldungenChargen.Charge, '') <> ''")
        sb.Append(vbTab & "        THEN ISNULL((SELECT ISNULL(USER_KostenArbeitsplatz, 0) FROM ELBELORChargen")
        sb.Append("                         WHERE ELBELORChargen.Mandant = ELBELORPpsRueckmeldungen.Mandant")
        sb.Append("                          AND ELBELORChargen.Artikel = ELBELORPpsRueckmeldungen.Artikelnummer")
        sb.Append("                          AND ELBELORChargen.AuspraegungID = ELBELORPpsRueckmeldungen.AuspraegungID")
        sb.Append(vbTab & "                      AND ELBELORChargen.Charge = ELBELORPpsRueckmeldungenChargen.Charge), 0) * ISNULL(ELBELORPpsRueckmeldungenChargen.Menge, ELBELORPpsRueckmeldungen.Menge)")
        sb.Append("       ELSE 0")
        sb.Append(" END")
        sb.Append(" AS USER_KostenArbeitsplatz")
        ' Material for Typ 2 without a batch is the feedback's IstGesamtpreis. With a batch, the
        ' per-unit value is the batch's USER_KostenMaterial, then its USER_EK when that is NULL,
        ' then the feedback's IstEinzelpreis when no ELBELORChargen row matches, multiplied by the
        ' quantity as in the other columns.
        sb.Append(", CASE WHEN ELBELORPpsRueckmeldungen.Typ = 2 AND ISNULL(ELBELORPpsRueckmeldungenChargen.Charge, '') = ''")
        sb.Append("           THEN ISNULL(ELBELORPpsRueckmeldungen.IstGesamtpreis, 0)")
		sb.Append(vbTab & "   WHEN ELBELORPpsRueckmeldungen.Typ = 2 AND ISNULL(ELBELORPpsRueckmeldungenChargen.Charge, '') <> ''")
		sb.Append(vbTab & vbTab & "   THEN ISNULL((SELECT ISNULL(ELBELORChargen.USER_KostenMaterial, ELBELORChargen.USER_EK) FROM ELBELORChargen")
		sb.Append(vbTab & vbTab & "                         WHERE ELBELORChargen.Mandant = ELBELORPpsRueckmeldungen.Mandant")
		sb.Append(vbTab & vbTab & vbTab & "                      AND ELBELORChargen.Artikel = ELBELORPpsRueckmeldungen.Artikelnummer")
		sb.Append(vbTab & vbTab & vbTab & "                      AND ELBELORChargen.AuspraegungID = ELBELORPpsRueckmeldungen.AuspraegungID")
		sb.Append(vbTab & vbTab & vbTab & "                      AND ELBELORChargen.Charge = ELBELORPpsRueckmeldungenChargen.Charge), ISNULL(ELBELORPpsRueckmeldungen.IstEinzelpreis, 0))  * ISNULL(ELBELORPpsRueckmeldungenChargen.Menge, ELBELORPpsRueckmeldungen.Menge)")
		sb.Append(vbTab & "   ELSE 0")
		sb.Append("  END")
		sb.Append("  AS USER_KostenMaterial")
        sb.Append(", CASE WHEN ELBELORPpsRueckmeldungen.Typ = 3")
		sb.Append("            THEN ISNULL(ELBELORPpsRueckmeldungen.IstGesamtpreis, 0)")
		sb.Append("       WHEN ELBELORPpsRueckmeldungen.Typ = 2 AND ISNULL(ELBELORPpsRueckmeldungenChargen.Charge, '') <> ''")
		sb.Append(vbTab & "        THEN ISNULL((SELECT ISNULL(USER_KostenKosten, 0) FROM ELBELORChargen")
		sb.Append("                         WHERE ELBELORChargen.Mandant = ELBELORPpsRueckmeldungen.Mandant")
		sb.Append("                          AND ELBELORChargen.Artikel = ELBELORPpsRueckmeldungen.Artikelnummer")
		sb.Append("                          AND ELBELORChargen.AuspraegungID = ELBELORPpsRueckmeldungen.AuspraegungID")
		sb.Append(vbTab & "                      AND ELBELORChargen.Charge = ELBELORPpsRueckmeldungenChargen.Charge), 0) * ISNULL(ELBELORPpsRueckmeldungenChargen.Menge, ELBELORPpsRueckmeldungen.Menge)")
		sb.Append("       ELSE 0")
		sb.Append("  END")
		sb.Append("  AS USER_KostenKosten")
		sb.Append(", CASE WHEN ELBELORPpsRueckmeldungen.Typ = 4")
		sb.Append("            THEN ISNULL(ELBELORPpsRueckmeldungen.IstGesamtpreis, 0)")
		sb.Append("       WHEN ELBELORPpsRueckmeldungen.Typ = 2 AND ISNULL(ELBELORPpsRueckmeldungenChargen.Charge, '') <> ''")
		sb.Append(vbTab & "        THEN ISNULL((SELECT ISNULL(USER_KostenFremdfertigung, 0) FROM ELBELORChargen")
		sb.Append("                         WHERE ELBELORChargen.Mandant = ELBELORPpsRueckmeldungen.Mandant")
		sb.Append("                          AND ELBELORChargen.Artikel = ELBELORPpsRueckmeldungen.Artikelnummer")
		sb.Append("                          AND ELBELORChargen.AuspraegungID = ELBELORPpsRueckmeldungen.AuspraegungID")
		sb.Append(vbTab & "                      AND ELBELORChargen.Charge = ELBELORPpsRueckmeldungenChargen.Charge), 0) * ISNULL(ELBELORPpsRueckmeldungenChargen.Menge, ELBELORPpsRueckmeldungen.Menge)")
		sb.Append("       ELSE 0")
		sb.Append("  END")
		sb.Append("  AS USER_KostenFremdfertigung")
		sb.Append(", CASE WHEN ELBELORPpsRueckmeldungen.Typ = 5")
		sb.Append("            THEN (ISNULL(ELBELORPpsRueckmeldungen.IstLokostenBetriebGes, 0) + ISNULL(ELBELORPpsRueckmeldungen.IstApkostenBetriebGes, 0))")
		sb.Append("       WHEN ELBELORPpsRueckmeldungen.Typ = 2 AND ISNULL(ELBELORPpsRueckmeldungenChargen.Charge, '') <> ''")
		sb.Append(vbTab & "        THEN ISNULL((SELECT ISNULL(USER_KostenStillStand, 0) FROM ELBELORChargen")
		sb.Append("                         WHERE ELBELORChargen.Mandant = ELBELORPpsRueckmeldungen.Mandant")
		sb.Append("                          AND ELBELORChargen.Artikel = ELBELORPpsRueckmeldungen.Artikelnummer")
		sb.Append("                          AND ELBELORChargen.AuspraegungID = ELBELORPpsRueckmeldungen.AuspraegungID")
		sb.Append(vbTab & "                      AND ELBELORChargen.Charge = ELBELORPpsRueckmeldungenChargen.Charge), 0) * ISNULL(ELBELORPpsRueckmeldungenChargen.Menge, ELBELORPpsRueckmeldungen.Menge)")
		sb.Append("       ELSE 0")
		sb.Append("  END")
		sb.Append("  AS USER_KostenStillStand")
		' Typ 7 amounts are negated, so after summing they reduce the total rather than add to it;
		' an IstGesamtpreis of 12 contributes -12.
		sb.Append(", CASE WHEN ELBELORPpsRueckmeldungen.Typ = 7")
		sb.Append("            THEN ISNULL(ELBELORPpsRueckmeldungen.IstGesamtpreis, 0) * -1")
		sb.Append("       WHEN ELBELORPpsRueckmeldungen.Typ = 2 AND ISNULL(ELBELORPpsRueckmeldungenChargen.Charge, '') <> ''")
		sb.Append(vbTab & "        THEN ISNULL((SELECT ISNULL(USER_KostenVerschnitt, 0) FROM ELBELORChargen")
		sb.Append("                         WHERE ELBELORChargen.Mandant = ELBELORPpsRueckmeldungen.Mandant")
		sb.Append("                          AND ELBELORChargen.Artikel = ELBELORPpsRueckmeldungen.Artikelnummer")
		sb.Append("                          AND ELBELORChargen.AuspraegungID = ELBELORPpsRueckmeldungen.AuspraegungID")
		sb.Append(vbTab & "                      AND ELBELORChargen.Charge = ELBELORPpsRueckmeldungenChargen.Charge), 0) * ISNULL(ELBELORPpsRueckmeldungenChargen.Menge, ELBELORPpsRueckmeldungen.Menge)")
		sb.Append("       WHEN ELBELORPpsRueckmeldungen.Typ = 2 AND ISNULL(ELBELORPpsRueckmeldungenChargen.Charge, '') = ''")
		sb.Append("            THEN 0")
		sb.Append("       ELSE 0")
		sb.Append("  END")
		sb.Append("  AS USER_KostenVerschnitt")
		sb.Append(", CASE WHEN ELBELORPpsRueckmeldungen.Typ = 8")
		sb.Append("            THEN ISNULL(ELBELORPpsRueckmeldungen.IstGesamtpreis, 0)")
		sb.Append("       WHEN ELBELORPpsRueckmeldungen.Typ = 2 AND ISNULL(ELBELORPpsRueckmeldungenChargen.Charge, '') <> ''")
		sb.Append(vbTab & "        THEN ISNULL((SELECT ISNULL(USER_KostenWerkzeug, 0) FROM ELBELORChargen")
		sb.Append("                         WHERE ELBELORChargen.Mandant = ELBELORPpsRueckmeldungen.Mandant")
		sb.Append("                          AND ELBELORChargen.Artikel = ELBELORPpsRueckmeldungen.Artikelnummer")
		sb.Append("                          AND ELBELORChargen.AuspraegungID = ELBELORPpsRueckmeldungen.AuspraegungID")
		sb.Append(vbTab & "                      AND ELBELORChargen.Charge = ELBELORPpsRueckmeldungenChargen.Charge), 0) * ISNULL(ELBELORPpsRueckmeldungenChargen.Menge, ELBELORPpsRueckmeldungen.Menge)")
		sb.Append("      ELSE 0")
		sb.Append("  END")
		sb.Append("  AS USER_KostenWerkzeug")
		sb.Append(" FROM ELBELORPpsRueckmeldungen WITH (ReadUnCommitted)")
        ' The LEFT JOIN returns one v2 row per batch row of a feedback, so a feedback split over
        ' several batches is costed per batch. The INNER JOIN to ELBELORPpsFaBelege drops feedback
        ' whose BelID has no production order row.
        sb.Append("  LEFT JOIN ELBELORPpsRueckmeldungenChargen WITH (ReadUnCommitted)")
        sb.Append("   ON ELBELORPpsRueckmeldungenChargen.Mandant = ELBELORPpsRueckmeldungen.Mandant")
		sb.Append("   AND ELBELORPpsRueckmeldungenChargen.RueckmeldungID = ELBELORPpsRueckmeldungen.RueckmeldungID")
		sb.Append("  INNER JOIN ELBELORPpsFaBelege WITH (ReadUnCommitted)")
        sb.Append("   ON ELBELORPpsFaBelege.Mandant = ELBELORPpsRueckmeldungen.Mandant")
        sb.Append("   AND ELBELORPpsFaBelege.BelID = ELBELORPpsRueckmeldungen.BelID")
        sb.Append(" WHERE ELBELORPpsRueckmeldungen.Mandant = @Mandant")
        ' With a positive faBelID only that order's feedback is used. Otherwise the subquery picks
        ' a single BelID, the one with the latest Istendtermin among orders having a Typ 6
        ' feedback for this article, variant and batch. If none exists, the IN list is empty and
        ' the query returns no rows.
        If faBelID > 0 Then
            sb.Append("  AND ELBELORPpsRueckmeldungen.BelID = @BelID")
        Else
            sb.Append("  AND ELBELORPpsRueckmeldungen.BelID IN (SELECT TOP 1 r.BelID FROM ELBELORPpsRueckmeldungen r WITH (ReadUnCommitted)")
            sb.Append(" " & StrDup(7, vbTab) & "         INNER JOIN ELBELORPpsRueckmeldungenChargen rch WITH (ReadUnCommitted)")
            sb.Append(" " & StrDup(7, vbTab) & "          ON rch.Mandant = r.Mandant")
            sb.Append(" " & StrDup(7, vbTab) & "          AND rch.RueckmeldungID = r.RueckmeldungID")
            sb.Append(" " & StrDup(7, vbTab) & "         INNER JOIN ELBELORPpsFaBelege f WITH (ReadUnCommitted)")
            sb.Append(" " & StrDup(7, vbTab) & "          ON f.Mandant = r.Mandant")
            sb.Append(" " & StrDup(7, vbTab) & "          AND f.BelID = r.BelID")
            sb.Append(" " & StrDup(7, vbTab) & "         WHERE r.Mandant = @Mandant")
            sb.Append(" " & StrDup(7, vbTab) & "          AND r.Typ = 6")
            sb.Append(" " & StrDup(7, vbTab) & "          AND rch.Charge = @Charge")
            sb.Append(" " & StrDup(7, vbTab) & "          AND r.Artikelnummer = @Artikelnummer")
            sb.Append(" " & StrDup(7, vbTab) & "          AND r.AuspraegungID = @AuspraegungID")
            sb.Append(" " & StrDup(7, vbTab) & "         ORDER BY f.Istendtermin DESC)")
        End If
		' Typ 6 rows identify the order in the subquery but are kept out of the summed costs
		' themselves.
		sb.Append("  AND ELBELORPpsRueckmeldungen.Typ <> 6")
        sb.Append(" ) AS v2")
        sb.Append(" GROUP BY Typ")
		sb.Append(", BelID")
		sb.Append(", Mandant")
        sb.Append(", Ressource")
        sb.Append(", Charge")
        sb.Append(" ORDER BY Typ")

        ' Parameters are bound to match the branch taken above: BelID only when faBelID > 0,
        ' otherwise Artikelnummer, AuspraegungID and Charge. Changing the condition in one place
        ' without the other leaves an unbound placeholder.
        sqlCmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), True)
		sqlCmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        If faBelID > 0 Then
            sqlCmd.AppendInParameter("BelID", GetType(Integer), faBelID)
        Else
            sqlCmd.AppendInParameter("Artikelnummer", GetType(String), artikelnummer)
            sqlCmd.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
            sqlCmd.AppendInParameter("Charge", GetType(String), charge)
        End If
		Return sqlCmd
    End Function

#End Region

#Region "Soll-Chargen"

    ''' <summary>
    ''' Returns SQL text selecting all planned batch rows of one production order position. The
    ''' client, document and position IDs are formatted into the text as numbers rather than bound
    ''' as parameters.
    ''' </summary>
    Friend Shared Function SollChargenSelect(ByVal man As Mandant, ByVal belID As Integer, ByVal belPosId As Integer) As String
        Dim sb As StringBuilder = New StringBuilder
        sb.Append("SELECT * FROM abaPpsFaBelegePositionenChargen WITH (ReadUncommitted)")
        sb.AppendFormat(" WHERE Mandant = {0} AND BelID = {1} AND BelPosId = {2}", man.Id, belID, belPosId)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Returns an upsert command for one planned batch keyed by Mandant, BelPosID, BelID and
    ''' Charge. If no row with that key exists it inserts one; otherwise it updates only Menge.
    ''' Saving the same batch twice therefore overwrites the quantity instead of creating a
    ''' duplicate.
    ''' </summary>
    Friend Shared Function SaveSollChargenCommand(ByVal man As Mandant, ByVal sollcharge As abaSollCharge) As IGenericCommand
        Dim sb As StringBuilder
        Dim command As IGenericCommand
        Dim sqlWhere As String = "Mandant = @Mandant AND BelPosID = @BelPosID AND BelID = @BelID AND Charge = @Charge"

        sb = New StringBuilder
        sb.AppendFormat("IF NOT EXISTS (SELECT 1 FROM abaPpsFaBelegePositionenChargen WHERE {0})", sqlWhere)
        sb.Append(" BEGIN ")
        sb.Append(" INSERT INTO abaPpsFaBelegePositionenChargen ( ")
        ' The same template yields the column list and the value list: with "" it reads Mandant,
        ' BelPosID, BelID, Charge, Menge, and with "@" it reads @Mandant, @BelPosID and so on.
        ' Column and value order therefore always match.
        sb.Append(String.Format(sollChargenSqlInsertCommandTemplate, "")) '' Insert parameter definitions
        sb.Append(") VALUES (")
        sb.Append(String.Format(sollChargenSqlInsertCommandTemplate, "@")) '@ for inline parameters
        sb.Append(")")
        sb.Append(" END ")
        sb.Append(" ELSE ")
        sb.Append(" BEGIN ")
        sb.AppendFormat(" UPDATE abaPpsFaBelegePositionenChargen SET ")
        sb.Append(sollChargenSqlUpdateCommandText)
        sb.AppendFormat(" WHERE {0}", sqlWhere)
        sb.Append(" END ")

        command = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), True)
        ' Binding happens after the text is complete; sollChargenFillCommand supplies every
        ' placeholder used by both the IF NOT EXISTS test and the INSERT or UPDATE branch.
        sollChargenFillCommand(man, sollcharge, command)

        Return command
    End Function

    ''' <summary>
    ''' Returns a command deleting every planned batch of one production order position, whatever
    ''' its Charge. The IDs are formatted directly into the WHERE text.
    ''' </summary>
    Friend Shared Function SollChargenDelete(ByVal man As Mandant, ByVal belID As Integer, ByVal belPosId As Integer) As IGenericCommand
        Dim sb As StringBuilder = New StringBuilder
        Dim sqlCmd As IGenericCommand

        sb.Append("DELETE FROM abaPpsFaBelegePositionenChargen")
        sb.AppendFormat(" WHERE Mandant = {0} AND BelID = {1} AND BelPosId = {2}", man.Id, belID, belPosId)

        sqlCmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), True)
        sqlCmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        sqlCmd.AppendInParameter("BelPosID", GetType(Integer), belPosId)
        sqlCmd.AppendInParameter("BelID", GetType(Integer), belID)

        Return sqlCmd
    End Function

    ''' <summary>
    ''' Column template whose {0} placeholder becomes the prefix of each name. Adding a column here
    ''' also requires binding a matching parameter in sollChargenFillCommand.
    ''' </summary>
    Private Shared Function sollChargenSqlInsertCommandTemplate() As String
        Dim sb As StringBuilder = New StringBuilder
        sb.Append(" {0}Mandant")
        sb.Append(", {0}BelPosID")
        sb.Append(", {0}BelID")
        sb.Append(", {0}Charge")
        sb.Append(", {0}Menge")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' SET list for the update branch; only the quantity changes, because the other columns form
    ''' the key in the WHERE clause.
    ''' </summary>
    Private Shared Function sollChargenSqlUpdateCommandText() As String
        Dim sb As StringBuilder = New StringBuilder
        sb.Append(" Menge = @Menge")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Binds the five upsert parameters. BelPosID comes from the position's BelegPositionsHandle
    ''' and BelID from its BelegHandle, so sollcharge.FaBelegPosition must be set before saving.
    ''' </summary>
    Private Shared Sub sollChargenFillCommand(ByVal man As Mandant, ByVal sollcharge As abaSollCharge, ByVal command As IGenericCommand)
        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        command.AppendInParameter("BelPosID", GetType(Integer), sollcharge.FaBelegPosition.BelegPositionsHandle)
        command.AppendInParameter("BelID", GetType(Integer), sollcharge.FaBelegPosition.BelegHandle)
        command.AppendInParameter("Charge", GetType(String), sollcharge.Charge)
        command.AppendInParameter("Menge", GetType(Decimal), sollcharge.Menge)
    End Sub

#End Region

End Class
