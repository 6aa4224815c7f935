' Prepares online production and picking for the prepared MDE document (VorbereiteterMdeBeleg).
' prepareOnlineProduktion walks the top-level positions from last to first. It gives positions
' that have sub-lists a bill-of-material type and hands each typed position to
' prepareOnlineProduktionSub. That method recurses depth-first, handling children before
' dispatching the position itself to the PPS or internal-FA preparation.
' prepareOnlineKommissionierungSub books each referenced quantity onto a target picking pallet
' through PalettenManager.KommBelegManager, recording source pallets in QuellPaletten. Positions
' queued in _mdePositionenToRemove are removed after a successful run, and PalettenManager's
' behavior config is popped on every exit.
#Region "Imports"

Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Integration.Tools
Imports Sage100 = Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports belnetor.OfficeLine.Shared
Imports belnetor.OfficeLine

Imports belnetor.OfficeLine.Wawi.abaTools
Imports belnetor.OfficeLine.WaWi.MDE.MdeEnum
Imports belnetor.Sage100.Wawi.Mde

Imports LagerEngine = Renlarex.OfficeLine.Wawi.LagerEngine
Imports ChargenErweiterung = belnetor.OfficeLine.Erweiterungen.Chargen
Imports PpsEngine = Renlarex.OfficeLine.Pps.RueckmeldungEngine



#End Region


Partial Public Class MdeBelegHelper

#Region "Member"

#End Region

#Region "Kommissionierung / Online-Produktion"

	''' <summary>
	''' Non-article positions with StuecklistenTyp 0 succeed without work, and trade bills of
	''' material create no picking positions. Article positions get one picking position per
	''' reference with a nonzero base quantity. Non-production bills of material then recurse into
	''' their children with the same target pallet.
	''' </summary>
	Private Function prepareOnlineKommissionierungSub(mdePos As MdeBelegPosition, zielKomPalette As IPalette) As Boolean

		Dim bError As Boolean = False

		Try

			' Keeps its value across loop iterations, so the first nonzero source place found
			' stays in use for all later references.
			Dim lPalLpID As Int32 = 0
			Dim lZielKomPalettenPosition As IPalettePosition

			'Konstruktionsbelegpositionen nicht behandeln
			If (mdePos.lPosType <> aoMdePositionsTypen.MdePositionsTypArtikel) And
			 (mdePos.StuecklistenTyp = 0) Then
				Return True
			End If

	#Region "Online-Kommissionier-Belege anlegen + befüllen"

			' _________________________________________________________

			If (mdePos.StuecklistenTyp = MdeStuecklistenTypen.MdeStuecklistenTypHandel) Then
				' für Reservierungs-Verfahren: Keine virtuellen Kommissionierbelege ~
				' nur reale FA-Belege erzeugen.
			ElseIf (mdePos.lPosType = aoMdePositionsTypen.MdePositionsTypArtikel) Then
				For Each mdePosRef In mdePos.MdePosReferenzen
					' A zero base quantity produces no picking position and leaves the reference's
					' pallet entries untouched.
					If mdePosRef.MengeBasis = 0D Then Continue For

					' Set before every AddPosition so that each picking position lands on
					' zielKomPalette.
					PalettenManager.KommBelegManager.SetDestinationPalette(zielKomPalette)
					Try
						zielKomPalette.UserDefinedProperty("USER_LetzterKommissionierer") = mdePos.Parent.MdeErfasser
					Catch ex As Exception
						' KEIN FEHLER !!! Die Property ist optional und muss nicht unbedingt exisitieren !
					End Try
					Try
						zielKomPalette.UserDefinedProperty("USER_BelegnummerTyp") = mdePosRef.ReferenzTyp
						zielKomPalette.UserDefinedProperty("USER_Belegnummer") = mdePosRef.Referenznummer
					Catch ex As Exception
						' KEIN FEHLER !!! Die Properties sind optional, müssen also nicht unbedingt existieren !
					End Try

					' Lagerplatz-ID der Zielpalette ermitteln
					If zielKomPalette.LagerplatzID <= 0 Then zielKomPalette.LagerplatzID = MdeBelegarten.MdeBelegartDefaultZiellagerplatz(_man, mdePos.Parent.MdeBelegKennzeichen)
					' The target pallet first takes the document type's default place. Only if
					' that is still <= 0 does the code use the source place: first the position's
					' LagerplatzID, then HerkunftsLPKennung. Example: LagerplatzID 0 and
					' HerkunftsLPKennung 17 give lPalLpID 17.
					If lPalLpID <= 0 And mdePos.LagerplatzID <> 0 Then lPalLpID = mdePos.LagerplatzID
					If lPalLpID <= 0 And mdePos.HerkunftsLPKennung <> 0 Then lPalLpID = mdePos.HerkunftsLPKennung
					If zielKomPalette.LagerplatzID <= 0 Then zielKomPalette.LagerplatzID = lPalLpID

					' Kommissionierbeleg positionieren  >  Kommissionier-Position binden ;
					' wichtig: die in der MDE-Referenz enthaltene Menge gibt an, welche Menge für das Ziel dieser Referenz benötigt wird.
					' D.h., wenn die MDE-Referenz zwei verschiedene Zieltypen hat (PSL und StartFA), dann müssen auch für jede dieser Infos die einzelnen Kommissionier-Positionen
					' erzeugt werden, sonst kommt es später zu Problemen.
					Try
						' Batches are copied from the reference's own batch entries, so each
						' picking position carries only the batches of its reference.
						Dim chargen As New ChargenCollection(mdePosRef.MdePosRefChargen.ToChargenEintragCollection)
						Dim versnum As Long = 0
						If mdePosRef.MdePosRefPaletten.Count > 0 Then
							' A non-numeric shipping unit on the first pre-positioned pallet
							' leaves versnum at 0.
							If Not Long.TryParse(mdePosRef.MdePosRefPaletten(0).PalettePosition.Versandeinheit, versnum) Then
								versnum = 0
							End If
						End If

						' Only the first pallet entry of the reference is used, both as the source
						' position and for its collis. Any further entries are ignored here.
						If mdePosRef.MdePosRefPaletten.Count > 0 Then
							' ... es sind positionierte Kommi-Paletten in der vorbereitung der MDE-Beleg-Paletten-Referenz vorhanden.
							lZielKomPalettenPosition = PalettenManager.KommBelegManager.AddPosition(
								 mdePos.Artikelnummer, mdePos.AuspraegungID, mdePosRef.Menge, mdePos.Mengeneinheit, CType(mdePos.MengeArt, Renlarex.OfficeLine.Engine.ArtikelMengenart),
									 mdePosRef.MengeBasis, chargen, mdePosRef.Seriennummern, mdePosRef.MdePosRefPaletten(0).MdePosRefPalCollis.ToColliCollection,
								 lPalLpID, PalettenManager.KommBelegManager.CurrentKomBeleg.ResultPalette.LagerplatzID, mdePosRef.MdePosRefPaletten(0).PalettePosition).ZielPalettePosition
							' etwaige Quell-Palette hier ebenfalls eintragen. Sie ist die Quelle der PalettePosition (mdePosRef.MdePosRefPaletten(0).PalettePosition).
							If Not QuellPaletten.Contains(mdePosRef.MdePosRefPaletten(0).Palette.CollectionKey) Then QuellPaletten.Add(mdePosRef.MdePosRefPaletten(0).Palette)
							If (versnum > 0&) And String.IsNullOrEmpty(lZielKomPalettenPosition.Versandeinheit) Then
							End If
							' ... und eintragen der Originalinfos und des Ziels in die Referenz
							mdePosRef.MdePosRefPaletten(0).PalettePosition = lZielKomPalettenPosition
							' The pallet entry is rewired to describe the new target position,
							' taking StID and quantities from the reference rather than from the
							' original source position.
							mdePosRef.MdePosRefPaletten(0).StID = lZielKomPalettenPosition.StID
							mdePosRef.MdePosRefPaletten(0).Menge = mdePosRef.Menge
							mdePosRef.MdePosRefPaletten(0).MengeBasis = mdePosRef.MengeBasis
						Else
							' ... es sind keine positionierten Kommi-Paletten in der MDE-Beleg-Paletten-Referenz hinterlegt.
							lZielKomPalettenPosition = PalettenManager.KommBelegManager.AddPosition(
								 mdePos.Artikelnummer, mdePos.AuspraegungID, mdePosRef.Menge, mdePos.Mengeneinheit, CType(mdePos.MengeArt, Renlarex.OfficeLine.Engine.ArtikelMengenart),
									 mdePosRef.MengeBasis, chargen, mdePosRef.Seriennummern, Nothing,
								 lPalLpID, PalettenManager.KommBelegManager.CurrentKomBeleg.ResultPalette.LagerplatzID, Nothing).ZielPalettePosition
							' Quell-Palette.. und eintragen der Originalinfos und des Ziels in die Referenz
							Dim args As MdePositionRefPal = mdePosRef.AddMdePositionPalette(lZielKomPalettenPosition.Versandeinheit, lZielKomPalettenPosition.Belegjahr)
							' Without a pre-positioned pallet, a new pallet entry is created from
							' the target's shipping unit and document year, then filled like the
							' branch above.
							args.PalettePosition = lZielKomPalettenPosition
							args.StID = lZielKomPalettenPosition.StID
							args.Menge = mdePosRef.Menge
							args.MengeBasis = mdePosRef.MengeBasis
						End If

					Catch ex As Exception
						' The rethrown exception leaves the loop at the first failing reference.
						' The outer handler logs it and returns False, so references after it are
						' not booked.
						Dim errMsg As String = String.Format("MDE-Position {0}: Zielpalette initialisieren fehlgeschlagen. Grund: {1}", mdePos.PosIndex, ex.Message)
						Debug.Print(errMsg)
						bError = True
						Throw New OfficeLineException(errMsg)
					End Try


				Next

				' Runs only for article positions, after all references are processed, so later
				' steps see the target pallet's place as the position's place.
				mdePos.LagerplatzID = zielKomPalette.LagerplatzID
			End If

			If bError Then Return False

			' für Reservierungs-Verfahren: Keine virtuellen Kommissionierbelege ~
			' nur reale FA-Belege erzeugen.
			If Not (mdePos.StuecklistenTyp = 0) Then

				' Production bills of material are not recursed here, so their children get no
				' picking positions from this method.
				If (mdePos.StuecklistenTyp = MdeStuecklistenTypen.MdeStuecklistenTypProduktion) Then
					' Produktions-Stückliste : Wartet zunächst einmal auf seine Unter-Positionen ab.
					' Da das Prozedere der UNTER-Positionen die Beleg-Erstellung und Default-Vorbelegung durchführt!!
				Else
					For Each mdePosSub In mdePos.Stueckliste
						' Recursion stops at the first child that fails, and the whole call then
						' returns False.
						If prepareOnlineKommissionierungSub(mdePosSub, zielKomPalette) = False Then
							bError = True
							Exit For
						End If
					Next
				End If
			End If

	#End Region

			Return Not bError

		Catch ex As Exception
			' Catches both unexpected errors and the rethrown booking error, logging them into
			' Errors.
			LogError(ex, Errors)
			Return False
		End Try
	End Function

	''' <summary>
	''' Online-Produktion/Kommissionierung vorbereiten.
	''' </summary>
	Private Function prepareOnlineProduktion() As Boolean

		Dim pos As MdeBelegPosition
		' refMdePosPal is never assigned in this method, so every top-level call passes Nothing as
		' the target pallet reference.
		Dim refMdePos As MdePositionReferenz = Nothing
		Dim refMdePosPal As MdePositionRefPal = Nothing
		Dim i As Int32

		Dim bError As Boolean = False

		' The result starts as False; only the explicit returns below can yield True.
		prepareOnlineProduktion = False

		Try

			Debug.Print(String.Format("{0} Methode '{1}' aufgerufen.", _realMdeBeleg.Errors.ParentErrorPrefix, TypeName(Me) & "::prepareOnlineProduktion"))

			' Without RVB, or with online production mode None, nothing is prepared and the call
			' counts as success.
			If Not MdeBasicFunctions.HatRVB() Then Return True
			If _mdeBelegartHelper.BelegArt.OnlineProduktionModus = MdeOnlineProduktionModus.None Then Return True

			Dim coll As MdePositionen = VorbereiteterMdeBeleg.MdePositionen
			For i = coll.Count - 1 To 0 Step -1
				If bError Then Exit For
				pos = coll(i)

				Debug.Print(String.Format("{0} (Stuecklistentyp {1})", pos.Errors.ParentErrorPrefix, pos.StuecklistenTyp))

				If pos.StuecklistenTyp = MdeStuecklistenTypen.MdeStuecklistenTypKeineStueckliste Then
					' A position without a bill-of-material type that has sub-list items becomes a
					' PPS resource list if StuecklistenModusRL > 0, otherwise a production list if
					' StuecklistenModusPSL > 0. This does not apply in
					' MaterialHerkunftFreigabeBeleg mode. Example: RL 0, PSL 2 and three children
					' give MdeStuecklistenTypProduktion.
					If Not _mdeBelegartHelper.BelegArt.OnlineProduktionModus = MdeOnlineProduktionModus.MaterialHerkunftFreigabeBeleg And pos.Stueckliste.Count > 0 Then
						If _mdeBelegartHelper.BelegArt.StuecklistenModusRL > 0 Then
							pos.StuecklistenTyp = MdeStuecklistenTypen.MdeStuecklistenTypPpsRessourcenliste
						ElseIf _mdeBelegartHelper.BelegArt.StuecklistenModusPSL > 0 Then
							pos.StuecklistenTyp = MdeStuecklistenTypen.MdeStuecklistenTypProduktion
						End If
					End If
				End If

				If pos.StuecklistenTyp = MdeStuecklistenTypen.MdeStuecklistenTypKeineStueckliste Then
					' Selbst auferlegtes Verbot: Keine Online-Produktion für Belege ohne Stückliste !!!!
					Continue For
				End If

				' The first failing position ends the whole run with False. The Finally block
				' still pops the behavior config.
				If Not prepareOnlineProduktionSub(pos, refMdePosPal, 1) Then
					bError = True
					Return False
				End If

			Next

			If Not bError Then
				Debug.Print(String.Format("zu entfernende MDE-Positionen nach Online-Produktion: {0}", _mdePositionenToRemove.Count))
				For Each mePos In _mdePositionenToRemove
					Dim stillThere As Boolean = False
					' Matching is by object identity, searching MdePositionenAll from the end.
					' Only the first match is removed, and a queued position that is not found is
					' only logged.
					For i = VorbereiteterMdeBeleg.MdePositionenAll.Count - 1 To 0 Step -1
						pos = VorbereiteterMdeBeleg.MdePositionenAll(i)
						If pos Is mePos Then
							stillThere = True
							VorbereiteterMdeBeleg.MdePositionenAll.RemoveAt(i)
							Exit For
						End If
					Next
					If Not stillThere Then
						Debug.Print(String.Format("zu entfernende MDE-Position (Pos. {0}) bei Online-Produktion nicht gefunden", mePos.PosIndex))
					End If
				Next
				' Clearing the queue means a later call does not try to remove the same positions
				' again.
				_mdePositionenToRemove.Clear()
			End If


			Return Not bError

		Catch ex As Exception
			LogError(ex, Errors)
			Return False
		Finally
			' Runs on every exit, including the early successful returns, as long as a
			' PalettenManager exists.
			If Not (PalettenManager Is Nothing) Then
				PalettenManager.PopBehaviorConfig()
			End If
			Debug.Print(String.Format("{0} Methode '{1}' mit '{2}' beendet. ({3} Fehler, {4} Warnungen, {5} Rückmeldungen)",
									  _realMdeBeleg.Errors.ParentErrorPrefix, TypeName(Me) & "::prepareOnlineProduktion", prepareOnlineProduktion,
									  Errors.NumberOfErrors, Errors.NumberOfWarnings, MdeOnlineProduktionCollection.Count))
		End Try


	End Function
	''' <summary>
	''' Processes the tree post-order: each sub-position with a bill-of-material type is prepared at
	''' level + 1 before the position itself is dispatched by its type. A Nothing position throws
	''' outside the Try, so the caller sees the exception. A position without a type returns False,
	''' which the loops here and in the caller avoid by skipping such positions.
	''' </summary>
	Private Function prepareOnlineProduktionSub(mdePos As MdeBelegPosition, mdePosRefPalZielPalette As MdePositionRefPal, level As Int32) As Boolean

		Dim bError As Boolean = False

		If mdePos Is Nothing Then Throw New ArgumentNullException("mdePos")

		Try

			Debug.Print(String.Format("{0} Methode '{1}' aufgerufen. Ebene {2}", mdePos.Errors.ParentErrorPrefix, TypeName(Me) & "::prepareOnlineProduktionSub", level))

			If mdePos.StuecklistenTyp = MdeStuecklistenTypen.MdeStuecklistenTypKeineStueckliste Then
				Debug.Print(String.Format("{0} Ebene {1}; keine Stueckliste (Stuecklistentyp {2})", mdePos.Errors.ParentErrorPrefix, level, mdePos.StuecklistenTyp))
				Return False
			End If

			' die Unter-Positionen zunächst einmal abklappern :(
			For Each sMdePos In mdePos.Stueckliste

				If sMdePos.StuecklistenTyp = MdeStuecklistenTypen.MdeStuecklistenTypKeineStueckliste Then
					' Children receive the same type promotion as top-level positions before their
					' type is checked.
					If Not _mdeBelegartHelper.BelegArt.OnlineProduktionModus = MdeOnlineProduktionModus.MaterialHerkunftFreigabeBeleg And sMdePos.Stueckliste.Count > 0 Then
						If _mdeBelegartHelper.BelegArt.StuecklistenModusRL > 0 Then
							sMdePos.StuecklistenTyp = MdeStuecklistenTypen.MdeStuecklistenTypPpsRessourcenliste
						ElseIf _mdeBelegartHelper.BelegArt.StuecklistenModusPSL > 0 Then
							sMdePos.StuecklistenTyp = MdeStuecklistenTypen.MdeStuecklistenTypProduktion
						End If
					End If
				End If

				' Children without a type are skipped and do not count as failures.
				If sMdePos.StuecklistenTyp = MdeStuecklistenTypen.MdeStuecklistenTypKeineStueckliste Then
					Debug.Print(String.Format("{0} Ebene {1}; keine Stueckliste", sMdePos.Errors.ParentErrorPrefix, level))
				Else
					If Not prepareOnlineProduktionSub(sMdePos, mdePosRefPalZielPalette, level + 1) Then
						bError = True
						Return False
					End If
				End If
			Next
			If bError Then Return False

			Select Case mdePos.StuecklistenTyp
				Case MdeStuecklistenTypen.MdeStuecklistenTypKeineStueckliste
					Debug.Print(String.Format("{0} Ebene {1}; keine Stueckliste", mdePos.Errors.ParentErrorPrefix, level))
				Case MdeStuecklistenTypen.MdeStuecklistenTypPpsRessourcenliste
					' PPS resource lists and production lists go to their own preparation methods;
					' a False result from either fails this level.
					If prepareOnlineProduktionSubPps(mdePos, mdePosRefPalZielPalette) = False Then bError = True
				Case MdeStuecklistenTypen.MdeStuecklistenTypProduktion
					If prepareOnlineProduktionSubInternerFA(mdePos, mdePosRefPalZielPalette) = False Then bError = True
				Case Else
					' Any other type, such as a trade bill of material, succeeds without online
					' production.
					Debug.Print(String.Format("{0} Ebene {1}; Stuecklistentyp {2} -> keine Online-Produktion", mdePos.Errors.ParentErrorPrefix, level, mdePos.StuecklistenTyp))
			End Select

			Return Not bError

		Catch ex As Exception
			' A failing child has already logged its own error and returned False, so only
			' exceptions raised at this level are logged here.
			LogError(ex, Errors)
			Return False
		End Try

	End Function

#End Region

End Class
