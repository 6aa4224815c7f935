' Prepares print-table rows for batch (Charge) details and their analyses for a document position,
' and later refreshes the expiry dates stored on those rows. PrintPreparePosition filters by
' customer and article settings and picks a print index. It then walks the position either through
' its parts-list tree (recursively, via PrintPreparePositionStueck) or through its storage places.
' Each batch entry goes to PrintPreparePositionCharge, which writes the detail row and writes
' analyses only for a connection, article and batch not yet in the detail table. PrintPrepareBeleg
' is the document-level step that runs UpdatePrintChargenMhd over the rows already written.
Imports System.Text
Imports belnetor.OfficeLine.Wawi.RENROZO.Chargen
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.OfficeLine.Wawi.RENROZO.Print.PrintAddIn
Imports Renlarex.OfficeLine.Shared
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten
Imports belnetor.Sage100.Integration.Telrirel
Imports belnetor.OfficeLine.Integration
Imports Renlarex.OfficeLine.Data.Entities
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Data
Imports belnetor.Shared.Data

Namespace PrintAddIn

	Public Class ChargenPrintHelper

		''' <summary>
		''' Returns True both on completion and on a deliberate skip (tables not valid, customer
		''' flag off, article setting 0), and False only after an exception inside the Try was
		''' logged. Null man or printAddIn throws before the Try and reaches the caller.
		''' </summary>
		Public Shared Function PrintPreparePosition(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal printAddIn As ChargenPrintAddIn, ByVal pos As BelegPosition, ByVal printIndex As Int32) As Boolean

			If man Is Nothing Then
				Throw New ArgumentNullException("man")
			End If

			If printAddIn Is Nothing Then
				Throw New ArgumentNullException("printAddIn")
			End If

			If Not printAddIn.ValidateTables() Then
				Return True
			End If

			Try

				' The customer account of the parent document must have this user field set, or no
				' batch data is prepared.
				If Not Renlarex.Core.Tools.ConversionHelper.ToBoolean(DirectCast(pos.Parent.KontokorrentItem(man), EntityItem).UserDefinedFields("USER_DruckAnalysezertifikat").Value) Then
					Return True
				End If

				' Values 1 and 2 both continue to the same preparation below; only 0 ends here.
				Select Case Renlarex.Core.Tools.ConversionHelper.ToInt16(DirectCast(pos.ArtikelItem(man), UserDefinedFieldEntityBase).UserDefinedFields("USER_DruckAnalysezertifikat").Value)

					Case 0 'keine Druck
						Return True
					Case 1
						'Aktuelles Analyse-ZERT, wenn vorhanden
					Case 2
						'Immer neuestes Analyse-ZERT, falls nicht aktuell
				End Select

				Dim posIndex As Int32
				' A caller index above zero is reused; zero or negative asks the add-in via
				' GetMaxPrintIndex(21).
				If printIndex > 0 Then
					posIndex = printIndex
				Else
					posIndex = printAddIn.GetMaxPrintIndex(21)
				End If

				' Parts-list positions carry their batches on the components, so the tree is
				' walked instead of the position's own storage places.
				If pos.Stuecklistentyp = Renlarex.OfficeLine.Wawi.Tools.Stuecklistentyp.Stueckliste Then

					If pos.Stueckliste IsNot Nothing Then

						For Each stueck As BelegStueckliste In pos.Stueckliste
							PrintPreparePositionStueck(man, stueck, printAddIn, posIndex)
						Next

					End If

				Else

					If pos.Lagerplatz IsNot Nothing Then

						For i As Int32 = 0 To pos.Lagerplatz.Count - 1

							Dim lagerpos As LagerPosition = pos.Lagerplatz(i)

							If lagerpos.ChargenCollection IsNot Nothing Then

								For Each charge As ChargenEintrag In lagerpos.ChargenCollection

									PrintPreparePositionCharge(man, printAddIn, New AbfBelegPositionsBaseElement(pos), charge, posIndex)

								Next

							End If

						Next

					End If

				End If

				Return True

			Catch ex As Exception
				TraceLog.LogException(ex)
				Return False
			End Try

		End Function

		''' <summary>
		''' Recurses through nested parts lists down to leaf components and passes each batch entry
		''' of their storage places on with the same posIndex. Exceptions are logged and not
		''' rethrown, so a failing subtree does not abort the calling level's loop.
		''' </summary>
		Private Shared Sub PrintPreparePositionStueck(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal stueck As BelegStueckliste, ByVal printAddIn As ChargenPrintAddIn, ByVal posIndex As Int32)

			If man Is Nothing Then
				Throw New ArgumentNullException("man")
			End If

			If printAddIn Is Nothing Then
				Throw New ArgumentNullException("printAddIn")
			End If

			Try

				If stueck.Stuecklistentyp = Renlarex.OfficeLine.Wawi.Tools.Stuecklistentyp.Stueckliste Then

					If stueck.Stuecklisten IsNot Nothing Then

						For Each stueckeStueck As BelegStueckliste In stueck.Stuecklisten
							PrintPreparePositionStueck(man, stueckeStueck, printAddIn, posIndex)
						Next

					End If

				Else

					If stueck.Lagerplatz IsNot Nothing Then

						For i As Int32 = 0 To stueck.Lagerplatz.Count - 1

							Dim lagerpos As LagerPosition = stueck.Lagerplatz(i)

							If lagerpos.ChargenCollection IsNot Nothing Then
								For Each charge As ChargenEintrag In lagerpos.ChargenCollection

									PrintPreparePositionCharge(man, printAddIn, New AbfBelegPositionsBaseElement(stueck), charge, posIndex)

								Next

							End If

						Next
					End If

				End If
			Catch ex As Exception
				TraceLog.LogException(ex)
			End Try

		End Sub

		Private Shared Sub PrintPreparePositionCharge(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal printAddIn As ChargenPrintAddIn, ByVal pos As AbfBelegPositionsBaseElement, ByVal charge As ChargenEintrag, ByVal posIndex As Int32)

			If man Is Nothing Then
				Throw New ArgumentNullException("man")
			End If

			If printAddIn Is Nothing Then
				Throw New ArgumentNullException("printAddIn")
			End If

			Try
				Dim newcharge As Boolean

				Dim whereString As New System.Text.StringBuilder

				' The filter is scoped to the current connection, with article and batch quoted by
				' ToSqlString.
				whereString.AppendFormat("ConnID = {0} AND Artikelnummer =  {1} AND Charge = {2}", _
						   man.MultiUserServiceMain.ConnectionId, Renlarex.Core.Tools.SqlStrings.ToSqlString(pos.Artikelnummer), Renlarex.Core.Tools.SqlStrings.ToSqlString(charge.Charge))

				' The check must run before WriteChargenDetails, which is called for every entry;
				' newcharge records whether a matching detail row was already present.
				If printAddIn.RowExists("abaTblPrintChargenDetails", whereString.ToString) Then
					newcharge = False
				Else
					newcharge = True
				End If

				ChargenPrintDataProvider.WriteChargenDetails(man, pos, charge, printAddIn, posIndex)

				' For a batch already present, for example the same batch on a second storage
				' place, only the detail write happens and analyses are not written again.
				If Not newcharge Then
					Return
				End If

				' Each analysis ID gets its own object; only successful loads are written, and
				' Finally disposes the object even when Load returns False or throws.
				Using reader As IGenericReader = ChargenDataProvider.getChargenAnalysenIDReader(man, pos.Artikelnummer, pos.AuspraegungsHandle, charge.Charge, "EMPTY", True)
					While reader.Read
						Dim analyse As New dalnoViaAnalyse
						Try
							analyse.Initialize(man)
							If analyse.Load(reader.GetInt32("AnalysenID"), Nothing) Then
								ChargenPrintDataProvider.WriteChargenAnalyse(man, printAddIn, pos, charge, analyse, posIndex)
							End If
						Finally
							analyse.Dispose()
						End Try
					End While

					reader.Close()
				End Using
			Catch ex As Exception
				TraceLog.LogException(ex)
			End Try

		End Sub

		''' <summary>
		''' Stores on each print batch row the expiry date looked up by article number and batch.
		''' The article lookup gets the current ID plus linkID, the previous row's ID (0 at first):
		''' rows 5 and 8 give calls (5, 0) then (8, 5). Returns False after logging an exception.
		''' </summary>
		Private Shared Function UpdatePrintChargenMhd(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal printAddIn As ChargenPrintAddIn) As Boolean

			If man Is Nothing Then
				Throw New ArgumentNullException("man")
			End If

			If printAddIn Is Nothing Then
				Throw New ArgumentNullException("printAddIn")
			End If

			Dim rsPrintChargen As DAO.Recordset = Nothing
			Dim rsPrintArtikel As DAO.Recordset = Nothing
			Try
				Dim linkID As Int32 = 0
				Dim id As Int32

				rsPrintChargen = ChargenPrintDataProvider.GetPrintChargenRecordset(man, printAddIn)

				While Not (rsPrintChargen.EOF Or rsPrintChargen.BOF)

					id = Renlarex.Core.Tools.ConversionHelper.ToInt32(rsPrintChargen.Fields("ID").Value)
					Dim charge As String = Renlarex.Core.Tools.ConversionHelper.ToString(rsPrintChargen.Fields("Charge").Value)

					rsPrintArtikel = ChargenPrintDataProvider.GetPrintArtikelRecordsetForCharge(man, printAddIn, id, linkID)
					' Without an article row the print row keeps its current expiry date.
					If Not (rsPrintArtikel.EOF Or rsPrintArtikel.BOF) Then
						Dim artikelnummer As String = Renlarex.Core.Tools.ConversionHelper.ToString(rsPrintArtikel.Fields("Artikelnummer").Value)

						Dim vfd As Date = Nothing
						vfd = ChargenPrintDataProvider.GetChargenVerfallsdatum(man, artikelnummer, charge)

						ChargenPrintDataProvider.UpdatePrintChargeVerfallsdatum(man, printAddIn, id, vfd)

					End If

					rsPrintArtikel.Close()
					' Clearing references after a normal close keeps Finally from closing them
					' again; after an exception Finally closes whichever is still open.
					rsPrintArtikel = Nothing

					linkID = id

					rsPrintChargen.MoveNext()


				End While

				rsPrintChargen.Close()
				rsPrintChargen = Nothing

				Return True

			Catch ex As Exception
				TraceLog.LogException(ex)
				Return False
			Finally
				If rsPrintArtikel IsNot Nothing Then
					rsPrintArtikel.Close()
				End If
				If rsPrintChargen IsNot Nothing Then
					rsPrintChargen.Close()
				End If
			End Try

		End Function

		Public Shared Function PrintPrepareBeleg(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal printAddIn As ChargenPrintAddIn, ByVal beleg As Beleg) As Boolean

			If man Is Nothing Then
				Throw New ArgumentNullException("man")
			End If

			If printAddIn Is Nothing Then
				Throw New ArgumentNullException("printAddIn")
			End If

			If Not printAddIn.ValidateTables() Then
				Return True
			End If

			Return UpdatePrintChargenMhd(man, printAddIn)

		End Function

	End Class

End Namespace
