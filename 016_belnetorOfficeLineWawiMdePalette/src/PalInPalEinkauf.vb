' Processes an MDE document whose kind passes MdeBelegartIstEK by packing scanned child pallets
' into parent pallets, then saves a follow-up MDE document of a target kind. Initialize reads that
' target kind from the source kind's "Command" setting. Execute picks a target storage place and
' walks the positions: KunText positions collect child pallets, and each KunKommi position closes
' the group into a new or existing parent pallet. The pallet manager's bookings and the new
' document's save share one transaction. The new document's pallet references are rewritten
' through the child-to-parent map filled during grouping.
Imports System.Collections.Generic
Imports Renlarex.OfficeLine.Engine
Imports belnetor.OfficeLine.Integration
Imports Renlarex.Core.Tools
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.MDE
Public Class PalInPalEinkauf
	Inherits MdeBuildBaseCore

	#Region "private Felder"
	''' <summary>
	''' Target MDE kind, with all spaces removed; set in Initialize and used by getNewMdeBeleg.
	''' </summary>
	Private _zielMdeBelegKennzeichen As String
	''' <summary>
	''' Storage place for parent pallets and collected children; can be replaced during
	''' executePalInPal.
	''' </summary>
	Private _lagerplatzID As Integer
	''' <summary>
	''' Success and failure counts of KunKommi groups, written to the protocol in Execute's Finally
	''' block.
	''' </summary>
	Private _anzahlbuchungenOK As Integer
	Private _anzahlBuchungenFehlerhaft As Integer
	''' <summary>
	''' Maps a child pallet's ToString() to its parent pallet; the first parent recorded for a key
	''' is kept.
	''' </summary>
	Private _versandeinheitenVater As Dictionary(Of String, IPalette)

	#End Region

	Public Sub New()
		MyBase.New()
		_versandeinheitenVater = New Dictionary(Of String, IPalette)()
	End Sub

	Public Shadows ReadOnly Property PalettenManager As IPalettenManager
		Get
			Return MyBase.PalettenManager
		End Get
	End Property

	Public Overloads Overrides Function Initialize(ByVal man As Mandant, ByVal belegjahr As Short, ByVal mdeBeleg As MdeBeleg, ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo, ByVal autoVerarbeiten As Boolean) As Boolean
		Dim Result As Boolean = MyBase.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten)

		'Die Ziel-Beleg-Art (in der Regel MDE-Beleg für Wareneingang) ermitteln
		Dim strMDEBelegZielArbeit As String = ConversionHelper.ToString(man.MainDevice.GenericConnection.Lookup.GetValue("Command", "abaMdeBelegarten", String.Format("Kennzeichen = {0}", SqlStrings.ToSqlString(mdeBeleg.MdeBelegKennzeichen))))
		' The MdeBelegart parameter is read from the "Command" value of the abaMdeBelegarten row
		' whose Kennzeichen matches the source document; this runs even when the base Initialize
		' returned False.
		_zielMdeBelegKennzeichen = ConversionHelper.ToString(Expression.GetParameter(strMDEBelegZielArbeit, "MdeBelegart")).Replace(" ", "")

		Return Result
	End Function
	Public Overrides Sub Execute()
		Dim Result As Boolean = True
		Dim strBemerkung As String = "<n.v.>"

		Dim LocalTrans As Boolean

		Try
			' Both early returns still run the Finally block, so the protocol entry and document
			' status are written with Result still True.
			If Not MdeBelegarten.MdeBelegartIstEK(Man, MdeBeleg.MdeBelegKennzeichen) Then
				Return
			End If
			'online kommissioniert nicht relevant
			If MdeBelegarten.MdeBelegartOnlineKommissionierungModus(Man, MdeBeleg.MdeBelegKennzeichen) = OnlineKommissionierungModus.Nein Then
				Return
			End If

			'MeterInit auslösen
			OnMeterInit(New TaskMeterInitEventArgs($"Beleg verarbeiten...", MdeBeleg.MdePositionen.Count))
			initLagerplatzID()
			' Set before grouping so that the umbooking prepared in executePalInPal does not also
			' prepare a Lagerbuchung.
			PalettenManager.IgnorePrepareLagerbuchung = True

			' Grouping runs before the transaction starts, so an exception here is caught without
			' a rollback.
			Me.executePalInPal()

			man.MainDevice.GenericConnection.BeginTransaction()
			LocalTrans = True

			Me.PalettenManager.ExecuteBeforeOL()
			Me.PalettenManager.ExecuteAfterOL()
			'Fehler und Warnungen auswerten
			If Errors.Count > 0 Then
				Errors.CopyTo(MdeBeleg.Errors)
			End If
			' With AutoVerarbeiten, a single warning is enough to fail: 0 errors and 1 warning
			' gives False and a rollback; without AutoVerarbeiten, warnings are ignored.
			Result = Errors.NumberOfErrors = 0 AndAlso (Not AutoVerarbeiten OrElse Errors.NumberOfWarnings = 0)

			'MDE-Beleg anlegen
			If Result Then
				Dim neuerMdeBeleg As MdeBeleg = getNewMdeBeleg()
				addSourceBelegToMdeBeleg(neuerMdeBeleg)
				addPositionenToMdeBeleg(neuerMdeBeleg)
				If Not neuerMdeBeleg.Save(MdeEnum.MDE_SAVE_MODE.Normal, False) Then
					neuerMdeBeleg.Errors.CopyTo(MdeBeleg.Errors)
					Result = False
				End If
			End If

			If Result Then
				Me.PrintPalettenPrepare()
				man.MainDevice.GenericConnection.CommitTransaction()
			Else
				man.MainDevice.GenericConnection.RollbackTransaction()
			End If
			LocalTrans = False

		Catch ex As Exception
			If LocalTrans Then
				man.MainDevice.GenericConnection.RollbackTransaction()
			End If
			Result = False
			'MDE-Beleg als fehlerhaft markieren
			MdeBeleg.Errors.AppendError(25020, ex.Message)
		Finally

			'Protokoll:MDE-Fehler protokollieren
			MdeProtokoll.AddItem(MdeBeleg, String.Empty, 0, 0, _anzahlbuchungenOK, _anzahlBuchungenFehlerhaft, 0, MdeBeleg.Belegdatum, 0, strBemerkung, Errors.GetDescriptionSummary)
			MdeProtokoll.Save()

			UpdateBelegStatus(Result, 0, "")
			SaveBelegStatus()

			OnMeterRemove(New TaskMeterInitEventArgs("", MdeBeleg.MdePositionen.Count))
		End Try
	End Sub


	Private Sub executeFortsetzen(ByVal vaterpalette As IPalette, ByVal childPaletten As PalettenCollectionBase)
		If vaterpalette Is Nothing Then
			Return
		End If
		For Each palette In childPaletten
			PalettenManager.AddPalette2Palette(vaterpalette, palette)
			If Not _versandeinheitenVater.ContainsKey(palette.ToString()) Then
				_versandeinheitenVater.Add(palette.ToString(), vaterpalette)
			End If

		Next
	End Sub
	Private Sub executeErzeugen(ByVal childPaletten As PalettenCollectionBase)

		Dim elternpalette = PalettenManager.GetNewPalette(String.Empty, 0)
		elternpalette.HergestelltVonBenutzer = BasicFunctions.Mitarbeiternummer(Man, MdeBeleg.MdeErfasser)
		elternpalette.LagerplatzID = _lagerplatzID
		executeFortsetzen(elternpalette, childPaletten)
		ZielPaletten.Add(elternpalette)
	End Sub
	Private Sub executePalInPal()
		Dim hatOnline = MdeBelegarten.MdeBelegartOnlineKommissionierungModus(Man, MdeBeleg.MdeBelegKennzeichen) = OnlineKommissionierungModus.Ja
		Dim neuepaletten = New PalettenCollectionBase(Man, Nothing, Errors)
		' Decided once: only when initLagerplatzID found no place above 0 does each found parent
		' pallet's position supply the place for later groups.
		Dim setLagerplatzID = _lagerplatzID <= 0
		For Each pos In MdeBeleg.MdePositionen
			Select Case pos.lPosType
				Case MdeEnum.aoMdePositionsTypen.KunObjekt
					hatOnline = True
				Case MdeEnum.aoMdePositionsTypen.KunKommi
					' With no pallet reference on the KunKommi position, a fresh parent is
					' created; otherwise the referenced pallet becomes the parent and keeps its
					' current children.
					If pos.MdePosReferenzen(0).MdePosRefPaletten.Count = 0 Then
						'Erzeugen
						executeErzeugen(neuepaletten)
						_anzahlbuchungenOK += 1
					Else
						'Die neue Palette finden...
						Dim neuepalette = CType(PalettenManager.GetPaletteStamm(pos.MdePosReferenzen(0).MdePosRefPaletten(0).Versandeinheit, pos.MdePosReferenzen(0).MdePosRefPaletten(0).Belegjahr), RVB.Paletten.Palette)
						If neuepalette Is Nothing Then
							Errors.AppendError(25020, String.Format("Palette {0} nicht gefunden", pos.MdePosReferenzen(0).MdePosRefPaletten(0).Versandeinheit))
							_anzahlBuchungenFehlerhaft += 1
						Else
						'wir müssen den Lagerplatz benutzen, auf dem die neue Palette aktuell steht          
						If setLagerplatzID Then
							_lagerplatzID = pos.LagerplatzID
						End If
						' Existing children are prepared for umbooking to the target place and
						' added to the group, from last index to first, skipping any already
						' collected.
						For ix = neuepalette.ChildPaletten.Count - 1 To 0 Step -1
							Dim kindpal = CType(neuepalette.ChildPaletten(ix), RVB.Paletten.Palette)
							PalettenManager.PreparePaletteUmbuchung(kindpal, _lagerplatzID, "IU", "")
							If Not neuepaletten.Contains(kindpal.ToString()) Then
								neuepaletten.Add(kindpal)
							End If

						Next
						neuepalette.LagerplatzID = _lagerplatzID
						executeFortsetzen(neuepalette, neuepaletten)
						_anzahlbuchungenOK += 1
						End If
					End If
					' The group and the online flag reset after every KunKommi, including a failed
					' lookup, so KunText pallets belong only to the next KunKommi. Pallets after
					' the last KunKommi are never attached.
					neuepaletten = New PalettenCollectionBase(Man, Nothing, Errors)
					hatOnline = MdeBelegarten.MdeBelegartOnlineKommissionierungModus(Man, MdeBeleg.MdeBelegKennzeichen) = OnlineKommissionierungModus.Ja


				Case MdeEnum.aoMdePositionsTypen.KunText
					'nur online
					If hatOnline Then
						For Each refer In pos.MdePosReferenzen
							For Each ref In refer.MdePosRefPaletten

								Dim pal = PalettenManager.GetPaletteStamm(ref.Versandeinheit, ref.Belegjahr)
								If pal Is Nothing Then
									Continue For
								End If
								pal.ResetMenge()
								pal.IstInBestand = False
								pal.LagerplatzID = _lagerplatzID
								If Not neuepaletten.Contains(pal.ToString()) Then
									neuepaletten.Add(pal)
								End If
							Next
						Next
					End If


			End Select

		Next
	End Sub

	Private Sub addPositionenToMdeBeleg(ByVal mdeBelegDest As MdeBeleg)
		For Each pos In MdeBeleg.MdePositionen
			' Comment, KunObjekt and KunKommi positions are not copied, so the new document holds
			' only the remaining positions, with pallet references redirected to parents.
			If pos.lPosType = MdeEnum.aoMdePositionsTypen.Comment Then
				Continue For
			ElseIf pos.lPosType = MdeEnum.aoMdePositionsTypen.KunObjekt Then
				Continue For

			ElseIf pos.lPosType = MdeEnum.aoMdePositionsTypen.KunKommi Then
				Continue For
			Else
				Dim newPos = mdeBelegDest.addPosition()
				newPos.CopyValues(pos, True, True)
				synchronizeGescanntPal(newPos)
			End If
		Next
	End Sub

	Private Sub synchronizeGescanntPal(ByVal mdePosNew As MdeBelegPosition)
		For Each mdePosRef In mdePosNew.MdePosReferenzen
			For Each refPal In mdePosRef.MdePosRefPaletten
				Try
					' The indexer throws for a pallet that has no parent in the map; the Catch
					' leaves that reference unchanged.
					Dim neuepalette As IPalette = _versandeinheitenVater(refPal.ToString())
					If neuepalette Is Nothing Then
						Continue For
					End If
					refPal.GescanntMitVersandeinheit = neuepalette.Versandeinheit
					refPal.GescanntMitBelegJahr = neuepalette.Belegjahr
					' The position two Parent levels up takes the parent pallet's storage place.
					refPal.Parent.Parent.LagerplatzID = neuepalette.LagerplatzID
				Catch ex As Exception
					'nur weiter, beim ersten mal haben wir nur die ausgangspaletten hier
				End Try

			Next
		Next


	End Sub

	Private Function getNewMdeBeleg() As MdeBeleg
		Dim neuerMDEBeleg As New MdeBeleg
		' Initialize runs before and after CopyValues, so what it sets for the target kind and
		' year is applied after the copied source values.
		neuerMDEBeleg.Initialize(Me.Man, Me.MdeBeleg.Belegjahr, _zielMDEBelegKennzeichen)
		neuerMDEBeleg.CopyValues(Me.MdeBeleg, False, True)
		neuerMDEBeleg.Initialize(Me.Man, Me.MdeBeleg.Belegjahr, _zielMDEBelegKennzeichen)
		Return neuerMDEBeleg
	End Function

	Private Sub initLagerplatzID()
		'Ziel-Lagerplatz (= WE-Hauptlagerplatz aus den Lagerstammdaten)
		Dim LagerFunctions As New Renlarex.OfficeLine.Wawi.LagerEngine.LagerFunctions(Man, Me.MdeBeleg.Belegdatum, Me.MdeBeleg.Belegjahr)
		' A place of 0 or less falls back to the first KunText position's place; with no KunText
		' position it stays at that value.
		_lagerplatzID = LagerFunctions.HauptWareneingangsLagerplatz()
		If _lagerplatzID > 0 Then
			Return
		End If
		For Each pos In MdeBeleg.MdePositionen
			If pos.lPosType <> MdeEnum.aoMdePositionsTypen.KunText Then
				Continue For
			End If
			_lagerplatzID = pos.LagerplatzID
			Return
		Next
	End Sub

	Private Sub addSourceBelegToMdeBeleg(ByVal mdeBel As MdeBeleg)
		' The source document's ID, machine and session are stored as properties, linking the new
		' document back to it.
		Dim eigenschaft As MdeObjektEigenschaft = mdeBel.Eigenschaften.AddItem("SourceMdeBelID")
		eigenschaft.Wert = MdeBeleg.MdeBelID.ToString()
		eigenschaft = mdeBel.Eigenschaften.AddItem("SourceMachineID")
		eigenschaft.Wert = MdeBeleg.MachineID.ToString()
		eigenschaft = mdeBel.Eigenschaften.AddItem("SourceSessionID")
		eigenschaft.Wert = MdeBeleg.SessionId.ToString()
	End Sub


End Class
