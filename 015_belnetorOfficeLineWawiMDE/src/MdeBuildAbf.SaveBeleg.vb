' Saves an MDE-built document inside one database transaction and keeps related reference data in
' step with it. SaveBeleg marks replaced predecessor positions as fulfilled and hands over pallet
' and online production data. It then logs the positions, validates the document and calls
' beleg.Save. After that it saves online production items, the freight slip data, the invoice
' transfer and the signature, and runs the GARRITIX script list. It commits only if no step
' reported a post error; otherwise the Finally block rolls everything back. UpdateBelegStatus,
' GetAbfBelegStueckliste and PositionAddChargen tie document positions, bill-of-materials entries
' and storage positions to MDE position references through USER_ReferenzBelPosID, article data and
' batch names.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.Tools
Imports BelegErfassungsart = Renlarex.OfficeLine.Wawi.Tools.BelegerfassungsArt

Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports Renlarex.Licensing.OfficeLine
Imports Renlarex.Settings.OfficeLine
Imports Renlarex.Core.Tools
Imports Renlarex.Core.Tools.ConversionHelper
Imports Renlarex.Core.Tools.DateTimeHelper
Imports Renlarex.Core.Tools.Info
Imports belnetor.Mde
Imports belnetor.OfficeLine.Integration.Chargen

Partial Public Class MdeBuildAbf
	Inherits MdeBuildBase

#Region "Save-Methoden"

#Region "Save-Methoden: SaveBeleg"

	''' -----------------------------------------------------------------------------------------------------------
	''' <exclude />
	''' -----------------------------------------------------------------------------------------------------------
	Private Function SaveBeleg(ByVal beleg As Beleg) As Boolean
		' retVal stays False unless the Try body runs to its end. bIsPostError collects failures
		' that occur after the transaction has begun. bIsTransaction records whether a commit or
		' rollback is still owed.
		Dim retVal As Boolean = False
		Dim bIsPostError As Boolean = False
		Dim bIsTransaction As Boolean

		retVal = False
		bIsTransaction = False

		Try
			' The meter is set up for three steps, matching the two DoMeterUpdate calls below plus
			' the final DoMeterRemove.
			If (beleg.Erfassungsart = BelegErfassungsart.extEK) Then
				Message.DoMeterInit(My.Resources.SaveEKBeleg, 3)
			Else
				Message.DoMeterInit(My.Resources.SaveVKBeleg, 3)
			End If

			' Everything after this point runs in one transaction on the main device connection:
			' the raw SQL updates, beleg.Save, the online production items and the scripts. The
			' Finally block rolls back whenever bIsTransaction is still True.
			Man.MainDevice.GenericConnection.BeginTransaction()
			bIsTransaction = True

			Dim strVorgangstabelle As String = "KHKVKVorgaengePositionen"
			' Purchase documents (extEK) update the EK positions table; every other capture kind
			' updates the VK table.
			If beleg.Erfassungsart = BelegErfassungsart.extEK Then strVorgangstabelle = "KHKEKVorgaengePositionen"

               For Each belPos As BelegPosition In beleg.Positionen
                   ' Only positions that carry a "VorPosReplaced" entry are touched. The stored
                   ' object is the predecessor position, and its VorgangspositionsHandle selects
                   ' the row.
                   If Not belPos.GARRITIXProperties.ExistParameter("VorPosReplaced") Then
                   Else
                       Dim vorgangsPosition As BelegPosition = belPos.GARRITIXProperties.ObjectValues("VorPosReplaced")

                       Dim sql As New System.Text.StringBuilder()
                       sql.AppendFormat(" UPDATE {0}", strVorgangstabelle)
                       ' Example: for mandant 2 and handle 4711 the statement becomes UPDATE … SET
                       ' GGErfuellt = -1 WHERE Mandant = 2 AND VorPosID = 4711.
                       sql.Append(" SET GGErfuellt = -1")
                       sql.AppendFormat(" WHERE Mandant = {0}", Man.Id.ToString())
                       sql.AppendFormat("  AND VorPosID = {0}", vorgangsPosition.VorgangspositionsHandle.ToString())

                       Man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString())
                   End If
               Next

			Message.DoMeterUpdate()

			' The base class hook runs after the predecessor updates and before the pallet and
			' online production handover, so it already sees those updates inside the transaction.
			MyBase.BeforeOLSave()

			'  Übergabe Palettendaten
			If (Not PalettenManager Is Nothing) Then
				' The pallet manager is handed to the document only when one exists; otherwise no
				' pallet data travels with the save.
				Call PalettenIntegrationFactory.SetPalettenManager(PalettenManager, beleg)
			End If

			' Online-Produktion: Daten speichern
			If Not Me.MdeBelegHelper.MdeBelegArtHelper.BelegArt.OnlineProduktionModus = MdeEnum.MdeOnlineProduktionModus.None Then
				' On failure Exit Try leaves with retVal False. bIsPostError is not set, but the
				' transaction is still open, so the Finally block rolls it back.
				If Not SaveOnlineProduktion() Then
					retVal = False

					Exit Try
				End If
			End If

			'  Übergabe Positionsdaten
               Call Debug.Print(String.Format("ABF-Beleg mit {0} Positionen speichern:", beleg.Positionen.Count))
               ' The following loops only write diagnostics and change no data. Exceptions per
               ' storage position are swallowed so that the logging cannot abort the save.
               For Each belPos As BelegPosition In beleg.Positionen
                   Call Debug.Print(String.Format("Pos. {0}: Postyp '{1}', Artikel '{2}' ('{3})', Menge/M.Basis '{4}'/'{5}', Ch.pflicht '{6}'", _
                   belPos.Positionsnummer, _
                   belPos.Positionstyp, _
                   belPos.Artikelnummer, _
                   belPos.Bezeichnung1, _
                   belPos.Menge, _
                   belPos.MengeBasis, _
                   belPos.ChargenPflicht) _
                   )

                   For Each lagerPos As LagerPosition In belPos.Lagerplatz
                       Try
                           Dim lp As LagerPosition = lagerPos
                           Call Debug.Print(String.Format("    PlatzID. {0} ('{1}'): Menge '{2}' Chargen/SN '{3}'/'{4}' BestandBuchen {5}", _
                            lp.PlatzHandle, _
                            lp.Kurzbezeichnung, _
                            lp.Menge, _
                            If(Not (lp.ChargenCollection Is Nothing), lp.ChargenCollection.Count, 0), _
                            If(Not (lp.SeriennummernEintraege Is Nothing), lp.SeriennummernEintraege.Count, 0), _
                            lp.BestandBuchen _
                           ))

                           ' lp and lagerPos refer to the same storage position, so the batches
                           ' printed belong to the slot logged just above.
                           If (Not lp.ChargenCollection Is Nothing) Then
                               For Each chargenEintrag As ChargenEintrag In lagerPos.ChargenCollection
                                   Call Debug.Print(String.Format("        Charge '{0}'({1})", _
                                   chargenEintrag.Charge, _
                                   chargenEintrag.Menge _
                                   ))
                               Next
                           End If

                           lp = Nothing
                       Catch ex As Exception
                           ' dieser Fehler wurde (vermutlich) schon früher angezeigt
                       End Try
                   Next

                   ' Bill-of-materials entries are logged only for positions whose type is not
                   ' keine, together with their own storage positions and batches.
                   If (Not belPos.Stuecklistentyp = Stuecklistentyp.keine) Then
                       Call Debug.Print(String.Format("    Stuecklistentyp '{0}'({1})", _
                          belPos.Stuecklistentyp, _
                          If(Not (belPos.Stueckliste Is Nothing), belPos.Stueckliste.Count, 0) _
                          ))

                       If (Not belPos.Stueckliste Is Nothing) Then
                           For Each belSt As BelegStueckliste In belPos.Stueckliste
                               Call Debug.Print(String.Format("        Stueck '{0}'({1}) MengeBasis {2} MengeFaktor {3} Stuecklistentyp '{4}'", _
                               belSt.Artikelnummer, _
                               belSt.Bezeichnung1, _
                               belSt.MengeBasis, _
                               belSt.MengeFaktor, _
                               belSt.Stuecklistentyp _
                               ))

                               For Each lagerPos As LagerPosition In belSt.Lagerplatz
                                   Try
                                       Dim lp As LagerPosition = lagerPos
                                       Call Debug.Print(String.Format("    PlatzID. {0} ('{1}'): Menge '{2}' Chargen/SN '{3}'/'{4}' BestandBuchen {5}", _
                                        lp.PlatzHandle, _
                                        lp.Kurzbezeichnung, _
                                        lp.Menge, _
                                        If(Not (lp.ChargenCollection Is Nothing), lp.ChargenCollection.Count, 0), _
                                        If(Not (lp.SeriennummernEintraege Is Nothing), lp.SeriennummernEintraege.Count, 0), _
                                        lp.BestandBuchen _
                                       ))

                                       If (Not lp.ChargenCollection Is Nothing) Then
                                           For Each chargenEintrag As ChargenEintrag In lagerPos.ChargenCollection
                                               Call Debug.Print(String.Format("        Charge '{0}'({1})", _
                                               chargenEintrag.Charge, _
                                               chargenEintrag.Menge _
                                               ))
                                           Next
                                       End If

                                       lp = Nothing
                                   Catch ex As Exception
                                       ' dieser Fehler wurde (vermutlich) schon früher angezeigt
                                   End Try
                               Next
                           Next
                       End If
                   End If

                   Call Debug.Print("")
			Next

			If Not bIsPostError Then
				' The pallet line is printed unless both collections are Nothing; a missing
				' collection is reported as 0.
				If Not (QuellPaletten Is Nothing And ZielPaletten Is Nothing) Then
					Call Debug.Print(String.Format("Quellpaletten: {0};  Zielpaletten: {1}", If(QuellPaletten Is Nothing, 0, QuellPaletten.Count), If(ZielPaletten Is Nothing, 0, ZielPaletten.Count)))
				End If
			End If

			Message.DoMeterUpdate()

			' A failed validation skips the save and every later step. The transaction then stays
			' uncommitted and is rolled back in Finally.
			If Not bIsPostError AndAlso Not saveBelegValidation(beleg, AutoVerarbeiten) Then bIsPostError = True

			If Not bIsPostError Then
				' This builder is stored in the document's GarritixProperties under its full
				' runtime type name, where code reading those properties during Save can find
				' it.
				beleg.GarritixProperties.ObjectValues.Item(Me.GetType.ToString()) = Me

				' The argument is the inverse of TrotzWarnungSpeichern. A False result marks a
				' post error, and the reasons stay in beleg.Errors, which are copied out below.
				If beleg.Save(Not Me.TrotzWarnungSpeichern) Then
					' Online production items are saved only after the document itself was saved,
					' in the same transaction.
					If Not Me.MdeBelegHelper.MdeBelegArtHelper.BelegArt.OnlineProduktionModus = MdeEnum.MdeOnlineProduktionModus.None Then
						Try
							' A failure here is logged and marks a post error, so the
							' transaction is rolled back together with the document save.
							MdeOnlineProduktionItemDataProvider.Save(Man, Me.MdeBelegHelper.MdeOnlineProduktionCollection)
						Catch ex As Exception
							bIsPostError = True

							Call Tools.LogError(ex, Errors)
						End Try
					End If

					' PrepareFrachtzettel runs after every successful document save, even if the
					' online production item save just failed.
					Call PrepareFrachtzettel(ZielPaletten)

					' The invoice transfer happens only for intAR documents when
					' SchnittstelleRechnungswesenRechnungsuebergabe is greater than 0. Both
					' conditions are evaluated, because And does not short-circuit.
					If (beleg.Erfassungsart = BelegErfassungsart.intAR) And (Man.PropertyManager.PropertiesAllUsers.SchnittstelleRechnungswesenRechnungsuebergabe > 0) Then
						' Rechnungsdetails in Vorgang übertragen
						Call beleg.PelriroUebergabe(beleg.Belegdatum)
					End If
				Else
					bIsPostError = True
				End If

				If Not bIsPostError Then
					' The signature is stored last and only when every earlier step succeeded; its
					' failure still undoes the whole save.
					If Not saveUnterschrift(beleg) Then
						bIsPostError = True
					End If
				End If

				If bIsPostError Then
					Call Debug.Print("Fehler bei ABF-Beleg speichern: " & beleg.Errors.GetDescriptionSummary)
				End If
			End If

			If Not bIsPostError Then
				' The script list runs after the save but before the commit. A script that sets
				' Cancel therefore rolls back the document and all the data saved with it.
				Dim garritixContext As New GarritixContextMdeBuildEngine(Me, Errors)

				Man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBuildEngineExecuting), garritixContext)

				If garritixContext.Cancel Then
					' Script-Fehler
					bIsPostError = True
				End If
			End If

			' Messages are passed on whether or not the save succeeded, so warnings from a
			' committed save also reach Errors.
			If beleg.Errors.Count > 0 Then
				' For a collective document all messages are folded into one entry 5400 that names
				' ReferenzBelId. It is an error if at least one error exists, otherwise a warning.
				If Me.MdeBeleg.IstSammelbeleg Then
					' Handelt es sich um einen Sammelbeleg, geben wir den Fehler auf Sammelbelegebene aus
					If beleg.Errors.NumberOfErrors > 0 Then
						Errors.AppendError(5400, String.Format("MDE-Sammelbeleg (Referenz: {0}): {1}", ReferenzBelId, beleg.Errors.GetDescriptionSummary()))
					Else
						' Nur Warnungen
						Errors.AppendWarning(5400, String.Format("MDE-Sammelbeleg (Referenz: {0}): {1}", ReferenzBelId, beleg.Errors.GetDescriptionSummary()))
					End If
				Else
					' The copy is skipped when the document shares the builder's Errors object, so
					' messages are not duplicated into themselves.
					If Not beleg.Errors Is Errors Then
						beleg.Errors.CopyTo(Errors)
					End If
				End If
			End If

			Message.DoMeterRemove()

			Debug.Print("SaveBeleg: Beleg speichern ok")

               ' The commit happens only without a post error. Otherwise bIsTransaction stays
               ' True, and the Finally block performs the rollback.
               If bIsTransaction And Not bIsPostError Then
                   Man.MainDevice.GenericConnection.CommitTransaction()
                   bIsTransaction = False

                   Debug.Print("SaveBeleg: CommitTransaction wurde ausgeführt")
               End If

               ' This is reached after a rolled-back post error as well. A True result alone
               ' therefore does not show that the commit happened; the counts in Errors do.
               retVal = True
		Catch ex As Exception
			' On an exception the transaction is rolled back here at once, the exception is logged
			' into Errors, and the method returns False.
			bIsPostError = True

			If bIsTransaction Then
				Man.MainDevice.GenericConnection.RollbackTransaction()
				bIsTransaction = False
			End If

			Call Tools.LogError(ex, Errors)

			retVal = False

			Exit Try
		Finally
			' This catches every path that still holds the transaction: post errors, a failed
			' validation and the early exit after online production.
			If bIsTransaction Then
				Man.MainDevice.GenericConnection.RollbackTransaction()
				bIsTransaction = False
			End If

			' The closing trace reports the result together with the error and warning counts of
			' Errors.
			Call Debug.Print(String.Format("{0} Methode '{1}' mit '{2}' beendet. ({3} Fehler, {4} Warnungen)", MdeBeleg.Errors.ParentErrorPrefix, TypeName(Me) & "::" & CStr("SaveBeleg"), retVal, Errors.NumberOfErrors, Errors.NumberOfWarnings))
		End Try

		Return retVal
	End Function

#End Region


	''' -----------------------------------------------------------------------------------------------------------
	''' <summary>
	''' Belegstatus der Lieferscheine (verarbeitet mit Belegnummer o.ä.)
	''' und Aufträge (i.d.R. mit Belegnummer) auf "verarbeitet" setzen
	''' </summary>
	''' <paramref name="beleg" />
	''' <paramref name="istVerarbeitet" />
	''' -----------------------------------------------------------------------------------------------------------
	Private Overloads Sub UpdateBelegStatus(ByVal beleg As Beleg, ByVal istVerarbeitet As Boolean)
		' Exceptions are logged into Errors and not rethrown, so callers get no signal that the
		' status update failed.
		Try
			' Flag "verarbeitet" setzen ODER zurücknehmen ("")
			Dim belegNr As String
			Dim belegHandle As Integer
			' When istVerarbeitet is False or beleg is Nothing, handle 0 and an empty number are
			' passed on. This takes the "processed" flag back at both the position and the
			' document level.
			If (istVerarbeitet And beleg IsNot Nothing) Then
				belegHandle = beleg.Handle
				belegNr = beleg.BelegnummerFormatiert
			Else
				belegHandle = 0
				belegNr = String.Empty
			End If


			' ^ Position - Status der MDEReferenz auf verarbeitet setzen:
			If (beleg IsNot Nothing) Then
				Dim posFound As Boolean

				' Each document position is compared against every reference of every MDE
				' position.
				For i As Integer = 0 To beleg.Positionen.Count - 1
					Dim posNoChild As BelegPosition = beleg.Positionen.ItemByIndex(i)

					posFound = False

					' Über die USER_ReferenzBelPosID die MDE-Position finden:

					With MdeBeleg.MdePositionen
						For iPos As Integer = 0 To .Count - 1
							Dim mdePos As MdeBelegPosition = .Item(iPos)

							For j As Integer = 0 To mdePos.MdePosReferenzen.Count - 1
								Dim mdePosRef As MdePositionReferenz = mdePos.MdePosReferenzen.Item(j)

								' The document position is linked through its
								' USER_ReferenzBelPosID user property. Example: a position holding
								' 15 updates each MDE reference whose ReferenzBelPosId is 15.
								If (ConversionHelper.ToInt32(posNoChild.UserDefinedProperty("USER_ReferenzBelPosID")) = mdePosRef.ReferenzBelPosId) Then
									posFound = True

									UpdatePosReferenzStatus(istVerarbeitet, mdePosRef, belegHandle, belegNr, posNoChild.Handle)

									' This leaves only the reference loop of the current MDE
									' position, so later MDE positions with the same id are still
									' updated.
									Exit For
								End If
							Next
						Next
					End With
				Next
			End If


			' # Beleg-Status (Auftrag) Referenz auf verarbeitet setzen
			UpdateBelegStatus(istVerarbeitet, belegHandle, belegNr)

		Catch ex As Exception
			Call Tools.LogError(ex, Errors)
		End Try
	End Sub

	''' -----------------------------------------------------------------------------------------------------------
	''' <summary>
	''' Suche einer gleichartigen Lagerposition innerhalb der Stückliste 1.Ebene
	''' </summary>
	''' <paramref name="man" />
	''' <paramref name="posNoChild" />
	''' <paramref name="stueck" />
	''' <paramref name="mdePosRef" />
	''' <paramref name="errorsStck" />
	''' <paramref name="zusammenfassen" />
	''' <paramref name="bIgnoreReferenzBelPosId" />
	''' <returns>vorhandene Lagerposition, falls keine neue Position für die abzubuchende MDE-Bestandsmenge benötigt wird, ansonsten Nothing</returns>
	''' -----------------------------------------------------------------------------------------------------------
	Private Function GetAbfBelegStueckliste(ByVal man As Mandant, _
        ByVal posMain As BelegPosition, ByVal stueck As BelegStueckliste, ByVal mdePosRef As MdePositionReferenz, _
        ByVal errorsStck As ApplicationStateInfo, ByVal zusammenfassen As Boolean, _
        ByVal ignoreReferenzBelPosId As Boolean) As BelegStueckliste

		' The arguments are checked outside the Try, so a Nothing argument throws to the caller
		' instead of being logged.
		If posMain Is Nothing Then Throw New ArgumentNullException("Position")
		If stueck Is Nothing Then Throw New ArgumentNullException("Stueckliste")

		Dim retStck As BelegStueckliste = Nothing

		Try
			Dim hasErrors As Boolean = False
			Dim posFound As Boolean = False

			Dim veraendertStandardPreis As Boolean = False

			Dim paletten As PalettenCollectionBase = Nothing

			' The entry starts as a match, and each later criterion can only clear posFound.
			posFound = True

			Dim referenzBelPosId As Integer = 0
			Try
				' If the user property cannot be read, the id stays 0.
				referenzBelPosId = ConversionHelper.ToInt32(posMain.UserDefinedProperty("USER_ReferenzBelPosID"))
			Catch
				' Spalte möglicherweise nicht vorhanden
			End Try

			' Article number and variant handle must both equal those of the MDE reference's
			' parent position.
			If posFound Then posFound = (stueck.Artikelnummer = mdePosRef.Parent.Artikelnummer)

			' AuspraegungsHandle
			If posFound Then posFound = (stueck.AuspraegungsHandle = mdePosRef.Parent.AuspraegungID)

			If posFound Then
				' When references count and the MDE reference has a positive id, the main
				' position's id must equal it. Otherwise the two descriptions must match. The id
				' comes from posMain, so every entry under one main position sees the same value.
				If (Not ignoreReferenzBelPosId And mdePosRef.ReferenzBelPosId > 0) Then
					' ReferenzBelPosID
					If posFound Then posFound = (referenzBelPosId = mdePosRef.ReferenzBelPosId)
				Else
					If IsValidDate(mdePosRef.Liefertermin) Then
					End If

					' Bezeichnung1
					If posFound Then posFound = (stueck.Bezeichnung1 = mdePosRef.Parent.Bezeichnung1)

					' Bezeichnung2
					If posFound Then posFound = (stueck.Bezeichnung2 = mdePosRef.Parent.Bezeichnung2)
				End If
			End If

			If posFound Then
				If (MdeBelegarten.MdeBelegartMitPreis(man, MdeBeleg.MdeBelegKennzeichen) <> MdeBelegartPreise.keinPreis) And mdePosRef.Parent.IstEinzelpreisManuell Then
					' Artikelbuchung mit Preis: "alle" positionen zusammenfassen
					If stueck.IstEinzelpreisManuell Then
						If stueck.Einzelpreis = mdePosRef.Parent.Einzelpreis Then
							' ok
						Else
							' Preis wurde manuell vergeben und stimmt nicht überein
							veraendertStandardPreis = True
						End If
					Else
						' Preis im Beleg wurde verändert
						veraendertStandardPreis = True
					End If
				Else
					' Artikelbuchung ohne Preis oder Artikelpreis vom Beleg

				End If
			End If

			If posFound Then
				' This runs only without the Lageroption license. With base quantity 0, the first
				' slot takes the MDE LagerplatzID and its short name. Otherwise, for example
				' PlatzHandle 7 against MDE 9, the entry no longer matches. The first case changes
				' stueck even before the result is known.
				If Not LicenseService.LicenseInfo.OptionAvailable(LicenseOptionsWawi.Lageroption) Then
					' MDE addresssiert die Platz-ID mit 0. D.h. der Platz wird bei der Belegposition noch nicht angetippt, z.B. bei VK-Rechnungen
					If Not stueck.Lagerplatz Is Nothing Then
						If stueck.Lagerplatz.Count > 0 Then
							If stueck.MengeBasis = 0 Then
								stueck.Lagerplatz(0).PlatzHandle = mdePosRef.Parent.LagerplatzID
								stueck.Lagerplatz(0).Kurzbezeichnung = LagerHelper.GetLagerkennung(man, mdePosRef.Parent.LagerplatzID)
							Else
								' LagerplatzID prüfen
								If posFound Then posFound = (stueck.Lagerplatz(0).PlatzHandle = mdePosRef.Parent.LagerplatzID)
							End If
						End If
					End If
				End If
			End If

			' An entry that did not match but has sub-entries is searched depth-first through
			' Stuecklisten, and the first match found wins. If nothing matches, hasErrors makes
			' the result Nothing.
			If Not posFound And stueck.Stuecklistentyp <> Stuecklistentyp.keine Then
				' Position / Stückliste der Position absuchen
				For Each stckSub As BelegStueckliste In stueck.Stuecklisten
					retStck = GetAbfBelegStueckliste(man, posMain, stckSub, mdePosRef, errorsStck, zusammenfassen, ignoreReferenzBelPosId)
					If Not retStck Is Nothing Then Exit For
				Next

				If retStck Is Nothing Then
					' In der Stückliste ebenfalls unfinden
					hasErrors = True
				End If
			End If

			If posFound Or Not retStck Is Nothing Then
				Call Debug.Print(String.Format("MDE-Pos. {0} Artikel '{1}': gleichartige Stuecklistenposition im Beleg vorhanden", _
				CStr(mdePosRef.Parent.PosIndex), _
				mdePosRef.Parent.Artikelnummer _
				))
			Else
				Call Debug.Print(String.Format("MDE-Pos. {0} Artikel '{1}': keine gleichartige Stuecklistenposition im Beleg vorhanden", _
				CStr(mdePosRef.Parent.PosIndex), _
				mdePosRef.Parent.Artikelnummer _
				))
			End If

			' The result is the entry itself when it matched, otherwise the nested match, and
			' Nothing when neither was found.
			If Not hasErrors And posFound Then
				Return stueck
			ElseIf Not hasErrors And Not retStck Is Nothing Then
				Return retStck
			Else
				Return Nothing
			End If

		Catch ex As Exception
			' Exceptions are logged into Errors, not errorsStck, and reported as no match.
			Call Tools.LogError(ex, Errors)

			Return Nothing
		End Try
	End Function

	''' -----------------------------------------------------------------------------------------------------------
	''' <summary>
	''' Fügt die Charge aus der MDE-Position in die Lagerposition(en) ein.
	''' </summary>
	''' <paramref name="man" />
	''' <paramref name="lagerPosCollection" />
	''' <paramref name="mdePos" />
	''' <paramref name="mdePosRef" />
	''' <paramref name="errorsChargen" />
	''' <returns>Boolean</returns>
	''' -----------------------------------------------------------------------------------------------------------
	Private Function PositionAddChargen(ByVal man As Mandant, _
  ByRef lagerPosCollection As LagerPositionCollection, _
  ByVal mdePos As MdeBelegPosition, ByVal mdePosRef As MdePositionReferenz, _
  ByVal errorsChargen As ApplicationStateInfo _
 ) As Boolean
		Dim chargenEintrag As ChargenEintrag

		Try
			If ConfigurationService.CommonSettings.IsDebugMode Then Call Debug.Print("Chargen prüfen...")

			' Every non-empty batch in Chargen is first registered in ELBELORChargen for this
			' article. IF NOT EXISTS keeps repeated calls from inserting the same batch twice.
			Dim chargenColMde As ChargenEintragCollection = mdePosRef.Chargen
			' A missing batch collection is treated as empty, so nothing is registered.
			If chargenColMde Is Nothing Then chargenColMde = New ChargenEintragCollection()

			For Each chargenEintrag In chargenColMde
				' Batches with an empty name are not registered. They are still merged below if
				' they appear in MdePosRefChargen.
				If Not IsNullOrEmpty(chargenEintrag.Charge) Then
					Dim strSQL As String = ""

					strSQL = "IF NOT EXISTS (SELECT 1 FROM ELBELORChargen WITH (ReadUncommitted)"
					strSQL &= " WHERE Mandant=" & man.Id
					strSQL &= "   AND Artikel=" & SqlStrings.ToSqlString(mdePos.Artikelnummer)
					strSQL &= "   AND Charge=" & SqlStrings.ToSqlString(chargenEintrag.Charge)
					strSQL &= ")"
					strSQL &= " BEGIN"
					strSQL &= " INSERT INTO ELBELORChargen (Mandant, Artikel, Charge) "
					strSQL &= String.Format(" VALUES ({0}, {1}, {2})", man.Id, SqlStrings.ToSqlString(mdePos.Artikelnummer), SqlStrings.ToSqlString(chargenEintrag.Charge))
					strSQL &= " END"

					man.MainDevice.GenericConnection.ExecuteNonQuery(strSQL)
				End If
			Next
			chargenColMde = Nothing

			' Because the collection is passed ByRef, the caller receives the new empty
			' collection. The loop then finds no slot, and the method returns False with error
			' 5403.
			If lagerPosCollection Is Nothing Then lagerPosCollection = New LagerPositionCollection()

			Dim lagerPos As LagerPosition

			Dim lagerPosFound As Boolean = False

			For Each lagerPos In lagerPosCollection
				' An MDE LagerplatzID of 0 matches every storage position, so the batches are
				' added to each one; otherwise only slots with an equal PlatzHandle receive them.
				If (mdePos.LagerplatzID = 0) Or (lagerPos.PlatzHandle = mdePos.LagerplatzID) Then
					lagerPosFound = True

					Dim mdePosRefCh As MdePositionRefCh

					' The merged quantities come from MdePosRefChargen, not from the Chargen
					' collection that was registered above.
					For i As Integer = 0 To mdePosRef.MdePosRefChargen.Count - 1
						mdePosRefCh = mdePosRef.MdePosRefChargen.Item(i)

						Dim chargenEintragFound As Boolean = False

						If lagerPos.ChargenCollection Is Nothing Then lagerPos.ChargenCollection = New ChargenEintragCollection()

						For Each chargenEintrag In lagerPos.ChargenCollection
							' Batch names are compared case-insensitively, and the existing entry
							' keeps its spelling. Example: "ab1" with 2 plus MDE "AB1" with 3
							' gives one entry "ab1" with 5.
							If UCase(chargenEintrag.Charge) = UCase(mdePosRefCh.Charge) Then
								chargenEintragFound = True

								chargenEintrag.Menge += mdePosRefCh.Menge

								Exit For
							End If
						Next

						If Not chargenEintragFound Then
							chargenEintrag = New ChargenEintrag()
							chargenEintrag.Charge = mdePosRefCh.Charge
							chargenEintrag.Menge = mdePosRefCh.Menge

							lagerPos.ChargenCollection.Add(chargenEintrag)

							chargenEintrag = Nothing
						End If
					Next

					mdePosRefCh = Nothing
				End If
			Next

			' Error 5403 goes into errorsChargen, and False tells the caller that no batches were
			' placed.
			If Not lagerPosFound Then
				errorsChargen.AppendError(5403, "Lagerposition konnte nicht ermittelt werden. (PositionAddChargen)")

				Return False
			End If

			Return True

		Catch ex As Exception
			' Exceptions are logged into errorsChargen and reported as False.
			Call Tools.LogError(ex, errorsChargen)

			Return False
		End Try
	End Function

#End Region

End Class
