' Reverses the stock and disposition effects of a feedback record and saves workstation feedback.
' LagerzugangUndo checks each booked storage place for stock that would go negative. It credits
' quantities already booked by a feedback for the same document position that was saved earlier in
' this batch, then deletes the recorded LagerJob. The two dispo undo methods add up the booked
' quantities, delete the matching ELBELORDispoArtikel rows and insert a recomputed open quantity
' taken from the production order data. SaveRueckmeldungArbeitsplatz validates its input and books
' material, offcuts and tools before the final completion report.
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine.RueckmeldungFertigungsauftrag
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine.RueckmeldungPelriro
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine.RueckmeldungKapplan
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Pps.Tool
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine.RueckmeldungArbeitsplatz
Imports Renlarex.OfficeLine.Pps.SernrZuordnung
Imports Renlarex.OfficeLine.Pps.WawiFct
Imports Renlarex.OfficeLine.Wawi.Utilities
Imports Renlarex.Core.Tools

Partial Public Class Rueckmeldung

#Region "RückaufpRückmeldungen erstellen"

	''' <summary>
	''' Macht einen Lagerzugang rückgängig
	''' </summary>
	''' <returns></returns>
	Private Function LagerzugangUndo() As Boolean
		Dim newBestand As Decimal
		' Set when a place would go negative under setting 2 but the credited quantity covers it;
		' later makes DeleteJob run with the negative-stock setting switched to 0.
		Dim getNewBestand As Boolean
		Dim lagerErr As Boolean
		Dim lp As LagerPosition = Nothing
		Dim splitPos As SplitPosition = Nothing
		Dim rmLP As LagerPosition = Nothing
		Dim rmSplitpos As SplitPosition = Nothing
		' First feedback in the current batch's saved list with the same BelegPositionsHandle; its
		' booked place quantities are credited against the stock check.
		Dim rm As Rueckmeldung = Nothing
		Dim changesInSplitPos As Decimal
		Dim rmHasThePlaetzeForArtikel, existsInOldSplitPos As Boolean

		' A handle of 0 means no stock job was recorded, so there is nothing to reverse and the
		' undo counts as successful.
		If LagerJob.JobHandle = 0 Then
			'Kein Lagerjob erfasst
			Return True
		End If

		'Lagerplatz ermitteln vom gleichen Beleg
		If globals.RueckmeldungenBatchlauf.RueckmeldungenSaved IsNot Nothing Then
			For Each r As Rueckmeldung In globals.RueckmeldungenBatchlauf.RueckmeldungenSaved.Values
				If r.BelegPositionsHandle = BelegPositionsHandle Then
					rm = r
					Exit For
				End If
			Next
		End If
		If rm IsNot Nothing Then
			' Records whether the earlier feedback has a place list, so the non-split branches can
			' skip iterating a Nothing collection.
			rmHasThePlaetzeForArtikel = (rm.Lagerplaetze IsNot Nothing)
		End If

		'Bei Split-Artikeln den zurückgemeldeten Bestand für jeden Artikel erstellen.
		If Split IsNot Nothing Then
			' A Split object with no positions falls to the Else branch, which checks the record's
			' own Lagerplaetze like a normal article.
			If Split.Positionen.Count <> 0 Then
				'Den zurückgemeldeten Bestand für jeden Artikel erstellen.
				For Each splitPos In Split.Positionen.Values
					If splitPos.Lagerplaetze IsNot Nothing Then
						For Each lp In splitPos.Lagerplaetze
							' Only places that carry a stock booking and a positive quantity are
							' checked; all others neither fail nor set getNewBestand.
							If lp.LagerbuchungHandle > 0 And lp.Menge > 0 Then
								existsInOldSplitPos = False
								changesInSplitPos = 0
								If rm IsNot Nothing Then
									If rm.Split IsNot Nothing Then
										' Matches on both Artikelnummer and AuspraegungsHandle.
										' Without a match, the loop variable keeps the last
										' visited element, so rmSplitpos is only read further when
										' existsInOldSplitPos is True.
										For Each rmSplitpos In rm.Split.Positionen.Values
											If rmSplitpos.Artikelnummer = splitPos.Artikelnummer And rmSplitpos.AuspraegungsHandle = splitPos.AuspraegungsHandle Then
												existsInOldSplitPos = True
												Exit For
											End If
										Next
									End If
									If existsInOldSplitPos Then
										If rmSplitpos IsNot Nothing AndAlso rmSplitpos.Lagerplaetze IsNot Nothing Then
											' The first place with the same PlatzHandle supplies
											' the credited quantity; changesInSplitPos stays 0 if
											' none matches.
											For Each rmLP In rmSplitpos.Lagerplaetze
												If rmLP.PlatzHandle = lp.PlatzHandle Then
													changesInSplitPos = rmLP.Menge
													Exit For
												End If
											Next
										End If
									End If
								End If
								' Sums Bestand over all rows for this article, Auspraegung and
								' place, reading uncommitted data; the article number goes through
								' SqlStrings.ToSqlString and the numeric handles are concatenated
								' directly.
								Dim sql As String = "SELECT Sum(Bestand) as Bestand FROM ELBELORLagerplatzbestaende WITH(ReadUncommitted) " _
										& "WHERE Mandant=" & _mandant.Id & " AND Artikelnummer=" & SqlStrings.ToSqlString(splitPos.Artikelnummer) & " AND AuspraegungID=" & splitPos.AuspraegungsHandle _
										& " AND PlatzID=" & lp.PlatzHandle
								Using rd As IGenericReader = CType(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteReader(sql, CType(20, GenericReaderBehaviour))
									rd.Read()
									' The check only applies when
									' LagerwirtschaftLagerbestandNegativ is 2. Example: Bestand 3,
									' lp.Menge 5 gives -2; with a credited 4 the result is 2, so
									' getNewBestand is set; with no credit it stays -2 and error
									' 5080 is raised.
									If rd.GetDecimal("Bestand") - lp.Menge < 0 AndAlso _mandant.PropertyManager.PropertiesAllUsers.LagerwirtschaftLagerbestandNegativ = 2 Then
										newBestand = rd.GetDecimal("Bestand") - lp.Menge
										If changesInSplitPos <> 0 Then
											' rmLP still holds the matched place here, because
											' changesInSplitPos is only non-zero after that match.
											newBestand += rmLP.Menge
										End If
										If newBestand < 0 Then
											'Der Bestand ist negativ, obwohl das System einen positiven Bestand simuliert hat
											Errors.AppendError(5080, My.Resources.ErrorLagerzugangUndoFormat(splitPos.Artikelnummer))
											' Returning here leaves the LagerJob undeleted and the
											' negative-stock setting unchanged.
											Return False
										Else
											getNewBestand = True
										End If
									End If
								End Using


							End If
						Next
					End If
				Next

			Else
				If Lagerplaetze Is Nothing Then
					' No places means no stock check; the method returns True without calling
					' LagerJob.DeleteJob.
					Return True
				End If
				For Each lp In Lagerplaetze
					If lp.LagerbuchungHandle > 0 AndAlso lp.Menge > 0 Then
						changesInSplitPos = 0
						If rm IsNot Nothing AndAlso rmHasThePlaetzeForArtikel Then
							' Unlike the split branch, there is no Exit For here, so when several
							' entries share a PlatzHandle the last one's quantity is credited.
							For Each rmLP In rm.Lagerplaetze
								If rmLP.PlatzHandle = lp.PlatzHandle Then
									changesInSplitPos = rmLP.Menge
								End If
							Next
						End If

						' Same stock sum as in the split branch but without the ReadUncommitted
						' hint, using the record's own article and Auspraegung.
						Dim sql As String = "SELECT Sum(Bestand) as Bestand FROM ELBELORLagerplatzbestaende WHERE Mandant = " & _mandant.Id _
										 & " AND Artikelnummer = " & SqlStrings.ToSqlString(Me.Artikelnummer) _
										 & " AND AuspraegungID = " & Me.AuspraegungsHandle _
										 & " AND PlatzID = " & lp.PlatzHandle
						Using rd As IGenericReader = CType(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteReader(sql, CType(20, GenericReaderBehaviour))
							rd.Read()
							Dim lagerBestand As Decimal = rd.GetDecimal("Bestand")
							Dim lagerChargenpflicht As Boolean = False
							lagerChargenpflicht = Me.IstChargenPflichtig OrElse Me.IstNachweisPflichtig
							If lagerBestand - lp.Menge < 0 AndAlso _mandant.PropertyManager.PropertiesAllUsers.LagerwirtschaftLagerbestandNegativ = 2 Then
								' Articles requiring batch or proof tracking fail on any
								' shortfall, because the credited quantity is ignored for them.
								' Example: Bestand 2, Menge 5, credit 4 passes for a normal
								' article (1) but fails here.
								If lagerChargenpflicht OrElse lagerBestand - lp.Menge + changesInSplitPos < 0 Then
									'Der Bestand ist negativ, obwohl das System einen positiven Bestand simuliert hat
									Errors.AppendError(5080, My.Resources.ErrorLagerzugangUndoFormat(Me.Artikelnummer))
									Return False
								Else
									getNewBestand = True
								End If
							End If
						End Using
					End If
				Next
			End If
		Else '-Keine Split-Artikel
			'Bei Normal-Artikeln kursiert der Wert in der Form BelegPositionsHandle, Artikelnummer bzw. Auspraegungshandle in Form eines Datensatzes
			If Lagerplaetze Is Nothing Then
				' Same early exit as above: without places, LagerJob is not deleted.
				Return True
			End If
			For Each lp In Lagerplaetze
				If lp.LagerbuchungHandle > 0 AndAlso lp.Menge > 0 Then
					changesInSplitPos = 0
					' Same credit lookup as the split-free Else branch above: the last place with
					' a matching PlatzHandle wins.
					If rm IsNot Nothing AndAlso rmHasThePlaetzeForArtikel Then
						For Each rmLP In rm.Lagerplaetze
							If rmLP.PlatzHandle = lp.PlatzHandle Then
								changesInSplitPos = rmLP.Menge
							End If
						Next
					End If

					Dim sql As String = "SELECT Sum(Bestand) as Bestand FROM ELBELORLagerplatzbestaende WHERE Mandant = " & _mandant.Id _
									 & " AND Artikelnummer = " & SqlStrings.ToSqlString(Me.Artikelnummer) _
									 & " AND AuspraegungID = " & Me.AuspraegungsHandle _
									 & " AND PlatzID = " & lp.PlatzHandle
					Using rd As IGenericReader = CType(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteReader(sql, CType(20, GenericReaderBehaviour))
						rd.Read()
						If rd.GetDecimal("Bestand") - lp.Menge < 0 AndAlso _mandant.PropertyManager.PropertiesAllUsers.LagerwirtschaftLagerbestandNegativ = 2 Then
							' Passes when the credited quantity lifts the result to zero or above,
							' for example Bestand 0, Menge 3, credit 3 gives 0.
							If rd.GetDecimal("Bestand") - lp.Menge + changesInSplitPos < 0 Then
								'Der Bestand ist negativ, obwohl das System einen positiven Bestand simuliert hat
								Errors.AppendError(5080, My.Resources.ErrorLagerzugangUndoFormat(Me.Artikelnummer))
								Return False
							Else
								getNewBestand = True
							End If
						End If
					End Using
				End If
			Next

		End If

		' getNewBestand is only set while the setting read 2, so it is switched to 0 so that
		' DeleteJob is not blocked by its own negative-stock check, then restored to 2.
		If getNewBestand Then
			'Der neue Bestand wurde schon ausgerechnet. 
			_mandant.PropertyManager.PropertiesAllUsers.LagerwirtschaftLagerbestandNegativ = 0
			' DeleteJob returning False marks the undo as failed.
			lagerErr = LagerJob.DeleteJob = False
			_mandant.PropertyManager.PropertiesAllUsers.LagerwirtschaftLagerbestandNegativ = 2
		Else
			lagerErr = LagerJob.DeleteJob = False
		End If

		' The job's error text is only copied when it has errors; a failed delete without errors
		' still makes the method return False.
		If lagerErr And LagerJob.Errors.Count > 0 Then
			Me.Errors.AppendError(5080, LagerJob.Errors.GetDescriptionSummary)
		End If
		Return Not lagerErr
	End Function


	''' <summary>
	''' Prüft ob der Fertigungsauftrag eingelastet ist
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function FaBelegIstEingelastet() As Boolean

		' Reads the IstEingelastet flag of the production order header identified by the client
		' and BelegHandle.
		Return CType(_mandant.MainDevice, GenericDevice).Lookup.GetBoolean("IstEingelastet", "ELBELORPpsFaBelege", "Mandant = " & _mandant.Id & " AND BelID = " & BelegHandle, False)

	End Function

	''' <summary>
	''' Fügt einen Verschnitt undo hinzu
	''' </summary>
	''' <returns></returns>
	Private Function DeleteRueckmeldungVerschnittDispoUndo() As Boolean
		Dim sql As String
		Dim currentLagerMenge As Decimal

		' Nothing is undone without places, without a position handle, or when the production
		' order is not scheduled.
		If Lagerplaetze Is Nothing OrElse BelegPositionsHandle = 0 OrElse Not FaBelegIstEingelastet() Then
			Return True
		End If

		' Adds up the quantities of booked places regardless of sign; a total of 0 skips both the
		' delete and the re-insert.
		For Each lp As Wawi.LagerEngine.LagerPosition In Lagerplaetze
			If lp.LagerbuchungHandle > 0 Then
				currentLagerMenge += lp.Menge
			End If
		Next

		If currentLagerMenge <> 0 Then
			'Eintrag in der Dispo suchen und löschen.
			sql = "DELETE FROM ELBELORDispoArtikel WHERE Mandant = " & _mandant.Id & " AND BelPosID = " & BelegHandle & " AND BelPosStID = " & BelegPositionsHandle
			CType(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sql)

			sql = "SELECT ELBELORPpsFaBelegePositionen.Sollmenge, ELBELORPpsFaBelegePositionen.IstMenge, ELBELORPpsFaBelegePositionen.Bedarfstermin," _
					& "ELBELORPpsFaBelegePositionen.Sollendtermin, ELBELORPpsFaBelegePositionen.Aktiv, ELBELORPpsFaBelege.Projekt, ELBELORPpsFaBelegePositionen.Fremdfertiger, ELBELORPpsFabelegePositionen.Materialteileart " _
					& "FROM ELBELORPpsFaBelegePositionen WITH(Readuncommitted) INNER JOIN ELBELORPpsFaBelege WITH(Readuncommitted) ON " _
					& "ELBELORPpsFaBelegePositionen.Mandant = ELBELORPpsFaBelege.Mandant AND ELBELORPpsFaBelegePositionen.BelID = ELBELORPpsFaBelege.BelID " _
					& "WHERE ELBELORPpsFaBelegePositionen.Mandant = " & _mandant.Id & " AND ELBELORPpsFaBelegePositionen.BelID = " & BelegHandle & " AND ELBELORPpsFaBelegePositionen.BelPosID = " & BelegPositionsHandle


			Using gr As IGenericReader = CType(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteReader(sql, CType(20, GenericReaderBehaviour))
				If gr.Read Then
					Dim sollMenge As Decimal = gr.GetDecimal("SollMenge")
					Dim istMenge As Decimal = gr.GetDecimal("IstMenge")


					' IT parts and inactive positions stop here after the delete, so their dispo
					' row stays removed and the method still returns True.
					If (gr.GetString("Materialteileart") = "IT") Or _
							Not gr.GetDBBoolean("Aktiv") Then
						'Wenn der Artikel ein IT-Teil ist, abbrechen! 
						'ACHTUNG! Es wird immer aktive rückgemeldet.
						Return True
					End If

					' Example: IstMenge 10 and booked 4 give 6, so the new quantity is Sollmenge
					' 12 minus 6, which is 6. With IstMenge 4 and booked 4 the result is 0, so the
					' full Sollmenge of 12 is used.
					currentLagerMenge = istMenge - currentLagerMenge 'IstMenge - LagerMenge = BaugruppenLagerMenge

					If currentLagerMenge > 0 Then
						'Neue einzulastende Menge
						currentLagerMenge = sollMenge - currentLagerMenge
					Else
						'In diesem Beispiel hat sich derArtikel schon als Teil abgespalten.
						currentLagerMenge = sollMenge
					End If

					If UmrechnungsfaktorLme <> 1 Then
						' Converts the quantity with the article's unit factor, using NksBasis as
						' the decimal-place basis.
						currentLagerMenge = ArtikelMengen.Transform(currentLagerMenge, UmrechnungsfaktorLme, True, NksBasis, 0)
					End If

					' Only a positive remaining quantity produces a dispo row; zero or negative
					' leaves the position without one.
					If currentLagerMenge > 0 Then
						sql = "INSERT INTO ELBELORDispoArtikel (Mandant, BelPosID, BelPosStID, Type, Artikelnummer, " _
														& "AuspraegungID, Liefertermin, Lieferwoche, Menge, Materialteileart, Lieferant, Projektnummer) " _
														& "VALUES (@mandantId, @belegPositionId, @belegPositionStId, @type, @artikelnummer, " _
														& "@auspraegungId, @liefertermin, @lieferwoche, @menge, @materialTeileart, @lieferant, @projektnummer)"
						Dim cmd As IGenericCommand = CType(_mandant.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sql)
						With cmd
							.AppendInParameter("mandantId", GetType(Short), _mandant.Id)
							.AppendInParameter("belegPositionId", GetType(Integer), BelegHandle)
							.AppendInParameter("belegPositionStId", GetType(Integer), BelegPositionsHandle)
							' Positions are written with type 81; the order header entry in
							' LagerzugangDispoUndo uses 80.
							.AppendInParameter("type", GetType(Short), CShort(81))
							.AppendInParameter("artikelnummer", GetType(String), Artikelnummer)
							.AppendInParameter("auspraegungId", GetType(Integer), AuspraegungsHandle)

							' A missing or MinValue Bedarfstermin falls back to Sollendtermin; the
							' week is the DIN 1355 calendar week as an Int32.
							If If(gr.GetNullableDateTime("Bedarfstermin"), Date.MinValue) <> Date.MinValue Then
								.AppendInParameter("liefertermin", GetType(Date), gr.GetDateTime("Bedarfstermin").Date)
								.AppendInParameter("lieferwoche", GetType(Integer), CalendarWeekDIN1355.FromDate(gr.GetDateTime("Bedarfstermin")).ToInt32)
							Else
								.AppendInParameter("liefertermin", GetType(Date), gr.GetDateTime("Sollendtermin").Date)
								.AppendInParameter("lieferwoche", GetType(Integer), CalendarWeekDIN1355.FromDate(gr.GetDateTime("Sollendtermin")).ToInt32)
							End If

							.AppendInParameter("menge", GetType(Decimal), currentLagerMenge)
							.AppendInParameter("materialTeileart", GetType(String), gr.GetString("Materialteileart"))
							.AppendInParameter("lieferant", GetType(String), gr.GetString("Fremdfertiger"))
							.AppendInParameter("projektnummer", GetType(String), gr.GetString("Projekt"))

						End With

						cmd.ExecuteNonQuery()
					End If

				End If
			End Using
		End If


		Return True
	End Function

	''' <summary>
	''' Fügt einen Lagerzugang undo hinzu.
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function LagerzugangDispoUndo() As Boolean
		Dim currentLagerMenge As Decimal
		Dim fertigungs_menge As Decimal
		Dim istMenge As Decimal
		Dim sql As String

		' Returns when there are neither own places nor split positions to sum.
		If (Lagerplaetze Is Nothing) AndAlso ((Me.Split Is Nothing) OrElse (Me.Split.Positionen.Count = 0)) Then
			Return True
		End If

		' With split positions, only their places are summed and the record's own Lagerplaetze are
		' ignored.
		If Me.Split IsNot Nothing AndAlso Me.Split.Positionen.Count > 0 Then
			For Each SplitPos As SplitPosition In Split.Positionen.Values
				If SplitPos.Lagerplaetze IsNot Nothing Then
					For Each lp As Wawi.LagerEngine.LagerPosition In SplitPos.Lagerplaetze
						If lp.LagerbuchungHandle > 0 Then
							currentLagerMenge += lp.Menge
						End If
					Next
				End If
			Next
		Else
			' Lagerplaetze cannot be Nothing here, because the guard above returns in that case
			' when no split positions exist.
			For Each lp As Wawi.LagerEngine.LagerPosition In Lagerplaetze
				If lp.LagerbuchungHandle > 0 Then
					currentLagerMenge += lp.Menge
				End If
			Next
		End If

		If currentLagerMenge <> 0 Then
			'Eintrag in der Dispo suchen und löschen.
			sql = "DELETE FROM ELBELORDispoArtikel WHERE Mandant = " & _mandant.Id & " AND BelPosID = " & BelegHandle & " AND Type = " & 80
			CType(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sql)

			sql = "SELECT IstMenge,FertigungMenge,Sollendtermin,Fertigungsart,Projekt, IstEingelastet, Aktiv FROM ELBELORPpsFaBelege WITH(Readuncommitted) " _
				   & "WHERE Mandant = " & _mandant.Id & " AND BelID = " & BelegHandle


			Using readerFa As IGenericReader = CType(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteReader(sql, CType(20, GenericReaderBehaviour))
				' If no header row exists, both quantities stay 0; a positive booked total then
				' gives a negative value, the Else branch assigns 0 and nothing is inserted.
				If readerFa.Read Then
					fertigungs_menge = readerFa.GetDecimal("Fertigungmenge")
					istMenge = readerFa.GetDecimal("IstMenge")

					' Orders that are not scheduled or not active stop after the delete and return
					' True.
					If Not readerFa.GetDBBoolean("IstEingelastet") Or Not readerFa.GetDBBoolean("Aktiv") Then
						'Wenn der Artikel nicht eingelastet ist, abbrechen! 
						'ACHTUNG! Es wird immer aktive rückgemeldet. Deswegen brauchen die Deaktivierten erstmal nicht berücksichtig werden.
						Return True
					End If
				End If

				' Example: Fertigungmenge 20, IstMenge 15 and booked 5 give 10, so 20 minus 10,
				' which is 10, is inserted as the open quantity.
				currentLagerMenge = istMenge - currentLagerMenge
				If currentLagerMenge > 0 Then
					'neue einzulastende Menge des Fertigungsauftrages
					currentLagerMenge = fertigungs_menge - currentLagerMenge
				Else
					'In diesem Beispiel ist der Artikel schon zu 100% vorhanden und liegt auch im Lager
					currentLagerMenge = fertigungs_menge
				End If

				If UmrechnungsfaktorLme <> 1 Then
					currentLagerMenge = ArtikelMengen.Transform(currentLagerMenge, UmrechnungsfaktorLme, True, NksBasis, 0)
				End If

				If currentLagerMenge > 0 Then
					'Eintrag in der Dispo vornehmen.
					sql = "INSERT INTO ELBELORDispoArtikel (Mandant, Type, BelPosID, Artikelnummer, Liefertermin, " _
						   & "Lieferwoche, AuspraegungID, Projektnummer, Menge, Lieferant, Materialteileart) " _
						   & "VALUES(@mandantId, @type, @belegPositionId, @artikelnummer, @liefertermin, " _
						   & "@lieferwoche, @auspraegungId, @projektnummer, @menge, @lieferant, @materialteileart)"

					Dim cmd As IGenericCommand = CType(_mandant.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sql)

					With cmd
						.AppendInParameter("mandantId", GetType(Short), _mandant.Id)
						' The type is passed as DispositionsTyp 80, declared as Short for the
						' parameter.
						.AppendInParameter("type", GetType(Short), CType(80, DispositionsTyp))
						.AppendInParameter("belegPositionId", GetType(Integer), BelegHandle)
						.AppendInParameter("artikelnummer", GetType(String), Artikelnummer)
						.AppendInParameter("liefertermin", GetType(Date), readerFa.GetDateTime("Sollendtermin").Date)
						.AppendInParameter("lieferwoche", GetType(Integer), CalendarWeekDIN1355.FromDate(readerFa.GetDateTime("Sollendtermin")).ToInt32)
						.AppendInParameter("auspraegungId", GetType(Integer), AuspraegungsHandle)
						.AppendInParameter("projektnummer", GetType(String), readerFa.GetString("Projekt"))
						.AppendInParameter("menge", GetType(Decimal), currentLagerMenge)
						' Orders with Fertigungsart "FF" record LieferantKonto as supplier and
						' "FF" as part type; all others get empty strings.
						If readerFa.GetString("Fertigungsart") = "FF" Then
							.AppendInParameter("lieferant", GetType(String), LieferantKonto)
							.AppendInParameter("materialteileart", GetType(String), "FF")
						Else
							.AppendInParameter("lieferant", GetType(String), String.Empty)
							.AppendInParameter("materialteileart", GetType(String), String.Empty)
						End If
					End With

					cmd.ExecuteNonQuery()
				End If
			End Using
		End If

		Return True
	End Function

	''' <summary>
	''' Speichert die Rückmeldung eines Arbeitsplatzes
	''' </summary>
	''' <remarks></remarks>
	Private Sub SaveRueckmeldungArbeitsplatz()
		' A missing document or a missing pair of workstation and employee numbers throws error
		' 5071 before anything is saved.
		If BelegHandle = 0 Then
			Throw New RueckmeldungOfficeLineException(5071, My.Resources.ErrorRueckmeldungBelegFehlt)
		ElseIf Arbeitsplatznummer = String.Empty And Mitarbeiternummer = String.Empty Then
			Throw New RueckmeldungOfficeLineException(5071, My.Resources.ErrorRueckmeldungABUndMAFehlt)
		End If

		' Pauses and prices are handled for every workstation feedback, even when no sub-feedbacks
		' are created.
		SaveRueckmeldungArbeitsplatzPausenAndPreiseGet()

		'Der Rest macht nur Sinn wenn ich eine Rückmeldung für die Verschnitte anlegen möchte.
		If CreateRueckmeldungenSubAuto Then

			'Die Artikel lesen die eingelastet sind im FA
			Dim sql As String = "SELECT * FROM ELBELORPpsFaBelegePositionen WITH(Readuncommitted) " _
				& "WHERE Mandant = " & _mandant.Id & " AND BelID = " & BelegHandle _
				& " AND BelPosIDAP = " & BelegPositionsHandle _
				& " AND Aktiv = -1" _
				& " ORDER BY Position" ' Sortiert um bei der Reihenfolge des Anbringens des Vormaterials

			Using recArti As IGenericRecordset = CType(_mandant.MainDevice, GenericDevice).GenericConnection.OpenRecordset(sql, False)

				' A position handle of 0 skips all sub-feedbacks, including the completion report.
				If BelegPositionsHandle <> 0 Then
					' Material, offcut and tool feedbacks need at least one position row, while
					' the completion report below runs even without rows.
					If Not recArti.EOF Then

						'Da die Fertigmeldung als letzte Meldung gespeichert werden muss (wg. Rückmeldestatus 'Rückmeldung') wird sie
						'als "Dummy"-Beleg übergeben, um dann an Position SaveRueckmeldung 4 aufgerufen zu werden. 
						'Zuerst: Abgänge buchen (denn die Restmengeschliessung, die dann stattfinden kann, setzt kaufm. Bestände voraus,
						'd.h. also, vorher Abgänge, dann erst Zugänge
						SaveRueckmeldungArbeitsplatzMaterial(recArti)

						'Verschnittrückgaben, nächstes Etappenziel
						SaveRueckmeldungArbeitsplatzVerschnitt(recArti)

						'Werkzeug verarbeiten
						SaveRueckmeldungArbeitsplatzWerkzeug(recArti)

					End If
					'Nun die Fertigmeldung. Dabei wird am Ende ausgewertet, ob ein Zugang einzulasten ist, und ggf. die Restmenge geschlossen. 
					SaveRueckmeldungArbeitsplatzFertigmeldung(Me)

				End If
			End Using
		End If
	End Sub


#End Region

End Class
