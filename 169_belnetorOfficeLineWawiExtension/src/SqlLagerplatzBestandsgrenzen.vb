' Builds SQL commands, as IGenericCommand objects created from the Mandant's
' MainDevice.GenericConnection, over the table abaLagerplatzbestandsGrenzen and the view
' abavwMdeKommLagerFuellenBestand. The select builders put the text together in a StringBuilder,
' add each optional filter only when its argument is non-empty, and then append the matching
' parameters by name under the same guards, so the filter conditions and the parameter appends
' must always change together. Each of the four select builders first asks DataSchemaHelper
' whether ELBELORLagerorte has a USER_MdeKomPrio column, and selects and sorts by it only when it
' does. The delete, save and view-select commands take their WHERE text from the two clause
' builders, which return the DynamicSql of a separate command. Save combines insert and update in
' one batch and fills its parameters through lagerplatzBestandsgrenzenFillCommand.
Imports System.Text
Imports Renlarex.Core.Tools

Imports belnetor.Shared.Data.Data

Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.Core.Application.Messaging

''' <summary>
''' Holds only Shared members. Every public function returns either a ready command or a WHERE
''' fragment, and the private templates and fill routine serve only the save command.
''' </summary>
Public Class SqlLagerplatzBestandsgrenzen


    ''' <summary>
    ''' Returns the limit rows of the current Mandant, narrowed by whichever arguments are
    ''' non-empty. Place and Lagerort data come in through LEFT JOINs, so a row whose PlatzID has no
    ''' matching place still appears, with NULL place columns. Standort, Kommissionierzone and
    ''' Lagerkennung are read from the row first and fall back to the place and then the Lagerort.
    ''' The same fallback expressions are used in the filters and in ORDER BY, so what is filtered
    ''' is what is shown.
    ''' </summary>
    Public Shared Function LagerplatzBestandsgrenzenSelect(ByVal man As Mandant, ByVal lagerStandort As String, ByVal lagerKommissionierzone As String, ByVal lagerkennung As String, ByVal lagerplatzID As Integer, ByVal artikelnummer As String, ByVal auspraegungID As Integer, ByVal onlyActive As Boolean) As IGenericCommand
        Dim sbSql As New StringBuilder
        Dim command As IGenericCommand = Nothing
        ' The probe runs on every call, through the device's real connection and transaction. When
        ' the column is absent, no text may mention USER_MdeKomPrio, which is why each use below
        ' is guarded by this same flag.
        Dim hatPrio As Boolean = DataSchemaHelper.ColumnExists(
            man.MainDevice.RealConnection, man.MainDevice.RealTransaction, "ELBELORLagerorte", "USER_MdeKomPrio")

        sbSql.Append(" 	SELECT lg.Mandant, lg.PlatzID, lg.Artikelnummer, lg.AuspraegungID, lg.Mindestbestand, lg.MaximalMenge, lg.Gebindefaktor, lg.KommAusVorratAbMenge, lg.Aktiv")
        sbSql.Append(" 	, p.Kurzbezeichnung")
        sbSql.Append(" 	, isnull(lg.Lagerkennung, o.Lagerkennung) as Lagerkennung")
        If hatPrio Then
            sbSql.Append(" 	, o.USER_MdeKomPrio")
        End If
        sbSql.Append(" 	, isnull(lg.Standort, o.USER_Standort) as USER_Standort")
        ' Uses a three-level fallback: the row's zone, else the place's zone, else the Lagerort's
        ' zone. For example, lg NULL, p NULL and o 'Z1' yield 'Z1'.
        sbSql.Append(" 	, isnull(lg.Kommissionierzone, isnull(p.USER_Kommissionierzone, o.USER_Kommissionierzone)) as USER_Kommissionierzone")
        ' This correlated subquery picks the first Lagerort in the row's effective Standort,
        ' ordered by priority and then by Lagerkennung as tie-breaker. A NULL priority counts as
        ' 32767, the largest 16-bit signed value, so a Lagerort without priority never sorts
        ' before one that has a priority. The result is NULL when the Standort is NULL or has no
        ' Lagerort.
        sbSql.Append(" 	, (SELECT TOP 1 o2.Lagerkennung FROM ELBELORLagerorte o2")
        sbSql.Append("         WHERE o2.Mandant = lg.Mandant And o2.USER_Standort = isnull(lg.Standort, o.USER_Standort)")
        sbSql.Append(" 		ORDER BY ")
        If hatPrio Then
            sbSql.Append(" ISNULL(o2.USER_MdeKomPrio, 32767) ASC, ")
        End If
        sbSql.Append(" o2.Lagerkennung ASC")
        sbSql.Append(" 		) AS StandortBasislager")
        ' Uses the same ordering as StandortBasislager but returns the PlatzID of a place whose
        ' three dimensions are all 0. Because of the LEFT JOIN, the top Lagerort is still chosen
        ' when it has no such place, and the result is then NULL rather than a place from the next
        ' Lagerort. If that Lagerort has several such places, the ORDER BY does not decide between
        ' them.
        sbSql.Append(" 	, (SELECT TOP 1 p2.PlatzID FROM ELBELORLagerorte o2")
        sbSql.Append(" 		LEFT JOIN ELBELORLagerplaetze p2 ON p2.Mandant = o2.Mandant AND p2.Lagerkennung = o2.Lagerkennung")
        sbSql.Append(" 			AND p2.Dimension1=0 AND p2.Dimension2=0 AND p2.Dimension3=0")
        sbSql.Append("         WHERE o2.Mandant = lg.Mandant And o2.USER_Standort = isnull(lg.Standort, o.USER_Standort)")
        sbSql.Append(" 		ORDER BY ")
        If hatPrio Then
            sbSql.Append("ISNULL(o2.USER_MdeKomPrio, 32767) ASC, ")
        End If
        sbSql.Append(" o2.Lagerkennung ASC")
        sbSql.Append(" 		) AS StandortBasisLP")
        ' Unlike the Standort subqueries, this one joins places with INNER JOIN and compares each
        ' place's own zone (the place's, else its Lagerort's) with the row's effective zone. A
        ' Lagerort therefore qualifies only through a place lying in that zone.
        sbSql.Append(" 	, (SELECT TOP 1 o2.Lagerkennung FROM ELBELORLagerorte o2 inner join ELBELORLagerplaetze p2 on p2.Mandant = o2.Mandant and p2.Lagerkennung = o2.Lagerkennung")
        sbSql.Append("         WHERE o2.Mandant = lg.Mandant And isnull(p2.USER_Kommissionierzone, o2.USER_Kommissionierzone) = isnull(lg.Kommissionierzone, isnull(p.USER_Kommissionierzone, o.USER_Kommissionierzone))")
        sbSql.Append(" 		ORDER BY ")
        If hatPrio Then
            sbSql.Append(" ISNULL(o2.USER_MdeKomPrio, 32767) ASC, ")
        End If
        sbSql.Append(" o2.Lagerkennung ASC")
        sbSql.Append(" 		) AS KommissionierzoneBasislager")
        ' This is the PlatzID counterpart, limited to places whose three dimensions are all 0.
        ' With the INNER JOIN, a Lagerort without such a place in the zone is skipped instead of
        ' yielding NULL.
        sbSql.Append(" 	, (SELECT TOP 1 p2.PlatzID FROM ELBELORLagerorte o2")
        sbSql.Append(" 		INNER JOIN ELBELORLagerplaetze p2 ON p2.Mandant = o2.Mandant AND p2.Lagerkennung = o2.Lagerkennung")
        sbSql.Append(" 			AND p2.Dimension1=0 AND p2.Dimension2=0 AND p2.Dimension3=0")
        sbSql.Append("         WHERE o2.Mandant = lg.Mandant And isnull(p2.USER_Kommissionierzone, o2.USER_Kommissionierzone) = isnull(lg.Kommissionierzone, isnull(p.USER_Kommissionierzone, o.USER_Kommissionierzone))")
        sbSql.Append(" 		ORDER BY ")
        If hatPrio Then
            sbSql.Append("ISNULL(o2.USER_MdeKomPrio, 32767) ASC, ")
        End If
        sbSql.Append(" o2.Lagerkennung ASC")
        sbSql.Append(" 		) AS KommissionierzoneBasisLP")
        sbSql.Append(" 	FROM abaLagerplatzbestandsGrenzen lg")
        ' The LEFT JOINs keep limit rows whose place or Lagerort is missing; the overload that
        ' takes a free clause uses INNER JOINs instead.
        sbSql.Append(" 		LEFT JOIN ELBELORLagerplaetze p ON p.Mandant = lg.Mandant AND p.PlatzID = lg.PlatzID")
        sbSql.Append(" 		LEFT JOIN ELBELORLagerorte o ON o.Mandant = p.Mandant AND o.Lagerkennung = p.Lagerkennung")
        sbSql.Append(" WHERE lg.Mandant = @Mandant")
        ' Each filter added here needs its parameter appended further down, under the same name
        ' and the same condition.
        If Not String.IsNullOrEmpty(lagerStandort) Then
            sbSql.Append(" AND isnull(lg.Standort, o.USER_Standort) = @LagerStandort")
        End If
        If Not String.IsNullOrEmpty(lagerKommissionierzone) Then
            sbSql.Append(" AND isnull(lg.Kommissionierzone, isnull(p.USER_Kommissionierzone, o.USER_Kommissionierzone)) = @LagerKommissionierzone")
        End If
        If Not String.IsNullOrEmpty(lagerkennung) Then
            sbSql.Append(" AND isnull(lg.Lagerkennung, o.Lagerkennung) = @Lagerkennung")
        End If
        ' Info.IsNullOrEmpty decides whether the integer PlatzID counts as given.
        If Not Info.IsNullOrEmpty(lagerplatzID) Then
            sbSql.Append(" AND lg.PlatzID = @PlatzID")
        End If
        If Not String.IsNullOrEmpty(artikelnummer) Then
            sbSql.Append(" AND lg.Artikelnummer = @Artikelnummer")
        End If
        ' The AuspraegungID filter is switched on by the artikelnummer argument, not by
        ' auspraegungID, so a variant is only filtered together with an article.
        If Not Info.IsNullOrEmpty(artikelnummer) Then
            sbSql.Append(" AND lg.AuspraegungID = @AuspraegungID")
        End If
        ' Aktiv is stored as -1 for true, which matches CShort(True) in
        ' lagerplatzBestandsgrenzenFillCommand.
        If onlyActive Then
            sbSql.Append(" AND lg.Aktiv = -1")
        End If
        ' The sort order follows the resolved location: Standort, then zone, then priority when
        ' the column exists, then Lagerkennung, then article and variant.
        sbSql.Append(" ORDER BY  lg.Mandant, isnull(lg.Standort, o.USER_Standort), isnull(lg.Kommissionierzone, isnull(p.USER_Kommissionierzone, o.USER_Kommissionierzone))")
        If hatPrio Then
            sbSql.Append(", ISNULL(o.USER_MdeKomPrio, 32767)")
        End If
        sbSql.Append(", isnull(lg.Lagerkennung, o.Lagerkennung)")
        sbSql.Append(" , lg.Artikelnummer, lg.AuspraegungID")

        command = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString)
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        If Not String.IsNullOrEmpty(lagerStandort) Then
            command.AppendInParameter("LagerStandort", GetType(String), lagerStandort)
        End If
        If Not String.IsNullOrEmpty(lagerKommissionierzone) Then
            command.AppendInParameter("LagerKommissionierzone", GetType(String), lagerKommissionierzone)
        End If
        If Not String.IsNullOrEmpty(lagerkennung) Then
            command.AppendInParameter("Lagerkennung", GetType(String), lagerkennung)
        End If
        If Not Info.IsNullOrEmpty(lagerplatzID) Then
            command.AppendInParameter("PlatzID", GetType(Integer), lagerplatzID)
        End If
        If Not String.IsNullOrEmpty(artikelnummer) Then
            command.AppendInParameter("Artikelnummer", GetType(String), artikelnummer)
        End If
        ' AuspraegungID is appended on every call, even when the text built above contains no
        ' @AuspraegungID.
        command.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungID)

        Return command
    End Function

    ''' <summary>
    ''' This variant takes a WHERE fragment from the caller instead of separate arguments. It uses
    ''' INNER JOINs to the place, Lagerort, article and article group, so limit rows lacking any of
    ''' those are dropped. Lagerkennung here comes straight from the Lagerort, without the row-level
    ''' fallback used by the other overload.
    ''' </summary>
    Public Shared Function LagerplatzBestandsgrenzenSelect(ByVal man As Mandant, ByVal clause As String, ByVal onlyActive As Boolean) As IGenericCommand
        Dim sbSql As New StringBuilder
        Dim sClause As String = String.Empty
        Dim command As IGenericCommand = Nothing
        Dim hatPrio As Boolean = DataSchemaHelper.ColumnExists(
            man.MainDevice.RealConnection, man.MainDevice.RealTransaction, "ELBELORLagerorte", "USER_MdeKomPrio")

        sbSql.Append(" 	SELECT lg.Mandant, lg.PlatzID, lg.Artikelnummer, lg.AuspraegungID, lg.Mindestbestand, lg.MaximalMenge, lg.Gebindefaktor, lg.KommAusVorratAbMenge, lg.Aktiv")
        sbSql.Append(" 	, p.Kurzbezeichnung")
        sbSql.Append(" 	, o.Lagerkennung")
        If hatPrio Then
            sbSql.Append(" 	, o.USER_MdeKomPrio")
        End If
        sbSql.Append(" 	, isnull(lg.Standort, o.USER_Standort) as USER_Standort")
        sbSql.Append(" 	, isnull(lg.Kommissionierzone, isnull(p.USER_Kommissionierzone, o.USER_Kommissionierzone)) as USER_Kommissionierzone")
        sbSql.Append(" 	, (SELECT TOP 1 o2.Lagerkennung FROM ELBELORLagerorte o2")
        sbSql.Append("         WHERE o2.Mandant = lg.Mandant And o2.USER_Standort = isnull(lg.Standort, o.USER_Standort)")
        sbSql.Append(" 		ORDER BY ")
        If hatPrio Then
            sbSql.Append(" ISNULL(o2.USER_MdeKomPrio, 32767) ASC, ")
        End If
        sbSql.Append(" o2.Lagerkennung ASC")
        sbSql.Append(" 		) AS StandortBasislager")
        sbSql.Append(" 	, (SELECT TOP 1 p2.PlatzID FROM ELBELORLagerorte o2")
        sbSql.Append(" 		LEFT JOIN ELBELORLagerplaetze p2 ON p2.Mandant = o2.Mandant AND p2.Lagerkennung = o2.Lagerkennung")
        sbSql.Append(" 			AND p2.Dimension1=0 AND p2.Dimension2=0 AND p2.Dimension3=0")
        sbSql.Append("         WHERE o2.Mandant = lg.Mandant And o2.USER_Standort = isnull(lg.Standort, o.USER_Standort)")
        sbSql.Append(" 		ORDER BY ")
        If hatPrio Then
            sbSql.Append(" ISNULL(o2.USER_MdeKomPrio, 32767) ASC, ")
        End If
        sbSql.Append(" o2.Lagerkennung ASC")
        sbSql.Append(" 		) AS StandortBasisLP")
        sbSql.Append(" 	, (SELECT TOP 1 o2.Lagerkennung FROM ELBELORLagerorte o2 inner join ELBELORLagerplaetze p2 on p2.Mandant = o2.Mandant and p2.Lagerkennung = o2.Lagerkennung")
        sbSql.Append("         WHERE o2.Mandant = lg.Mandant And isnull(p2.USER_Kommissionierzone, o2.USER_Kommissionierzone) = isnull(lg.Kommissionierzone, isnull(p.USER_Kommissionierzone, o.USER_Kommissionierzone))")
        sbSql.Append(" 		ORDER BY ")
        If hatPrio Then
            sbSql.Append(" ISNULL(o2.USER_MdeKomPrio, 32767) ASC, ")
        End If
        sbSql.Append(" o2.Lagerkennung ASC")
        sbSql.Append(" 		) AS KommissionierzoneBasislager")
        sbSql.Append(" 	, (SELECT TOP 1 p2.PlatzID FROM ELBELORLagerorte o2")
        sbSql.Append(" 		INNER JOIN ELBELORLagerplaetze p2 ON p2.Mandant = o2.Mandant AND p2.Lagerkennung = o2.Lagerkennung")
        sbSql.Append(" 			AND p2.Dimension1=0 AND p2.Dimension2=0 AND p2.Dimension3=0")
        sbSql.Append("         WHERE o2.Mandant = lg.Mandant And isnull(p2.USER_Kommissionierzone, o2.USER_Kommissionierzone) = isnull(lg.Kommissionierzone, isnull(p.USER_Kommissionierzone, o.USER_Kommissionierzone))")
        sbSql.Append(" 		ORDER BY ")
        If hatPrio Then
            sbSql.Append("ISNULL(o2.USER_MdeKomPrio, 32767) ASC, ")
        End If
        sbSql.Append(" o2.Lagerkennung ASC")
        sbSql.Append(" 		) AS KommissionierzoneBasisLP")
        sbSql.Append(" 	FROM abaLagerplatzbestandsGrenzen lg")
        sbSql.Append(" 		INNER JOIN ELBELORLagerplaetze p ON p.Mandant = lg.Mandant AND p.PlatzID = lg.PlatzID")
        sbSql.Append(" 		INNER JOIN ELBELORLagerorte o ON o.Mandant = p.Mandant AND o.Lagerkennung = p.Lagerkennung")
        sbSql.Append(" 		INNER JOIN ELBELORArtikel a ON a.Mandant = lg.Mandant AND a.Artikelnummer = lg.Artikelnummer")
        sbSql.Append(" 		INNER JOIN ELBELORArtikelgruppen ag ON ag.Mandant = a.Mandant AND ag.Artikelgruppe = a.Artikelgruppe AND ag.Vaterartikelgruppe = a.Vaterartikelgruppe AND ag.Hauptartikelgruppe = a.Hauptartikelgruppe")

        ' The Mandant condition always comes first, so the WHERE is never empty, even when clause
        ' is empty and onlyActive is False.
        sClause = "lg.Mandant = @Mandant"
        If onlyActive Then
            sClause = SqlStrings.ClauseAnd(sClause, "lg.Aktiv = -1", True)
        End If
        If Not String.IsNullOrEmpty(clause) Then
            ' The caller's fragment goes through StringHelper.ReplaceString once per alias, before
            ' SqlStrings.ClauseAnd joins it to the Mandant condition; apart from that, its text is
            ' inserted as given.
            clause = StringHelper.ReplaceString(clause, "lg", "abaLagerplatzbestandsGrenzen")
            clause = StringHelper.ReplaceString(clause, "p", "ELBELORLagerplaetze")
            clause = StringHelper.ReplaceString(clause, "o", "ELBELORLagerorte")
            clause = StringHelper.ReplaceString(clause, "ag", "ELBELORArtikelgruppen")
            clause = StringHelper.ReplaceString(clause, "a", "ELBELORArtikel")
            sClause = SqlStrings.ClauseAnd(sClause, clause, True)
        End If
        sbSql.Append(" WHERE " & sClause)
        sbSql.Append(" ORDER BY  lg.Mandant, isnull(lg.Standort, o.USER_Standort), isnull(lg.Kommissionierzone, isnull(p.USER_Kommissionierzone, o.USER_Kommissionierzone))")
        If hatPrio Then
            sbSql.Append(", ISNULL(o.USER_MdeKomPrio, 32767)")
        End If
        sbSql.Append(", o.Lagerkennung")
        sbSql.Append(" , lg.Artikelnummer, lg.AuspraegungID")

        command = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString)
        ' Only @Mandant is bound, so the caller's fragment cannot use any other parameter name.
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        Return command
    End Function

    ''' <summary>
    ''' Deletes the limit rows that match the clause from getLagerplatzBestandsgrenzenClause. That
    ''' clause compares Standort, zone and Lagerkennung with the row's own columns, not with the
    ''' fallbacks the selects use. When no narrowing condition gets added and onlyActive is False,
    ''' only the Mandant condition remains, and every row of the Mandant is deleted.
    ''' </summary>
    Public Shared Function LagerplatzBestandsgrenzenDeleteCommand(ByVal man As Mandant, ByVal lagerStandort As String, ByVal lagerKommissionierzone As String, ByVal lagerkennung As String, ByVal lagerplatzID As Integer, ByVal artikelnummer As String, ByVal auspraegungID As Integer, ByVal onlyActive As Boolean) As IGenericCommand
        Dim sbSql As New StringBuilder
        Dim sClause As String = ""
        Dim command As IGenericCommand = Nothing

        sClause = getLagerplatzBestandsgrenzenClause(man, lagerStandort, lagerKommissionierzone, lagerkennung, lagerplatzID, artikelnummer, auspraegungID, onlyActive)
        sbSql.AppendFormat("DELETE FROM abaLagerplatzbestandsGrenzen WHERE {0}", sClause)
        ' No parameters are appended to this command. The clause text is the DynamicSql of the
        ' separate command built in getLagerplatzBestandsgrenzenClause, and that is where the
        ' parameters were appended.
        command = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString)

        Return command
    End Function

    ''' <summary>
    ''' Sums the active limits per article and variant. The inner query resolves each active row's
    ''' place data through INNER JOINs. The outer query groups by Mandant, by each filter dimension
    ''' that was given, and by article and variant. With only a Standort given, all places of one
    ''' variant in that Standort collapse into one row, while a given PlatzID keeps one row per
    ''' place. Here the zone falls back from place to Lagerort only and ignores the row's own
    ''' Kommissionierzone.
    ''' </summary>
    Public Shared Function LagerplatzBestandsgrenzenSummenSelect(ByVal man As Mandant, ByVal lagerStandort As String, ByVal lagerKommissionierzone As String, ByVal lagerkennung As String, ByVal lagerplatzID As Integer, ByVal artikelnummer As String, ByVal auspraegungID As Integer) As IGenericCommand
        Dim sbSql As New StringBuilder
        Dim command As IGenericCommand = Nothing
        Dim hatPrio As Boolean = DataSchemaHelper.ColumnExists(
            man.MainDevice.RealConnection, man.MainDevice.RealTransaction, "ELBELORLagerorte", "USER_MdeKomPrio")

        ' A group's PlatzID is its lowest PlatzID, and MinPlatzID and MaxPlatzID show the spread;
        ' for example, places 10 and 14 give PlatzID 10, MinPlatzID 10 and MaxPlatzID 14.
        sbSql.Append(" SELECT tabLg.Mandant, MIN(tabLg.PlatzID) AS PlatzID, MIN(tabLg.PlatzID) AS MinPlatzID, MAX(tabLg.PlatzID) AS MaxPlatzID")
        sbSql.Append(" , tabLg.Artikelnummer, tabLg.AuspraegungID")
        ' The limits add up across the group, so Mindestbestand 5 and 3 on two places give 8.
        ' Gebindefaktor takes the largest value instead of a sum.
        sbSql.Append(" , SUM(tabLg.Mindestbestand) AS Mindestbestand, SUM(tabLg.MaximalMenge) AS MaximalMenge, MAX(Gebindefaktor) AS Gebindefaktor")
        ' Columns that are not grouped are reduced with MIN. A group spanning several places
        ' therefore reports the lowest value of each column on its own, not the values of one
        ' single row.
        sbSql.Append(" , MIN(tabLg.Kurzbezeichnung) AS Kurzbezeichnung")
        sbSql.Append(" , MIN(tabLg.Lagerkennung) AS Lagerkennung")
        If hatPrio Then
            sbSql.Append(" , MIN(tabLg.USER_MdeKomPrio) AS USER_MdeKomPrio")
        End If
        sbSql.Append(" , MIN(tabLg.USER_Standort) AS USER_Standort")
        sbSql.Append(" , MIN(tabLg.USER_Kommissionierzone) AS USER_Kommissionierzone")
        sbSql.Append(" , MIN(tabLg.StandortBasislager) AS StandortBasislager")
        sbSql.Append(" , MIN(tabLg.StandortBasisLP) AS StandortBasisLP")
        sbSql.Append(" FROM (")
        sbSql.Append(" 	SELECT lg.Mandant, lg.PlatzID, lg.Artikelnummer, lg.AuspraegungID, lg.Mindestbestand, lg.MaximalMenge, lg.Gebindefaktor")
        sbSql.Append(" 	, p.Kurzbezeichnung")
        sbSql.Append(" 	, o.Lagerkennung")
        If hatPrio Then
            sbSql.Append(" 	, o.USER_MdeKomPrio")
        End If
        sbSql.Append(" 	, isnull(lg.Standort, o.USER_Standort) as USER_Standort")
        ' Unlike the other selects, the zone here skips lg.Kommissionierzone, so the zone filter
        ' and the grouping ignore a zone set on the limit row itself.
        sbSql.Append(" 	, isnull(p.USER_Kommissionierzone, o.USER_Kommissionierzone) as USER_Kommissionierzone")
        sbSql.Append(" 	, (SELECT TOP 1  o2.Lagerkennung FROM ELBELORLagerorte o2")
        sbSql.Append("         WHERE o2.Mandant = lg.Mandant And o2.USER_Standort = isnull(lg.Standort, o.USER_Standort)")
        sbSql.Append(" 		ORDER BY ")
        If hatPrio Then
            sbSql.Append(" ISNULL(o2.USER_MdeKomPrio, 32767) ASC, ")
        End If
        sbSql.Append(" o2.Lagerkennung ASC")
        sbSql.Append(" 		) AS StandortBasislager")
        sbSql.Append(" 	, (SELECT TOP 1 (p2.PlatzID) FROM ELBELORLagerorte o2")
        sbSql.Append(" 		LEFT JOIN ELBELORLagerplaetze p2 ON p2.Mandant = o2.Mandant AND p2.Lagerkennung = o2.Lagerkennung")
        sbSql.Append(" 			AND p2.Dimension1=0 AND p2.Dimension2=0 AND p2.Dimension3=0")
        sbSql.Append("         WHERE o2.Mandant = lg.Mandant And o2.USER_Standort = isnull(lg.Standort, o.USER_Standort)")
        sbSql.Append(" 		ORDER BY ")
        If hatPrio Then
            sbSql.Append(" ISNULL(o2.USER_MdeKomPrio, 32767) ASC, ")
        End If
        sbSql.Append(" o2.Lagerkennung ASC")
        sbSql.Append(" 		) AS StandortBasisLP")
        sbSql.Append(" 	FROM abaLagerplatzbestandsGrenzen lg")
        sbSql.Append(" 		INNER JOIN ELBELORLagerplaetze p ON p.Mandant = lg.Mandant AND p.PlatzID = lg.PlatzID")
        sbSql.Append(" 		INNER JOIN ELBELORLagerorte o ON o.Mandant = p.Mandant AND o.Lagerkennung = p.Lagerkennung")
        ' Rows are read only for the current Mandant and narrowed in the same way as in the first
        ' select, but the Lagerkennung compared is always the Lagerort's.
        sbSql.Append(" WHERE lg.Mandant = @Mandant")
        If Not String.IsNullOrEmpty(lagerStandort) Then
            sbSql.Append(" AND isnull(lg.Standort, o.USER_Standort) = @LagerStandort")
        End If
        If Not String.IsNullOrEmpty(lagerKommissionierzone) Then
            sbSql.Append(" AND isnull(p.USER_Kommissionierzone, o.USER_Kommissionierzone) = @LagerKommissionierzone")
        End If
        If Not String.IsNullOrEmpty(lagerkennung) Then
            sbSql.Append(" AND o.Lagerkennung = @Lagerkennung")
        End If
        If Not Info.IsNullOrEmpty(lagerplatzID) Then
            sbSql.Append(" AND lg.PlatzID = @PlatzID")
        End If
        If Not String.IsNullOrEmpty(artikelnummer) Then
            sbSql.Append(" AND lg.Artikelnummer = @Artikelnummer")
        End If
        If Not Info.IsNullOrEmpty(artikelnummer) Then
            sbSql.Append(" AND lg.AuspraegungID = @AuspraegungID")
        End If
        ' The active filter is fixed here, so inactive rows never enter the sums.
        sbSql.Append(" AND lg.Aktiv = -1")
        sbSql.Append(" ) AS tabLg")
        ' Grouping by a dimension that is also filtered adds no split of its own; it only keeps
        ' that column readable as a value.
        sbSql.Append(" GROUP BY  tabLg.Mandant")
        If Not String.IsNullOrEmpty(lagerStandort) Then
            sbSql.Append(" , tabLg.USER_Standort")
        End If
        If Not String.IsNullOrEmpty(lagerKommissionierzone) Then
            sbSql.Append(" , tabLg.USER_Kommissionierzone")
        End If
        If Not String.IsNullOrEmpty(lagerkennung) Then
            sbSql.Append(" , tabLg.Lagerkennung")
        End If
        If Not Info.IsNullOrEmpty(lagerplatzID) Then
            sbSql.Append(" , tabLg.PlatzID")
        End If
        sbSql.Append(" , tabLg.Artikelnummer, tabLg.AuspraegungID")
        ' The ordering uses aggregates because the ungrouped columns are only reachable through
        ' MIN here; a NULL priority again counts as 32767.
        sbSql.Append(" ORDER BY  tabLg.Mandant, MIN(tabLg.USER_Standort), MIN(tabLg.USER_Kommissionierzone)")
        If hatPrio Then
            sbSql.Append(", MIN(ISNULL(tabLg.USER_MdeKomPrio, 32767))")
        End If
        sbSql.Append(", MIN(tabLg.Lagerkennung)")
        sbSql.Append(" , tabLg.Artikelnummer, tabLg.AuspraegungID")

        command = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString)
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        If Not String.IsNullOrEmpty(lagerStandort) Then
            command.AppendInParameter("LagerStandort", GetType(String), lagerStandort)
        End If
        If Not String.IsNullOrEmpty(lagerKommissionierzone) Then
            command.AppendInParameter("LagerKommissionierzone", GetType(String), lagerKommissionierzone)
        End If
        If Not String.IsNullOrEmpty(lagerkennung) Then
            command.AppendInParameter("Lagerkennung", GetType(String), lagerkennung)
        End If
        If Not Info.IsNullOrEmpty(lagerplatzID) Then
            command.AppendInParameter("PlatzID", GetType(Integer), lagerplatzID)
        End If
        If Not String.IsNullOrEmpty(artikelnummer) Then
            command.AppendInParameter("Artikelnummer", GetType(String), artikelnummer)
        End If
        command.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungID)

        Return command
    End Function


    ''' <summary>
    ''' Upserts one limit row. The batch looks for a row matching the key clause built from its
    ''' PlatzID, Artikelnummer and AuspraegungId. It inserts when no row matches and otherwise
    ''' updates the match, writing all nine columns in either branch.
    ''' </summary>
    Public Shared Function LagerplatzBestandsgrenzeSaveCommand(ByVal man As Mandant, ByVal lpBestandsGrenze As abaLagerplatzbestandsGrenze) As IGenericCommand

        Dim sbSql As New StringBuilder
        Dim sClause As String = String.Empty
        Dim command As IGenericCommand

        With lpBestandsGrenze
            ' Empty Standort, zone and Lagerkennung, with onlyActive False, keep the clause to the
            ' Mandant, PlatzID, Artikelnummer and AuspraegungID conditions at most. All of these
            ' are named parameters that lagerplatzBestandsgrenzenFillCommand supplies later.
            sClause = getLagerplatzBestandsgrenzenClause(man, "", "", "", .PlatzID, .Artikelnummer, .AuspraegungId, False)
        End With

        sbSql.AppendFormat("IF NOT EXISTS (SELECT 1 FROM abaLagerplatzBestandsgrenzen WHERE {0})", sClause.ToString)
        sbSql.Append(" BEGIN ")
        sbSql.Append(" INSERT INTO abaLagerplatzBestandsgrenzen ( ")
        ' Formatting the template with an empty prefix gives the column list " Mandant, PlatzID,
        ' ...", and formatting it with "@" gives " @Mandant, @PlatzID, ...". Because both come
        ' from one template, the two lists always stay in the same order.
        sbSql.Append(String.Format(lagerplatzBestandsgrenzenInsertTemplate(lpBestandsGrenze), "")) 'kein parameter-zeichen
        sbSql.Append(") VALUES (")
        sbSql.Append(String.Format(lagerplatzBestandsgrenzenInsertTemplate(lpBestandsGrenze), "@")) 'parameter-zeichen
        sbSql.Append(")")
        sbSql.Append(" END ")
        sbSql.Append(" ELSE ")
        sbSql.Append(" BEGIN ")
        ' The update also rewrites the key columns, using the same parameter values the WHERE
        ' matched on.
        sbSql.Append(" UPDATE abaLagerplatzBestandsgrenzen SET  ")
        sbSql.Append(lagerplatzBestandsgrenzenUpdateTemplate)
        sbSql.AppendFormat(" WHERE {0}", sClause)
        sbSql.Append(" END ")

        command = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString, True)

        ' Parameters are appended after the text is complete. One set serves the IF NOT EXISTS
        ' check, the insert and the update, because all three refer to the same names.
        lagerplatzBestandsgrenzenFillCommand(man, lpBestandsGrenze, command)

        Return command
    End Function

    ''' <summary>
    ''' Reads the view rows matching the arguments, joining place and Lagerort only to sort by
    ''' priority and Lagerkennung. The WHERE text comes from getVwMdeKommLagerFuellenBestandClause,
    ''' and this method then appends the same parameters again on its own command.
    ''' </summary>
    Public Shared Function VwMdeKommLagerFuellenBestandSelect(ByVal man As Mandant, ByVal lagerStandort As String, ByVal lagerKommissionierzone As String, ByVal lagerkennung As String, ByVal lagerplatzID As Integer, ByVal artikelnummer As String, ByVal auspraegungID As Integer, ByVal istNachfuellen As Boolean) As IGenericCommand
        Dim sbSql As New StringBuilder
        Dim command As IGenericCommand = Nothing
        Dim clause As String = String.Empty
        Dim hatPrio As Boolean = DataSchemaHelper.ColumnExists(
            man.MainDevice.RealConnection, man.MainDevice.RealTransaction, "ELBELORLagerorte", "USER_MdeKomPrio")

        sbSql.Append("SELECT abavwMdeKommLagerFuellenBestand.* ")
        sbSql.Append(" 	FROM abavwMdeKommLagerFuellenBestand ")
        ' The LEFT JOINs keep view rows whose place or Lagerort is missing. Such rows sort with
        ' priority 32767 and a NULL Lagerkennung.
        sbSql.Append(" 		LEFT JOIN ELBELORLagerplaetze p ON p.Mandant = abavwMdeKommLagerFuellenBestand.Mandant AND p.PlatzID = abavwMdeKommLagerFuellenBestand.PlatzID")
        sbSql.Append(" 		LEFT JOIN ELBELORLagerorte o ON o.Mandant = p.Mandant AND o.Lagerkennung = p.Lagerkennung")

        clause = getVwMdeKommLagerFuellenBestandClause(man, lagerStandort, lagerKommissionierzone, lagerkennung, lagerplatzID, artikelnummer, auspraegungID, istNachfuellen)
        sbSql.Append(" WHERE " & clause)

        ' The sort uses the view's own Standort and zone columns, but the priority and
        ' Lagerkennung of the joined Lagerort.
        sbSql.Append(" ORDER BY  abavwMdeKommLagerFuellenBestand.Mandant, abavwMdeKommLagerFuellenBestand.LagerStandort, abavwMdeKommLagerFuellenBestand.LagerKommissionierzone")
        If hatPrio Then
            sbSql.Append(" , ISNULL(o.USER_MdeKomPrio, 32767)")
        End If
        sbSql.Append(" , o.Lagerkennung")
        sbSql.Append(" , abavwMdeKommLagerFuellenBestand.Artikelnummer, abavwMdeKommLagerFuellenBestand.AuspraegungID")

        command = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString)
        ' These appends must match the conditions the clause builder emitted, which is why they
        ' use the same guards in the same places.
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        If Not String.IsNullOrEmpty(lagerStandort) Then
            command.AppendInParameter("LagerStandort", GetType(String), lagerStandort)
        End If
        If Not String.IsNullOrEmpty(lagerKommissionierzone) Then
            command.AppendInParameter("LagerKommissionierzone", GetType(String), lagerKommissionierzone)
        End If
        If Not String.IsNullOrEmpty(lagerkennung) Then
            command.AppendInParameter("Lagerkennung", GetType(String), lagerkennung)
        End If
        If Not Info.IsNullOrEmpty(lagerplatzID) Then
            command.AppendInParameter("PlatzID", GetType(Integer), lagerplatzID)
        End If
        If Not String.IsNullOrEmpty(artikelnummer) Then
            command.AppendInParameter("Artikelnummer", GetType(String), artikelnummer)
        End If
        command.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungID)

        Return command
    End Function

    ''' <summary>
    ''' Builds a WHERE fragment on the unaliased table name abaLagerplatzbestandsGrenzen, so it fits
    ''' statements that name the table without an alias, as the delete and save commands do.
    ''' Standort, zone and Lagerkennung are compared with the row's own columns only, without the
    ''' place and Lagerort fallbacks the selects use. A row whose Standort is NULL therefore never
    ''' matches a given Standort.
    ''' </summary>
    Public Shared Function getLagerplatzBestandsgrenzenClause(ByVal man As Mandant, ByVal lagerStandort As String, ByVal lagerKommissionierzone As String, ByVal lagerkennung As String, ByVal lagerplatzID As Integer, ByVal artikelnummer As String, ByVal auspraegungID As Integer, ByVal onlyActive As Boolean) As String
        Dim sbSql As New StringBuilder
        Dim command As IGenericCommand = Nothing

        sbSql.Append(" abaLagerplatzbestandsGrenzen.Mandant = @Mandant")
        If onlyActive Then
            sbSql.Append(" AND abaLagerplatzbestandsGrenzen.Aktiv = -1")
        End If
        If Not Info.IsNullOrEmpty(lagerplatzID) Then
            sbSql.Append(" AND abaLagerplatzbestandsGrenzen.PlatzID = @PlatzID")
        End If
        If Not String.IsNullOrEmpty(artikelnummer) Then
            sbSql.Append(" AND abaLagerplatzbestandsGrenzen.Artikelnummer = @Artikelnummer")
        End If
        ' This condition is again switched by artikelnummer, not by auspraegungID.
        If Not Info.IsNullOrEmpty(artikelnummer) Then
            sbSql.Append(" AND abaLagerplatzbestandsGrenzen.AuspraegungID = @AuspraegungID")
        End If
        If Not String.IsNullOrEmpty(lagerStandort) Then
            sbSql.Append(" AND abaLagerplatzbestandsGrenzen.Standort = @LagerStandort")
        End If
        If Not String.IsNullOrEmpty(lagerKommissionierzone) Then
            sbSql.Append(" AND abaLagerplatzbestandsGrenzen.Kommissionierzone = @LagerKommissionierzone")
        End If
        If Not String.IsNullOrEmpty(lagerkennung) Then
            sbSql.Append(" AND abaLagerplatzbestandsGrenzen.Lagerkennung = @Lagerkennung")
        End If

        ' The command is created only to append parameters to it. Its DynamicSql is returned, and
        ' the command object itself is not passed back.
        command = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString)
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)

        If Not Info.IsNullOrEmpty(lagerplatzID) Then
            command.AppendInParameter("PlatzID", GetType(Integer), lagerplatzID)
        End If
        If Not String.IsNullOrEmpty(artikelnummer) Then
            command.AppendInParameter("Artikelnummer", GetType(String), artikelnummer)
        End If
        command.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungID)
        If Not String.IsNullOrEmpty(lagerStandort) Then
            command.AppendInParameter("LagerStandort", GetType(String), lagerStandort)
        End If
        If Not String.IsNullOrEmpty(lagerKommissionierzone) Then
            command.AppendInParameter("LagerKommissionierzone", GetType(String), lagerKommissionierzone)
        End If
        If Not String.IsNullOrEmpty(lagerkennung) Then
            command.AppendInParameter("Lagerkennung", GetType(String), lagerkennung)
        End If

        Return command.DynamicSql
    End Function
    ''' <summary>
    ''' Follows the same pattern for the view: every condition names abavwMdeKommLagerFuellenBestand
    ''' in full, matching the unaliased FROM in VwMdeKommLagerFuellenBestandSelect.
    ''' </summary>
    Public Shared Function getVwMdeKommLagerFuellenBestandClause(ByVal man As Mandant, ByVal lagerStandort As String, ByVal lagerKommissionierzone As String, ByVal lagerkennung As String, ByVal lagerplatzID As Integer, ByVal artikelnummer As String, ByVal auspraegungID As Integer, ByVal istNachfuellen As Boolean) As String
        Dim sbSql As New StringBuilder
        Dim command As IGenericCommand = Nothing

        sbSql.Append(" abavwMdeKommLagerFuellenBestand.Mandant = @Mandant")
        If Not Info.IsNullOrEmpty(lagerplatzID) Then
            sbSql.Append(" AND abavwMdeKommLagerFuellenBestand.PlatzID = @PlatzID")
        End If
        If Not String.IsNullOrEmpty(artikelnummer) Then
            sbSql.Append(" AND abavwMdeKommLagerFuellenBestand.Artikelnummer = @Artikelnummer")
        End If
        ' As in the other clause builder, the variant condition depends on artikelnummer being
        ' given.
        If Not Info.IsNullOrEmpty(artikelnummer) Then
            sbSql.Append(" AND abavwMdeKommLagerFuellenBestand.AuspraegungID = @AuspraegungID")
        End If
        If Not String.IsNullOrEmpty(lagerStandort) Then
            sbSql.Append(" AND abavwMdeKommLagerFuellenBestand.LagerStandort = @LagerStandort")
        End If
        If Not String.IsNullOrEmpty(lagerKommissionierzone) Then
            sbSql.Append(" AND abavwMdeKommLagerFuellenBestand.LagerKommissionierzone = @LagerKommissionierzone")
        End If
        If Not String.IsNullOrEmpty(lagerkennung) Then
            sbSql.Append(" AND abavwMdeKommLagerFuellenBestand.Lagerkennung = @Lagerkennung")
        End If
        ' With istNachfuellen False, no IstNachfuellen condition is added, so rows in both states
        ' are returned, not only the rows without the flag.
        If istNachfuellen Then
            sbSql.Append(" AND abavwMdeKommLagerFuellenBestand.IstNachfuellen = -1")
        End If

        ' As in getLagerplatzBestandsgrenzenClause, this command exists only so that its
        ' DynamicSql can be returned.
        command = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString)
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        If Not Info.IsNullOrEmpty(lagerplatzID) Then
            command.AppendInParameter("PlatzID", GetType(Integer), lagerplatzID)
        End If
        If Not String.IsNullOrEmpty(artikelnummer) Then
            command.AppendInParameter("Artikelnummer", GetType(String), artikelnummer)
        End If
        command.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungID)
        If Not String.IsNullOrEmpty(lagerStandort) Then
            command.AppendInParameter("LagerStandort", GetType(String), lagerStandort)
        End If
        If Not String.IsNullOrEmpty(lagerKommissionierzone) Then
            command.AppendInParameter("LagerKommissionierzone", GetType(String), lagerKommissionierzone)
        End If
        If Not String.IsNullOrEmpty(lagerkennung) Then
            command.AppendInParameter("Lagerkennung", GetType(String), lagerkennung)
        End If

        Return command.DynamicSql
    End Function

    ''' <summary>
    ''' Gives the SET list for all nine stored columns, key columns included. Its parameter names
    ''' must match those appended in lagerplatzBestandsgrenzenFillCommand.
    ''' </summary>
    Private Shared Function lagerplatzBestandsgrenzenUpdateTemplate() As String
        Dim sbResult As New StringBuilder

        sbResult.Append(" Mandant = @Mandant")
        sbResult.Append(", PlatzID = @PlatzID")
        sbResult.Append(", Artikelnummer = @Artikelnummer")
        sbResult.Append(", AuspraegungID = @AuspraegungID")
        sbResult.Append(", Mindestbestand = @Mindestbestand")
        sbResult.Append(", MaximalMenge = @MaximalMenge")
        sbResult.Append(", Gebindefaktor = @Gebindefaktor")
        sbResult.Append(", KommAusVorratAbMenge = @KommAusVorratAbMenge")
        sbResult.Append(", Aktiv = @Aktiv")

        Return sbResult.ToString
    End Function

    ''' <summary>
    ''' Gives the column list with a {0} prefix placeholder before each name. The save command
    ''' formats it twice to produce the column list and the matching VALUES list.
    ''' </summary>
    Private Shared Function lagerplatzBestandsgrenzenInsertTemplate(ByVal lpBestandsGrenze As abaLagerplatzbestandsGrenze) As String
        Dim sbResult As New StringBuilder

        sbResult.Append(" {0}Mandant")
        sbResult.Append(", {0}PlatzID")
        sbResult.Append(", {0}Artikelnummer")
        sbResult.Append(", {0}AuspraegungID")
        sbResult.Append(", {0}Mindestbestand")
        sbResult.Append(", {0}MaximalMenge")
        sbResult.Append(", {0}Gebindefaktor")
        sbResult.Append(", {0}KommAusVorratAbMenge")
        sbResult.Append(", {0}Aktiv")

        Return sbResult.ToString
    End Function

    ''' <summary>
    ''' Appends one parameter per column used by the insert and update templates: Int16 for Mandant
    ''' and Aktiv, Integer for PlatzID and AuspraegungID, String for Artikelnummer, and Decimal for
    ''' the four quantities.
    ''' </summary>
    Private Shared Sub lagerplatzBestandsgrenzenFillCommand(ByVal man As Mandant, ByVal lpBestandsGrenze As abaLagerplatzbestandsGrenze, ByVal command As IGenericCommand)
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        command.AppendInParameter("PlatzID", GetType(Integer), lpBestandsGrenze.PlatzID)
        command.AppendInParameter("Artikelnummer", GetType(String), lpBestandsGrenze.Artikelnummer)
        command.AppendInParameter("AuspraegungID", GetType(Integer), lpBestandsGrenze.AuspraegungId)
        command.AppendInParameter("Mindestbestand", GetType(Decimal), lpBestandsGrenze.Mindestbestand)
        command.AppendInParameter("MaximalMenge", GetType(Decimal), lpBestandsGrenze.MaximalMenge)
        command.AppendInParameter("Gebindefaktor", GetType(Decimal), lpBestandsGrenze.Gebindefaktor)
        command.AppendInParameter("KommAusVorratAbMenge", GetType(Decimal), lpBestandsGrenze.KommAusVorratAbMenge)
        ' CShort turns True into -1 and False into 0, the same -1 that the selects test with Aktiv
        ' = -1.
        command.AppendInParameter("Aktiv", GetType(Int16), CShort(lpBestandsGrenze.Aktiv))
    End Sub


End Class
