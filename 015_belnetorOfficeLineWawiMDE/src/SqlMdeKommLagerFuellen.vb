' Builds the SQL used to fill a picking storage from open MDE target documents. The functions are
' shared and keep no state. Each command is created from the Mandant's MainDevice cast to
' GenericDevice, and its values are bound as named parameters. Rows in the
' abaTmpMdeKommissionierlagerFuellen temp tables (base, Bestand, BestandChargen) are keyed by
' ConnID, so the same connectionId has to be passed when those tables are cleared and later read.
' Two string builders produce the WHERE clause and the SELECT that find qualifying open target
' documents. The stock and batch queries read the ELBELOR stock tables with ReadUncommitted hints.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi
Imports System.Text
Imports Renlarex.Core.Tools

''' <summary> 
''' SqlMdeKommLagerFuellen enthält alle SQL-Strings zu MdeKommLagerFuellen
''' </summary>
Public Class SqlMdeKommLagerFuellen
	''' <summary>
	''' Baut das SQL-Kommando zum Löschen für alle Tabellen spezifischen Daten die zur connectionId gehören.
	''' </summary>
	''' <param name="man">mandant</param>
	''' <param name="connectionId">connectionId</param>
	''' <returns>SQL-Kommando-Objekt vom Typ IGenericCommand</returns>
	Friend Shared Function GetClearTablesCommand(ByVal man As Mandant, ByVal connectionId As Integer) As IGenericCommand
		' Passes an empty clause, so the first DELETE gets no extra condition and all three temp
		' tables are cleared for the whole connection.
		Return GetClearTablesCommand(man, connectionId, "")
	End Function

	''' <summary>
	''' Baut das SQL-Kommando zum Löschen für alle Tabellen spezifischen Daten die zur connectionId gehören.
	''' </summary>
	''' <param name="man">mandant</param>
	''' <param name="connectionId">connectionId</param>
	''' <param name="clause">Clause</param>
	''' <returns>SQL-Kommando-Objekt vom Typ IGenericCommand</returns>
	Friend Shared Function GetClearTablesCommand(ByVal man As Mandant, ByVal connectionId As Integer, ByVal clause As String) As IGenericCommand
		' The three DELETE statements go into one command text separated by line breaks, so they
		' run as one batch with a single shared @ConnID parameter.
		Dim sbSql As New StringBuilder()

		sbSql.Append(" DELETE FROM abaTmpMdeKommissionierlagerFuellen WHERE ConnID=@ConnID")
		' A non-blank clause is appended as raw SQL text after "and". It narrows only the DELETE
		' on the base table, while the Bestand and BestandChargen tables are still cleared
		' completely for the connection.
		If (Not String.IsNullOrWhiteSpace(clause)) Then
			sbSql.AppendFormat(" and {0}", clause)
		End If
		sbSql.Append(Environment.NewLine)
		sbSql.Append(" DELETE FROM abaTmpMdeKommissionierlagerFuellenBestand WHERE ConnID=@ConnID")
		sbSql.Append(Environment.NewLine)
		sbSql.Append(" DELETE FROM abaTmpMdeKommissionierlagerFuellenBestandChargen WHERE ConnID=@ConnID")

		' The CType cast throws an InvalidCastException when man.MainDevice is not a
		' GenericDevice. Every command builder below relies on the same cast.
		Dim command As IGenericCommand = CType(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sbSql.ToString())
		command.AppendInParameter("ConnID", GetType(Short), connectionId)

		Return command
	End Function

	''' <summary>
	''' Baut das SQL-Kommando zum Laden der Daten aus der Tabelle abaTmpMdeKommissionierlagerFuellenBestand.
	''' </summary>
	Friend Shared Function GetKommLagerFuellenBestandSelectCommand(ByVal man As Mandant, ByVal connectionId As Integer, ByVal orderByLager As Boolean) As IGenericCommand
		Dim sbSql As New StringBuilder()

		sbSql.Append("SELECT * FROM abaTmpMdeKommissionierlagerFuellenBestand")
		sbSql.Append(" WHERE ConnID=@ConnID")

		' Without orderByLager the rows come back in no guaranteed order. With it they are sorted
		' by storage, place, article and variant.
		If (orderByLager) Then
			sbSql.Append(" ORDER BY Lagerkennung, PlatzID, Artikelnummer, AuspraegungID")
		End If

		Dim command As IGenericCommand = CType(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sbSql.ToString())
		command.AppendInParameter("ConnID", GetType(Short), connectionId)

		Return command
	End Function

	''' <summary>
	''' Baut das SQL-Kommando zum Laden der Daten aus der Tabelle abaTmpMdeKommissionierlagerFuellenBestandChargen.
	''' </summary>
	Friend Shared Function GetKommLagerFuellenBestandChargenSelectCommand(ByVal man As Mandant, ByVal connectionId As Integer) As IGenericCommand
		Dim sbSql As New StringBuilder()

		sbSql.Append("SELECT * FROM abaTmpMdeKommissionierlagerFuellenBestandChargen")
		sbSql.Append(" WHERE ConnID=@ConnID")

		Dim command As IGenericCommand = CType(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sbSql.ToString())
		command.AppendInParameter("ConnID", GetType(Short), connectionId)

		Return command
	End Function

	''' <summary>
	''' Baut das SQL-Kommando zum Laden der Daten aus der Tabelle abaTmpMdeKommissionierlagerFuellenBestandChargen nach Artikel/Auspragung/Platz.
	''' </summary>
	Friend Shared Function GetKommLagerFuellenBestandChargenSelectCommand(ByVal man As Mandant, ByVal connectionId As Integer, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal platzId As Integer) As IGenericCommand
		Dim sbSql As New StringBuilder()

		sbSql.Append("SELECT * FROM abaTmpMdeKommissionierlagerFuellenBestandChargen")
		sbSql.Append(" WHERE ConnID=@ConnID")
		sbSql.Append(" AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID")
		' With platzId 0 or negative, the place condition is left out and the batches of the
		' article and variant on every place are returned.
		If (platzId > 0) Then
			sbSql.Append(" AND PlatzID = @PlatzID")
		End If

           Dim command As IGenericCommand = Nothing
           command = CType(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sbSql.ToString())
		command.AppendInParameter("ConnID", GetType(Short), connectionId)
		command.AppendInParameter("Artikelnummer", GetType(String), artikel)
		command.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
		' The PlatzID parameter is appended in every case, but the SQL text references it only
		' when platzId > 0.
		command.AppendInParameter("PlatzID", GetType(Integer), platzId)

		Return command
	End Function

	''' <summary>
	''' Baut das SQL-Kommando zum Laden der Lagerbedarfe.
	''' </summary>
	Friend Shared Function GetKommLagerFuellenBedarfSelectCommand(ByVal man As Mandant, ByVal connectionId As Integer, ByVal mdeLagerMode As MdeKommLagerFuellen.MdeLagerMode) As IGenericCommand
		Dim sbSql As New StringBuilder()

		' The mode decides which target columns form the grouping key. Each query returns one
		' demand row per group, with the other target column reduced by MIN. A mode value that
		' matches no Case leaves the builder empty, so the command text is empty.
		Select Case mdeLagerMode
			' The Standort and Kommissionierzone modes build identical SQL. There is one row per
			' article and variant, carrying the smallest target storage and the smallest target
			' place among its demand rows.
			Case MdeKommLagerFuellen.MdeLagerMode.LagerModeStandort
				sbSql.Append("SELECT MIN(ZielLagerkennung) AS ZielLagerkennung, MIN(ZiellagerplatzID) AS ZiellagerplatzID, Artikelnummer, AuspraegungID")
                   sbSql.Append(" FROM abaTmpMdeKommissionierlagerFuellen")
                   sbSql.Append(" WHERE ConnID=@ConnID")
				sbSql.Append(" GROUP BY Artikelnummer, AuspraegungID")
				sbSql.Append(" ORDER BY MIN(ZielLagerkennung), Artikelnummer, AuspraegungID")

			Case MdeKommLagerFuellen.MdeLagerMode.LagerModeKommissionierzone
				sbSql.Append("SELECT MIN(ZielLagerkennung) AS ZielLagerkennung, MIN(ZiellagerplatzID) AS ZiellagerplatzID, Artikelnummer, AuspraegungID")
                   sbSql.Append(" FROM abaTmpMdeKommissionierlagerFuellen")
                   sbSql.Append(" WHERE ConnID=@ConnID")
				sbSql.Append(" GROUP BY Artikelnummer, AuspraegungID")
				sbSql.Append(" ORDER BY MIN(ZielLagerkennung), Artikelnummer, AuspraegungID")

               ' One row per target storage, article and variant. For example, the same article
               ' needed in storages L1 and L2 yields two rows, each with the lowest target place
               ' ID found in that storage.
               Case MdeKommLagerFuellen.MdeLagerMode.LagerModeLager
				sbSql.Append("SELECT ZielLagerkennung, MIN(ZiellagerplatzID) AS ZiellagerplatzID, Artikelnummer, AuspraegungID")
                   sbSql.Append(" FROM abaTmpMdeKommissionierlagerFuellen")
                   sbSql.Append(" WHERE ConnID=@ConnID")
				sbSql.Append(" GROUP BY ZielLagerkennung, Artikelnummer, AuspraegungID")
				sbSql.Append(" ORDER BY ZielLagerkennung, Artikelnummer, AuspraegungID")

			' One row per target place, article and variant, with the smallest target storage
			' among those rows.
			Case MdeKommLagerFuellen.MdeLagerMode.LagerModeLagerplatz
				sbSql.Append("SELECT MIN(ZielLagerkennung) AS ZielLagerkennung, ZiellagerplatzID, Artikelnummer, AuspraegungID")
                   sbSql.Append(" FROM abaTmpMdeKommissionierlagerFuellen")
                   sbSql.Append(" WHERE ConnID=@ConnID")
				sbSql.Append(" GROUP BY ZiellagerplatzID, Artikelnummer, AuspraegungID")
				sbSql.Append(" ORDER BY ZiellagerplatzID, Artikelnummer, AuspraegungID")

		End Select

           Dim command As IGenericCommand = Nothing
           command = CType(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sbSql.ToString())
		command.AppendInParameter("ConnID", GetType(Short), connectionId)

		Return command
	End Function

	''' <summary>
	''' Baut das SQL-Kommando zum Laden der Menge aller Artikel
	''' </summary>
	Friend Shared Function GetKommLagerFuellenBedarfSelectMengenSummeCommand(ByVal man As Mandant, ByVal connectionId As Integer) As IGenericCommand
		Dim sbSql As New StringBuilder()
		' Both sums cover every demand row of the connection. With no rows, SQL returns NULL for
		' each sum instead of 0.
		sbSql.Append("SELECT SUM(MengeLager) AS MengeLagerGesamt, SUM(MengeBasis) AS MengeBasisGesamt")
           sbSql.Append(" FROM abaTmpMdeKommissionierlagerFuellen")
           sbSql.Append(" WHERE ConnID=@ConnID")

		Dim command As IGenericCommand = CType(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sbSql.ToString())
		command.AppendInParameter("ConnID", GetType(Short), connectionId)

		Return command
	End Function

	''' <summary>
	''' Baut das SQL-Kommando zum Laden der Artikeln
	''' </summary>
	Friend Shared Function GetKommLagerFuellenBedarfSelectAlleArtikelCommand(ByVal man As Mandant, ByVal connectionId As Integer) As IGenericCommand
           Dim sbSql As New StringBuilder()

		' DISTINCT collapses demand rows for the same article and variant on different targets
		' into a single pair.
		sbSql.Append("SELECT DISTINCT Artikelnummer, AuspraegungID")
           sbSql.Append(" FROM abaTmpMdeKommissionierlagerFuellen")
           sbSql.Append(" WHERE ConnID=@ConnID")

		Dim command As IGenericCommand = CType(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sbSql.ToString())
		command.AppendInParameter("ConnID", GetType(Short), connectionId)

		Return command
	End Function

	''' <summary>
	''' Baut das SQL-Kommando zum Laden der "chargenpflichtigen" Artikeln.
	''' </summary>
	Friend Shared Function GetKommLagerFuellenBedarfSelectAlleArtikelMitChargenpflichtCommand(ByVal man As Mandant, ByVal connectionId As Integer) As IGenericCommand
		Dim sbSql As New StringBuilder()

		sbSql.Append("SELECT DISTINCT t.Artikelnummer, t.AuspraegungID")
		sbSql.Append(" FROM abaTmpMdeKommissionierlagerFuellen AS t")
		' The join matches article rows by Mandant and Artikelnummer only. The WHERE clause then
		' keeps only articles whose Chargenpflicht is 3.
		sbSql.Append(" INNER JOIN ELBELORArtikel AS a  ON a.Mandant = t.Mandant AND a.Artikelnummer = t. Artikelnummer")
		sbSql.Append(" WHERE t.ConnID=@ConnID")
		sbSql.Append(" AND a.Chargenpflicht = 3")

		Dim command As IGenericCommand = CType(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sbSql.ToString())
		command.AppendInParameter("ConnID", GetType(Short), connectionId)

		Return command
	End Function

	''' <summary>
	''' Liefert die WHERE-Klausel der offenen MDE-Sollbelege für die Bedarfsermittlung
	''' </summary>
	''' <param name="istModusKommissionierlagerFuellenMitPickplatz">Besagt mit oder ohne Option "mit Pickplatz"</param>
	''' <param name="bLagerplatzFilterAllePositionen">True, wenn alle Position den Platz haben, False wenn damit gefiltert wird.</param>
	Friend Shared Function GetRecordsourceClauseByBedarf(ByVal man As Mandant _
										, ByVal bEk As Boolean, ByVal bVk As Boolean, ByVal bLager As Boolean, ByVal bKom As Boolean, ByVal bPps As Boolean _
										, ByVal sUserFilterMdeBelegarten As String _
										, ByVal lMdeKommLagerPropertyId As Integer _
										, ByVal nMdeQuellbelegartenLieferterminZeitraumTage As Short _
										, ByVal bMitTabName As Boolean _
                                           , ByVal istModusKommissionierlagerFuellenMitPickplatz As Boolean _
                                           , ByVal bLagerplatzFilterAllePositionen As Boolean _
										, Optional ByVal lZielLp As Integer = 0 _
										, Optional ByVal sZiellager As String = "" _
                                           , Optional ByVal sZielStandort As String = "" _
                                           , Optional ByVal sZielKommissionierzone As String = "" _
										) As String

           Dim sAbaMdeQuellbelegart, sUserFilter, sKommLagerFuellen, sECSql As String
           Dim sPickplatzVorhanden As StringBuilder
           Dim sbMandantSql As StringBuilder
		sAbaMdeQuellbelegart = ""

		' The group starts as the false term (1 = 2) so that each selected flag can be appended
		' with OR. For example, bEk and bKom give "((1 = 2) OR (IstEKBeleg = -1) OR
		' (IstKommissionierung = -1))". With no flag set the group stays false, so no document
		' type matches.
		sECSql = "((1 = 2)"
		If bEk Then
			sECSql &= " OR (IstEKBeleg = -1)"
		End If
		If bVk Then
			sECSql &= " OR (IstVKBeleg = -1)"
		End If
		If bLager Then
			sECSql &= " OR (IstLagerbewegung = -1)"
		End If
		If bKom Then
			sECSql &= " OR (IstKommissionierung = -1)"
		End If
		If bPps Then
			sECSql &= " OR (IstPps = -1)"
		End If
		sECSql &= ")"
		' The active condition is ANDed to the whole OR group, so only active document types whose
		' selected flag columns hold -1 qualify.
		sECSql = SqlStrings.ClauseAnd(sECSql, "(Aktiv = -1)", True)
		' Target documents are restricted to those whose MdeBelegkennzeichen appears in the
		' abaMdeBelegarten rows selected above.
		sAbaMdeQuellbelegart = "(MdeBelegkennzeichen IN (SELECT Kennzeichen FROM abaMdeBelegarten WHERE " + sECSql + "))"

		'MDE-Benutzerfilter
		sUserFilter = ""
		' An empty user filter adds nothing. A list without a leading quote is first turned into
		' an SQL value list by MdeBasicFunctions.ValueListToSqlValueList, using a comma as
		' separator. A list that starts with a quote is inserted into IN (...) unchanged.
		If Len(sUserFilterMdeBelegarten) > 0 Then
               'Dieser wurde mit Hochkommata zusammengebaut.
               If Left(sUserFilterMdeBelegarten, 1) <> "'" Then
                   sUserFilter = MdeBasicFunctions.ValueListToSqlValueList(sUserFilterMdeBelegarten, ",")
                   sUserFilter = "(MdeBelegkennzeichen IN (" + sUserFilter + "))"
               Else
                   sUserFilter = "(MdeBelegkennzeichen IN (" + sUserFilterMdeBelegarten + "))"
               End If
           End If

		sKommLagerFuellen = ""

		' A property id of zero or less skips this filter. Otherwise a document qualifies if it
		' has a 'KommLagerId' property whose Wert equals the id as text (for example, id 7
		' compares Wert with '7'). It also qualifies if it has no property rows at all.
		If lMdeKommLagerPropertyId > 0 Then
			sKommLagerFuellen += " ("
			sKommLagerFuellen += " EXISTS (select 1 from abaMdeBelegeEigenschaften WITH(ReadUncommitted)"
               sKommLagerFuellen += " WHERE abaMdeBelegeEigenschaften.Mandant = abaMdeBelege.Mandant"
               sKommLagerFuellen += "  AND abaMdeBelegeEigenschaften.MachineID = abaMdeBelege.MachineID"
               sKommLagerFuellen += "  AND abaMdeBelegeEigenschaften.SessionID = abaMdeBelege.SessionID"
               sKommLagerFuellen += "  AND abaMdeBelegeEigenschaften.MdeBelID = abaMdeBelege.MdeBelID"
               sKommLagerFuellen += "  AND abaMdeBelegeEigenschaften.MdeBelID = abaMdeBelege.MdeBelID"
               sKommLagerFuellen += "  AND abaMdeBelegeEigenschaften.Eigenschaft = 'KommLagerId'"
               sKommLagerFuellen += "  AND abaMdeBelegeEigenschaften.Wert = '" & CStr(lMdeKommLagerPropertyId) & "'"
               sKommLagerFuellen += ")"
               sKommLagerFuellen += " OR "
               ' This second subquery has no Eigenschaft condition. A document that has any
               ' property row, but no matching 'KommLagerId', therefore fails both branches.
               sKommLagerFuellen += " NOT EXISTS (select 1 from abaMdeBelegeEigenschaften WITH(ReadUncommitted)"
               sKommLagerFuellen += " WHERE abaMdeBelegeEigenschaften.Mandant = abaMdeBelege.Mandant"
               sKommLagerFuellen += "  AND abaMdeBelegeEigenschaften.MachineID = abaMdeBelege.MachineID"
               sKommLagerFuellen += "  AND abaMdeBelegeEigenschaften.SessionID = abaMdeBelege.SessionID"
               sKommLagerFuellen += "  AND abaMdeBelegeEigenschaften.MdeBelID = abaMdeBelege.MdeBelID"
               sKommLagerFuellen += "  AND abaMdeBelegeEigenschaften.MdeBelID = abaMdeBelege.MdeBelID"
			sKommLagerFuellen += ")"
			sKommLagerFuellen += ")"
		End If

           sPickplatzVorhanden = New StringBuilder
           ' In Pickplatz mode a document qualifies only when at least one of its positions refers
           ' to an article with a non-zero USER_PickPlatzID. Otherwise this builder stays empty
           ' and is skipped when the clause is assembled.
           If istModusKommissionierlagerFuellenMitPickplatz Then
               sPickplatzVorhanden.Append(" EXISTS(")
               sPickplatzVorhanden.Append(" SELECT 1 FROM abaMdeBelegePositionen WITH(ReadUncommitted)")
               sPickplatzVorhanden.Append(" INNER JOIN ELBELORArtikel WITH(ReadUncommitted)")
               sPickplatzVorhanden.Append(" ON ELBELORArtikel.Mandant = abaMdeBelegePositionen.Mandant")
               sPickplatzVorhanden.Append(" AND ELBELORArtikel.Artikelnummer = abaMdeBelegePositionen.Artikelnummer")
               sPickplatzVorhanden.Append(" WHERE abaMdeBelegePositionen.Mandant = abaMdeBelege.Mandant")
               sPickplatzVorhanden.Append(" AND abaMdeBelegePositionen.MachineID = abaMdeBelege.MachineID")
               sPickplatzVorhanden.Append(" AND abaMdeBelegePositionen.SessionID = abaMdeBelege.SessionID")
               sPickplatzVorhanden.Append(" AND abaMdeBelegePositionen.MdeBelID = abaMdeBelege.MdeBelID")
               sPickplatzVorhanden.Append(" AND (ELBELORArtikel.USER_PickPlatzID <> 0)")
               sPickplatzVorhanden.Append(")")   'EXISTS
           End If

           'from SQL
           sbMandantSql = New StringBuilder()
           ' The Mandant id is formatted into the text rather than bound. Only target documents
           ' (IstSollbeleg = -1) that are neither processed (IstBearbeitet = 0) nor finished
           ' (IstVerarbeitet = 0) are considered.
           sbMandantSql.AppendFormat("(abaMdeBelege.Mandant = {0})", man.Id)
		sbMandantSql.Append("  AND (abaMdeBelege.IstSollbeleg = -1)")
           sbMandantSql.Append("  AND (abaMdeBelege.IstBearbeitet = 0)")    'Restmenge ist gezogen. Daher muss die Quellposition auf bearbeitet stehen. 
           sbMandantSql.Append("  AND (abaMdeBelege.IstVerarbeitet = 0)")
		' A positive day count limits the documents by delivery date. A missing Liefertermin
		' counts as today, so it is always inside the window. For example, 3 includes overdue
		' documents and those due within the next three days.
		If nMdeQuellbelegartenLieferterminZeitraumTage > 0 Then
			sbMandantSql.AppendFormat(" and isnull(abaMdeBelege.Liefertermin, GetDate()) <= DateAdd(Day, {0}, GetDate())", nMdeQuellbelegartenLieferterminZeitraumTage)
		End If

           Dim sDauerhafteLpFilter As New StringBuilder
           ' The target filter is built when any target value is set. Only the first non-empty one
           ' is used, in the order place, storage, location (Standort), then picking zone, because
           ' the branches below form an ElseIf chain.
           If lZielLp > 0 OrElse Not Info.IsNullOrEmpty(sZiellager) OrElse Not Info.IsNullOrEmpty(sZielStandort) OrElse Not Info.IsNullOrEmpty(sZielKommissionierzone) Then
               'Wir nehmen nur die Quellpositionen die noch nicht kommissioniert wurden
               sDauerhafteLpFilter.Append(" EXISTS(")
               sDauerhafteLpFilter.Append(" SELECT 1 FROM abaMdeBelegePositionen WITH(ReadUncommitted)")
               sDauerhafteLpFilter.Append(" WHERE abaMdeBelegePositionen.Mandant = abaMdeBelege.Mandant")
               sDauerhafteLpFilter.Append(" AND abaMdeBelegePositionen.MachineID = abaMdeBelege.MachineID")
               sDauerhafteLpFilter.Append(" AND abaMdeBelegePositionen.SessionID = abaMdeBelege.SessionID")
               sDauerhafteLpFilter.Append(" AND abaMdeBelegePositionen.MdeBelID = abaMdeBelege.MdeBelID")
               ' A position matches when either its own LagerplatzID or its HerkunftsLPKennung
               ' equals the target place. With bLagerplatzFilterAllePositionen set, each side
               ' additionally gets a negated inequality on the same column.
               If lZielLp > 0 Then
                   sDauerhafteLpFilter.Append(" AND ( ")
                   sDauerhafteLpFilter.Append("(")
                   sDauerhafteLpFilter.AppendFormat("(abaMdeBelegePositionen.LagerplatzID = {0})", lZielLp)
                   If (bLagerplatzFilterAllePositionen) Then
                       sDauerhafteLpFilter.AppendFormat(" AND NOT(abaMdeBelegePositionen.LagerplatzID <> {0})", lZielLp)
                   End If
                   sDauerhafteLpFilter.Append(") OR (")
                   sDauerhafteLpFilter.AppendFormat("(abaMdeBelegePositionen.HerkunftsLPKennung = {0})", lZielLp)
                   If (bLagerplatzFilterAllePositionen) Then
                       sDauerhafteLpFilter.AppendFormat(" AND NOT(abaMdeBelegePositionen.HerkunftsLPKennung <> {0})", lZielLp)
                   End If
                   sDauerhafteLpFilter.Append(")")
                   sDauerhafteLpFilter.Append(" )")
               ElseIf Not Info.IsNullOrEmpty(sZiellager) Then
                   ' The template's placeholders are filled in. $MANDANT$ becomes the outer
                   ' position's Mandant column, which ties the subquery to that row. $ZIELLAGER$
                   ' becomes the storage code converted by SqlStrings.ToSqlString.
                   Dim sWhereZielLagerLsText As String = "SELECT PlatzID FROM ELBELORLagerplaetze WHERE Mandant = $MANDANT$ AND Lagerkennung = $ZIELLAGER$"
                   sWhereZielLagerLsText = sWhereZielLagerLsText.CustomReplace("abaMdeBelegePositionen.Mandant", "$MANDANT$")
                   sWhereZielLagerLsText = sWhereZielLagerLsText.CustomReplace(SqlStrings.ToSqlString(sZiellager), "$ZIELLAGER$")

                   sDauerhafteLpFilter.Append(" AND ( ")
                   sDauerhafteLpFilter.Append("(")
                   ' The same pattern as the place branch, except that the position's place or
                   ' origin place must be one of the places of the target storage.
                   sDauerhafteLpFilter.Append("(abaMdeBelegePositionen.LagerplatzID IN (" & sWhereZielLagerLsText & "))")
                   If (bLagerplatzFilterAllePositionen) Then
                       sDauerhafteLpFilter.Append(" AND NOT(abaMdeBelegePositionen.LagerplatzID NOT IN (" & sWhereZielLagerLsText & "))")
                   End If
                   sDauerhafteLpFilter.Append(") OR (")
                   sDauerhafteLpFilter.Append("(abaMdeBelegePositionen.HerkunftsLPKennung IN (" & sWhereZielLagerLsText & "))")
                   If (bLagerplatzFilterAllePositionen) Then
                       sDauerhafteLpFilter.Append(" AND NOT(abaMdeBelegePositionen.HerkunftsLPKennung NOT IN (" & sWhereZielLagerLsText & "))")
                   End If
                   sDauerhafteLpFilter.Append(")")
                   sDauerhafteLpFilter.Append(" )")
               ElseIf Not Info.IsNullOrEmpty(sZielStandort) Then
                   ' The places of every storage whose storage location (Lagerort) has the
                   ' requested USER_Standort are collected. The nested subquery matches the
                   ' storage location's Mandant to the place's own Mandant.
                   Dim sWhereZielStandortLsText As String = "SELECT PlatzID FROM ELBELORLagerplaetze WHERE Mandant = $MANDANT$ AND Lagerkennung IN (SELECT t.Lagerkennung FROM ELBELORLagerorte t WHERE t.Mandant = ELBELORLagerplaetze.Mandant AND t.USER_Standort = $ZIELSTANDORT$)"
                   sWhereZielStandortLsText = sWhereZielStandortLsText.CustomReplace("abaMdeBelegePositionen.Mandant", "$MANDANT$")
                   sWhereZielStandortLsText = sWhereZielStandortLsText.CustomReplace(SqlStrings.ToSqlString(sZielStandort), "$ZIELSTANDORT$")

                   sDauerhafteLpFilter.Append(" AND ( ")
                   sDauerhafteLpFilter.Append("(")
                   sDauerhafteLpFilter.Append("(abaMdeBelegePositionen.LagerplatzID IN (" & sWhereZielStandortLsText & "))")
                   If (bLagerplatzFilterAllePositionen) Then
                       sDauerhafteLpFilter.Append(" AND NOT(abaMdeBelegePositionen.LagerplatzID NOT IN (" & sWhereZielStandortLsText & "))")
                   End If
                   sDauerhafteLpFilter.Append(") OR (")
                   sDauerhafteLpFilter.Append("(abaMdeBelegePositionen.HerkunftsLPKennung IN (" & sWhereZielStandortLsText & "))")
                   If (bLagerplatzFilterAllePositionen) Then
                       sDauerhafteLpFilter.Append(" AND NOT(abaMdeBelegePositionen.HerkunftsLPKennung NOT IN (" & sWhereZielStandortLsText & "))")
                   End If
                   sDauerhafteLpFilter.Append(")")
                   sDauerhafteLpFilter.Append(" )")
               ElseIf Not Info.IsNullOrEmpty(sZielKommissionierzone) Then

                   ' A place's picking zone is its own USER_Kommissionierzone. When that is NULL,
                   ' the zone of its storage location is used through isnull.
                   Dim sWhereZielKommissionierzoneLsText As String = "SELECT distinct lp.PlatzID FROM ELBELORLagerplaetze lp with (readuncommitted) inner join ELBELORLagerorte lo with (readuncommitted) on lo.Mandant = lp.Mandant and lo.Lagerkennung = lp.Lagerkennung"
                   sWhereZielKommissionierzoneLsText &= " WHERE lp.Mandant = $MANDANT$ AND isnull(lp.USER_Kommissionierzone, lo.USER_Kommissionierzone) = $ZIELKOMMISSIONIERZONE$"
                   sWhereZielKommissionierzoneLsText = sWhereZielKommissionierzoneLsText.CustomReplace("abaMdeBelegePositionen.Mandant", "$MANDANT$")
                   sWhereZielKommissionierzoneLsText = sWhereZielKommissionierzoneLsText.CustomReplace(SqlStrings.ToSqlString(sZielKommissionierzone), "$ZIELKOMMISSIONIERZONE$")

                   sDauerhafteLpFilter.Append(" AND ( ")
                   sDauerhafteLpFilter.Append("(")
                   sDauerhafteLpFilter.Append("(abaMdeBelegePositionen.LagerplatzID IN (" & sWhereZielKommissionierzoneLsText & "))")
                   If (bLagerplatzFilterAllePositionen) Then
                       sDauerhafteLpFilter.Append(" AND NOT(abaMdeBelegePositionen.LagerplatzID NOT IN (" & sWhereZielKommissionierzoneLsText & "))")
                   End If
                   sDauerhafteLpFilter.Append(") OR (")
                   sDauerhafteLpFilter.Append("(abaMdeBelegePositionen.HerkunftsLPKennung IN (" & sWhereZielKommissionierzoneLsText & "))")
                   If (bLagerplatzFilterAllePositionen) Then
                       sDauerhafteLpFilter.Append(" AND NOT(abaMdeBelegePositionen.HerkunftsLPKennung NOT IN (" & sWhereZielKommissionierzoneLsText & "))")
                   End If
                   sDauerhafteLpFilter.Append(")")
                   sDauerhafteLpFilter.Append(" )")
               End If

               ' The quantity condition sits inside the EXISTS, so the matching position itself
               ' must have a non-zero MengeBasis.
               sDauerhafteLpFilter.Append(" AND abaMdeBelegePositionen.MengeBasis <> 0")

               ' Closes the EXISTS opened for the target filter.
               sDauerhafteLpFilter.Append(")")
           End If

           ' The clause is assembled from the Mandant and open-document conditions, then the
           ' document-type subquery, then the optional user, target, Pickplatz and property
           ' filters. Each optional part is ANDed only when it is non-empty.
           Dim sWhere As String = sbMandantSql.ToString()
           sWhere = SqlStrings.ClauseAnd(sWhere, sAbaMdeQuellbelegart, True)
           sWhere = SqlStrings.ClauseAnd(sWhere, sUserFilter, (Len(sUserFilter) > 0))
           sWhere = SqlStrings.ClauseAnd(sWhere, sDauerhafteLpFilter.ToString(), sDauerhafteLpFilter.Length > 0)
           sWhere = SqlStrings.ClauseAnd(sWhere, sPickplatzVorhanden.ToString(), (sPickplatzVorhanden.Length > 0))
           sWhere = SqlStrings.ClauseAnd(sWhere, sKommLagerFuellen, (Len(sKommLagerFuellen) > 0))

           ' Without table names, every "abaMdeBelegarten." and "abaMdeBelege." prefix is removed.
           ' The bracket form set up first keeps the subqueries' "= abaMdeBelege." comparisons
           ' qualified. Without it they would read "= Mandant" and so on, which would resolve to
           ' the inner table's column instead of the outer document.
           If Not bMitTabName Then
               ' References to the outer table inside the subqueries stay qualified in bracket form.
               sWhere = sWhere.CustomReplace("= [abaMdeBelege].", "= abaMdeBelege.")
               sWhere = sWhere.CustomReplace("", "abaMdeBelegarten.")
               sWhere = sWhere.CustomReplace("", "abaMdeBelege.")
           End If

           Return sWhere
	End Function

	''' <summary>
	''' Liefert das SELECT der offenen MDE-Sollbelege für die Bedarfsermittlung
	''' </summary>
	''' <param name="istModusKommissionierlagerFuellenMitPickplatz">Besagt mit oder ohne Option "mit Pickplatz"</param>
	Friend Shared Function GetRecordSourceByBedarf(ByVal man As Mandant _
										, ByVal bEk As Boolean, ByVal bVk As Boolean, ByVal bLager As Boolean, ByVal bKom As Boolean, ByVal bPps As Boolean _
										, ByVal sUserFilterMdeBelegarten As String _
										, ByVal lMdeKommLagerPropertyId As Integer _
										, ByVal nMdeQuellbelegartenLieferterminZeitraumTage As Short _
										, ByVal bMitTabName As Boolean _
                                           , ByVal istModusKommissionierlagerFuellenMitPickplatz As Boolean _
										, Optional ByVal lZielLp As Integer = 0 _
										, Optional ByVal sZiellager As String = "" _
                                           , Optional ByVal sZielStandort As String = "" _
                                           , Optional ByVal sZielKommissionierzone As String = "" _
										) As String

		' The WHERE clause comes from
		' MdeKommLagerFuellenDataProvider.GetRecordsourceClauseByBedarf. False is passed in the
		' bLagerplatzFilterAllePositionen position, and the optional target values are forwarded
		' unchanged.
		Dim sWhere As String = MdeKommLagerFuellenDataProvider.GetRecordsourceClauseByBedarf(man, bEk, bVk, bLager, bKom, bPps, sUserFilterMdeBelegarten, lMdeKommLagerPropertyId, nMdeQuellbelegartenLieferterminZeitraumTage, bMitTabName, istModusKommissionierlagerFuellenMitPickplatz, False, lZielLp, sZiellager, sZielStandort, sZielKommissionierzone)

		Dim sbRecordsource As New StringBuilder()
		' Only the document key (Mandant, MachineID, SessionID, MdeBelID) and the InBearbeitung
		' flag are selected.
		sbRecordsource.Append("SELECT abaMdeBelege.Mandant, abaMdeBelege.MachineID, abaMdeBelege.SessionID, abaMdeBelege.MdeBelID")
           sbRecordsource.Append(" , abaMdeBelege.InBearbeitung")
           sbRecordsource.Append(" FROM abaMdeBelege WITH(ReadUncommitted)")
           sbRecordsource.AppendFormat(" WHERE {0}", sWhere)

		' Without table names, the prefixes are removed from the whole finished SELECT text, the
		' column list included.
		If (Not bMitTabName) Then
			Dim sSql As String = sbRecordsource.ToString()
			sSql = sSql.CustomReplace("", "abaMdeBelegarten.")
			sSql = sSql.CustomReplace("", "abaMdeBelege.")
			sbRecordsource.Clear()
			sbRecordsource.Append(sSql)
		End If

		Return sbRecordsource.ToString()
	End Function

	''' <summary>
	''' Baut das SQL-Kommando zum löschen des MDE-Sollbelegs.
	''' </summary>
	Friend Shared Function DeleteMdeSollbelegCommand(ByVal man As Mandant, ByVal machineId As String, ByVal sessionId As Integer, ByVal mdeBelId As Long) As IGenericCommand
		Dim sbSql As New StringBuilder()

		' The IstSollbeleg = -1 condition keeps this DELETE from removing a document with the same
		' key that is not a target document.
		sbSql.Append("DELETE FROM abaMdeBelege ")
           sbSql.Append(" WHERE Mandant = @Mandant")
           sbSql.Append(" AND MachineID = @MachineID AND SessionID = @SessionID AND MdeBelID = @MdeBelID")
           sbSql.Append(" AND IstSollbeleg = -1")

           Dim command As IGenericCommand = CType(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sbSql.ToString())
           command.AppendInParameter("Mandant", GetType(Short), man.Id)
		command.AppendInParameter("MachineID", GetType(String), machineId)
		command.AppendInParameter("SessionID", GetType(Integer), sessionId)
		command.AppendInParameter("MdeBelID", GetType(Long), mdeBelId)

		Return command
	End Function

	''' <summary>
	''' Baut das SQL-Kommando zum Löschen der Bedarfe mit Menge=0.
	''' </summary>
	Friend Shared Function DeleteMengeNullCommand(ByVal man As Mandant, ByVal connectionId As Integer) As IGenericCommand
           Dim sbSql As New StringBuilder()

		sbSql.Append("DELETE FROM abaTmpMdeKommissionierlagerFuellen ")
           sbSql.Append(" WHERE ConnID = @ConnID")
           ' A demand row is removed when either its storage-unit quantity or its base quantity is
           ' zero or negative.
           sbSql.Append(" AND ((MengeLager <= 0) OR (MengeBasis <= 0))")

           Dim command As IGenericCommand = CType(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sbSql.ToString())
           command.AppendInParameter("ConnID", GetType(Integer), connectionId)

           Return command
	End Function

	''' <summary>
	''' Baut das SQL-Kommando zum Laden der Menge eines Artikels und Auspraegung auf eines Lagerplatz.
	''' </summary>
	Friend Shared Function GetArtikelLagerplatzBestandSelectCommand(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal platzId As Integer) As IGenericCommand
           Dim sbSql As New StringBuilder()

           ' SUM over no matching stock rows yields NULL rather than 0.
           sbSql.Append("SELECT SUM(Bestand) As SumBestand FROM ELBELORLagerplatzbestaende WITH(Readuncommitted)")
           sbSql.Append(" WHERE Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID AND PlatzID = @PlatzID AND Mandant = @Mandant")

           Dim command As IGenericCommand = CType(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sbSql.ToString())
           command.AppendInParameter("Mandant", GetType(Short), man.Id)
           command.AppendInParameter("Artikelnummer", GetType(String), artikel)
           command.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
           command.AppendInParameter("PlatzID", GetType(Integer), platzId)

           Return command
	End Function

	''' <summary>
	''' Baut das SQL-Kommando zum Laden der Menge eines Artikels und Auspraegung im Lager.
	''' </summary>
	Friend Shared Function GetArtikelLagerBestandSelectCommand(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal lager As String) As IGenericCommand
           Dim sbSql As New StringBuilder()

           sbSql.Append("SELECT SUM(Bestand) As SumBestand FROM ELBELORLagerplatzbestaende WITH(Readuncommitted)")
           sbSql.Append(" WHERE Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID")
           ' A blank storage code drops the storage condition, so the sum covers the article and
           ' variant in every storage of the Mandant. The Lagerkennung parameter is appended in
           ' both cases.
           If (Not String.IsNullOrWhiteSpace(lager)) Then
               sbSql.Append(" AND Lagerkennung = @Lagerkennung")
           End If
           sbSql.Append(" AND Mandant = @Mandant")

           Dim command As IGenericCommand = CType(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sbSql.ToString())
           command.AppendInParameter("Mandant", GetType(Short), man.Id)
           command.AppendInParameter("Artikelnummer", GetType(String), artikel)
           command.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
           command.AppendInParameter("Lagerkennung", GetType(String), lager)

           Return command
	End Function

	''' <summary>
	''' Baut das SQL-Kommando zum Laden der Mengen der Chargen eines Artikels und Auspraegung auf einem Lagerplatz.
	''' </summary>
	Friend Shared Function GetArtikelLagerplatzBestandChargenSelectCommand(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal platzId As Integer) As IGenericCommand
           Dim sbSql As New StringBuilder()

           sbSql.Append("SELECT bc.Charge AS Charge")
           sbSql.Append(" , SUM(bc.Menge) AS SumMenge")

           sbSql.Append(" FROM ELBELORLagerplatzbestaende b WITH(Readuncommitted)")
           sbSql.Append(" INNER JOIN ELBELORLagerplatzbestaendeChargen bc WITH(Readuncommitted)")
           sbSql.Append(" ON bc.BestandsID = b.BestandsID AND bc.Mandant = b.Mandant")
           ' Batch quantities are summed per batch across all stock rows of the place. One row
           ' comes back per Charge.
           sbSql.Append(" WHERE b.Artikelnummer = @Artikelnummer AND b.AuspraegungID = @AuspraegungID AND b.PlatzID = @PlatzID AND b.Mandant = @Mandant")
           sbSql.Append(" GROUP BY bc.Charge")

           Dim command As IGenericCommand = CType(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sbSql.ToString())
           command.AppendInParameter("Mandant", GetType(Short), man.Id)
           command.AppendInParameter("Artikelnummer", GetType(String), artikel)
           command.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
           command.AppendInParameter("PlatzID", GetType(Integer), platzId)

		Return command
	End Function

	''' <summary>
	''' Baut das SQL-Kommando zum Laden der Mengen der Chargen eines Artikels und Auspraegung im Lager.
	''' </summary>
	Friend Shared Function GetArtikelLagerBestandChargenSelectCommand(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal lager As String) As IGenericCommand
           Dim sbSql As New StringBuilder()

           sbSql.Append("SELECT bc.Charge AS Charge")
           sbSql.Append(" , SUM(bc.Menge) AS SumMenge")
           sbSql.Append(" FROM ELBELORLagerplatzbestaende b WITH(Readuncommitted)")
           sbSql.Append(" INNER JOIN ELBELORLagerplatzbestaendeChargen bc WITH(Readuncommitted)")
           sbSql.Append(" ON bc.BestandsID = b.BestandsID AND bc.Mandant = b.Mandant")
           sbSql.Append(" WHERE b.Artikelnummer = @Artikelnummer AND b.AuspraegungID = @AuspraegungID")
           ' A blank storage code returns batch sums across all storages of the Mandant.
           If (Not String.IsNullOrWhiteSpace(lager)) Then
               sbSql.Append(" AND b.Lagerkennung = @Lagerkennung")
           End If
           sbSql.Append(" AND b.Mandant = @Mandant")
           sbSql.Append(" GROUP BY bc.Charge")

           Dim command As IGenericCommand = CType(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sbSql.ToString())
           command.AppendInParameter("Mandant", GetType(Short), man.Id)
           command.AppendInParameter("Artikelnummer", GetType(String), artikel)
           command.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
           command.AppendInParameter("Lagerkennung", GetType(String), lager)

           Return command
	End Function

	''' <summary>
	''' Baut das SQL-Kommando zum Laden der Chargen der Verfallsdatum und Freigabestatus.
	''' </summary>
	Friend Shared Function GetChargenVerfallsdatumUndFreigabeStatusSelectCommand(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String, ByVal chargeMitArtikelvarianten As Boolean) As IGenericCommand
           Dim sbSql As New StringBuilder()

           sbSql.Append("SELECT c.Verfallsdatum, c.USER_IstFreigegeben")
           sbSql.Append(" FROM ELBELORChargen c WITH(Readuncommitted)")
           sbSql.Append(" WHERE c.Artikel = @Artikelnummer")
           ' The variant is compared only when batches are kept per article variant. Otherwise the
           ' lookup matches the article and batch number for any variant.
           If (chargeMitArtikelvarianten) Then
               sbSql.Append(" AND c.AuspraegungID = @AuspraegungID")
           End If
           sbSql.Append(" AND c.Charge = @Charge")
           sbSql.Append(" AND c.Mandant = @Mandant")


           Dim command As IGenericCommand = CType(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sbSql.ToString())
           command.AppendInParameter("Mandant", GetType(Short), man.Id)
           command.AppendInParameter("Artikelnummer", GetType(String), artikel)
           command.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
           command.AppendInParameter("Charge", GetType(String), charge)

           Return command
	End Function
	''' <summary>
	''' Baut das SQL-Kommando zum Holen der gefundenen Menge, dessen Freigabestatus nicht zulässig ist.
	''' </summary>
	Friend Shared Function GetChargenBestandFreigabeStatusNotAllowedSelectCommand(ByVal man As Mandant,
															 ByVal artikel As String,
															 ByVal auspraegungId As Integer,
															 ByVal platzId As Integer,
															 ByVal freigabeStatusZulaessigModusZiellager As Integer) As IGenericCommand

		' Status 0 is always in the list. Each clear bit of the allowed-mask adds one status: bit
		' 1 adds 2, bit 2 adds 1, bit 4 adds 3 and bit 8 adds 4. For example, mask 5 leaves bits 2
		' and 8 clear and gives {0, 1, 4}. Mask 0 gives {0, 2, 1, 3, 4}.
		Dim lFreigabeStatusList As New List(Of Integer)(New Integer() {0})
		If (Not CBool(freigabeStatusZulaessigModusZiellager And 1)) Then
			lFreigabeStatusList.Add(2)
		End If
		If (Not CBool(freigabeStatusZulaessigModusZiellager And 2)) Then
			lFreigabeStatusList.Add(1)
		End If
		If (Not CBool(freigabeStatusZulaessigModusZiellager And 4)) Then
			lFreigabeStatusList.Add(3)
		End If
		If (Not CBool(freigabeStatusZulaessigModusZiellager And 8)) Then
			lFreigabeStatusList.Add(4)
		End If

		Dim sbSql As New StringBuilder()

		sbSql.Append("SELECT sum(lbc.Menge) as Menge")
		sbSql.Append(" FROM ELBELORLagerplatzbestaendeChargen lbc WITH(Readuncommitted)")
		sbSql.Append("  inner join ELBELORLagerplatzbestaende lb WITH(Readuncommitted)")
		sbSql.Append("   on lbc.Mandant = lb.Mandant and lbc.BestandsID = lb.BestandsID")
		sbSql.Append("  inner join ELBELORChargen c WITH(Readuncommitted)")
		' The batch master row is matched by Mandant, batch number, article and variant.
		sbSql.Append("   on lbc.Mandant = c.Mandant and lbc.Charge = c.Charge and lb.Artikelnummer = c.Artikel and lb.AuspraegungID = c.AuspraegungID")
		sbSql.Append(" WHERE lb.Artikelnummer = @Artikelnummer AND c.AuspraegungID = @AuspraegungID")
		sbSql.Append("  AND lb.PlatzID = @PlatzId AND lb.Mandant = @Mandant")
		' The statuses are joined into the text as plain integers. The list is never empty because
		' it always contains 0.
		sbSql.AppendFormat("  AND c.abaFreigabeStatus in ({0})", String.Join(",", lFreigabeStatusList))

		Dim command As IGenericCommand = CType(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sbSql.ToString())

           command.AppendInParameter("Mandant", GetType(Short), man.Id)
           command.AppendInParameter("Artikelnummer", GetType(String), artikel)
           command.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
           command.AppendInParameter("PlatzId", GetType(Integer), platzId)

           Return command
	End Function

	''' <summary>
	''' Baut das SQL-Kommando zum Laden der Mengen der Chargen eines Artikels und Auspraegung auf einem Lagerplatz.
	''' </summary>
	Friend Shared Function GetArtikelLagerBestandChargenSelectCommand(ByVal man As Mandant,
															 ByVal artikel As String,
															 ByVal auspraegungId As Integer,
                                                                ByVal excludeStandort As String,
                                                                ByVal excludeKommissionierzone As String,
                                                                ByVal excludeLager As String,
                                                                ByVal excludePlatzId As Integer) As IGenericCommand
           Dim sbSql As New StringBuilder()

           sbSql.Append("SELECT bc.Charge AS Charge")
		sbSql.Append(" , SUM(bc.Menge) AS SumMenge")
		sbSql.Append(" , b.PlatzID AS PlatzID")
		sbSql.Append(" , b.Artikelnummer AS Artikelnummer")
		sbSql.Append(" , b.AuspraegungID AS AuspraegungID")

		sbSql.Append(" FROM ELBELORLagerplatzbestaende b WITH(Readuncommitted)")
		sbSql.Append(" INNER JOIN ELBELORArtikel a WITH(Readuncommitted)")
		' Joining the article table keeps only stock of articles whose Chargenpflicht is 3.
		sbSql.Append(" ON a.Artikelnummer = b.Artikelnummer AND a.Mandant = b.Mandant AND a.Chargenpflicht = 3")
		sbSql.Append(" INNER JOIN ELBELORLagerplatzbestaendeChargen bc WITH(Readuncommitted)")
		sbSql.Append(" ON bc.BestandsID = b.BestandsID AND bc.Mandant = b.Mandant")
           sbSql.Append(" WHERE b.Artikelnummer = @Artikelnummer AND b.AuspraegungID = @AuspraegungID")
           sbSql.Append(" AND b.Mandant = @Mandant")

           ' The exclusions are independent and can combine. Each non-blank value removes further
           ' places: those of a location (Standort), those of a picking zone, one storage, and one
           ' place ID.
           If (Not String.IsNullOrWhiteSpace(excludeStandort)) Then
               Dim sWhereStandortLsText As String = "SELECT distinct p.PlatzID FROM ELBELORLagerplaetze p with (readuncommitted) inner join ELBELORLagerorte o with (readuncommitted) on o.Mandant = p.Mandant AND o.Lagerkennung = p.Lagerkennung"
               sWhereStandortLsText &= " where p.Mandant = @Mandant and o.USER_Standort = @Standort"

               sbSql.Append(" AND NOT (b.PlatzID IN (" & sWhereStandortLsText & "))")
		End If
           If (Not String.IsNullOrWhiteSpace(excludeKommissionierzone)) Then
               Dim sWhereKzLsText As String = "SELECT distinct p.PlatzID FROM ELBELORLagerplaetze p with (readuncommitted) inner join ELBELORLagerorte o with (readuncommitted) on o.Mandant = p.Mandant AND o.Lagerkennung = p.Lagerkennung"
               ' As in the target filter, a place's zone falls back through isnull from its own
               ' USER_Kommissionierzone to its storage location's zone.
               sWhereKzLsText &= " where p.Mandant = @Mandant and isnull(p.USER_Kommissionierzone, o.USER_Kommissionierzone) = @Kommissionierzone"

               sbSql.Append(" AND NOT (b.PlatzID IN (" & sWhereKzLsText & "))")
           End If
           If (Not String.IsNullOrWhiteSpace(excludeLager)) Then
               sbSql.Append(" AND b.Lagerkennung != @Lagerkennung")
           End If
           If (excludePlatzId <> 0) Then
               sbSql.Append(" AND b.PlatzID != @PlatzID")
           End If

           ' Results come back per place, article, variant and batch. The quantity is summed
           ' across stock rows that share those four values.
           sbSql.Append(" GROUP BY b.PlatzID, b.Artikelnummer, b.AuspraegungID, bc.Charge")

           Dim command As IGenericCommand = CType(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sbSql.ToString())
           command.AppendInParameter("Mandant", GetType(Short), man.Id)
           command.AppendInParameter("Artikelnummer", GetType(String), artikel)
           command.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
           ' All exclusion parameters are appended in every case, even when the SQL text does not
           ' reference them.
           command.AppendInParameter("Standort", GetType(String), excludeStandort)
           command.AppendInParameter("Kommissionierzone", GetType(String), excludeKommissionierzone)
           command.AppendInParameter("Lagerkennung", GetType(String), excludeLager)
           command.AppendInParameter("PlatzID", GetType(Integer), excludePlatzId)

           Return command
	End Function

	''' <summary> 
	''' Baut das SQL-Kommando zum Laden der Lagerbedarfe wenn die Menge kleiner der Maximalmenge.
	''' </summary>
	Friend Shared Function GetKommLagerFuellenBedarfMengeKleinerMaximalmengeSelectCommand(ByVal man As Mandant, ByVal connectionId As Integer) As IGenericCommand
		Dim sbSql As New StringBuilder()

		' Each limit row is joined to the connection's demand rows that target the same place,
		' article and variant. MIN returns the limit values because they are constant within each
		' group.
		sbSql.Append("SELECT lg.Artikelnummer, lg.AuspraegungID, lg.PlatzID")
		sbSql.Append(", MIN(lg.Mindestbestand) AS Mindestbestand")
		sbSql.Append(", MIN(lg.Gebindefaktor) AS Gebindefaktor")
		sbSql.Append(", MIN(lg.MaximalMenge) AS MaximalMenge")
		sbSql.Append(", SUM(kf.MengeBasis) AS MengeBasisSum")
		sbSql.Append(", SUM(kf.MengeLager) AS MengeLagerSum")
		sbSql.Append(" FROM abaLagerplatzbestandsGrenzen lg")
		sbSql.Append(" INNER JOIN abaTmpMdeKommissionierlagerFuellen kf")
		sbSql.Append(" ON kf.Mandant = lg.Mandant AND kf.ZiellagerplatzID = lg.PlatzID AND kf.Artikelnummer = lg.Artikelnummer AND kf.AuspraegungID = lg.AuspraegungID")
		sbSql.Append(" WHERE lg.Mandant=@Mandant AND kf.ConnID=@ConnID")
		' Only active limits (Aktiv = -1) take part.
		sbSql.Append(" AND lg.Aktiv = -1")
		sbSql.Append(" GROUP BY lg.Artikelnummer, lg.AuspraegungID, lg.PlatzID")
		' A group is kept only when its maximum exceeds the summed base demand. For example,
		' Maximalmenge 100 with demands of 30 and 20 gives 50, so the row is returned. With 60 and
		' 40 the sum is 100, so it is dropped.
		sbSql.Append(" HAVING MIN(lg.Maximalmenge) > SUM(kf.MengeBasis)")
		sbSql.Append(" ORDER BY lg.Artikelnummer, lg.AuspraegungID, lg.PlatzID")

		Dim command As IGenericCommand = CType(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sbSql.ToString())
		' ConnID is bound as an Integer here, alongside the Mandant id as a Short.
		command.AppendInParameter("ConnID", GetType(Integer), connectionId)
		command.AppendInParameter("Mandant", GetType(Short), man.Id)

		Return command
	End Function

End Class
