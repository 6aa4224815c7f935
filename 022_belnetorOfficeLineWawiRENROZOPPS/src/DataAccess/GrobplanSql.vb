' Builds the SQL for a rough production plan (Grobplan): locked intervals, interval details, stock
' and expected receipts, production orders with their bill-of-materials components, shift
' capacity, and the statements that save interval data and order sequence. Each query and save
' statement is filtered or keyed on @Mandant, bound from man.Id. Most methods only build and
' return an IGenericCommand for the caller to run. GrobplanIntervallGesperrtReader executes its
' query, and LookupGrobplanMemo runs a lookup. An interval is either a working day, compared by
' date with the time part removed, or a calendar week, compared by week number or by the DIN 1355
' week's first and last day. Private helpers supply the matching column lists and parameter
' bindings that the save statements share.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports belnetor.OfficeLine.Integration.Extensions
Imports belnetor.OfficeLine.Wawi.RENROZO.PPS.Grobplan.Entity.Grobplan
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports belnetor.OfficeLine.Wawi.RENROZO.PPS.Grobplan.Entity.GrobplanGrundproduktion
Imports System.Text
Imports belnetor.OfficeLine.Wawi.RENROZO.PPS.Grobplan.Entity
Imports System.Globalization

Namespace DataAccess

    ''' <summary>
    ''' All members are Shared and keep no state, so each call builds its own StringBuilder and
    ''' command from the Mandant passed in.
    ''' </summary>
    Public Class GrobplanSql

#Region "Select Grobplan"
        ''' <summary>
        ''' Runs the query at once and hands back the open reader, so the caller is responsible for
        ''' closing it. The interval counts as locked when at least one row comes back.
        ''' </summary>
        Friend Shared Function GrobplanIntervallGesperrtReader(man As Mandant, intervall As Date) As IGenericReader
            Dim sql As New StringBuilder
            sql.Append("SELECT Intervall FROM dbo.abaPpsGrobplanKalenderwochenGesperrt WITH (ReadUnCommitted)")
            sql.Append(" WHERE Mandant = @Mandant AND Intervall = CONVERT(datetime, @Intervall)")
            With man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString)
                .AppendInParameter("Mandant", GetType(Short), man.Id)
                .AppendOaDateTimeInParameter("Intervall", intervall)
                Return .ExecuteReader
            End With
        End Function

        ''' <summary>
        ''' Returns each distinct article and characteristic pair whose resource header has status
        ''' 'G' or 'S' and owns at least one 'AG' position at the given work centre. The EXISTS
        ''' matches a position on article, characteristic and variant, so positions belonging to
        ''' another variant of the same article do not count. Rows are sorted by article number,
        ''' then characteristic.
        ''' </summary>
        Public Shared Function ArtikelArbeitsplatzSelect(man As Mandant, arbeitsplatz As String) As IGenericCommand
            Dim sql As New StringBuilder
            sql.Append("SELECT DISTINCT dbo.ELBELORPpsRessourcenkopf.Artikelnummer, dbo.ELBELORPpsRessourcenkopf.AuspraegungID FROM dbo.ELBELORPpsRessourcenkopf")
            sql.Append("  WHERE dbo.ELBELORPpsRessourcenkopf.Mandant = @Mandant")
            sql.Append("   AND (dbo.ELBELORPpsRessourcenkopf.Status = 'G'")
            sql.Append("     OR dbo.ELBELORPpsRessourcenkopf.Status = 'S')")
            sql.Append("   AND EXISTS (SELECT 1 FROM dbo.ELBELORPpsRessourcenPositionen")
            sql.Append("  			   WHERE RessourceNummerAg = @Arbeitsplatznummer")
            sql.Append("  			    AND Ressourcetyp = 'AG'")
            sql.Append("  			    AND dbo.ELBELORPpsRessourcenPositionen.Mandant = dbo.ELBELORPpsRessourcenkopf.Mandant")
            sql.Append("  			    AND dbo.ELBELORPpsRessourcenPositionen.Artikelnummer = dbo.ELBELORPpsRessourcenkopf.Artikelnummer")
            sql.Append("  			    AND dbo.ELBELORPpsRessourcenPositionen.AuspraegungIDKopf = dbo.ELBELORPpsRessourcenkopf.AuspraegungID")
            sql.Append("  			    AND dbo.ELBELORPpsRessourcenPositionen.Variante = dbo.ELBELORPpsRessourcenkopf.Variante)")
            sql.Append(" ORDER BY dbo.ELBELORPpsRessourcenkopf.Artikelnummer, dbo.ELBELORPpsRessourcenkopf.AuspraegungID")
            Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString)
            With cmd
                .AppendInParameter("Mandant", GetType(Short), man.Id)
                .AppendInParameter("Arbeitsplatznummer", GetType(String), arbeitsplatz)
                Return cmd
            End With
        End Function
#End Region

        ''' <summary>
        ''' Reads the stored minimum stock, expected receipt and memo for one interval. A NULL
        ''' ZugangLtFeinplan comes back as -1, so the reader always sees a number for that column.
        ''' </summary>
        Public Shared Function KalenderwochenDetailsSelect(man As Mandant, intervall As GrobplanIntervall) As IGenericCommand
            Dim sql As New StringBuilder
            sql.Append("SELECT Mindestbestand")
            sql.Append(", ISNULL(ZugangLtFeinplan, -1) AS ZugangLtFeinplan")
            sql.Append(", Memo")
            sql.Append(" FROM dbo.abaPpsGrobplanKalenderwochen WITH (ReadUnCommitted)")
            sql.Append(" WHERE Mandant = @Mandant")
            sql.Append("  AND Intervall = CONVERT(datetime, @Intervall)")
            Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString)
            With cmd
                .AppendInParameter("Mandant", GetType(Short), man.Id)
                .AppendOaDateTimeInParameter("Intervall", intervall.Intervall)
                Return cmd
            End With
        End Function

        ''' <summary>
        ''' Returns every work-centre row stored for the interval. SELECT * means the column set
        ''' follows the table definition.
        ''' </summary>
        Public Shared Function KalenderwochenDetailsApSelect(man As Mandant, intervall As Date) As IGenericCommand
            Dim sql As New StringBuilder
            sql.Append("SELECT * FROM dbo.abaPpsGrobplanKalenderwochenGrundprodAP WITH (ReadUnCommitted)")
            sql.Append(" WHERE Mandant = @Mandant")
            sql.Append("  AND Intervall = CONVERT(datetime, @Intervall)")
            Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString)
            With cmd
                .AppendInParameter("Mandant", GetType(Short), man.Id)
                .AppendOaDateTimeInParameter("Intervall", intervall)
                Return cmd
            End With
        End Function

        ''' <summary>
        ''' Sums stock over the storage-place rows of every article whose group is in a
        ''' comma-separated list read from a client property. ValueListToSqlValueList turns that
        ''' setting into SQL list text, which is written into the statement and not bound as a
        ''' parameter, so the statement text changes when the setting changes. When no stock row
        ''' matches, SUM yields NULL, not 0.
        ''' </summary>
        Public Shared Function GrundproduktionLagerBestandSelect(man As Mandant) As IGenericCommand
            Dim sql As New StringBuilder
            Dim artGrp As String = ConversionHelper.ToString(man.PropertyManager.GetValue(250207834))
            artGrp = RENROZOBasicSql.ValueListToSqlValueList(artGrp, ","c)
            sql.Append("SELECT SUM(Bestand) AS Bestand")
            sql.Append(" FROM dbo.ELBELORLagerplatzbestaende WITH (ReadUnCommitted)")
            sql.Append("  INNER JOIN dbo.ELBELORArtikel WITH (ReadUnCommitted)")
            sql.Append("   ON dbo.ELBELORArtikel.Mandant = dbo.ELBELORLagerplatzbestaende.Mandant")
            sql.Append("   AND dbo.ELBELORArtikel.Artikelnummer = dbo.ELBELORLagerplatzbestaende.Artikelnummer")
            sql.Append(" WHERE dbo.ELBELORLagerplatzbestaende.Mandant = @Mandant")
            sql.AppendFormat("  AND dbo.ELBELORArtikel.Artikelgruppe IN ({0})", artGrp)

            Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString)
            With cmd
                .AppendInParameter("Mandant", GetType(Short), man.Id)
                Return cmd
            End With
        End Function

        ''' <summary>
        ''' Sums the open quantity, Sollmenge minus Istmenge, of the production orders that fall in
        ''' the interval. For example, an order with Sollmenge 1000 and Istmenge 400 adds 600. The
        ''' work-centre list and the article-group list both come from client properties and are
        ''' written into the text as SQL lists.
        ''' </summary>
        Public Shared Function GrundproduktionZugangLtFeinplanSelect(man As Mandant, intervall As GrobplanIntervall) As IGenericCommand
            Dim sql As New StringBuilder
            Dim arbeitsplaetze As String = ConversionHelper.ToString(man.PropertyManager.GetValue(250207833))
            arbeitsplaetze = RENROZOBasicSql.ValueListToSqlValueList(arbeitsplaetze, ","c)
            Dim artGrp As String = ConversionHelper.ToString(man.PropertyManager.GetValue(250207832))
            artGrp = RENROZOBasicSql.ValueListToSqlValueList(artGrp, ","c)
            sql.Append("SELECT SUM(dbo.ELBELORPpsFaBelege.Sollmenge - dbo.ELBELORPpsFaBelege.Istmenge) AS Menge")
            sql.Append(" FROM dbo.ELBELORPpsFaBelege WITH (ReadUnCommitted)")
            sql.Append(" INNER JOIN dbo.ELBELORArtikel WITH (ReadUnCommitted)")
            sql.Append("  ON dbo.ELBELORArtikel.Mandant = dbo.ELBELORPpsFaBelege.Mandant")
            sql.Append("  AND dbo.ELBELORArtikel.Artikelnummer = dbo.ELBELORPpsFaBelege.Artikelnummer")
            sql.Append(" WHERE dbo.ELBELORPpsFaBelege.Mandant = @Mandant")
            sql.AppendFormat("  AND dbo.ELBELORArtikel.Artikelgruppe IN ({0})", artGrp)

            ' Working-day intervals match on the order's planned end date with its time removed.
            ' Week intervals match on the week number that dbo.abaGetPpsKalenderwoche derives from
            ' the same end date.
            If intervall.IntervallDauer = GrobplanEnum.GrobplanIntervallDauer.Arbeitstage Then
                sql.Append(" AND CONVERT(datetime, CAST(dbo.ELBELORPpsFaBelege.Sollendtermin AS date)) = CONVERT(datetime, @Intervall)")
            Else
                sql.Append(" AND dbo.abaGetPpsKalenderwoche(dbo.ELBELORPpsFaBelege.Sollendtermin) = @Kalenderwoche")
            End If

            ' An order counts only when it has an 'AG' position with RessourceTypAg = 1 at one of
            ' the configured work centres. Orders without such a position add nothing to the sum.
            sql.Append(" AND EXISTS (SELECT 1 FROM dbo.ELBELORPpsFaBelegePositionen")
            sql.Append("             WHERE dbo.ELBELORPpsFaBelegePositionen.Mandant = dbo.ELBELORPpsFaBelege.Mandant")
            sql.Append(" 			  AND dbo.ELBELORPpsFaBelegePositionen.BelID = dbo.ELBELORPpsFaBelege.BelID")
            sql.Append(" 			  AND dbo.ELBELORPpsFaBelegePositionen.RessourceTyp = 'AG'")
            sql.Append(" 			  AND dbo.ELBELORPpsFaBelegePositionen.RessourceTypAg = 1")
            sql.AppendFormat(" 		  AND dbo.ELBELORPpsFaBelegePositionen.RessourceNummerAg IN ({0}))", arbeitsplaetze)

            Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)
            With cmd
                .AppendInParameter("Mandant", GetType(Short), man.Id)
                ' Both interval parameters are bound whatever the duration. The text built above
                ' refers to only the one its branch chose.
                .AppendInParameter("Kalenderwoche", GetType(Integer), intervall.Kalenderwoche)
                .AppendOaDateTimeInParameter("Intervall", intervall.Intervall)
                Return cmd
            End With
        End Function

        ''' <summary>
        ''' Loads the current user's display configuration rows. They are sorted descending by
        ''' packaging line and then work centre.
        ''' </summary>
        Public Shared Function GrobplanKonfigurationAnzeigeSelect(man As Mandant, userName As String) As IGenericCommand
            Dim sql As New StringBuilder
            sql.Append("SELECT * FROM dbo.abaPpsGrobplanKonfigurationAnzeige WITH (ReadUnCommitted)")
            sql.Append(" WHERE dbo.abaPpsGrobplanKonfigurationAnzeige.Mandant = @Mandant")
            sql.Append("  AND dbo.abaPpsGrobplanKonfigurationAnzeige.UserName = @UserName")
            sql.Append(" ORDER BY Verpackungslinie DESC, Arbeitsplatznummer DESC")
            Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)
            With cmd
                .AppendInParameter("Mandant", GetType(Short), man.Id)
                .AppendInParameter("UserName", GetType(String), userName)
                Return cmd
            End With
        End Function

        ''' <summary>
        ''' Loads every production order whose planned start falls in one of the given intervals,
        ''' one row per order, with its work centre's capacity and packaging line. The inner query
        ''' v1 computes the interval date and week number as aliases. The interval filter therefore
        ''' sits in the outer query, where those aliases can be referenced.
        ''' </summary>
        Public Shared Function GrobplanFaSelect(man As Mandant, kalenderwochen As GrobplanIntervallCollection) As IGenericCommand
            Dim sql As New StringBuilder
            ' The collection as a whole decides whether the filter at the end compares dates or
            ' week numbers.
            Dim intervallDauer As GrobplanEnum.GrobplanIntervallDauer = kalenderwochen.GetIntervallDauer

            sql.Append("SELECT v1.BelID")
            sql.Append(", v1.Arbeitsplatznummer")
            sql.AppendFormat(", ppsAp.{0} AS Kapazitaet", "USER_Kapazitaet")
            sql.AppendFormat(", ppsAp.{0} AS Verpackungslinie", "USER_Verpackungslinie")

            ' AnzeigeHelper builds two column expressions from the current user's display
            ' settings, one for the Grobplan mode and one for the Grundproduktion mode. Both
            ' queries in this class that feed the plan add them in the same place.
            Dim anzeige = New AnzeigeHelper(man, man.Benutzer.Name)
            sql.AppendFormat(", {0}", anzeige.GetCase(GrobplanEnum.abaAnzeigeModus.Grobplan))
            sql.AppendFormat(", {0}", anzeige.GetCase(GrobplanEnum.abaAnzeigeModus.Grundproduktion))

            sql.Append(", v1.Mandant")
            sql.Append(", v1.Artikelnummer")
            sql.Append(", v1.AuspraegungID")
            sql.Append(", v1.StuecklistenTyp")
            ' A constant 0 gives order rows a StuecklistenMenge column.
            ' GrobplanArtikelElementePslSelect returns the same column names and fills this one
            ' with the component quantity.
            sql.Append(", 0 AS StuecklistenMenge")
            sql.Append(", v1.Lagermengeneinheit")
            sql.Append(", v1.DezimalstellenLager")
            sql.Append(", v1.Minimalelosgroesse")
            sql.Append(", v1.MaximaleLosgroesse")
            sql.Append(", v1.Fertigungmenge")
            sql.Append(", v1.Istmenge")
            sql.Append(", v1.Sollstarttermin")
            sql.AppendFormat(", v1.{0}", "USER_Reihenfolge")
            sql.Append(", v1.MengeProPalette")
            sql.AppendFormat(", v1.{0}", "USER_GewichtVkNetto")
            sql.AppendFormat(", v1.{0}", "USER_GewichtVkBrutto")
            sql.Append(", v1.GrobplanIntervallDatum")
            sql.Append(", v1.GrobplanIntervallKalenderwoche")
            sql.Append(", v1.IstEingelastet")
            sql.Append(", v1.IstBegonnen")
            sql.Append(", v1.IstBeendet")
            sql.Append(", v1.FarbeID")
            sql.Append(" FROM (")
            sql.Append(" SELECT dbo.ELBELORPpsFaBelege.Mandant")
            sql.Append(", dbo.ELBELORPpsFaBelege.BelID")
            sql.Append(", dbo.ELBELORPpsFaBelege.Artikelnummer")
            sql.Append(", dbo.ELBELORPpsFaBelege.AuspraegungID")
            sql.Append(", dbo.ELBELORArtikel.StuecklistenTyp")
            sql.Append(", dbo.ELBELORArtikel.Lagermengeneinheit")
            sql.Append(", dbo.ELBELORArtikel.DezimalstellenLager")
            sql.Append(", dbo.ELBELORArtikel.Minimalelosgroesse")
            sql.Append(", dbo.ELBELORArtikel.MaximaleLosgroesse")
            sql.Append(", dbo.ELBELORPpsFaBelege.Fertigungmenge")
            sql.Append(", dbo.ELBELORPpsFaBelege.Istmenge")
            sql.Append(", dbo.ELBELORPpsFaBelege.Sollstarttermin")
            sql.AppendFormat(", dbo.ELBELORPpsFaBelege.{0}", "USER_Reihenfolge")
            sql.AppendFormat(", dbo.ELBELORArtikel.{0} AS MengeProPalette", "USER_VPVKUmrechnung")
            sql.AppendFormat(", dbo.ELBELORArtikelVarianten.{0}", "USER_GewichtVkNetto")
            sql.AppendFormat(", dbo.ELBELORArtikelVarianten.{0}", "USER_GewichtVkBrutto")
            ' Removing the time part maps every start time on a given day to midnight of that day.
            ' For example, starts at 06:00 and at 14:30 give the same GrobplanIntervallDatum and
            ' so land in the same working-day interval.
            sql.Append(", CONVERT(datetime, CAST(dbo.ELBELORPpsFaBelege.Sollstarttermin AS date)) AS GrobplanIntervallDatum")
            sql.Append(", dbo.abaGetPpsKalenderwoche(dbo.ELBELORPpsFaBelege.Sollstarttermin) AS GrobplanIntervallKalenderwoche")
            sql.Append(", dbo.ELBELORPpsFaBelege.IstEingelastet")
            sql.Append(", dbo.ELBELORPpsFaBelege.IstBegonnen")
            sql.Append(", dbo.ELBELORPpsFaBelege.IstBeendet")
            ' Status colour precedence: finished wins over started, and started wins over not
            ' scheduled. The flags use -1 for true, and NULL counts as 0. An order that is
            ' scheduled but neither started nor finished gets colour 0. Each colour is read from
            ' the client's ELBELORMandanten property row whose id is bound at the end of this method,
            ' and a missing row yields NULL.
            sql.Append(", CASE ISNULL(dbo.ELBELORPpsFaBelege.IstBeendet, 0)")
            sql.Append("	WHEN -1 THEN (SELECT CONVERT(int, Wert) FROM dbo.ELBELORMandanten WHERE Mandant = @Mandant AND Eigenschaft = @EigenschaftFaBeendet)")
            sql.Append("	ELSE")
            sql.Append("       CASE ISNULL(dbo.ELBELORPpsFaBelege.IstBegonnen, 0)")
            sql.Append("	      WHEN -1 THEN (SELECT CONVERT(int, Wert) FROM dbo.ELBELORMandanten WHERE Mandant = @Mandant AND Eigenschaft = @EigenschaftFaBegonnen)")
            sql.Append("	      ELSE")
            sql.Append("		    CASE ISNULL(dbo.ELBELORPpsFaBelege.IstEingelastet, 0)")
            sql.Append("		      WHEN 0 THEN (SELECT CONVERT(int, Wert) FROM dbo.ELBELORMandanten WHERE Mandant = @Mandant AND Eigenschaft = @EigenschaftFaEingelastet)")
            sql.Append("		      ELSE 0 END")
            sql.Append("	    END")
            sql.Append("	END AS FarbeID")
            ' The order's work centre is the highest AG work centre number among its positions
            ' whose work centre has USER_IstAnzeigeGrobplanZulaessig = -1. The subquery is already
            ' limited to one order, so GROUP BY Mandant yields at most one row. With no qualifying
            ' position the value is NULL, and the inner join with ELBELORPpsArbeitsplaetze below drops
            ' the order from the plan.
            sql.Append(", (SELECT TOP 1 MAX(dbo.ELBELORPpsFaBelegePositionen.RessourceNummerAg) FROM dbo.ELBELORPpsFaBelegePositionen WITH (ReadUnCommitted)")
            sql.Append("    INNER JOIN dbo.ELBELORPpsArbeitsplaetze WITH (ReadUnCommitted)")
            sql.Append("     ON dbo.ELBELORPpsFaBelegePositionen.Mandant = dbo.ELBELORPpsArbeitsplaetze.Mandant")
            sql.Append("     AND dbo.ELBELORPpsFaBelegePositionen.RessourceNummerAg = dbo.ELBELORPpsArbeitsplaetze.Arbeitsplatznummer")
            sql.Append("   WHERE dbo.ELBELORPpsFaBelegePositionen.Mandant = dbo.ELBELORPpsFaBelege.Mandant")
            sql.Append("	 AND dbo.ELBELORPpsFaBelegePositionen.BelID = dbo.ELBELORPpsFaBelege.BelID")
            sql.Append("	 AND dbo.ELBELORPpsFaBelegePositionen.RessourceTyp = 'AG'")
            sql.AppendFormat("	 AND ISNULL(dbo.ELBELORPpsArbeitsplaetze.{0}, 0) = -1", "USER_IstAnzeigeGrobplanZulaessig")
            sql.Append("   GROUP BY dbo.ELBELORPpsFaBelegePositionen.Mandant")
            sql.Append("  ) AS Arbeitsplatznummer")
            sql.Append(" FROM dbo.ELBELORPpsFaBelege WITH (ReadUnCommitted)")
            sql.Append("  INNER JOIN dbo.ELBELORArtikel WITH (ReadUnCommitted)")
            sql.Append("   ON dbo.ELBELORArtikel.Mandant = dbo.ELBELORPpsFaBelege.Mandant AND dbo.ELBELORArtikel.Artikelnummer = dbo.ELBELORPpsFaBelege.Artikelnummer")
            sql.Append("  INNER JOIN dbo.ELBELORArtikelVarianten WITH (ReadUnCommitted)")
            sql.Append("   ON dbo.ELBELORArtikelVarianten.Mandant = dbo.ELBELORPpsFaBelege.Mandant")
            sql.Append("   AND dbo.ELBELORArtikelVarianten.Artikelnummer = dbo.ELBELORPpsFaBelege.Artikelnummer")
            sql.Append("   AND dbo.ELBELORArtikelVarianten.AuspraegungID = dbo.ELBELORPpsFaBelege.AuspraegungID")
            sql.Append("  LEFT JOIN")
            sql.Append("  (")
            sql.Append("  	SELECT dbo.ELBELORPpsFaBelegePositionen.Mandant, dbo.ELBELORPpsFaBelegePositionen.BelID, MAX(dbo.ELBELORPpsFaBelegePositionen.RessourceNummerAg) Arbeitsplatz")
            sql.Append("  	FROM dbo.ELBELORPpsFaBelegePositionen WITH (ReadUnCommitted)")
            sql.Append("  	WHERE dbo.ELBELORPpsFaBelegePositionen.RessourceTyp = 'AG'")
            sql.Append("  	GROUP BY dbo.ELBELORPpsFaBelegePositionen.Mandant, dbo.ELBELORPpsFaBelegePositionen.BelID")
            sql.Append("  ) vAp")
            sql.Append("  	ON vAp.Mandant = dbo.ELBELORPpsFaBelege.Mandant AND vAp.BelID = dbo.ELBELORPpsFaBelege.BelID")
            sql.Append(" WHERE dbo.ELBELORPpsFaBelege.Mandant = @Mandant")
            ' > Verbrauchte FAs ausblenden
            If Not ConversionHelper.ToBoolean(man.PropertyManager.GetValue(250207831)) Then
                sql.Append("  AND dbo.ELBELORPpsFaBelege.IstBeendet = 0")
            End If
            sql.Append(") v1")
            sql.Append("  INNER JOIN dbo.ELBELORPpsArbeitsplaetze ppsAp  WITH (ReadUnCommitted)")
            sql.Append("  	ON ppsAp.Mandant = v1.Mandant AND ppsAp.Arbeitsplatznummer = v1.Arbeitsplatznummer")

            ' The IN list holds one value per interval in the collection, so an empty collection
            ' produces an empty IN list.
            If intervallDauer = GrobplanEnum.GrobplanIntervallDauer.Arbeitstage Then
                Dim inClause = GrobplanIntervalleToSqlInClause(man, kalenderwochen, GrobplanEnum.GrobplanIntervallDauer.Arbeitstage, True)
                sql.AppendFormat(" WHERE GrobplanIntervallDatum IN ({0})", inClause)
            Else
                Dim inClause = GrobplanIntervalleToSqlInClause(man, kalenderwochen, GrobplanEnum.GrobplanIntervallDauer.Kalenderwochen, True)
                sql.AppendFormat(" WHERE GrobplanIntervallKalenderwoche IN ({0})", inClause)
            End If
            ' Sorting by packaging line, then work centre, then start time groups the rows per
            ' line and work centre. BelID breaks ties between orders that start at the same time,
            ' which keeps the order stable.
            sql.AppendFormat(" ORDER BY ppsAp.{0}", "USER_Verpackungslinie")
            sql.Append(" , v1.Arbeitsplatznummer, v1.Sollstarttermin, v1.BelID")

            Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)
            With cmd
                .AppendInParameter("Mandant", GetType(Short), man.Id)
                ' The three bound ids select which ELBELORMandanten property row supplies each
                ' status colour in the CASE above. They are taken from GrobplanEnum.ManProp values
                ' converted to Int32.
                .AppendInParameter("EigenschaftFaBegonnen", GetType(Integer), ConversionHelper.ToInt32(GrobplanEnum.ManProp.GrobproduktionsPlanFaBegonnenFarbe))
                .AppendInParameter("EigenschaftFaEingelastet", GetType(Integer), ConversionHelper.ToInt32(GrobplanEnum.ManProp.GrobproduktionsPlanFaNichtEingelastetFarbe))
                .AppendInParameter("EigenschaftFaBeendet", GetType(Integer), ConversionHelper.ToInt32(GrobplanEnum.ManProp.GrobproduktionsPlanFaBeendetFarbe))
                Return cmd
            End With
        End Function

        ''' <summary>
        ''' Holt die FertigungsAufträge einer Stückliste in einem Grobplan
        ''' </summary>
        Public Shared Function GrobplanArtikelElementePslSelect(man As Mandant, grobplanApArtikelIntervallFa As GrobplanApArtikelIntervallFa) As IGenericCommand
            ' Expands one production order into one row per component of the order article's bill
            ' of materials. The article is taken from grobplanApArtikelIntervallFa.Parent.Parent.
            ' BelID, dates, sequence, status flags and colour are bound from the order, so every
            ' component row carries the order's scheduling data. Only the article data and the
            ' work centre are read per component.
            Dim sql As New StringBuilder
            sql.Append("SELECT @BelID AS BelID")
            sql.Append(", v1.Arbeitsplatznummer")
            sql.AppendFormat(", ppsAp.{0} AS Kapazitaet", "USER_Kapazitaet")
            sql.AppendFormat(", ppsAp.{0} AS Verpackungslinie", "USER_Verpackungslinie")

            Dim anzeige = New AnzeigeHelper(man, man.Benutzer.Name)
            sql.AppendFormat(", {0}", anzeige.GetCase(GrobplanEnum.abaAnzeigeModus.Grobplan))
            sql.AppendFormat(", {0}", anzeige.GetCase(GrobplanEnum.abaAnzeigeModus.Grundproduktion))

            sql.Append(", v1.Mandant")
            sql.Append(", v1.Artikelnummer")
            sql.Append(", v1.AuspraegungID")
            sql.Append(", v1.StuecklistenTyp")
            sql.Append(", v1.Lagermengeneinheit")
            sql.Append(", v1.DezimalstellenLager")
            sql.Append(", v1.Minimalelosgroesse")
            sql.Append(", v1.MaximaleLosgroesse")
            sql.Append(", v1.Menge AS StuecklistenMenge")
            ' Order quantities are scaled by the component quantity per unit. For example, Menge 2
            ' with a production quantity of 500 and an actual quantity of 120 gives Fertigungmenge
            ' 1000 and Istmenge 240.
            sql.Append(", v1.Menge * @Fertigungsmenge AS Fertigungmenge")
            sql.Append(", v1.Menge * @Istmenge AS Istmenge")
            sql.AppendFormat(", @{0} AS {0}", "USER_Reihenfolge")
            sql.Append(", @Sollstarttermin AS Sollstarttermin")
            sql.Append(", CONVERT(datetime, @GrobplanIntervallDatum) AS GrobplanIntervallDatum")
            sql.Append(", @GrobplanIntervallKalenderwoche AS GrobplanIntervallKalenderwoche")
            sql.Append(", v1.MengeProPalette")
            sql.AppendFormat(", v1.{0}", "USER_GewichtVkNetto")
            sql.AppendFormat(", v1.{0}", "USER_GewichtVkBrutto")

            sql.Append(", @IstEingelastet AS IstEingelastet")
            sql.Append(", @IstBegonnen AS IstBegonnen")
            sql.Append(", @IstBeendet AS IstBeendet")
            sql.Append(", @FarbeID AS FarbeID")
            sql.Append(" FROM (")
            sql.Append(" SELECT dbo.ELBELORArtikelStueckliste.Element AS Artikelnummer")
            sql.Append(", dbo.ELBELORArtikelStueckliste.AuspraegungID AS AuspraegungID")
            sql.Append(", dbo.ELBELORArtikel.Mandant")
            sql.Append(", dbo.ELBELORArtikel.StuecklistenTyp")
            sql.Append(", dbo.ELBELORArtikelStueckliste.Menge")
            sql.Append(", dbo.ELBELORArtikel.Lagermengeneinheit")
            sql.Append(", dbo.ELBELORArtikel.DezimalstellenLager")
            sql.Append(", dbo.ELBELORArtikel.Minimalelosgroesse")
            sql.Append(", dbo.ELBELORArtikel.MaximaleLosgroesse")
            sql.AppendFormat(", dbo.ELBELORArtikel.{0} AS MengeProPalette", "USER_VPVKUmrechnung")
            sql.AppendFormat(", dbo.ELBELORArtikelVarianten.{0} AS {0}", "USER_GewichtVkNetto")
            sql.AppendFormat(", dbo.ELBELORArtikelVarianten.{0} AS {0}", "USER_GewichtVkBrutto")
            ' The component's work centre is the highest 'AG' resource number in the component's
            ' own resource positions, matched on article and AuspraegungIDKopf, among work centres
            ' whose USER_IstAnzeigeGrobplanZulaessig is -1. When no position qualifies, the value
            ' is NULL and the inner join with ppsAp below drops the component.
            sql.Append(", (SELECT TOP 1 MAX(dbo.ELBELORPpsRessourcenPositionen.RessourceNummerAg)")
            sql.Append("   FROM dbo.ELBELORPpsRessourcenPositionen WITH (ReadUnCommitted)")
            sql.Append("    INNER JOIN dbo.ELBELORPpsArbeitsplaetze WITH (ReadUnCommitted)")
            sql.Append("     ON dbo.ELBELORPpsRessourcenPositionen.Mandant = dbo.ELBELORPpsArbeitsplaetze.Mandant")
            sql.Append("     AND dbo.ELBELORPpsRessourcenPositionen.RessourceNummerAg = dbo.ELBELORPpsArbeitsplaetze.Arbeitsplatznummer")
            sql.Append("   WHERE dbo.ELBELORPpsRessourcenPositionen.Mandant = dbo.ELBELORArtikelStueckliste.Mandant")
            sql.Append("    AND dbo.ELBELORPpsRessourcenPositionen.Artikelnummer = dbo.ELBELORArtikelStueckliste.Element")
            sql.Append("    AND dbo.ELBELORPpsRessourcenPositionen.AuspraegungIDKopf = dbo.ELBELORArtikelStueckliste.AuspraegungID")
            sql.Append("    AND dbo.ELBELORPpsRessourcenPositionen.RessourceTyp = 'AG'")
            sql.AppendFormat("    AND ISNULL(dbo.ELBELORPpsArbeitsplaetze.{0}, 0) = -1", "USER_IstAnzeigeGrobplanZulaessig")
            sql.Append("   GROUP BY dbo.ELBELORPpsRessourcenPositionen.Mandant")
            sql.Append(" ) AS Arbeitsplatznummer")
            sql.Append(" FROM dbo.ELBELORArtikelStueckliste WITH (ReadUnCommitted)")
            sql.Append("  INNER JOIN dbo.ELBELORArtikel WITH (ReadUnCommitted)")
            sql.Append("   ON dbo.ELBELORArtikel.Mandant = dbo.ELBELORArtikelStueckliste.Mandant")
            sql.Append("   AND dbo.ELBELORArtikel.Artikelnummer = dbo.ELBELORArtikelStueckliste.Element")
            ' The inner join on ELBELORArtikelVarianten also drops any component that has no
            ' variant row for its characteristic.
            sql.Append("  INNER JOIN dbo.ELBELORArtikelVarianten WITH (ReadUnCommitted)")
            sql.Append("   ON dbo.ELBELORArtikelVarianten.Mandant = dbo.ELBELORArtikelStueckliste.Mandant")
            sql.Append("   AND dbo.ELBELORArtikelVarianten.Artikelnummer = dbo.ELBELORArtikelStueckliste.Element")
            sql.Append("   AND dbo.ELBELORArtikelVarianten.AuspraegungID = dbo.ELBELORArtikelStueckliste.AuspraegungID")
            sql.Append("  LEFT JOIN")
            sql.Append("  (")
            sql.Append("  SELECT dbo.ELBELORPpsRessourcenPositionen.Mandant")
            sql.Append("  , dbo.ELBELORPpsRessourcenPositionen.Artikelnummer")
            sql.Append("  , dbo.ELBELORPpsRessourcenPositionen.AuspraegungIDKopf AS AuspraegungID")
            sql.Append("  , MAX(dbo.ELBELORPpsRessourcenPositionen.RessourceNummerAg) Arbeitsplatz")
            sql.Append("  FROM dbo.ELBELORPpsRessourcenPositionen WITH (ReadUnCommitted)")
            sql.Append("  WHERE dbo.ELBELORPpsRessourcenPositionen.RessourceTyp = 'AG'")
            sql.Append("  GROUP BY dbo.ELBELORPpsRessourcenPositionen.Mandant, dbo.ELBELORPpsRessourcenPositionen.Artikelnummer, dbo.ELBELORPpsRessourcenPositionen.AuspraegungIDKopf")
            sql.Append("  ) vAp")
            sql.Append("  ON vAp.Mandant = dbo.ELBELORArtikelStueckliste.Mandant")
            sql.Append("  AND vAp.Artikelnummer = dbo.ELBELORArtikelStueckliste.Element")
            sql.Append("  AND vAp.AuspraegungID = dbo.ELBELORArtikelStueckliste.AuspraegungID")
            sql.Append(" WHERE dbo.ELBELORArtikelStueckliste.Mandant = @Mandant")
            ' @Artikelnummer is the parent article, so this selects the bill of materials whose
            ' Stueckliste column names that article.
            sql.Append("  AND dbo.ELBELORArtikelStueckliste.Stueckliste = @Artikelnummer")
            sql.Append(") v1")
            sql.Append(" INNER JOIN dbo.ELBELORPpsArbeitsplaetze ppsAp  WITH (ReadUnCommitted)")
            sql.Append("  ON ppsAp.Mandant = v1.Mandant")
            sql.Append("  AND ppsAp.Arbeitsplatznummer = v1.Arbeitsplatznummer")
            sql.AppendFormat(" ORDER BY ppsAp.{0}", "USER_Verpackungslinie")
            sql.Append(" , v1.Arbeitsplatznummer, v1.Artikelnummer, v1.AuspraegungID")

            ' Every parameter name used in the text above must be bound here. The text only refers
            ' to them, so a missing binding shows up only when the command runs.
            Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)
            With cmd
                .AppendInParameter("Mandant", GetType(Short), man.Id)
                .AppendInParameter("Artikelnummer", GetType(String), grobplanApArtikelIntervallFa.Parent.Parent.Artikelnummer)
                .AppendInParameter("BelID", GetType(Integer), grobplanApArtikelIntervallFa.FaBelId)
                .AppendInParameter("Fertigungsmenge", GetType(Decimal), grobplanApArtikelIntervallFa.FertigungsmengeFaMengeneinheit)
                .AppendInParameter("Istmenge", GetType(Decimal), grobplanApArtikelIntervallFa.IstMenge)
                .AppendInParameter("Sollstarttermin", GetType(Date), grobplanApArtikelIntervallFa.Sollstarttermin)
                .AppendInParameter("USER_Reihenfolge", GetType(Integer), grobplanApArtikelIntervallFa.Reihenfolge)
                .AppendOaDateTimeInParameter("GrobplanIntervallDatum", grobplanApArtikelIntervallFa.Parent.Intervall.Intervall)
                .AppendInParameter("GrobplanIntervallKalenderwoche", GetType(Integer), grobplanApArtikelIntervallFa.Parent.Intervall.Kalenderwoche)
                .AppendInParameter("IstEingelastet", GetType(Short), ConversionHelper.ToInt16(grobplanApArtikelIntervallFa.IstEingelastet))
                .AppendInParameter("IstBegonnen", GetType(Short), ConversionHelper.ToInt16(grobplanApArtikelIntervallFa.IstBegonnen))
                .AppendInParameter("IstBeendet", GetType(Short), ConversionHelper.ToInt16(grobplanApArtikelIntervallFa.IstBeendet))
                .AppendInParameter("FarbeID", GetType(Integer), grobplanApArtikelIntervallFa.FarbeID)
                Return cmd
            End With
        End Function

        ''' <summary>
        ''' Returns one row per shift-model interval per plan day that the work centre's shift plan
        ''' covers, with that interval's length in hours. Intervallbeginn and Intervallende are
        ''' 'HH:MM' strings placed on a fixed reference day and parsed with style 104 (dd.mm.yyyy).
        ''' </summary>
        Public Shared Function GesamtkapazitaetSelect(man As Mandant, arbeitsplatz As String, intervall As Date, intervallDauer As GrobplanEnum.GrobplanIntervallDauer) As IGenericCommand
            Dim sql As New StringBuilder
            sql.Append("SELECT dbo.ELBELORPpsSchichtmodelleIntervalle.Schichtmodellnummer AS Schichtmodell")
            ' '24:00' is replaced by midnight of the following day so that a shift ending at
            ' midnight gets a positive length. For example, 22:00 to 24:00 gives 120 minutes, so 2
            ' hours, and 06:00 to 14:00 gives 480 minutes, so 8 hours. The money conversion keeps
            ' fractions, so 90 minutes gives 1.5.
            sql.Append(", CONVERT(money, DATEDIFF(MINUTE, CONVERT(Datetime, '01.01.2012 ' + Intervallbeginn + ':00', 104), CONVERT(Datetime, CASE Intervallende WHEN '24:00' THEN '02.01.2012 00:00' ELSE '01.01.2012 ' + Intervallende + ':00' END, 104))) / 60 AS Stunden")
            sql.Append(", dbo.ELBELORPpsSchichtplan.PlanTag")
            sql.Append(" FROM dbo.ELBELORPpsSchichtplan")
            sql.Append("  INNER JOIN dbo.ELBELORPpsSchichtmodelleIntervalle WITH (ReadUnCommitted)")
            sql.Append("   ON dbo.ELBELORPpsSchichtplan.Mandant = dbo.ELBELORPpsSchichtmodelleIntervalle.Mandant")
            sql.Append("   AND dbo.ELBELORPpsSchichtplan.Schichtmodell = dbo.ELBELORPpsSchichtmodelleIntervalle.Schichtmodellnummer")
            sql.Append(" WHERE dbo.ELBELORPpsSchichtplan.Mandant= @Mandant")
            ' The work centre leads to its shift plan through Schichtplannummer. A work centre
            ' that does not exist yields no rows.
            sql.Append("  AND dbo.ELBELORPpsSchichtplan.PlanId IN (SELECT dbo.ELBELORPpsArbeitsplaetze.Schichtplannummer FROM dbo.ELBELORPpsArbeitsplaetze")
            sql.Append(" 								  WHERE dbo.ELBELORPpsArbeitsplaetze.Mandant = @Mandant AND dbo.ELBELORPpsArbeitsplaetze.Arbeitsplatznummer = @Arbeitsplatznummer)")
            ' Working-day intervals compare the plan day with its time removed. Week intervals
            ' compare PlanTag directly against the week bounds bound below.
            If intervallDauer = GrobplanEnum.GrobplanIntervallDauer.Arbeitstage Then
                sql.Append(" AND CONVERT(datetime, CAST(dbo.ELBELORPpsSchichtplan.PlanTag AS date)) >= CONVERT(datetime, @KalenderDatumStart)")
                sql.Append(" AND CONVERT(datetime, CAST(dbo.ELBELORPpsSchichtplan.PlanTag AS date)) <= CONVERT(datetime, @KalenderDatumEnde)")
            Else
                sql.Append("  AND dbo.ELBELORPpsSchichtplan.PlanTag >= CONVERT(datetime, @KalenderDatumStart)")
                sql.Append("  AND dbo.ELBELORPpsSchichtplan.PlanTag <= CONVERT(datetime, @KalenderDatumEnde)")
            End If

            Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)
            With cmd
                .AppendInParameter("Mandant", GetType(Short), man.Id)
                .AppendInParameter("Arbeitsplatznummer", GetType(String), arbeitsplatz)

                ' For a working day, start and end are the same date, so only that day matches.
                ' For a week, CalendarWeekDIN1355 gives the first and last day of the week that
                ' contains the interval date.
                If intervallDauer = GrobplanEnum.GrobplanIntervallDauer.Arbeitstage Then
                    .AppendOaDateTimeInParameter("KalenderDatumStart", intervall)
                    .AppendOaDateTimeInParameter("KalenderDatumEnde", intervall)
                Else
                    Dim kw As CalendarWeekDIN1355 = CalendarWeekDIN1355.FromDate(intervall)
                    .AppendOaDateTimeInParameter("KalenderDatumStart", kw.FirstDayDate)
                    .AppendOaDateTimeInParameter("KalenderDatumEnde", kw.LastDayDate)
                End If

                Return cmd
            End With
        End Function

        Public Shared Function DeleteKalenderwocheApCommand(man As Mandant, grobplanIntervallGrundproduktion As GrobplanIntervallGrundproduktion) As IGenericCommand
            Dim sql As New StringBuilder
            Dim whereClause As String = "Mandant = @Mandant AND Intervall = CONVERT(datetime, @Intervall)"

            sql.AppendFormat("IF EXISTS (SELECT 1 FROM dbo.abaPpsGrobplanKalenderwochenGrundprodAP WHERE {0})", whereClause)
            sql.Append(" BEGIN ")
            sql.AppendFormat(" DELETE FROM dbo.abaPpsGrobplanKalenderwochenGrundprodAP WHERE {0}", whereClause)
            sql.Append(" END ")
            Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)
            KalenderwochenFillCommand(man, grobplanIntervallGrundproduktion, cmd)
            Return cmd
        End Function

        ''' <summary>
        ''' Inserts the interval row when missing and otherwise updates it. This overload uses the
        ''' short column set, so an update changes only Kalenderwoche and Memo and leaves
        ''' Mindestbestand and ZugangLtFeinplan as stored.
        ''' </summary>
        Public Shared Function SaveKalenderwocheCommand(man As Mandant, grobplanApArtikelIntervall As GrobplanApArtikelIntervall) As IGenericCommand
            Dim sql As New StringBuilder
            Dim whereClause As String = "Mandant = @Mandant AND Intervall = CONVERT(datetime, @Intervall)"

            sql.AppendFormat("IF NOT EXISTS (SELECT 1 FROM dbo.abaPpsGrobplanKalenderwochen WHERE {0})", whereClause)
            sql.Append(" BEGIN ")
            sql.Append(" INSERT INTO dbo.abaPpsGrobplanKalenderwochen ( ")
            ' The same template is formatted twice, with "" to give the column list and with "@"
            ' to give the matching parameter list. For example, " {0}Mandant, {0}Intervall"
            ' becomes " Mandant, Intervall" and " @Mandant, @Intervall".
            sql.Append(String.Format(KalenderwochenSqlInsertCommandTemplate(False), ""))
            sql.Append(") VALUES (")
            sql.Append(String.Format(KalenderwochenSqlInsertCommandTemplate(False), "@"))
            sql.Append(")")
            sql.Append(" END ")
            sql.Append(" ELSE ")
            sql.Append(" BEGIN ")
            sql.AppendFormat(" UPDATE dbo.abaPpsGrobplanKalenderwochen SET ")
            sql.Append(KalenderwochenSqlUpdateCommandText(False))
            sql.AppendFormat(" WHERE {0}", whereClause)
            sql.Append(" END ")

            Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)
            ' Overload resolution picks the fill routine from the argument's type. This one binds
            ' exactly the five parameters of the short template.
            KalenderwochenFillCommand(man, grobplanApArtikelIntervall, cmd)
            Return cmd
        End Function

        ''' <summary>
        ''' Only inserts. An existing row for the same interval and work centre is left unchanged,
        ''' so new values for it are written only after DeleteKalenderwocheApCommand has removed the
        ''' interval's rows.
        ''' </summary>
        Public Shared Function SaveKalenderwocheApCommand(man As Mandant, grobplanIntervallGrundproduktionAp As GrobplanIntervallGrundproduktionAp) As IGenericCommand
            Dim sql As New StringBuilder
            Dim whereClause As String = "Mandant = @Mandant AND Intervall = CONVERT(datetime, @Intervall) AND Arbeitsplatznummer = @Arbeitsplatznummer"

            sql.AppendFormat("IF NOT EXISTS (SELECT 1 FROM dbo.abaPpsGrobplanKalenderwochenGrundprodAP WHERE {0})", whereClause)
            sql.Append(" BEGIN ")
            sql.Append(" INSERT INTO dbo.abaPpsGrobplanKalenderwochenGrundprodAP ( ")
            sql.Append(String.Format(KalenderwochenApSqlInsertCommandTemplate, ""))
            sql.Append(") VALUES (")
            sql.Append(String.Format(KalenderwochenApSqlInsertCommandTemplate, "@"))
            sql.Append(")")
            sql.Append(" END ")

            Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)
            KalenderwochenApFillCommand(man, grobplanIntervallGrundproduktionAp, cmd)
            Return cmd
        End Function

        ''' <summary>
        ''' Same upsert as the other overload, but with the full column set, so Mindestbestand and
        ''' ZugangLtFeinplan are written on insert and on update.
        ''' </summary>
        Public Shared Function SaveKalenderwocheCommand(man As Mandant, grobplanIntervallGrundproduktion As GrobplanIntervallGrundproduktion) As IGenericCommand
            Dim sql As New StringBuilder
            Dim whereClause As String = "Mandant = @Mandant AND Intervall = CONVERT(datetime, @Intervall)"

            sql.AppendFormat("IF NOT EXISTS (SELECT 1 FROM dbo.abaPpsGrobplanKalenderwochen WHERE {0})", whereClause)
            sql.Append(" BEGIN ")
            sql.Append(" INSERT INTO dbo.abaPpsGrobplanKalenderwochen ( ")
            sql.Append(String.Format(KalenderwochenSqlInsertCommandTemplate(True), ""))
            sql.Append(") VALUES (")
            sql.Append(String.Format(KalenderwochenSqlInsertCommandTemplate(True), "@"))
            sql.Append(")")
            sql.Append(" END ")
            sql.Append(" ELSE ")
            sql.Append(" BEGIN ")
            sql.AppendFormat(" UPDATE dbo.abaPpsGrobplanKalenderwochen SET ")
            sql.Append(KalenderwochenSqlUpdateCommandText(True))
            sql.AppendFormat(" WHERE {0}", whereClause)
            sql.Append(" END ")

            Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)
            KalenderwochenFillCommand(man, grobplanIntervallGrundproduktion, cmd)
            Return cmd
        End Function

        ''' <summary>
        ''' Writes the new sequence number onto the production order. When the order no longer
        ''' exists the statement does nothing and raises no error.
        ''' </summary>
        Public Shared Function SaveReihenfolgeCommand(man As Mandant, grobplanApArtikelIntervallFa As GrobplanApArtikelIntervallFa) As IGenericCommand
            Dim sql As New StringBuilder
            Dim whereClause As String = "Mandant = @Mandant AND BelID = @BelID"

            sql.AppendFormat("IF EXISTS (SELECT 1 FROM dbo.ELBELORPpsFaBelege WITH (ReadUnCommitted) WHERE {0})", whereClause)
            sql.Append(" BEGIN ")
            sql.Append(" UPDATE dbo.ELBELORPpsFaBelege SET  ")
            sql.Append(ReihenfolgeSqlUpdateCommandText)
            sql.AppendFormat(" WHERE {0}", whereClause)
            sql.Append(" END ")

            Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)
            ReihenfolgeFillCommand(man, grobplanApArtikelIntervallFa, cmd)
            Return cmd
        End Function

        ''' <summary>
        ''' Column names double as parameter names. Any column added here needs a parameter of the
        ''' same name in the KalenderwochenFillCommand overload used with the same fullInfo value.
        ''' </summary>
        Private Shared Function KalenderwochenSqlInsertCommandTemplate(ByVal fullInfo As Boolean) As String
            Dim sql As New StringBuilder
            sql.Append(" {0}Mandant")
            sql.Append(", {0}Intervall")
            sql.Append(", {0}IntervallDauer")
            sql.Append(", {0}Kalenderwoche")
            sql.Append(", {0}Memo")

            If Not fullInfo Then Return sql.ToString

            sql.Append(", {0}Mindestbestand")
            sql.Append(", {0}ZugangLtFeinplan")

            Return sql.ToString
        End Function

        ''' <summary>
        ''' Mandant, Intervall and IntervallDauer are left out because they identify the row through
        ''' the WHERE clause or are not meant to change on update.
        ''' </summary>
        Private Shared Function KalenderwochenSqlUpdateCommandText(ByVal fullInfo As Boolean) As String
            Dim sql As New StringBuilder
            sql.Append(" Kalenderwoche = @Kalenderwoche")
            sql.Append(", Memo = @Memo")

            If Not fullInfo Then Return sql.ToString

            sql.Append(", Mindestbestand = @Mindestbestand")
            sql.Append(", ZugangLtFeinplan = @ZugangLtFeinplan")

            Return sql.ToString
        End Function

        ''' <summary>
        ''' Has no short variant, because work-centre rows are only ever inserted whole.
        ''' </summary>
        Private Shared Function KalenderwochenApSqlInsertCommandTemplate() As String
            Dim sql As New StringBuilder
            sql.Append(" {0}Mandant")
            sql.Append(", {0}Intervall")
            sql.Append(", {0}IntervallDauer")
            sql.Append(", {0}Kalenderwoche")
            sql.Append(", {0}Arbeitsplatznummer")
            sql.Append(", {0}Stueckzeit")
            sql.Append(", {0}Umrechnungsfaktor")
            Return sql.ToString
        End Function

        ''' <summary>
        ''' Binds the parameters for the short column set, fullInfo False. The IntervallDauer enum
        ''' is stored as a Short.
        ''' </summary>
        Private Shared Sub KalenderwochenFillCommand(man As Mandant, grobplanApArtikelIntervall As GrobplanApArtikelIntervall, command As IGenericCommand)
            command.AppendInParameter("Mandant", GetType(Short), man.Id)
            command.AppendOaDateTimeInParameter("Intervall", grobplanApArtikelIntervall.Intervall.Intervall)
            command.AppendInParameter("Kalenderwoche", GetType(Integer), grobplanApArtikelIntervall.Intervall.Kalenderwoche)
            command.AppendInParameter("IntervallDauer", GetType(Short), CShort(grobplanApArtikelIntervall.Intervall.IntervallDauer))
            command.AppendInParameter("Memo", GetType(String), grobplanApArtikelIntervall.Memo)
        End Sub

        ''' <summary>
        ''' Binds the parameters for the full column set, fullInfo True. ZugangLtFeinplan is filled
        ''' from the ZugangFeinplan property.
        ''' </summary>
        Private Shared Sub KalenderwochenFillCommand(man As Mandant, grobplanIntervallGrundproduktion As GrobplanIntervallGrundproduktion, command As IGenericCommand)
            command.AppendInParameter("Mandant", GetType(Short), man.Id)
            command.AppendOaDateTimeInParameter("Intervall", grobplanIntervallGrundproduktion.Intervall.Intervall)
            command.AppendInParameter("Kalenderwoche", GetType(Integer), grobplanIntervallGrundproduktion.Intervall.Kalenderwoche)
            command.AppendInParameter("IntervallDauer", GetType(Short), CShort(grobplanIntervallGrundproduktion.Intervall.IntervallDauer))
            command.AppendInParameter("Memo", GetType(String), grobplanIntervallGrundproduktion.Memo)
            command.AppendInParameter("Mindestbestand", GetType(Decimal), grobplanIntervallGrundproduktion.Mindestbestand)
            command.AppendInParameter("ZugangLtFeinplan", GetType(Decimal), grobplanIntervallGrundproduktion.ZugangFeinplan)
        End Sub

        ''' <summary>
        ''' Interval data comes from the parent Grundproduktion object, so every work centre of one
        ''' interval is saved with the same interval, week and duration.
        ''' </summary>
        Private Shared Sub KalenderwochenApFillCommand(man As Mandant, grobplanIntervallGrundproduktionAp As GrobplanIntervallGrundproduktionAp, command As IGenericCommand)
            command.AppendInParameter("Mandant", GetType(Short), man.Id)
            command.AppendOaDateTimeInParameter("Intervall", grobplanIntervallGrundproduktionAp.Parent.Intervall.Intervall)
            command.AppendInParameter("Kalenderwoche", GetType(Integer), grobplanIntervallGrundproduktionAp.Parent.Intervall.Kalenderwoche)
            command.AppendInParameter("IntervallDauer", GetType(Short), CShort(grobplanIntervallGrundproduktionAp.Parent.Intervall.IntervallDauer))
            command.AppendInParameter("Arbeitsplatznummer", GetType(String), grobplanIntervallGrundproduktionAp.Arbeitsplatz)
            command.AppendInParameter("Stueckzeit", GetType(Decimal), grobplanIntervallGrundproduktionAp.Stueckzeit)
            command.AppendInParameter("Umrechnungsfaktor", GetType(Decimal), grobplanIntervallGrundproduktionAp.Umrechnungsfaktor)
        End Sub

        Private Shared Function ReihenfolgeSqlUpdateCommandText() As String
            Dim sql As New StringBuilder
            sql.AppendFormat(" {0} = @{0}", "USER_Reihenfolge")
            Return sql.ToString
        End Function

        ''' <summary>
        ''' Binds ReihenfolgeNeu, the new sequence number, to USER_Reihenfolge, while
        ''' GrobplanArtikelElementePslSelect reads the current Reihenfolge.
        ''' </summary>
        Private Shared Sub ReihenfolgeFillCommand(man As Mandant, grobplanApArtikelIntervallFa As GrobplanApArtikelIntervallFa, command As IGenericCommand)
            command.AppendInParameter("Mandant", GetType(Short), man.Id)
            command.AppendInParameter("BelID", GetType(Integer), grobplanApArtikelIntervallFa.FaBelId)
            command.AppendInParameter("USER_Reihenfolge", GetType(Integer), grobplanApArtikelIntervallFa.ReihenfolgeNeu)
        End Sub

        ''' <summary>
        ''' Builds a WHERE fragment without the WHERE keyword. Only the text that DynamicSql returns
        ''' is passed on, as the condition of a Memo lookup on the week table, and the command
        ''' itself is never executed.
        ''' </summary>
        Public Shared Function LookupGrobplanMemo(man As Mandant, intervall As Date) As String
            Dim sql As New StringBuilder
            sql.Append(" Mandant = @Mandant AND Intervall = CONVERT(datetime, @Intervall)")
            With man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString)
                .AppendInParameter("Mandant", GetType(Short), man.Id)
                .AppendOaDateTimeInParameter("Intervall", intervall)
                Return man.MainDevice.GenericConnection.Lookup.GetString("Memo", "abaPpsGrobplanKalenderwochen WITH (ReadUnCommitted)", .DynamicSql)
            End With
        End Function

        ''' <summary>
        ''' Renders the intervals as a comma-separated list for an SQL IN clause. The intervallDauer
        ''' argument, not each interval's own duration, decides whether dates or week numbers are
        ''' listed. For example, weeks 12 and 13 give "12, 13", or "Kalenderwoche IN (12, 13)" when
        ''' valueListOnly is False. An empty collection gives an empty list.
        ''' </summary>
        Public Shared Function GrobplanIntervalleToSqlInClause(man As Mandant, intervallCollection As GrobplanIntervallCollection, intervallDauer As GrobplanEnum.GrobplanIntervallDauer, valueListOnly As Boolean) As String
            Dim sql As New StringBuilder

            For Each intervall As GrobplanIntervall In intervallCollection
                If sql.Length > 0 Then
                    sql.Append(", ")
                End If
                If intervallDauer = GrobplanEnum.GrobplanIntervallDauer.Arbeitstage Then
                    Dim tmpSql As New StringBuilder
                    tmpSql.Append("CONVERT(datetime, @Intervall)")
                    ' A throw-away command is used only to render the bound date into SQL text
                    ' through DynamicSql, so each date becomes a literal in the list and no
                    ' parameter is carried over.
                    With man.MainDevice.GenericConnection.CreateSqlStringCommand(tmpSql.ToString)
                        .AppendOaDateTimeInParameter("Intervall", intervall.Intervall)
                        sql.Append(.DynamicSql)
                    End With
                Else
                    ' Invariant culture keeps culture-specific formatting out of the number text.
                    sql.Append(intervall.Kalenderwoche.ToString(CultureInfo.InvariantCulture))
                End If
            Next

            If valueListOnly Then Return sql.ToString

            Dim valueList As String = sql.ToString
            sql.Clear()
            ' Without valueListOnly, the list is wrapped with the column name that matches the
            ' duration, Intervall for working days or Kalenderwoche for weeks.
            If intervallDauer = GrobplanEnum.GrobplanIntervallDauer.Arbeitstage Then
                sql.AppendFormat("Intervall IN ({0})", valueList)
            Else
                sql.AppendFormat("Kalenderwoche IN ({0})", valueList)
            End If

            Return sql.ToString
        End Function
    End Class
End Namespace
