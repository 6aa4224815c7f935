' Fills the print table abaTblPrintLadungstraeger with the load carriers of one document.
' PrintPrepareBeleg removes the connection's earlier rows and fetches the automatic, return and
' delivery carrier collections from the container. It folds automatic carriers into returns and
' writes one row per return and delivery carrier through WriteLadungstraeger. Afterwards it
' adjusts the return collection in memory. All rows go through one recordset opened empty on that
' table.
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten

Namespace PrintAddIn

	Public Class LadungstraegerPrintHelper

		''' <summary>
		''' Returns False only for a missing document; any exception is logged and rethrown. Unless
		''' showAutoLadungstraeger is set, automatic carriers are relabelled as returns and merged
		''' into the return collection, and entries with a count of zero are dropped before
		''' printing.
		''' </summary>
		Public Shared Function PrintPrepareBeleg(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal ladungstraegerCon As ILadungstraegerContainer, ByVal printAddIn As PalettenPrintAddIn, ByVal beleg As Beleg, ByVal showAutoLadungstraeger As Boolean) As Boolean

			Dim ltPos As ILadungstraeger
			Dim rs As DAO.Recordset = Nothing

			If beleg Is Nothing Then
				Return False
			End If

			Try
				' Clearing by ConnectionId first leaves only the rows written below for this
				' connection.
				printAddIn.DbTarget.Execute("DELETE FROM abaTblPrintLadungstraeger WHERE ConnID = " & man.MultiUserServiceMain.ConnectionId)

				Dim druckIndex As Int32 = printAddIn.GetNextPrintMainIndex()

				' The condition never matches, so the recordset starts empty and serves only for
				' AddNew and Update.
				rs = printAddIn.DbTarget.OpenRecordset("SELECT * FROM abaTblPrintLadungstraeger WHERE 1=2")

				Dim colLTAuto As LadungstraegerCollectionBase = ladungstraegerCon.GetLadungstraegerCol(man, PalettenEnum.AbfLadungstraegerVerursacher.Auto)
				Dim colLTRueck As LadungstraegerCollectionBase = ladungstraegerCon.GetLadungstraegerCol(man, PalettenEnum.AbfLadungstraegerVerursacher.Ruecklieferung)
				Dim colLTLief As LadungstraegerCollectionBase = ladungstraegerCon.GetLadungstraegerCol(man, PalettenEnum.AbfLadungstraegerVerursacher.Lieferung)

				If showAutoLadungstraeger Then
					'So aktuell nicht vorgesehen, AutoPaletten immer zurückbuchen

				Else
					For i As Int32 = colLTAuto.Count - 1 To 0 Step -1
						ltPos = colLTAuto(i)
						ltPos.Verursacher = PalettenEnum.AbfLadungstraegerVerursacher.Ruecklieferung

					Next

					'rueck to rueck+auto 
					colLTRueck.Merge(colLTAuto)

					'leere rueckpos rausnehmen
					For i As Int32 = colLTRueck.Count - 1 To 0 Step -1
						ltPos = colLTRueck(i)
						If ltPos.Anzahl = 0 Then
							colLTRueck.RemoveAt(i)
						End If

					Next

				End If

				For i As Int32 = 0 To colLTRueck.Count - 1

					ltPos = colLTRueck(i)

					ltPos.Verursacher = PalettenEnum.AbfLadungstraegerVerursacher.Ruecklieferung

					' The literal 0 goes to WriteLadungstraeger's druckIndex parameter and
					' druckIndex to its posIndex parameter, so each row's ID column receives the
					' print main index and its DruckIndex column receives 0.
					WriteLadungstraeger(man, ltPos, rs, beleg, 0, druckIndex)
				Next
				ltPos = Nothing

				For i As Int32 = 0 To colLTLief.Count - 1

					ltPos = colLTLief(i)

					ltPos.Verursacher = PalettenEnum.AbfLadungstraegerVerursacher.Lieferung

					WriteLadungstraeger(man, ltPos, rs, beleg, 0, druckIndex)
				Next
				ltPos = Nothing

				' This runs after all rows are written, so subtracting automatic counts and
				' weights from returns with the same Kennzeichen does not change printed values;
				' it only alters the collections held here.
				For Each posAuto As ILadungstraeger In colLTAuto
					For Each PosRueck As ILadungstraeger In colLTRueck

						If posAuto.Kennzeichen <> PosRueck.Kennzeichen Then
							Continue For
						End If
						PosRueck.Anzahl -= posAuto.Anzahl
						PosRueck.Gewicht -= posAuto.Gewicht
					Next
				Next

				'leere rueckpos rausnehmen
				For i As Int32 = colLTRueck.Count - 1 To 0 Step -1
					ltPos = colLTRueck(i)
					If ltPos.Anzahl = 0 Then
						colLTRueck.RemoveAt(i)
					End If

				Next

				colLTAuto.Clear()

				Return True

			Catch ex As Exception
				TraceLog.LogException(ex)
				Throw

			Finally
				If rs IsNot Nothing Then
					rs.Close()
				End If
			End Try

		End Function

		''' <summary>
		''' Sets each known column by case-insensitive name match, so columns the table lacks are
		''' simply skipped.
		''' </summary>
		Private Shared Sub WriteLadungstraeger(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal ltPos As ILadungstraeger, ByVal rs As DAO.Recordset, ByVal beleg As Beleg, ByVal druckIndex As Int32, ByVal posIndex As Int32)

			Dim lbWirkung As Int16 = 0

			' lbWirkung sets the direction. A document with the return statistic uses its negated
			' return effect. A delivery note with a nonzero delivered effect uses the negated
			' delivered effect. A delivery-note return uses that effect unchanged. A result of 0
			' falls back to the stock posting effect.
			If beleg.Belegart.GleichgewichtsStatistikRetour Then
				lbWirkung = -1 * beleg.Belegart.GleichgewichtsStatistikRetourWirkung
			ElseIf beleg.Belegart.GleichgewichtsStatistikGeliefertWirkung <> 0 And CType(beleg.Erfassungsart, Renlarex.OfficeLine.Wawi.Tools.ErfassungsartBeleg) = Renlarex.OfficeLine.Wawi.Tools.ErfassungsartBeleg.Lieferschein Then
				lbWirkung = -1 * beleg.Belegart.GleichgewichtsStatistikGeliefertWirkung
			ElseIf beleg.Belegart.GleichgewichtsStatistikGeliefertWirkung <> 0 And CType(beleg.Erfassungsart, Renlarex.OfficeLine.Wawi.Tools.ErfassungsartBeleg) = Renlarex.OfficeLine.Wawi.Tools.ErfassungsartBeleg.Lieferscheinretour Then
				lbWirkung = 1 * beleg.Belegart.GleichgewichtsStatistikGeliefertWirkung
			End If

			If lbWirkung = 0 Then
				lbWirkung = beleg.Belegart.LagerbuchungWirkung
			End If

			rs.AddNew()

			For Each fld As DAO.Field In rs.Fields
				If fld.Name.ToUpper = "ID".ToUpper Then
					fld.Value = posIndex
				End If

				If fld.Name.ToUpper = "ConnId".ToUpper Then
					fld.Value = man.MultiUserServiceMain.ConnectionId
				End If

				If fld.Name.ToUpper = "DruckIndex".ToUpper Then
					fld.Value = druckIndex
				End If

				If fld.Name.ToUpper = "BelID".ToUpper Then
					fld.Value = beleg.Handle
				End If

				If fld.Name.ToUpper = "Ladungstraeger".ToUpper Then
					fld.Value = ltPos.Kennzeichen
				End If

				If fld.Name.ToUpper = "LadungstraegerBezeichnung".ToUpper Then
					fld.Value = ltPos.Bezeichnung
				End If

				If fld.Name.ToUpper = "Breite".ToUpper Then
					fld.Value = ltPos.Breite
				End If

				If fld.Name.ToUpper = "Gewicht".ToUpper Then
					fld.Value = ltPos.Gewicht
				End If

				If fld.Name.ToUpper = "Hoehe".ToUpper Then
					fld.Value = ltPos.Hoehe
				End If

				If fld.Name.ToUpper = "Lademeter".ToUpper Then
					fld.Value = ltPos.Lademeter
				End If

				If fld.Name.ToUpper = "Laenge".ToUpper Then
					fld.Value = ltPos.Laenge
				End If

				If fld.Name.ToUpper = "Artikelnummer".ToUpper Then
					fld.Value = ltPos.Artikelnummer
				End If

				If fld.Name.ToUpper = "Matchcode".ToUpper Then
					fld.Value = ltPos.Matchcode
				End If

				If fld.Name.ToUpper = "Verursacher".ToUpper Then
					fld.Value = ltPos.Verursacher
				End If

				If fld.Name.ToUpper = "VerursacherBezeichnung".ToUpper Then
					' A negative effect swaps the return and delivery captions. Example:
					' GleichgewichtsStatistikGeliefertWirkung = 1 on a delivery note gives
					' lbWirkung = -1, so a Ruecklieferung carrier is captioned CaptionLTLief.
					If lbWirkung >= 0 Then
						Select Case ltPos.Verursacher
							Case PalettenEnum.AbfLadungstraegerVerursacher.Auto
								fld.Value = My.Resources.CaptionLTAuto
							Case PalettenEnum.AbfLadungstraegerVerursacher.Ruecklieferung
								fld.Value = My.Resources.CaptionLTRueck
							Case PalettenEnum.AbfLadungstraegerVerursacher.Lieferung
								fld.Value = My.Resources.CaptionLTLief
						End Select
					Else
						Select Case ltPos.Verursacher
							Case PalettenEnum.AbfLadungstraegerVerursacher.Auto
								fld.Value = My.Resources.CaptionLTAuto
							Case PalettenEnum.AbfLadungstraegerVerursacher.Ruecklieferung
								fld.Value = My.Resources.CaptionLTLief
							Case PalettenEnum.AbfLadungstraegerVerursacher.Lieferung
								fld.Value = My.Resources.CaptionLTRueck

						End Select
					End If
				End If

				If fld.Name.ToUpper = "Anzahl".ToUpper Then
					fld.Value = ltPos.Anzahl
				End If

			Next


			' User properties are copied into columns of the same name; a property without a
			' matching column throws, and that exception is ignored so the rest and the row are
			' still written.
			For Each prop As Renlarex.OfficeLine.Engine.UserDefinedField In ltPos.UserProperties

				Try
					rs.Fields(prop.Name).Value = prop.Value
				Catch ex As Exception

				End Try

			Next

			' Commits the row begun with AddNew.
			rs.Update()

		End Sub

	End Class

End Namespace
