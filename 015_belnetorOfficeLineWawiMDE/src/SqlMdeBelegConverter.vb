' Builds SQL text and parameterised commands against the company's document, pallet and
' mobile-device tables. One method returns a plain WHERE clause for a single document. The others
' each create an IGenericCommand on the Mandant's main device connection, bind its parameters and
' hand it back unexecuted. The queries total pallet quantities for a sales position, read ordered
' quantities for a production document, pick the best-matching release setting for a target
' document type, and sum batch quantities from open target documents. The methods are Shared and
' independent, so they need no call order.
Imports belnetor.OfficeLine.Wawi.Humanresource
Imports belnetor.OfficeLine.Wawi.MDE.DeviceConnection
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine
Imports System.Text
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.Tools
Imports belnetor.Shared.Data
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports belnetor.OfficeLine.Wawi.Extension
Imports belnetor.Shared
Imports belnetor.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Utilities

Public Class SqlMdeBelegConverter

#Region "ABF"

    ''' <summary>
    ''' Formats the values straight into the text rather than binding parameters, so the result can
    ''' be dropped into any filter string; for example, Mandant 1 and belId 4711 give "(Mandant = 1)
    ''' AND (BelID = 4711)".
    ''' </summary>
    Friend Shared Function GetAbfBelegClause(ByVal man As Mandant, ByVal belId As Integer) As String
        Dim sb As New System.Text.StringBuilder
        sb.AppendFormat("(Mandant = {0}) AND (BelID = {1})", man.Id, belId)
        Return sb.ToString
    End Function

#Region "Selectcommands"

    ''' <summary>
    ''' Returns one row of totals for the pallets that hold one sales document position. The CTE
    ''' groups that position's sales pallet rows by pallet (Versandeinheit plus Belegjahr). For each
    ''' pallet it counts the rows and sums MengeBasis, and correlated subqueries add the matching
    ''' purchase pallet rows, split into delivered and shipped. The outer SELECT then adds the
    ''' groups up, with Anz being the number of pallets.
    ''' </summary>
    Public Shared Function VersandVkPosGesamtmengenSelectCommand(ByVal man As Mandant, pos As BelegPosition) As IGenericCommand
        Dim sql As New StringBuilder

        sql.Append(" WITH tEkVkPalPos_CTE(Mandant, AnzPalGeliefertVK, Versandeinheit, Belegjahr, MengeBasisGeliefertVK, AnzPalGeliefertEK, MengeBasisGeliefertEK, AnzPalVersendetEK, MengeBasisVersendetEK)")
        sql.Append(" AS")
        sql.Append(" (")
        sql.Append("  SELECT vpp.Mandant")
        sql.Append(" 	, COUNT(vpp.Versandeinheit) AS AnzPalGeliefertVK")
        sql.Append(" 	, vpp.Versandeinheit, vpp.Belegjahr")
        sql.Append(" 	, SUM(vpp.MengeBasis) AS MengeBasisGeliefertVK")
        ' Both delivered subqueries count only purchase rows whose document type has
        ' GGGeliefertWirkung = 1.
        sql.Append(" 	,(SELECT COUNT(epp.Versandeinheit)")
        sql.Append(" 		FROM abaEKPalettenPos epp  WITH(ReadUncommitted)")
        sql.Append(" 		INNER JOIN KHKEKBelege eb  WITH(ReadUncommitted)")
        sql.Append(" 			ON eb.Mandant = epp.Mandant AND eb.BelID = epp.BelID")
        sql.Append(" 		INNER JOIN KHKEKBelegarten eba  WITH(ReadUncommitted)")
        sql.Append(" 			ON eba.Kennzeichen = eb.Belegkennzeichen")
        sql.Append(" 		WHERE epp.Mandant = vpp.Mandant")
        sql.Append(" 			AND epp.Versandeinheit = vpp.Versandeinheit AND epp.Belegjahr = vpp.Belegjahr")
        ' The subquery runs inside a grouped query, so it can reach the group's article and
        ' variant only through an aggregate; MIN supplies one value per pallet group.
        sql.Append(" 			AND epp.Artikelnummer = MIN(vpp.Artikelnummer) AND epp.AuspraegungID = MIN(vpp.AuspraegungID)")
        sql.Append(" 			AND eba.GGGeliefertWirkung = 1")
        sql.Append(" 		) AS AnzPalGeliefertEK")
        sql.Append(" 	,(SELECT SUM(epp.MengeBasis)")
        sql.Append(" 		FROM abaEKPalettenPos epp  WITH(ReadUncommitted)")
        sql.Append(" 		INNER JOIN KHKEKBelege eb  WITH(ReadUncommitted)")
        sql.Append(" 			ON eb.Mandant = epp.Mandant AND eb.BelID = epp.BelID")
        sql.Append(" 		INNER JOIN KHKEKBelegarten eba  WITH(ReadUncommitted)")
        sql.Append(" 			ON eba.Kennzeichen = eb.Belegkennzeichen")
        sql.Append(" 		WHERE epp.Mandant = vpp.Mandant")
        sql.Append(" 			AND epp.Versandeinheit = vpp.Versandeinheit AND epp.Belegjahr = vpp.Belegjahr")
        sql.Append(" 			AND epp.Artikelnummer = MIN(vpp.Artikelnummer) AND epp.AuspraegungID = MIN(vpp.AuspraegungID)")
        sql.Append(" 			AND eba.GGGeliefertWirkung = 1")
        sql.Append(" 		) AS MengeBasisGeliefertEK")
        ' The shipped subqueries add two conditions: the purchase pallet header must carry
        ' USER_IstVersendet = -1, and the document type must carry USER_abaMdeIstVersandVK = -1.
        sql.Append(" 	,(SELECT COUNT(epp.Versandeinheit)")
        sql.Append(" 		FROM abaEKPalettenPos epp  WITH(ReadUncommitted)")
        sql.Append(" 		INNER JOIN abaEKPaletten AS ep  WITH (ReadUncommitted)")
        sql.Append(" 			ON ep.Mandant = epp.Mandant AND ep.Versandeinheit = epp.Versandeinheit AND ep.Belegjahr = epp.Belegjahr")
        sql.Append(" 			AND ep.USER_IstVersendet = -1")
        sql.Append(" 		INNER JOIN KHKEKBelege eb  WITH(ReadUncommitted)")
        sql.Append(" 			ON eb.Mandant = epp.Mandant AND eb.BelID = epp.BelID")
        sql.Append(" 		INNER JOIN KHKEKBelegarten eba  WITH(ReadUncommitted)")
        sql.Append(" 			ON eba.Kennzeichen = eb.Belegkennzeichen")
        sql.Append(" 		WHERE epp.Mandant = vpp.Mandant ")
        sql.Append(" 			AND epp.Versandeinheit = vpp.Versandeinheit AND epp.Belegjahr = vpp.Belegjahr")
        sql.Append(" 			AND epp.Artikelnummer = MIN(vpp.Artikelnummer) AND epp.AuspraegungID = MIN(vpp.AuspraegungID)")
        sql.Append(" 			AND eba.USER_abaMdeIstVersandVK = -1")
        sql.Append(" 		) AS AnzPalVersendetEK")

        sql.Append(" 	,(SELECT SUM(epp.MengeBasis)")
        sql.Append(" 		FROM abaEKPalettenPos epp  WITH(ReadUncommitted)")
        sql.Append(" 		INNER JOIN abaEKPaletten AS ep  WITH (ReadUncommitted)")
        sql.Append(" 			ON ep.Mandant = epp.Mandant AND ep.Versandeinheit = epp.Versandeinheit AND ep.Belegjahr = epp.Belegjahr")
        sql.Append(" 			AND ep.USER_IstVersendet = -1")
        sql.Append(" 		INNER JOIN KHKEKBelege eb  WITH(ReadUncommitted)")
        sql.Append(" 			ON eb.Mandant = epp.Mandant AND eb.BelID = epp.BelID")
        sql.Append(" 		INNER JOIN KHKEKBelegarten eba  WITH(ReadUncommitted)")
        sql.Append(" 			ON eba.Kennzeichen = eb.Belegkennzeichen")
        sql.Append(" 		WHERE epp.Mandant = vpp.Mandant ")
        sql.Append(" 			AND epp.Versandeinheit = vpp.Versandeinheit AND epp.Belegjahr = vpp.Belegjahr")
        sql.Append(" 			AND epp.Artikelnummer = MIN(vpp.Artikelnummer) AND epp.AuspraegungID = MIN(vpp.AuspraegungID)")
        sql.Append(" 			AND eba.USER_abaMdeIstVersandVK = -1")
        sql.Append(" 		) AS MengeBasisVersendetEK")

        sql.Append(" 	FROM abaVKPalettenPos vpp  WITH(ReadUncommitted)")
        ' The inner join drops sales pallet rows that have no matching abaVKPaletten header.
        sql.Append(" 	INNER JOIN abaVKPaletten vp  WITH(ReadUncommitted) ON vp.Mandant = vpp.Mandant AND vp.Versandeinheit = vpp.Versandeinheit AND vp.Belegjahr = vpp.Belegjahr")
        sql.Append(" 	LEFT JOIN abaPaletten p  WITH(ReadUncommitted) ON p.Mandant = vpp.Mandant AND p.Versandeinheit = vpp.Versandeinheit AND p.Belegjahr = vpp.Belegjahr")
        sql.Append(" 	WHERE vpp.Mandant = @Mandant ")
        sql.Append(" 	AND vpp.BelID = @BelID AND vpp.BelPosID = @BelPosID AND vpp.BelPosStID = @BelPosStID")
        sql.Append(" 	GROUP BY  vpp.Mandant, vpp.Versandeinheit, vpp.Belegjahr")
        sql.Append(" )")
        ' If the position has no pallets, the CTE is empty, so Anz comes back as 0 and every SUM
        ' column as NULL; callers must handle the NULLs.
        sql.Append(" SELECT COUNT(tEkVkPalPos_CTE.Mandant) AS Anz")
        sql.Append(" , SUM(tEkVkPalPos_CTE.AnzPalGeliefertVK) AS AnzPalGeliefertVK")
        sql.Append(" , SUM(tEkVkPalPos_CTE.MengeBasisGeliefertVK) AS MengeBasisGeliefertVK")
        sql.Append(" , SUM(tEkVkPalPos_CTE.AnzPalGeliefertEK) AS AnzPalGeliefertEK")
        sql.Append(" , SUM(tEkVkPalPos_CTE.MengeBasisGeliefertEK) AS MengeBasisGeliefertEK")
        sql.Append(" , SUM(tEkVkPalPos_CTE.AnzPalVersendetEK) AS AnzPalVersendetEK")
        sql.Append(" , SUM(tEkVkPalPos_CTE.MengeBasisVersendetEK) AS MengeBasisVersendetEK")

        sql.Append(" FROM tEkVkPalPos_CTE")

        Dim reader As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)

        reader.AppendInParameter("Mandant", GetType(Short), man.Id)
        reader.AppendInParameter("BelID", GetType(Integer), pos.BelegHandle)
        reader.AppendInParameter("BelPosID", GetType(Integer), pos.Handle)
        ' BelPosStID is fixed at 0, so only rows stored with BelPosStID 0 are counted for the
        ' position.
        reader.AppendInParameter("BelPosStID", GetType(Integer), 0)

        Return reader
    End Function

    ''' <summary>
    ''' Reads the order links stored in ELBELORPpsFfBestellmengen for one document id passed as
    ''' faBelId. If the argument is left out, the filter uses BelIDFa = 0 and returns only rows
    ''' stored with that value.
    ''' </summary>
    Public Shared Function FfBestellmengenReader(ByVal man As Mandant, Optional ByVal faBelId As Integer = 0) As IGenericCommand
        Dim sql As New StringBuilder
        sql.Append("SELECT t.VorID, t.VorPosID")
        sql.Append(" , t.BelIdBestellung, t.BelPosIdBestellung")
        sql.Append(" , t.Ressourcenartikel, t.RessAuspraegungId")
        sql.Append(" FROM ELBELORPpsFfBestellmengen t WITH(ReadUncommitted)")
        sql.Append(" WHERE Mandant = @Mandant AND BelIDFa = @BelID ")
        Dim reader As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString)
        reader.AppendInParameter("Mandant", GetType(Short), man.Id)
        reader.AppendInParameter("BelID", GetType(Integer), faBelId)
        Return reader
    End Function

    '''<summary>
    ''' Wenn beim Anlegen OL-Belege (z.B: VK-Rechnung) kein Zielbeleg mitgegeben wird findet die Ermittlung
    ''' des Belegkennzeichens wieder über abaMdeBelegartenFreigabeEinstellungen statt. Ziel kann sich jedoch
    ''' auch aus der Belegart selbst ergeben (Bei Multibelegarten).
    ''' </summary>
    Public Shared Function BelegkennzeichenZielInMdeBelegSelectCommand(ByVal man As Mandant, _
    ByVal mdeBeleg As MdeBeleg, ByVal beleg As Beleg) As IGenericCommand
        ' Each setting column acts as a pattern on the right side of LIKE.
        ' REPLACE(ISNULL(col,'*'),'*','%') turns a NULL column into '%', which matches anything,
        ' and turns '01*' into '01%', which matches '01-LIEFERSCHEIN'.
        Dim whereConditions As New System.Text.StringBuilder
        whereConditions.Append("Mandant = @Mandant")
        whereConditions.Append(" AND Typ = @Typ")
        whereConditions.Append(" AND Aktiv <> 0")
        ' KtoGruppe is wrapped in ISNULL, so a document without an account group is compared as ''
        ' and matches only rows whose KtoGruppe is NULL or a pure wildcard.
        whereConditions.Append(" AND ISNULL(@KtoGruppe, '') LIKE REPLACE(isnull(KtoGruppe, '*'), '*', '%')")
        whereConditions.Append(" AND @Kto LIKE REPLACE(isnull(Kto, '*'), '*', '%')")
        whereConditions.Append(" AND @BelegartOLQuelle LIKE REPLACE(isnull(BelegartOLQuelle, '*'), '*', '%')")
        whereConditions.Append(" AND @BelegartMde LIKE REPLACE(isnull(BelegartMde, '*'), '*', '%')")
        Dim sqlBuilder As New System.Text.StringBuilder
        ' TOP (1) combined with the ordering below returns the single most specific active
        ' setting, or no row when nothing matches.
        sqlBuilder.Append("SELECT TOP (1) * ")
        sqlBuilder.Append(" FROM abaMdeBelegartenFreigabeEinstellungen")
        sqlBuilder.AppendFormat(" WHERE {0}", whereConditions.ToString)
        ' Die Reihenfolge unten ist so festgelegt bzw. soll so sein, dass gleiche Einstellungen
        ' von Geschäftspartner und Belegart stärker gewichtet werden. Zum Beispiel 
        ' LIEFERSCHEIN / 01*-LIEFERSCHEIN Vorbevorzugt vor VK* / 01*-LIEFERSCHEIN
        sqlBuilder.Append(" ORDER BY Kto DESC, KtoGruppe DESC, BelegartOLQuelle DESC, BelegartMde DESC, BelegartOLZiel")
        ' SQL Server sorts NULL lowest, so the DESC keys place rows with a concrete Kto, KtoGruppe
        ' or type pattern ahead of rows left NULL. BelegartOLZiel, sorted ascending, breaks any
        ' remaining tie.
        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlBuilder.ToString)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("KtoGruppe", GetType(String), beleg.Kontogruppe)
        cmd.AppendInParameter("Kto", GetType(String), beleg.A0Konto)
        cmd.AppendInParameter("BelegartOLQuelle", GetType(String), beleg.Kennzeichen)
        cmd.AppendInParameter("BelegartMde", GetType(String), mdeBeleg.MdeBelegKennzeichen)
        ' Typ depends only on the Erfassungsart: BestellungVK queries 4100, Auftrag queries 4000,
        ' and every other kind queries 0. Setting rows stored under another Typ are therefore
        ' never returned for that document.
        If beleg.Erfassungsart = ExtendedBelegErfassungsart.BestellungVK Then
            cmd.AppendInParameter("Typ", GetType(Short), CShort(4100))
        ElseIf beleg.Erfassungsart = ExtendedBelegErfassungsart.Auftrag Then
            cmd.AppendInParameter("Typ", GetType(Short), CShort(4000))
        Else
            cmd.AppendInParameter("Typ", GetType(Short), CShort(0))
        End If
        Return cmd
    End Function

    ''' <summary>
    ''' Totals the batch quantities of one article and variant across target documents that are
    ''' still open. A document counts only if it is flagged as target (IstSollBeleg = -1), is
    ''' neither processed nor edited, and has an empty InBearbeitung. Only position type 1 and
    ''' non-zero batch quantities are included.
    ''' </summary>
    Public Shared Function MdeSollbelegeChargenSelectCommand( _
    ByVal man As Mandant, _
    ByVal artikel As String, _
    ByVal auspraegungId As Integer _
    ) As IGenericCommand

        ' There is no GROUP BY, so every matching batch row folds into one row. Charge is the
        ' lowest batch name, and Menge is the sum over all batches and documents. With no match,
        ' the single row holds only NULLs.
        Dim sql As String = _
        "SELECT" + _
        " MIN(mbp.Artikelnummer) AS Artikelnummer" + _
        ", MIN(mbp.AuspraegungID) AS AuspraegungID " + _
        ", CASE WHEN (MIN(ISNULL(mbp.HerkunftsLPKennung, 0)) <> 0) THEN MIN(ISNULL(mbp.HerkunftsLPKennung, 0)) ELSE MIN(ISNULL(mbp.LagerPlatzID, 0)) END AS PlatzID " + _
        ", MIN(mbprc.Charge) AS Charge, SUM(mbprc.Menge) AS Menge " + _
        "FROM abaMdeBelege mb WITH(ReadUncommitted) " + _
        "INNER JOIN abaMdeBelegarten mba WITH(ReadUncommitted) " + _
        " ON mba.Kennzeichen = mb.MdeBelegkennzeichen " + _
        "INNER JOIN abaMdeBelegePositionen mbp WITH(ReadUncommitted) " + _
        " ON mbp.Mandant = mb.Mandant" + _
        " AND mbp.MachineID = mb.MachineID" + _
        " AND mbp.SessionID = mb.SessionID" + _
        " AND mbp.MdeBelID = mb.MdeBelID " + _
        "INNER JOIN abaMdeBelegePositionenReferenz mbpr WITH(ReadUncommitted) " + _
        " ON mbpr.Mandant = mbp.Mandant" + _
        " AND mbpr.MachineID = mbp.MachineID" + _
        " AND mbpr.SessionID = mbp.SessionID" + _
        " AND mbpr.MdeBelID = mbp.MdeBelID" + _
        " AND mbpr.MdeBelPosID = mbp.MdeBelPosID " + _
        "INNER JOIN abaMdeBelegePositionenReferenzCh mbprc WITH(ReadUncommitted) " + _
        " ON mbprc.Mandant = mbpr.Mandant" + _
        " AND mbprc.MachineID = mbpr.MachineID" + _
        " AND mbprc.SessionID = mbpr.SessionID" + _
        " AND mbprc.MdeBelID = mbpr.MdeBelID" + _
        " AND mbprc.MdeBelPosID = mbpr.MdeBelPosID " + _
        "WHERE mb.IstSollBeleg = - 1" + _
        " AND mb.IstVerarbeitet = 0" + _
        " AND ISNULL(mb.IstBearbeitet, 0) = 0" + _
        " AND ISNULL(mb.InBearbeitung, '') = ''" + _
        " AND mb.Mandant = @Mandant" + _
        " AND mbp.PosType = 1" + _
        " AND mbprc.Menge <> 0" + _
        " AND mbp.Artikelnummer = @Artikelnummer" + _
        " AND mbp.AuspraegungID = @AuspraegungID"
        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Artikelnummer", GetType(String), artikel)
        cmd.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
        Return cmd
    End Function

#End Region 'Selectcommands

#End Region 'ABF

End Class
