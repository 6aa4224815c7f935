' Builds storage-place assignments for a production feedback and books or reverses the stock
' movements behind them. LagerplatzzuordnungAutoCreateSub fills the Lagerplaetze collection of
' this feedback, or of a split position, from storage-place proposals, and carries over lots and
' serial numbers that were already fixed. LagerentnahmeBuchen then turns each entry of
' Me.Lagerplaetze into a validated storage booking inside a newly created LagerJob, and either
' posts stock directly or queues the booking for the batch run. LagerentnahmeUndo reverses the
' bookings by deleting that job, after checking that taking back inflows keeps stock allowed.
' LagerplaetzeReset thins a place collection and clears the one entry left.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports Renlarex.OfficeLine.Pps.Kalender
Imports Renlarex.OfficeLine.Pps.Kapazitaetsplanung
Imports Renlarex.OfficeLine.Pps.Pelriro
Imports Renlarex.OfficeLine.Pps.SernrZuordnung
Imports Renlarex.OfficeLine.Pps.Tool
Imports Renlarex.OfficeLine.Pps.WawiFct
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Wawi.Utilities

Partial Public Class Rueckmeldung

#Region " LagerplaetzeSetup "

	''' <summary>
	''' When splitPosition is Nothing, the result goes to Me.Lagerplaetze; otherwise it goes to
	''' splitPosition.Lagerplaetze. Either target collection is replaced, never merged. Quantity,
	''' lot and serial duties, the position's own place and the article key all come from the same
	''' source, so the rest of the method works on local copies only.
	''' </summary>
	Private Sub LagerplatzzuordnungAutoCreateSub(ByRef splitPosition As SplitPosition)
		Dim gesamtMenge As Decimal
		Dim guteMenge As Decimal
		Dim isNachweisPflichtig As Boolean
		Dim isChargenPflichtig As Boolean
		Dim positionsPlatzHandle As Integer
		Dim artikelNr As String
		Dim auspraegungsId As Integer
		Dim lagerplaetzeArtikel As LagerPositionCollection = Nothing

		' Existing lot and serial assignments are copied before the target collection is rebuilt,
		' so they can be reattached to the new place entries. Without this copy they would be
		' lost.
		If splitPosition Is Nothing Then
			If Me.IstNachweisPflichtig Or Me.IstChargenPflichtig Then
				'bereits festgelegte Chargen und Seriennummern übergeben
				If Me.Lagerplaetze Is Nothing = False Then
					lagerplaetzeArtikel = New LagerPositionCollection
					BasicFunctions.CopyValuesCollectionLagerplatz(Me.Lagerplaetze, lagerplaetzeArtikel)
				End If
			End If

			'Berechnung Menge Lagerplatz
			If Me.RueckmeldungTyp = 2 Then
				'Rückmeldung IO-Signal Menge
				gesamtMenge = Me.Menge
			Else
				'Rückmeldung Menge
				gesamtMenge = Me.MengeGut
			End If
			isNachweisPflichtig = Me.IstNachweisPflichtig
			isChargenPflichtig = Me.IstChargenPflichtig
			positionsPlatzHandle = Me.LagerplatzHandle

			'für StoredProc
			artikelNr = Me.Artikelnummer
			auspraegungsId = Me.AuspraegungsHandle
		Else
			' Same as the branch above, but the split position supplies its own quantity. A split
			' position has no feedback-type distinction between Menge and MengeGut.
			If splitPosition.HatSeriennummer Or splitPosition.HatChargen Then
				'bereits festgelegte Chargen und Seriennummern übergeben
				If splitPosition.Lagerplaetze Is Nothing = False Then
					lagerplaetzeArtikel = New LagerPositionCollection
					BasicFunctions.CopyValuesCollectionLagerplatz(splitPosition.Lagerplaetze, lagerplaetzeArtikel)
				End If
			End If

			'Berechnung Menge Lagerplatz
			gesamtMenge = splitPosition.Menge
			isNachweisPflichtig = splitPosition.HatSeriennummer
			isChargenPflichtig = splitPosition.HatChargen
			positionsPlatzHandle = splitPosition.LagerplatzHandle

			'für StoredProc
			artikelNr = splitPosition.Artikelnummer
			auspraegungsId = splitPosition.AuspraegungsHandle
		End If

		' guteMenge keeps the full target quantity. After the proposal loop it is compared with
		' the summed proposal quantities to find any remainder.
		guteMenge = gesamtMenge

		Dim platzVorschlaege As PlaetzeEintragCollection = Nothing
		Dim platzVorschlag As PlaetzeEintrag = Nothing

		Dim gebuchteMenge As Decimal
		Dim lagerplatzUsed As Boolean
		Dim platz As LagerPosition = Nothing
		Dim lagerplatzBestand As LagerPosition = Nothing

		Dim vorzeichen As Short

		' vorzeichen decides whether places are proposed for an inflow or an outflow. With type 2
		' the sign is inverted: a positive IO-signal quantity (for example 5) gives -1 and is
		' treated as an outflow. Any other type leaves vorzeichen at 0.
		Select Case Me.RueckmeldungTyp
			Case 2 'Rückmeldung IO-Signal Menge
				If gesamtMenge > 0 Then
					vorzeichen = -1
				ElseIf gesamtMenge < 0 Then
					vorzeichen = 1
				Else
					vorzeichen = 0
				End If
			' For types 6 and 7 a positive quantity means inflow (+1) and a negative one means
			' outflow (-1).
			Case 6, 7
				If gesamtMenge > 0 Then
					vorzeichen = 1
				ElseIf gesamtMenge < 0 Then
					vorzeichen = -1
				Else
					vorzeichen = 0
				End If
		End Select

		' Proposals are computed against the feedback's start date, not against the current date.
		Dim zuordnung As Lagerzuordnung = New Lagerzuordnung(_mandant, Me.DatumZeitStart)

		' Only an explicit +1 requests inflow proposals. A zero quantity, or a type other than 2,
		' 6 or 7, falls through to outflow proposals.
		If vorzeichen = 1 Then
			platzVorschlaege = zuordnung.ErstellePlatzvorschlaege(artikelNr, auspraegungsId, gesamtMenge, Lagerwirkung.Zugang)
		Else
			platzVorschlaege = zuordnung.ErstellePlatzvorschlaege(artikelNr, auspraegungsId, gesamtMenge, Lagerwirkung.Abgang)
		End If

		' With no proposals, exactly one entry holds the whole quantity. It uses the position's
		' place if one is set. Otherwise it uses handle 0 with the label "*", which the booking
		' code later leaves without a place prefix in error texts.
		If platzVorschlaege Is Nothing Then 'kein Bestand an diesem Lagerplatz

			' Entries are added under their Kurzbezeichnung as key, so each label may appear only
			' once per collection.
			If splitPosition Is Nothing Then 'es soll nur der Lagerplatz der Position gesetzt werden, Standard )

				Me.Lagerplaetze = New LagerPositionCollection
				platz = New LagerPosition
				If Me.LagerplatzHandle = 0 Then
					platz.PlatzHandle = 0
					platz.Kurzbezeichnung = "*"
				Else
					platz.PlatzHandle = Me.LagerplatzHandle
					platz.Kurzbezeichnung = LagerHelper.GetLagerkennung(_mandant, Me.LagerplatzHandle)
				End If
				platz.Menge = gesamtMenge
				Me.Lagerplaetze.Add(platz, platz.Kurzbezeichnung)

			Else 'bei  einem Split mit Lagerplatztrennung

				splitPosition.Lagerplaetze = New LagerPositionCollection
				platz = New LagerPosition
				If splitPosition.LagerplatzHandle = 0 Then
					platz.PlatzHandle = 0
					platz.Kurzbezeichnung = "*"
				Else
					platz.PlatzHandle = splitPosition.LagerplatzHandle
					platz.Kurzbezeichnung = LagerHelper.GetLagerkennung(_mandant, splitPosition.LagerplatzHandle)
				End If
				platz.Menge = gesamtMenge
				splitPosition.Lagerplaetze.Add(platz, platz.Kurzbezeichnung)

			End If

		Else
			'Bestand in mehreren Lagerplätzen
			If splitPosition Is Nothing Then 'es soll nur der Lagerplatz der Position gesetzt werden, Standard )
				Me.Lagerplaetze = New LagerPositionCollection
			Else 'bei  einem Split mit Lagerplatztrennung
				splitPosition.Lagerplaetze = New LagerPositionCollection
			End If

			' One entry is created per proposal, using the proposal's own quantity. gebuchteMenge
			' sums these quantities. Example: a target of 10 with proposals of 4 and 3 gives
			' gebuchteMenge 7.
			For Each platzVorschlag In platzVorschlaege
				'gesamte gebuchte Menge ermitteln
				gebuchteMenge += platzVorschlag.MengeLager
				platz = New LagerPosition
				platz.PlatzHandle = platzVorschlag.PlatzHandle
				platz.Menge = platzVorschlag.MengeLager
				platz.Kurzbezeichnung = LagerHelper.GetLagerkennung(_mandant, platz.PlatzHandle)

				' Only the first pre-assigned entry with the same place handle gives its lot and
				' serial collections. Its copies are attached to the new entry, so later changes
				' do not touch the originals.
				If isNachweisPflichtig Or isChargenPflichtig Then
					If Not lagerplaetzeArtikel Is Nothing Then
						For Each lagerplatzBestand In lagerplaetzeArtikel
							If lagerplatzBestand.PlatzHandle = platz.PlatzHandle Then
								If Not lagerplatzBestand.ChargenCollection Is Nothing Then
									platz.ChargenCollection = New ChargenEintragCollection
									BasicFunctions.CopyCollectionChargen(lagerplatzBestand.ChargenCollection, platz.ChargenCollection)
								End If

								If Not lagerplatzBestand.SeriennummernEintraege Is Nothing Then
									platz.SeriennummernEintraege = New SeriennummernEintragCollection
									BasicFunctions.CopyCollectionSerienNummer(lagerplatzBestand.SeriennummernEintraege, platz.SeriennummernEintraege)
								End If

								Exit For
							End If
						Next
					End If
				End If

				'Überprüfung, ob der Lagerplatz für die Buchung einsetzen möglich ist bzw. ob er vollständig leer ist...
				If platz.PlatzHandle = positionsPlatzHandle Then
					' This flag records that the position's own place already received an entry.
					' The remainder below must then go elsewhere, so that key is not used twice.
					lagerplatzUsed = True
				End If
				If splitPosition Is Nothing Then 'es soll nur der Lagerplatz der Position gesetzt werden, Standard )
					Me.Lagerplaetze.Add(platz, platz.Kurzbezeichnung)
				Else 'bei  einem Split mit Lagerplatztrennung
					splitPosition.Lagerplaetze.Add(platz, platz.Kurzbezeichnung)
				End If


			Next

			' Any shortfall becomes one extra entry. In the example above, 10 − 7 = 3 is added
			' here.
			If gebuchteMenge < guteMenge Then
				platz = New LagerPosition
				' The remainder falls back to "*" when the position has no place, or when its
				' place is already taken by a proposal entry. Otherwise it is put on the
				' position's place, along with any lots and serials pre-assigned there.
				If positionsPlatzHandle = 0 Or lagerplatzUsed Then
					platz.PlatzHandle = 0
					platz.Kurzbezeichnung = "*"
				Else
					platz.PlatzHandle = positionsPlatzHandle
					platz.Kurzbezeichnung = LagerHelper.GetLagerkennung(_mandant, positionsPlatzHandle)
					If isNachweisPflichtig Or isChargenPflichtig Then
						If Not lagerplaetzeArtikel Is Nothing Then
							For Each lagerplatzBestand In lagerplaetzeArtikel
								If lagerplatzBestand.PlatzHandle = positionsPlatzHandle Then
									If Not lagerplatzBestand.ChargenCollection Is Nothing Then
										platz.ChargenCollection = New ChargenEintragCollection
										BasicFunctions.CopyCollectionChargen(lagerplatzBestand.ChargenCollection, platz.ChargenCollection)
									End If

									If Not lagerplatzBestand.SeriennummernEintraege Is Nothing Then
										platz.SeriennummernEintraege = New SeriennummernEintragCollection
										BasicFunctions.CopyCollectionSerienNummer(lagerplatzBestand.SeriennummernEintraege, platz.SeriennummernEintraege)
									End If

									Exit For
								End If
							Next
						End If
					End If
				End If
				' The remainder is always guteMenge − gebuchteMenge, whichever place was chosen.
				platz.Menge = guteMenge - gebuchteMenge
				If splitPosition Is Nothing Then 'es soll nur der Lagerplatz der Position gesetzt werden, Standard )
					Me.Lagerplaetze.Add(platz, platz.Kurzbezeichnung)
				Else 'bei  einem Split mit Lagerplatztrennung
					splitPosition.Lagerplaetze.Add(platz, platz.Kurzbezeichnung)
				End If
			End If
		End If

		' The finished collection is replaced by the sorted one that ErstelleLagerplatzSortierung
		' returns.
		If splitPosition Is Nothing Then
			If Me.Lagerplaetze Is Nothing = False Then
				Me.Lagerplaetze = BasicFunctions.ErstelleLagerplatzSortierung(Me.Lagerplaetze)
			End If
		Else
			If splitPosition.Lagerplaetze Is Nothing = False Then
				splitPosition.Lagerplaetze = BasicFunctions.ErstelleLagerplatzSortierung(splitPosition.Lagerplaetze)
			End If
		End If
	End Sub

	''' <summary>
	''' The collection is thinned in three passes, each running from the highest index down to index
	''' 1, so the entry at index 0 is never examined by them. Entries are removed by key, using the
	''' loop index as text. If exactly one entry is left at the end, it is kept but emptied.
	''' </summary>
	Private Shared Sub LagerplaetzeReset(ByRef positionen As LagerPositionCollection, ByVal lagerplatzHandle As Integer)

		Dim i As Integer

		If positionen.Count > 0 Then
			' The index runs downward so that removing entries does not shift the positions still
			' to be visited.
			For i = positionen.Count - 1 To 1 Step -1
				'Lagerplatzhandle=0 löschen für vorhandene Lagerplätze, die übernommen werden
				If positionen(i).PlatzHandle = 0 Then
					positionen.Remove(CStr(i))
				End If
			Next
			' This second pass runs only while more than one entry remains. It removes entries
			' whose place differs from lagerplatzHandle.
			If positionen.Count > 1 Then
				For i = positionen.Count - 1 To 1 Step -1
					'nicht verwendeter Lagerplatz an denen kein Bestand vorhanden
					If positionen(i).PlatzHandle <> lagerplatzHandle Then
						positionen.Remove(CStr(i))
					End If
				Next
				'Lagerplatzhandle=0 löschen für vorhandene Lagerplätze, die übernommen werden
				If positionen.Count > 1 Then
					' If more than one entry still remains, the entry keyed "0" is removed as
					' well.
					positionen.Remove("0")
				End If
			End If
			' The single remaining entry keeps its place but loses its quantities. Its lot and
			' serial collections are replaced by empty ones, so it carries no stock.
			If positionen.Count = 1 Then
				'Leeren Belegpositions-Lagerplatz-Zuordnungs-Eintrag vorhanden
				positionen(0).MengeBasis = 0
				positionen(0).Menge = 0
				positionen(0).ChargenCollection = New ChargenEintragCollection
				positionen(0).SeriennummernEintraege = New SeriennummernEintragCollection
			End If
		End If

	End Sub
#End Region

#Region "LagerBuchungen"

	''' <summary>
	''' Posts one storage booking for each entry of Lagerplaetze. Positive Menge books an outflow
	''' with movement type "EF", and negative Menge books an inflow with "ZF". Errors are collected
	''' in Me.Errors and are not thrown.
	''' </summary>
	Private Sub LagerentnahmeBuchen()
		Dim buchung As LagerplatzBuchung
		Dim lagerplatzPlus As Lagerplatz
		Dim lagerplatzMinus As Lagerplatz
		Dim lagerplatzBuchungsInfo As LagerPosition
		Dim bestandBuchen As Boolean
		Dim lagerplatzBuchungError As Boolean
		Dim errorItem As ApplicationStateInfoItem

		buchung = New LagerplatzBuchung(_mandant, Me.DatumZeitStart, Me.MandantenJahr, False)
		lagerplatzPlus = New Lagerplatz(_mandant, Me.DatumZeitStart)
		lagerplatzMinus = New Lagerplatz(_mandant, Me.DatumZeitStart)

		' Any earlier job is dropped, so each call books into a new LagerJob. LagerentnahmeUndo
		' later deletes exactly this job.
		If Not LagerJob Is Nothing Then
			LagerJob = Nothing
		End If

		If LagerJob Is Nothing Then
			LagerJob = New LagerJob(_mandant, Me.DatumZeitStart, Me.MandantenJahr, False)
		End If

		'Lagerjob vorbereiten
		With LagerJob
			.Erfassungsdatum = Me.DatumZeitStart.Date
			.Benutzer = _mandant.Benutzer.Name
			If Me.Menge > 0 Then
				'Menge>0 Entnahme Fertigungsauftrag
				.Standardtext = "FA " & Me.BelegHandle & " " & My.Resources.MessageEntnahme
			Else
				'Menge<0 Zugang Fertigungsauftrag
				.Standardtext = "FA " & Me.BelegHandle & " " & My.Resources.MessageZugang
			End If
			If .Memo = String.Empty Then
				.Memo = .Standardtext
			End If
			' The new job handle is drawn from the TAN sequence of the jobs table. Each booking
			' below draws its own handle from the bookings table.
			.JobHandleNew = _mandant.MainDevice.GetTan("ELBELORLagerplatzbuchungenJobs", _mandant.Id)
		End With

		' The place quantities must add up exactly to Menge. If they do not, error 5070 is
		' appended and no booking is made. Example: places of 4 and 3 against a Menge of 8 are
		' rejected.
		Dim lagerplatzbestandSumme As Decimal
		For Each lagerplatzBuchungsInfo In Lagerplaetze
			lagerplatzbestandSumme += lagerplatzBuchungsInfo.Menge
		Next

		'neue Funktion buchen
		If lagerplatzbestandSumme <> Menge Then
			'Mengen stimmen nicht überein, negativer Lagerbestand
			Errors.AppendError(5070, My.Resources.ErrorPositionNoLagerFormat(BelegHandle, RueckmeldungsHandle))
		Else
			' bestandBuchen is set when an Entnahmeverfahren is given.
			If Me.Entnahmeverfahren = String.Empty Then
				bestandBuchen = False
			Else
				bestandBuchen = True
			End If

			' buchung, lagerplatzPlus and lagerplatzMinus are rebuilt on every pass. Handles,
			' stock and errors therefore never carry over from one place to the next.
			For Each lagerplatzBuchungsInfo In Lagerplaetze
				lagerplatzBuchungError = False

				buchung = New LagerplatzBuchung(_mandant, Me.DatumZeitStart, Me.MandantenJahr, False)
				' Only one of the two Lagerplatz objects gets the place handle. The other keeps
				' handle 0 and is passed to Validate as it is.
				If Menge > 0 Then
					buchung.Lagerbewegungsart.Bewegungsart = "EF"
					lagerplatzPlus.PlatzHandle = lagerplatzBuchungsInfo.PlatzHandle
				Else
					buchung.Lagerbewegungsart.Bewegungsart = "ZF"
					lagerplatzMinus.PlatzHandle = lagerplatzBuchungsInfo.PlatzHandle
				End If
				buchung.Artikelnummer = Me.Artikelnummer
				buchung.AuspraegungsHandle = Me.AuspraegungsHandle
				buchung.ChargenPflichtigkeit = Me.IstChargenPflichtig
				buchung.SerienNummernPflichtigkeit = Me.IstNachweisPflichtig
				' Stock is posted directly when an Entnahmeverfahren is set or the removal method
				' is 30. Otherwise the booking is left to the batch run. KennzeichenBestandBuchen
				' ends up reflecting the last place processed.
				If bestandBuchen Then
					lagerplatzBuchungsInfo.BestandBuchen = True
					Me.KennzeichenBestandBuchen = True
				ElseIf _mandant.PropertyManager.PropertiesAllUsers.LagerwirtschaftAuslagerungsmethode = 30 Then
					lagerplatzBuchungsInfo.BestandBuchen = True
					'Entnahmeverfahren in den Aufträgen
					'über Stored Proce ausbuchen
					Me.KennzeichenBestandBuchen = True
				Else
					lagerplatzBuchungsInfo.BestandBuchen = False
					'Entnahmeverfahren bei Rückmeldung
					'Anzeige in FA vorhanden
					'über Batchlauf ausbuchen
					Me.KennzeichenBestandBuchen = False
				End If
				' Mandatory serial or lot collections are never Nothing when they reach the
				' booking. A place without them gets an empty collection.
				If buchung.SerienNummernPflichtigkeit Then
					buchung.SerienNummernCollection = lagerplatzBuchungsInfo.SeriennummernEintraege
					If buchung.SerienNummernCollection Is Nothing Then
						buchung.SerienNummernCollection = New SeriennummernEintragCollection
					End If
				End If
				If buchung.ChargenPflichtigkeit Then
					buchung.ChargenCollection = lagerplatzBuchungsInfo.ChargenCollection
					If buchung.ChargenCollection Is Nothing Then
						buchung.ChargenCollection = New ChargenEintragCollection
					End If
				End If
				' Both quantities start as the place quantity in storage units. MengeBasis is then
				' converted to the base unit below.
				buchung.MengeBasis = lagerplatzBuchungsInfo.Menge
				buchung.MengeLager = lagerplatzBuchungsInfo.Menge

				If Menge > 0 Then
					lagerplatzPlus.GetBestandArtikel(Me.Artikelnummer, Me.AuspraegungsHandle)
				Else
					lagerplatzMinus.GetBestandArtikel(Me.Artikelnummer, Me.AuspraegungsHandle)
				End If

				' The quantity is converted with UmrechnungsfaktorLme to NksBasis decimals. The
				' converted value is written back to the place entry, so it keeps the base
				' quantity that was booked.
				buchung.MengeBasis = ArtikelMengen.Transform(buchung.MengeBasis, UmrechnungsfaktorLme, True, Me.NksBasis, 0)
				lagerplatzBuchungsInfo.MengeBasis = buchung.MengeBasis

				buchung.Bewegungsdatum = Me.DatumZeitStart.Date
				buchung.Referenz = Me.BelegHandle
				'Einstandspreis für die Lagerzugänge
				If Me.Menge < 0 Then
					' Only inflows (Menge < 0) get a cost price: the article variant's MittlererEK
					' (0 if none is found) times the still negative base quantity. Example: 2.00 ×
					' −5 = −10, which is turned positive below.
					buchung.Einstandspreis = _mandant.MainDevice.Lookup.GetDecimal("MittlererEK", "ELBELORArtikelVarianten", "Mandant = " & CInt(_mandant.Id) & " AND " & _
				"Artikelnummer = " & SqlStrings.ToSqlString(Me.Artikelnummer) & " AND AuspraegungID = " & Me.AuspraegungsHandle, 0) * buchung.MengeBasis
				End If

				'wenn Menge negativ, dann Menge negieren, für Lagerbuchung und Nachweise
				If buchung.MengeLager < 0 Then
					' Bookings carry positive quantities, and the direction comes from EF/ZF. Lot
					' quantities are made positive too, while serial entries are left as they are.
					buchung.MengeLager = buchung.MengeLager * -1
					buchung.MengeBasis = buchung.MengeBasis * -1
					buchung.Einstandspreis = buchung.Einstandspreis * -1
					If Not buchung.ChargenCollection Is Nothing Then
						For Each charge As ChargenEintrag In buchung.ChargenCollection
							If charge.Menge < 0 Then
								charge.Menge = charge.Menge * -1
							End If
						Next
					End If
				End If

				'Lagerbuchung eintragen
				buchung.BuchungsHandleNew = _mandant.MainDevice.GetTan("ELBELORLagerplatzbuchungen", _mandant.Id)
				' The place entry keeps the feedback and booking handles. This lets the booking be
				' traced from the entry and found again when it is undone.
				lagerplatzBuchungsInfo.RueckmeldungHandle = Me.RueckmeldungsHandle
				lagerplatzBuchungsInfo.LagerbuchungHandleNew = buchung.BuchungsHandleNew
				lagerplatzBuchungsInfo.LagerbuchungHandle = buchung.BuchungsHandleNew
				buchung.LagerPosition = lagerplatzBuchungsInfo

				' The booking protocol is switched off for these bookings.
				buchung.LagerBewegungsProtokollDeactivate = True
				' A valid booking that does not post stock directly is queued in
				' LagerbuchungBatchlauf with this job. Valid bookings with BestandBuchen set are
				' not queued here. A failed validation clears the entry's booking handle to 0.
				If buchung.Validate(lagerplatzPlus, lagerplatzMinus, True, False, lagerplatzBuchungsInfo.BestandBuchen) Then
					If lagerplatzBuchungsInfo.BestandBuchen = False Then
						LagerbuchungBatchlauf.Add(LagerJob, buchung, lagerplatzPlus, lagerplatzMinus, True, Not Me.Entnahmeverfahren = String.Empty)
					End If
				Else
					lagerplatzBuchungsInfo.LagerbuchungHandle = 0
					lagerplatzBuchungError = True
				End If

				' Only the first error overall is wrapped in the full message that names the
				' document and the feedback. Later errors get just the place label as a prefix,
				' and a "*" place gets no prefix.
				If lagerplatzBuchungError AndAlso buchung.Errors Is Nothing = False Then
					For Each errorItem In buchung.Errors
						If Me.Errors.Count = 0 Then
							If lagerplatzBuchungsInfo.Kurzbezeichnung = "*" Then
								Me.Errors.AppendError(errorItem.Number, My.Resources.ErrorLagerbuchungFormat(BelegHandle, RueckmeldungsHandle, errorItem.Description))
							Else
								Me.Errors.AppendError(errorItem.Number, My.Resources.ErrorLagerbuchungFormat(BelegHandle, RueckmeldungsHandle, lagerplatzBuchungsInfo.Kurzbezeichnung & " " & errorItem.Description))
							End If
						Else
							If lagerplatzBuchungsInfo.Kurzbezeichnung = "*" Then
								Me.Errors.AppendError(errorItem.Number, errorItem.Description)
							Else
								Me.Errors.AppendError(errorItem.Number, lagerplatzBuchungsInfo.Kurzbezeichnung & " " & errorItem.Description)
							End If
						End If
					Next errorItem
				End If

				lagerplatzPlus = New Lagerplatz(_mandant, Me.DatumZeitStart)
				lagerplatzMinus = New Lagerplatz(_mandant, Me.DatumZeitStart)
			Next
		End If

	End Sub

	''' <summary>
	''' Returns True without doing anything when there are no places or no job was booked. Otherwise
	''' the result is whether DeleteJob succeeded, and it may be False before that when taking back
	''' an inflow is refused.
	''' </summary>
	Private Function LagerentnahmeUndo() As Boolean
		Dim result As Boolean
		Dim sqlString As String
		Dim bestandNegativOverride As Boolean
		Dim bestandNegativ As Boolean
		Dim lagerPositionBestand As LagerPosition
		Dim lagerplatzBestand As Decimal
		Dim gespeicherteRueckmeldung As Rueckmeldung = Nothing
		Dim rueckmeldungLagerPosition As LagerPosition

		' Nothing was assigned, so there is nothing to reverse.
		If Me.Lagerplaetze Is Nothing Then
			Return True
		End If

		If LagerJob.JobHandle = 0 Then
			Return True
		End If

		' The first saved feedback in the batch with the same document position is used. Its place
		' quantities serve as allowance in the stock check below.
		If RueckmeldungenBatchlauf.RueckmeldungenSaved Is Nothing = False Then
			For Each kandidatRueckmeldung As Rueckmeldung In RueckmeldungenBatchlauf.RueckmeldungenSaved.Values
				If kandidatRueckmeldung.BelegPositionsHandle = Me.BelegPositionsHandle Then
					gespeicherteRueckmeldung = kandidatRueckmeldung
					Exit For
				End If
			Next
		End If

		Dim rueckmeldungHasPositions As Boolean
		If gespeicherteRueckmeldung Is Nothing = False Then
			If Not gespeicherteRueckmeldung.Lagerplaetze Is Nothing Then
				rueckmeldungHasPositions = True
			End If
		End If

		'Menge<0 Lagerzugang
		For Each lagerPositionBestand In Me.Lagerplaetze
			' Only booked entries with negative quantity, meaning inflows, are checked. Removing
			' an inflow lowers stock, while reversing an outflow only raises it.
			If lagerPositionBestand.LagerbuchungHandle > 0 And lagerPositionBestand.Menge < 0 Then
				lagerplatzBestand = 0
				' lagerplatzBestand stays 0 unless the saved feedback has an entry for the same
				' place.
				If gespeicherteRueckmeldung Is Nothing = False And rueckmeldungHasPositions Then
					For Each rueckmeldungLagerPosition In gespeicherteRueckmeldung.Lagerplaetze
						If rueckmeldungLagerPosition.PlatzHandle = lagerPositionBestand.PlatzHandle Then
							lagerplatzBestand = rueckmeldungLagerPosition.Menge
							Exit For
						End If
					Next
				End If
				' wenn negativer Bestand erlaubt, negativen lagerplatzzugang entfernen  
				sqlString = "SELECT Sum(Bestand) as Bestand FROM ELBELORLagerplatzbestaende WHERE Mandant = " & CInt(_mandant.Id) & " AND " & _
				"Artikelnummer = " & SqlStrings.ToSqlString(Me.Artikelnummer) & " AND AuspraegungID = " & Me.AuspraegungsHandle & " AND " & _
				"PlatzID = " & lagerPositionBestand.PlatzHandle
				' The query sums the current stock of this article variant on this place. It is
				' checked only when the setting LagerwirtschaftLagerbestandNegativ is 2.
				Using reader As IGenericReader = _mandant.MainDevice.GenericConnection.ExecuteReader(sqlString)
					reader.Read()
					'Rückmeldung Zurück
					If reader.GetDecimal("Bestand") + lagerPositionBestand.Menge < 0 And _mandant.PropertyManager.PropertiesAllUsers.LagerwirtschaftLagerbestandNegativ = 2 Then
						' negativer Bestand nicht erlaubt, Fehler Nachprüfung
						If reader.GetDecimal("Bestand") + lagerPositionBestand.Menge - lagerplatzBestand < 0 Then
							' The undo is refused only if stock stays negative after allowing for
							' the saved feedback. Example: stock 3 and quantity −5 give −2. With a
							' saved quantity of −4 the result is −2 − (−4) = 2, so the undo goes
							' on with the override set.
							Me.Errors.AppendError(5033, My.Resources.ErrorLagerzugangUndoFormat(Me.Artikelnummer))
							Return False
						End If
						bestandNegativOverride = True
					End If
				End Using
			End If
		Next lagerPositionBestand

		' During DeleteJob the negative-stock setting is switched to 0 and then set back to 2.
		' This lets the inflow checked above be removed even though the result is negative.
		If bestandNegativOverride Then
			_mandant.PropertyManager.PropertiesAllUsers.LagerwirtschaftLagerbestandNegativ = 0
			bestandNegativ = Not LagerJob.DeleteJob()
			_mandant.PropertyManager.PropertiesAllUsers.LagerwirtschaftLagerbestandNegativ = 2
		Else
			bestandNegativ = Not LagerJob.DeleteJob()
		End If

		' A failed job deletion appends the job's error summary as error 5004, but only when the
		' job reports errors.
		If bestandNegativ Then
			If LagerJob.Errors.Count > 0 Then
				Me.Errors.AppendError(5004, LagerJob.Errors.GetDescriptionSummary())
			End If
		End If

		' Success means the job was deleted. Errors from this method are left in Me.Errors.
		result = Not bestandNegativ

		Return result
	End Function

#End Region

End Class
