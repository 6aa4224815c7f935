' Checks an MDE document and the Abfertigung document built from it before saving, and holds the
' helpers these checks need. saveBelegValidation is the main gate. It gathers errors in the shared
' Errors collection, runs license, device, fiscal-year and Vorgang checks, then adjusts the Beleg
' (positions, numbers, calculation, due dates) and ends with Beleg.Validate. Each stage after the
' security checks runs only while no error has been found. Validate handles a missing recipient
' and a target document that already exists. Other helpers read surcharges and source documents,
' copy the signature, spread the delivery date and look up the Bearbeiter. Instance methods share
' Man, Beleg, MdeBeleg and Errors, while the Friend Shared methods take the Mandant and the Beleg
' as parameters.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.Tools

''' <summary>Basisklasse für die Ermittlung der Abfertigung</summary>
''' <history>
''' 13.03.2018	Neu: RMA-NG
''' </history>
Partial Public Class MdeBuildAbfBelege

	Inherits MdeBuildBase

#Region "Methods"
#Region "Private"

	''' <summary>Ermittelt die Initialen Details des Zuschlags</summary>
	''' <history>
	''' 10.01.2018	V8.0: MDE-NG
	''' </history>
	Private Sub getVorgangInitZuschlagDetails(ByVal vorPosID As Integer, ByVal zuschlag As BelegZuschlag,
	                                          ByVal sortMax As Int16)
		Dim mrsBelege As IGenericReader = Nothing
		Dim sqlBelege As New Text.StringBuilder
		' Purchase documents read KHKEKBelegeZuschlaege; every other Erfassungsart falls back to
		' the sales table.
		Dim tableName As String = "KHKVKBelegeZuschlaege"
		If CType(Beleg.Erfassungsart, Erfassungsart) = Erfassungsart.Einkauf Then
			tableName = "KHKEKBelegeZuschlaege"
		End If

		Try
			sqlBelege.AppendFormat("SELECT * FROM {0} WITH(ReadUncommitted)", tableName)
			' Rows are filtered by VorPosID and Mandant and sorted by BelID ascending. Only the
			' first row is read, so the surcharge comes from the lowest BelID for this position.
			sqlBelege.AppendFormat(" WHERE VorPosID = {0} AND Mandant = {1}", vorPosID.ToString, Man.Id.ToString)
			sqlBelege.Append(" ORDER BY BelID ASC")
			mrsBelege = Man.MainDevice.GenericConnection.ExecuteReader(sqlBelege.ToString)
			If mrsBelege.Read Then
				' Die Sortierung am Dict führen, damit diese dann umbauen
				If mrsBelege.GetInt16("Sortierung") > sortMax Then
					sortMax = mrsBelege.GetInt16("Sortierung")
				End If
				setZuschlagProperties(zuschlag, mrsBelege)
				' Overwrites the Sortierung that setZuschlagProperties copied from the row, so the
				' surcharge ends up with the larger of the two values.
				zuschlag.Sortierung = sortMax
			End If
		Catch ex As Exception
			' The error is only logged into Errors and not rethrown, so zuschlag keeps its
			' previous values when the query fails before the read.
			Global.belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
		Finally
			' Runs on every path, including after an exception, so the reader is not left open.
			ToolsErrors.DisposeReader(mrsBelege)
		End Try
	End Sub

	''' <summary>
	''' Setzt die Eigenschaften des Zuschlags
	''' </summary>
	''' <param name="zuschlag">gefüllter Zuschlag</param>
	''' <param name="readerInfo">Informationen aus der DB</param>
	''' <history>
	''' 10.01.2018	V8.0: MDE-NG
	''' </history>
	Public Sub setZuschlagProperties(ByRef zuschlag As BelegZuschlag, ByVal readerInfo As IGenericReader)
		zuschlag.Handle = readerInfo.GetInt32("ZuschlagID")
		' Zuschlagsart is not taken from the reader row but looked up separately in
		' ELBELORZuschlagsarten, using the ZuschlagID just read.
		Dim lookupCondition As String = $"ZuschlagID = {zuschlag.Handle} AND Mandant = {Man.Id.ToString}"
		zuschlag.Zuschlagsart = Man.MainDevice.GenericConnection.Lookup.GetString("Zuschlagsart", "ELBELORZuschlagsarten",
		                                                                          lookupCondition)
		zuschlag.Zuschlagsbetrag = readerInfo.GetDecimal("Zuschlag")
		zuschlag.ZuschlagsbetragIntern = readerInfo.GetDecimal("ZuschlagIntern")
		zuschlag.StaffelWert = readerInfo.GetDecimal("AbWert")
		zuschlag.Steuercode = readerInfo.GetInt16("Steuercode")
		zuschlag.Steuerbetrag = readerInfo.GetDecimal("Steuerbetrag")
		zuschlag.VorgangspositionsHandle = readerInfo.GetInt32("VorPosID")
		zuschlag.Sortierung = readerInfo.GetInt16("Sortierung")
		zuschlag.Kontocode = readerInfo.GetInt16("Erloescode")
		zuschlag.Sachkonto = readerInfo.GetString("Sachkonto")
		zuschlag.Steuerklasse = readerInfo.GetInt16("Steuerklasse")
		zuschlag.SteuerPeriode = readerInfo.GetInt32("Steuerperiode")
		' The GG columns are read only for sales documents with VKIstSchlussrechnungInErfassung
		' set; in all other cases these two properties stay unchanged.
		If Beleg.VKIstSchlussrechnungInErfassung And CType(Beleg.Erfassungsart, Erfassungsart) = Erfassungsart.Verkauf Then
			zuschlag.VKGleichgewichtsstatistikBerechnet = readerInfo.GetDecimal("GGBerechnet")
			zuschlag.VKIstSchlussrechnungGleichgewichtsstatistikErfuellt = readerInfo.GetBoolean("GGErfuelltProjekt")
		End If
		' An empty Steuerklasse falls back to the Steuercode, but only for codes 1 or 2.
		' Steuerklasse 0 with Steuercode 2 becomes 2, and with Steuercode 3 it stays 0.
		If zuschlag.Steuerklasse = 0 Then
			If zuschlag.Steuercode = 1 Or zuschlag.Steuercode = 2 Then
				zuschlag.Steuerklasse = zuschlag.Steuercode
			End If
		End If
	End Sub

	''' <summary>
	''' Prüft, ob kein Empfänger gesetzt ist und ob ein Zielbeleg bereits verarbeitet wurde
	''' </summary>
	''' <returns>True/False</returns>
	''' <history>
	''' 26.04.2006 überprüfung ob anzulegender Zielbeleg bereits vorhanden ist
	''' 10.01.2018 V8.0: MDE-NG
	''' </history>
	Private Function Validate() As Boolean
		Try
			' Fails with error 5502 only when both the recipient is empty and no VorgangID is set;
			' a document tied to a Vorgang may have no recipient.
			If Info.IsNullOrEmpty(Me.MdeBeleg.Empfaenger) And Me.MdeBeleg.VorgangID = 0 Then
				Errors.AppendError(5502, My.Resources.errBelegEmpfaengerFehlt)
				Return False
			End If

			' Wenn der Zielbeleg schon angelegt war und neu doppelt angelegt winden soll,
			' womm WW nachsehen, ob der Verarbeitungsfehler einen bereits existierenden
			' Zielbeleg zur Ursache hat
			If (Me.MdeBeleg.ZielbelegDrucken <> 0) AndAlso (Me.MdeBeleg.ReferenzBelId > 0) Then
				' A mode of zero from the MDE Belegart turns the duplicate handling off, so the
				' print flag stays as sent.
				If MdeBelegarten.MdeBelegartZielbelegFortsetzenModus(Man, Me.MdeBeleg.MdeBelegKennzeichen) <> 0 Then
					If SqlMde.ZielbelegFortsetzenUnverarbeiteterMdeBelegExists(Man, Me.MdeBeleg, 1) Then
						' der Zielbeleg ist also schon in OL vorhanden...

						' daher den Druck abstellen, dann kann er auch fehlerfrei abegespeichert werden
						Me.MdeBeleg.ZielbelegDrucken = 0
					Else
						' This second lookup, with flag 0, runs only when the first one found
						' nothing. If neither finds a row, ZielbelegDrucken stays unchanged.
						If SqlMde.ZielbelegFortsetzenUnverarbeiteterMdeBelegExists(Man, Me.MdeBeleg, 0) Then
							' der Zielbeleg ist nur im Drucknachschub verfügbar

							' der Zielbeleg wurde also inzwischen bereits gedruckt
							' Daher dessen Druckkennzeichen zurücksetzen und als Zielbeleg "gedruckt" abschließen,
							' bzw. die Archivierung durchführen bzw. abschließen
							SqlMde.ZielbelegFortsetzenUpdateZielbelegDrucken(Man, Me.MdeBeleg, 1)

							' danach den Druck abstellen, da der Zielbeleg nach dem Verarbeitungsfehler inzwischen gedruckt wurde.
							Me.MdeBeleg.ZielbelegDrucken = 0
						End If
					End If
				End If
			End If

			' Returns True even after the print flag was cleared; only the missing recipient gives
			' False, and exceptions reach the caller.
			Return True
		Catch ex As Exception
			Throw
		End Try
	End Function

	''' <summary>Holt den zu bearbeitenden Beleg</summary>
	''' <returns>Recordset mit dem Beleg-Datensatz</returns>
	''' <history>
	'''   07.10.2019 Erstellt
	''' </history>
	Private Function mrsVorgangGetBelege _
	 (ByVal man As Mandant, ByVal belID As Integer, ByVal vorID As Integer, ByVal lErfassungsart As Erfassungsart) _
	 As IGenericRecordset
		Dim mrsBelege As IGenericRecordset = Nothing
		Try
			Dim sql As String
			' The {0} placeholder is filled with EK or VK by String.Format at the end. sqlBase is
			' kept unformatted so the fallback query can be built from it again.
			Dim sqlBase As String = "SELECT ELBELOR{0}Belege.BelID AS BelegID,* " & _
								"FROM ELBELOR{0}Belege WITH(ReadUncommitted) LEFT JOIN ELBELOR{0}BelegeVorgaenge WITH(ReadUncommitted) ON (ELBELOR{0}Belege.BelID=ELBELOR{0}BelegeVorgaenge.BelID AND ELBELOR{0}BelegeVorgaenge.Mandant=ELBELOR{0}Belege.Mandant)"
			' The Belegarten join is added only for the VorID path, because only that path filters
			' on Belegarten columns.
			If Info.IsNullOrEmpty(belID) Then
				sqlBase &=
					" INNER JOIN ELBELOR{0}Belegarten WITH(ReadUncommitted)  ON ELBELOR{0}Belege.Belegkennzeichen = ELBELOR{0}Belegarten.Kennzeichen "
			End If
			sqlBase &= " WHERE ELBELOR{0}Belege.Mandant=" & man.Id
			' With a belID exactly that document is selected. Otherwise all documents of the
			' Vorgang are selected, newest BelID first, excluding Sammelbelege and, for sales,
			' project Belegarten.
			If Not Info.IsNullOrEmpty(belID) Then
				sql = sqlBase & " AND ELBELOR{0}Belege.BelID=" & belID
			Else
				sql = sqlBase & " AND ELBELOR{0}BelegeVorgaenge.VorID = " & vorID
				If lErfassungsart = Erfassungsart.Verkauf Then
					sql &= " AND ELBELOR{0}Belegarten.Projekt = 0"
				End If
				sql &= " AND ELBELOR{0}Belegarten.IstSammelbeleg = 0"
				sql = sql & " ORDER BY ELBELOR{0}Belege.BelID DESC"
			End If
			If lErfassungsart = Erfassungsart.Einkauf Then
				sql = String.Format(sql, "EK")
			Else
				sql = String.Format(sql, "VK")
			End If

			mrsBelege = man.MainDevice.GenericConnection.OpenRecordset(sql)
			' On an empty result the VorID path retries without the Projekt and IstSammelbeleg
			' filters. The Belegarten inner join stays in sqlBase, so documents without a matching
			' Belegart are still excluded. The belID path returns Nothing at once.
			If mrsBelege.EOF Then
				mrsBelege.Close()
				mrsBelege.Dispose()
				If Info.IsNullOrEmpty(belID) Then
					sql = sqlBase & " AND ELBELOR{0}BelegeVorgaenge.VorID=" & vorID & " ORDER BY ELBELOR{0}Belege.BelID DESC"
					If lErfassungsart = Erfassungsart.Einkauf Then
						sql = String.Format(sql, "EK")
					Else
						sql = String.Format(sql, "VK")
					End If
					mrsBelege = man.MainDevice.GenericConnection.OpenRecordset(sql)
					If mrsBelege.EOF Then
						mrsBelege.Close()
						mrsBelege.Dispose()
						Return Nothing
					End If
				Else
					Return Nothing
				End If
			End If
			' The caller receives an open recordset and is responsible for closing it.
			Return mrsBelege
		Catch ex As Exception
			' An exception also ends in Nothing, so the caller cannot tell a failed query from a
			' Vorgang without documents.
			ToolsErrors.DisposeRecordset(mrsBelege)
			Global.belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
		End Try
		Return Nothing
	End Function

	''' <summary>
	''' Aktualisierung des Liefertermins
	''' </summary>
	''' <param name="man"></param>
	''' <param name="beleg">gefüllter Beleg</param>
	''' <history>
	'''   07.10.2019 Oberklassenkopie erstellt
	''' </history>
	Friend Shared Sub RefreshLiefertermin(ByVal man As Mandant, ByVal beleg As Beleg)
		Dim i As Integer
		Dim iMaxPos As Integer
		Dim loBelegPosition As BelegPosition
		Dim belegart As Belegart
		Dim belegarten As New Belegarten

		' The Belegart is loaded only for its VKProjekt value, which decides which positions
		' receive the head's delivery date.
		belegart = belegarten.Belegart(man, beleg.Erfassungsart, beleg.Kennzeichen)

		' ermitteln und anpassen der Positionen
		iMaxPos = beleg.Positionen.Count

		If DateTimeHelper.IsValidDate(beleg.Liefertermin) Then
			' The delivery week is derived from the head date as a DIN 1355 calendar week, and
			' only when that date is valid.
			beleg.Lieferwoche = CalendarWeekDIN1355.FromDate(beleg.Liefertermin).ToInt32
		End If

		If DateTimeHelper.IsValidDate(beleg.Liefertermin) And iMaxPos > 0 Then
			Dim zuordnungKopfZuPos As Int16
			' VKProjekt 1 or 2 is used as is; any other value becomes -1. With VKProjekt 0, for
			' example, the result is -1, and only article and text-line positions are updated.
			If belegart.VKProjekt = 1 Or belegart.VKProjekt = 2 Then
				zuordnungKopfZuPos = belegart.VKProjekt
			Else
				zuordnungKopfZuPos = -1
			End If

			If zuordnungKopfZuPos <> 0 Then
				For i = 0 To iMaxPos - 1
					loBelegPosition = beleg.Positionen.ItemByIndex(i)
					' Article and text-line positions are always updated. Position types above
					' Textlinie are updated only when the mapping value is positive, that is, when
					' VKProjekt is 1 or 2.
					If (loBelegPosition.Positionstyp = Positionstyp.Artikel) Or
					   (loBelegPosition.Positionstyp = Positionstyp.Textlinie) Or
					   ((loBelegPosition.Positionstyp > Positionstyp.Textlinie) And (zuordnungKopfZuPos > 0)) Then
						' Both week and date are overwritten with the head values, replacing any
						' date set on the position itself.
						loBelegPosition.Lieferwoche = beleg.Lieferwoche
						loBelegPosition.Liefertermin = beleg.Liefertermin
					End If
				Next
			End If
		End If
	End Sub

	''' <summary>
	''' Unterschrift im abfertigenden Beleg speichern
	''' </summary>
	''' <param name="man">aktuelle Mandantenreferenz</param>
	''' <param name="beleg">abfertigender Beleg</param>
	''' <param name="mdeBeleg">abzufertigender Beleg mit AbwFileName und AbwFilePath</param>
	''' <param name="errors"></param>
	''' <returns>True/False</returns>
	''' <history>
	'''   07.10.2019 Oberklassenmethode erstellt
	''' </history>
	Friend Shared Function SaveUnterschriftToAbfBeleg _
	 (ByVal man As Mandant, ByVal beleg As Beleg, ByVal mdeBeleg As MdeBeleg,
	  ByVal errors As ApplicationStateInfo) As Boolean
		Dim sbCondition As New System.Text.StringBuilder
		Dim abfSqlCondition As System.Text.StringBuilder
		Dim sbMdeBelChk As New System.Text.StringBuilder
		Try

			' An unsaved Beleg (Handle zero or less) has no row to attach a signature to, so it is
			' treated as success.
			If beleg.Handle <= 0 Then
				Return True
			End If

			Dim abfVorhanden As Boolean = False
			Dim mdeBelVorhanden As Boolean = False
			Dim sTableName As String = "abaMdeVKBelege"

			sbCondition = New System.Text.StringBuilder
			sbCondition.AppendFormat("(Mandant = {0})", man.Id)
			sbCondition.AppendFormat(" AND (BelID = {0})", beleg.Handle)

			' The target table and the existence check depend on the Erfassungsart. Any other
			' Erfassungsart returns True without copying.
			If beleg.Erfassungsart = Erfassungsart.Einkauf Then
				sTableName = "abaMdeEKBelege"
				abfVorhanden =
					man.MainDevice.GenericConnection.Lookup.RowExists("BelID", sTableName, sbCondition.ToString())
			ElseIf beleg.Erfassungsart = Erfassungsart.Verkauf Then
				sTableName = "abaMdeVKBelege"
				abfVorhanden =
					man.MainDevice.GenericConnection.Lookup.RowExists("BelID", sTableName, sbCondition.ToString())
			Else
				Return True
			End If

			' sbCondition is rebuilt to identify the source MDE row by Mandant, SessionId, quoted
			' MachineID and MdeBelID. Both the UPDATE and the INSERT use it.
			sbCondition = New System.Text.StringBuilder
			sbCondition.AppendFormat("({0}.Mandant = {1})", "abaMdeBelege", man.Id)
			sbCondition.AppendFormat(" AND ({0}.SessionId = {1})", "abaMdeBelege",
			                         mdeBeleg.SessionId)
			sbCondition.AppendFormat(" AND ({0}.MachineID = {1})", "abaMdeBelege",
			                         SqlStrings.ToSqlString(mdeBeleg.MachineID))
			sbCondition.AppendFormat(" AND ({0}.MdeBelID = {1})", "abaMdeBelege", mdeBeleg.MdeBelID)

			' kopieren oder updaten
			If abfVorhanden Then
				' An existing target row is updated in place by joining it to the MDE row and
				' copying Unterschrift and UnterschriftFormat.
				abfSqlCondition = New System.Text.StringBuilder
				abfSqlCondition.Append("UPDATE " & sTableName)
				abfSqlCondition.AppendFormat(" SET Unterschrift = {0}.Unterschrift",
				                             "abaMdeBelege")
				abfSqlCondition.AppendFormat(", UnterschriftFormat = {0}.UnterschriftFormat",
				                             "abaMdeBelege")
				abfSqlCondition.AppendFormat(" FROM {0} WITH (ReadUncommitted)", "abaMdeBelege")
				abfSqlCondition.AppendFormat(" INNER JOIN {0}", sTableName)
				abfSqlCondition.AppendFormat(" ON {0}.Mandant = {1}.Mandant", sTableName,
				                             "abaMdeBelege")
				abfSqlCondition.AppendFormat(" AND {0}.BelID = {1}", sTableName, beleg.Handle)
				abfSqlCondition.Append(" WHERE " & sbCondition.ToString)
				man.MainDevice.GenericConnection.ExecuteNonQuery(abfSqlCondition.ToString, True, False)
			Else
				Const tmp As String = "Mandant, BelID, Unterschrift, UnterschriftFormat"

				' An insert happens only if the MDE row carries both signature columns as
				' non-null; otherwise success is returned and nothing is written.
				sbMdeBelChk = New System.Text.StringBuilder
				sbMdeBelChk.Append(sbCondition.ToString())
				sbMdeBelChk.AppendFormat("AND ({0}.Unterschrift IS NOT NULL)", "abaMdeBelege")
				sbMdeBelChk.AppendFormat("AND ({0}.UnterschriftFormat IS NOT NULL)", "abaMdeBelege")
				mdeBelVorhanden = _
					man.MainDevice.GenericConnection.Lookup.RowExists("MdeBelID", "abaMdeBelege",
					                                                  sbMdeBelChk.ToString())

				If Not mdeBelVorhanden Then
					Return True
				End If

				abfSqlCondition = New System.Text.StringBuilder
				' INSERT ... SELECT writes Mandant and BelID as literal values and takes both
				' signature columns from the matching MDE row.
				abfSqlCondition.AppendFormat("INSERT INTO {0}( {1} ) ", sTableName, tmp)
				abfSqlCondition.AppendFormat(" SELECT {0} AS Mandant, {1} AS BelID, Unterschrift, UnterschriftFormat", man.Id, beleg.Handle)
				abfSqlCondition.AppendFormat(" FROM {0} WITH (ReadUncommitted)", "abaMdeBelege")
				abfSqlCondition.AppendFormat(" WHERE {0}", sbCondition.ToString)
				man.MainDevice.GenericConnection.ExecuteNonQuery(abfSqlCondition.ToString, True)
			End If

			Return True
		Catch ex As Exception
			' This is the only path that returns False; the error goes to the errors collection
			' passed in, not to an instance member.
			Global.belnetor.OfficeLine.Integration.Tools.LogError(ex, errors)
			Return False
		End Try
	End Function

	''' <summary>
	''' Validieren des Belegs vor Abfertigung
	''' </summary>
	''' <param name="silentValidation">keine MessageBoxes öffnen</param>
	''' <returns>True/False</returns>
	''' <history>
	''' 10.01.2018 V8.0: MDE-NG
	''' </history>
	Private Function saveBelegValidation(ByVal silentValidation As Boolean) As Boolean
		Dim ndx As Integer
		Dim secApp As MdeEnum.SECURITY_APPS
		' fehlerGefunden collects failures. Once it is set, later stages are skipped, but the
		' license and device checks still run so their messages are recorded.
		Dim fehlerGefunden As Boolean = False

		Try
			fehlerGefunden = False
			' Abbruch, wenn der MDE-Beleg Fehler aufweist
			If Me.MdeBeleg.istFehler Then
				Errors.AppendError(5400, "Fehler im MDE-Beleg: " & Me.MdeBeleg.Errors.GetDescriptionSummary)
				fehlerGefunden = True
			ElseIf Errors.NumberOfErrors > 0 Then
				fehlerGefunden = True
			End If

			'
			' Fehlerhandling
			' Sicherheitscheck:
			' => bei Lizenzfehler   bricht das setMDE ab
			' => bei Abwesenheit    wird die Fehlermeldung mit Rückfrage ausgegeben
			If MdeBelegarten.MdeBelegartIstEK(Man, Me.MdeBeleg.MdeBelegKennzeichen) Then
				secApp = MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_EK
			ElseIf MdeBelegarten.MdeBelegartIstVK(Man, Me.MdeBeleg.MdeBelegKennzeichen) Then
				secApp = MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_VK
			Else
				secApp = MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_UNKNOWN
			End If


			' Both checks run independently of each other, and silentValidation is passed through
			' to both.
			If Not Security.Lizenzpruefung(Man, secApp, Nothing, silentValidation, Errors) Then
				fehlerGefunden = True
			End If
			If Not Security.ValidateMdeDevice(Man, secApp, Me.MdeBeleg.MachineID, silentValidation, Errors) Then
				fehlerGefunden = True
			End If


			If Not fehlerGefunden Then
				' The Periode divided by 1000 must match Belegjahr. A mismatch adds error 5532 and
				' is the only check that returns immediately.
				If ConversionHelper.ToInt16(Beleg.Periode / 1000) <> Beleg.Belegjahr Then
					fehlerGefunden = True
					Errors.AppendError(5532,
					                   String.Format(My.Resources.errBelegdatumX0AusserhalbGeschaeftsjahrX1,
					                                 Beleg.Belegdatum.ToShortDateString(),
					                                 Beleg.Belegjahr))
					Return False
				End If
			End If

			If Not fehlerGefunden Then
				' A VorgangID of zero skips the Vorgang match check.
				If Me.MdeBeleg.VorgangID > 0 Then
					If Not Beleg.VorgangsHandle = Me.MdeBeleg.VorgangID Then
						Errors.AppendError(5607,
						                   String.Format(My.Resources.errVorgangMismach, Beleg.VorgangsHandle))
						fehlerGefunden = True
					End If
				End If
			End If

			If Not fehlerGefunden Then


				' Absolute discounts are checked only for documents with a reference that are not
				' Sammelbelege.
				If (Me.MdeBeleg.ReferenzBelId > 0) And Not Beleg.Belegart.Sammelbeleg Then
					CheckAbsolutrabatt(Beleg)
				End If

				' setzt istOhneFreigabe-Kennzeichen bei nachträglich hinzugefügten Positionen 
				addPositionenOhneFreigabe(Beleg)

				' Belege von WA-BAK ggf Einlagerungsplatz übergeben
				If (Man.PropertyManager.PropertiesAllUsers.LagerwirtschaftEinlagerungsmethode = 20) Then
					' The storage place is taken from the MDE properties only when
					' Einlagerungsmethode is 20 and the parameter value is greater than zero.
					If (Me.MdeBeleg.GarritixProperties.ExistParameter("belnetorLagerplatzBeleg") _
					    AndAlso ConversionHelper.ToInt32(
									Me.MdeBeleg.GarritixProperties.IntegerValues("belnetorLagerplatzBeleg")) > 0) Then
						Beleg.LagerplatzHandleWareneingangslager =
							ConversionHelper.ToInt32(Me.MdeBeleg.GarritixProperties.IntegerValues("belnetorLagerplatzBeleg"))
					End If
				End If

				If Not fehlerGefunden Then
					'
					'   Stückliste: Menge des Artikels 
					'               synchronisieren mit der Menge der Stücklisten-Komponenten 
					If Not validateAbfBelegStuecklistenMenge(Me.Beleg) Then
						fehlerGefunden = True
					End If
				End If

				'
				' Entfernen der leeren Positionen, falls der Vorgang nur zum Teil abgefertigt
				' wurde
				'
				mRemoveEmptyPos(Beleg)

				'
				' Die Positionsnummern (PosNr) vergeben
				'
				refreshPosNumber(Beleg)

				If Not fehlerGefunden Then
					'
					'   Pflicht-Eigenschaften für alle Positionen ergänzen
					ValidateAbfBeleg(Beleg)

					' Auf dem Beleg initial Berechnen und Sortierung setzen
					Beleg.Calculate(True)
					' Runs between the two Calculate calls and only writes each surcharge to debug
					' output.
					For ndx = 0 To Beleg.Zuschlaege.Count - 1
						Dim zuschlag As BelegZuschlag

						zuschlag = CType(Beleg.Zuschlaege.Item(ndx), BelegZuschlag)
						Debug.Print($"Zuschlag '{zuschlag.Zuschlagsart}':   Zuschlagsbetrag '{zuschlag.Zuschlagsbetrag}'; Sortierung '{zuschlag.Sortierung}'; StaffelWert '{zuschlag.StaffelWert}'")
					Next
					' Berechnen nur nach Mengen durchführen
					Beleg.Calculate(False)

					' Valutadatum prüfen
					InitValutaDate(Beleg)
					' Budgetbetrag auf dem Zahlungsgem-Beleg neu setzen, da ZKD unter Umständen aktualisiert wurde
					RecalcZahlungskonditionen(Beleg)
				End If

				If MdeBelegarten.MdeBelegartIstVK(Man, Me.MdeBeleg.MdeBelegKennzeichen) Then
					' Any failure to determine the shipping printer is ignored, so it never fails
					' the validation.
					Try
						Me.Beleg.UserProperty("USER_Versanddrucker") = _
							MdeBasicFunctions.GetVersandDrucker(Man, Me.MdeBeleg.MdeErfasser)
					Catch ex As Exception
					End Try
				End If
			End If

			If Not fehlerGefunden Then
				'
				' Prüfung vom OF auf den Beleg
				If Not Beleg.Validate Then
					Debug.Print(String.Format(My.Resources.ErrCallMethodFailed, TypeName(Beleg) & ".Validate",
																				Beleg.Errors.GetDescriptionSummary))
					Errors.AppendError(5200,
									String.Format(My.Resources.ErrCallMethodFailed, TypeName(Beleg) & ".Validate",
												  Beleg.Errors.GetDescriptionSummary),
									False)
					fehlerGefunden = True
				End If
			End If

			Return Not fehlerGefunden
		Catch ex As Exception
			' Unexpected exceptions are logged and reported as failed validation instead of
			' propagating.
			Global.belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
			Return False
		End Try
	End Function

	''' <summary>Holt den Bearbeiter über den Ursprungsbeleg aus OL</summary>
	''' <returns>OL-Bearbeiter</returns>
	''' <history>
	'''   07.10.2019 Oberklassenmethode erstellt
	''' </history>
	Friend Shared Function GetOLBearbeiter _
	 (ByVal man As Mandant, ByVal referenzBelID As Integer, ByVal lErfassungsart As Erfassungsart) _
	 As String
		Dim sbCondition As New System.Text.StringBuilder
		' Without a positive reference BelID no lookup is made.
		If referenzBelID <= 0 Then
			Return String.Empty
		End If
		Try
			sbCondition.AppendFormat("Mandant = {0} AND BelID = {1}", man.Id.ToString, referenzBelID.ToString)

			' The source table depends on the Erfassungsart; any other value, as well as an
			' exception, yields an empty string.
			If lErfassungsart = Erfassungsart.Einkauf Then
				Return man.MainDevice.GenericConnection.Lookup.GetString("Bearbeiter", "KHKEKBelege WITH (ReadUnCommitted)", _
																		 sbCondition.ToString)
			ElseIf lErfassungsart = Erfassungsart.Verkauf Then
				Return man.MainDevice.GenericConnection.Lookup.GetString("Bearbeiter", "KHKVKBelege WITH (ReadUnCommitted)", _
																		 sbCondition.ToString)
			End If
		Catch
			Return String.Empty
		End Try
		Return String.Empty
	End Function

	''' <summary>Fälligkeit der Zahlungskonditionen auf das Belegdatum anheben</summary>
	''' <history>08.10.2019 Oberklasse erstellt</history>
	Friend Shared Sub InitValutaDate(ByVal beleg As Beleg)
		Dim zkd As BelegZkd
		' A Beleg without ZKDs is left untouched.
		If beleg.ZKDs Is Nothing Then
			Exit Sub
		End If
		For Each zkd In beleg.ZKDs
			' Only due dates earlier than the document date are moved. A due date of day 5 on a
			' document dated day 10 becomes day 10; later due dates stay as they are.
			If beleg.Belegdatum > zkd.Faelligkeit Then
				zkd.Faelligkeit = beleg.Belegdatum
			End If
		Next
	End Sub

#End Region 'Private
#End Region 'Methods

End Class
