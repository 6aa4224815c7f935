' Merges pallet data entered by hand into the master pallet held by the base manager, and queues
' manual tracking events for the stock that leaves and the stock that arrives. AddPalette runs
' three steps in a fixed order. First processEntnahme records the master's content and empties its
' quantities. Then the incoming header values are copied. Last, processZugang merges the incoming
' positions back in. AddPaletteStamm overwrites the master without any tracking. Both register the
' incoming pallet in PalettenZiel, which Execute hands to the base class. The file also fills a
' batch-change label table for printing.
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Wawi.Verleihung
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared

Partial Public Class PalettenManagerManuell
	Inherits PalettenManagerBase

	Public Sub New(man As Mandant, errors As ApplicationStateInfo,
				verursacheTyp As TrackingEventType, verursacheTypDetaliert As String,
				verursacheId As Long, mashineId As String, silentMode As Boolean)

		' The base constructor runs first with a fresh BehaviorConfiguration, and Initialize then
		' sets the error container and the tracking cause data.
		MyBase.New(man, New BehaviorConfiguration(), silentMode)
		Call MyBase.Initialize(man, errors, verursacheTyp, verursacheTypDetaliert, verursacheId, mashineId, silentMode)
	End Sub

#Region " Tracking "

	Private Sub processEntnahme(palette As Palette, palStamm As Palette)

		' The clone is taken before the quantities are reset, so the tracking event carries the
		' content as it was, not zeros.
		Dim palCopy As Palette = palStamm.Clone()

		Dim positionen As Integer = palStamm.Positionen.Count - 1
		For iindex As Integer = positionen To 0 Step -1
			Dim pp As PalettePosition = palStamm.Positionen(iindex)
			palStamm.Positionen(iindex).ResetMenge()
		Next

		' An event is queued only if the old content was in stock or the pallet moves to another
		' location.
		If palCopy.IstInBestand Or Not palStamm.LagerplatzID = palette.LagerplatzID Then

			Dim track As New TrackingEvent(False)
			track.EventType = TrackingEventType.Manuell
			track.Palette = palCopy
			track.LagerWirkung = PalettenEnum.PalLagerWirkung.Unkonsistent
			track.QuellLagerPlatzId = palStamm.LagerplatzID
			track.ZielLagerPlatzId = palette.LagerplatzID

			Call TrackingQueue.enqueue(_man, track)			' Füge's Tracking Event den Output Events hinzu
		End If
	End Sub

	Private Sub processZugang(palette As Palette, palStamm As Palette)

		For Each pp As PalettePosition In palette.Positionen
			' Positions are matched on Versandeinheit, Belegjahr and StID. An unmatched position
			' is added and copied, while a matched one has its quantity and Collis merged.
			Dim pStamm As PalettePosition = Me.GetPalettePos(pp.Versandeinheit, pp.Belegjahr, pp.StID)
			If (pStamm Is Nothing) Then
				pStamm = palStamm.AddPosition(pp.StID)
				Call pp.CopyTo(pStamm)
			Else
				Call pStamm.Merge(pp.ToLagerPosition, pp.Collis)
			End If

			' Any position with a positive base quantity marks the master as in stock.
			If pp.MengeBasis > 0 Then
				palStamm.IstInBestand = True
			End If

		Next

		' Recalc runs once, after all positions have been merged.
		palStamm.Recalc(True)

		If Not palStamm.LagerplatzID = palette.LagerplatzID Then
			palStamm.LagerplatzID = palette.LagerplatzID
		End If

		' LagerplatzID was aligned above, so here the event depends only on IstInBestand, and its
		' source and target IDs are equal.
		If palStamm.IstInBestand Or Not palStamm.LagerplatzID = palette.LagerplatzID Then

			Dim track As New TrackingEvent(False)
			track.EventType = TrackingEventType.Manuell
			track.Palette = palStamm.Clone()
			track.LagerWirkung = PalettenEnum.PalLagerWirkung.Konsistent
			track.QuellLagerPlatzId = palStamm.LagerplatzID
			track.ZielLagerPlatzId = palette.LagerplatzID

			Call TrackingQueue.enqueue(_man, track)			' Füge's Tracking Event den Output Events hinzu
		End If

		' The check uses CollectionKey, so a pallet is registered at most once.
		If (Not Me.PalettenZiel.Contains(palette.CollectionKey)) Then
			Me.PalettenZiel.Add(palette)
		End If

	End Sub

	''' <summary>
	''' Returns a copy rather than the instance held by the base manager. For this reason,
	''' AddPalette and AddPaletteStamm call MyBase.GetPalette to change the master itself.
	''' </summary>
	Public Overrides Function GetPalette(versandeinheit As String, belegjahr As Short) As Palette
		Dim palette As Palette = MyBase.GetPalette(versandeinheit, belegjahr)
		If (palette Is Nothing) Then Return Nothing
		Return palette.Clone()
	End Function
#End Region

	Public Sub AddPalette(palette As Palette)
		Try
			Dim palStamm As Palette = MyBase.GetPalette(palette.Versandeinheit, palette.Belegjahr)

			If palStamm Is Nothing Then
				' If no master pallet exists, nothing changes, and the exception is only logged
				' into palette.Errors.
				Throw New OfficeLineException(String.Format(My.Resources.ErrorObjectInit, "Versandeinheit", palette.Versandeinheit))
			End If

			' Tracking Eintrag hinzufügen
			Call processEntnahme(palette, palStamm)
			' CopyValues must sit between the removal and the inflow, so that the removal event
			' still sees the old LagerplatzID.
			Call palette.CopyValues(palStamm)
			Call processZugang(palette, palStamm)

			' Lagerwirkung update
			If Not palStamm.IstInBestand Then
				' Happens when no incoming position had a positive base quantity after the merge.
				Call RemovePaletteFromVater(palStamm)
			End If
		Catch ex As Exception
			Call Tools.LogError(ex, palette.Errors)
		End Try
	End Sub

	Public Sub AddPaletteStamm(palette As Palette)
		Try
			Dim palStamm As Palette = MyBase.GetPalette(palette.Versandeinheit, palette.Belegjahr)

			If palStamm Is Nothing Then
				Throw New OfficeLineException(String.Format(My.Resources.ErrorObjectInit, "Versandeinheit", palette.Versandeinheit))
			End If

			palette.CopyValues(palStamm)

			For Each pp As PalettePosition In palette.Positionen
				Dim pStamm As PalettePosition = Me.GetPalettePos(pp.Versandeinheit, pp.Belegjahr, pp.StID)
				If (pStamm Is Nothing) Then
					pStamm = palStamm.AddPosition(pp.StID)
				End If
				' Unlike AddPalette, existing positions are overwritten by CopyTo instead of
				' merged, and no tracking event is created.
				Call pp.CopyTo(pStamm)
			Next

			palStamm.Recalc(True)
			If (Not Me.PalettenZiel.Contains(palette.CollectionKey)) Then
				Me.PalettenZiel.Add(palette)
			End If

		Catch ex As Exception
			Call Tools.LogError(ex, palette.Errors)
		End Try
	End Sub



	Public Overrides Function Execute() As Boolean
		Try
			Return MyBase.Execute()
		Catch ex As Exception
			' Base failures become a False result, and the error is logged to Errors.
			Call Tools.LogError(ex, Errors)
			Return False
		End Try
	End Function

	Public Overloads Function PreparePrint(palette As Palette, belid As Integer, erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart, bericht As String, drucker As String, anzahlEtiketten As Short, preview As Boolean) As Boolean
		' Passes an empty string as the last argument.
		Return PreparePrint(palette, belid, erfassungsart, bericht, drucker, anzahlEtiketten, preview, "")
	End Function

	Public Overloads Function PreparePrint(versandeinheit As String, belegjahr As Short, belid As Integer, erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart, bericht As String, drucker As String, anzahlEtiketten As Short, preview As Boolean) As Boolean
		Return MyBase.PreparePrint(versandeinheit, belegjahr, belid, erfassungsart, bericht, drucker, anzahlEtiketten, preview)
	End Function


#Region " Chargenwechseletikett "

	Public Function PreparePrintChargenwechsel(chargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection, versandeinheit As String, belegjahr As Short) As Boolean
		Try
			' The label table is cleared before any new rows are saved.
			_man.MainDevice.GenericConnection.ExecuteNonQuery(SqlPaletten.ChargenwechseletikettDelete(_man))
		Catch ex As Exception
			Throw ex
		End Try

		' Batches are loaded only if none were given and a Versandeinheit exists. If both are
		' empty, nothing is saved and the result is still True.
		If chargen.Count <= 0 And Not String.IsNullOrEmpty(versandeinheit) Then
			Try

				Using reader As IGenericReader = _man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.ChargenSelect(_man, versandeinheit, belegjahr, -1, True))
					Do While reader.Read
						Dim data As New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag
						data.Charge = reader.GetString("Charge")
						data.Menge = reader.GetDecimal("Menge")

						Dim cextern As String = String.Empty
						' If reading USER_ChargeExtern fails, the column USER_ChargeExternCharge
						' is read instead.
						Try
							cextern = reader.GetString("USER_ChargeExtern")
						Catch ex As Exception
							cextern = reader.GetString("USER_ChargeExternCharge")
						End Try

						If Not String.IsNullOrEmpty(cextern) Then
							' For example, Charge "A1" with an external value "X9" becomes
							' "A1::X9".
							data.Charge = String.Format("{0}::{1}", data.Charge, cextern)
						End If
						chargen.Add(data)
					Loop
				End Using

			Catch ex As Exception
				Throw
			End Try
		End If

		' Each batch is saved together with the next one. With batches A, B and C, the rows are
		' (A,B), (B,C) and (C,Nothing).
		For index As Integer = 0 To chargen.Count - 1

			Dim used_chargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag = chargen(index)
			Dim generated_charge As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag = Nothing

			If index + 1 <= chargen.Count - 1 Then	'Es gibt noch mehr
				generated_charge = chargen(index + 1)
			End If

			Try
				Using cmd As System.Data.IDbCommand = SqlPaletten.ChargenwechselPrintSaveCommand(_man, used_chargen, generated_charge, versandeinheit, belegjahr)
					cmd.ExecuteNonQuery()
				End Using

			Catch ex As Exception
				Throw ex
			End Try

		Next


		' Database errors are rethrown, so this point is reached only if every step succeeded.
		Return True

	End Function
#End Region		'Chargenwechseletikett

	''' <summary>
	''' Shadows the base property and returns the base collection unchanged.
	''' </summary>
	Public Shadows ReadOnly Property PaletteDruckCollection As PaletteDruckCollectionBase
		Get
			Return MyBase.PaletteDruckCollection
		End Get
	End Property
End Class
