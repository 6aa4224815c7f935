' Builds the stored-function commands that write pallet print data for one print run: pallet
' headers, positions, charges, serial numbers, colli, colli charges, carrier counts and one
' formatted summary row. Each shared factory asks the given print engine for a Function command,
' binds values from the passed object plus the engine's PrintId (and sometimes InfodruckId) and
' returns it unexecuted, so the caller decides when to queue or run it. Rows of one position are
' linked by the position's PrintId and PrintPos, which every position-level command repeats.
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Integration.Print
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.LagerEngine

Namespace DataAccess
	Partial Public Class SqlPrint
		''' <summary>
		''' Diese Funktion übernimmt die Rückmeldung der Inhalte der Palette
		''' </summary>
        Public Shared Function PalettePositionChargePrintSaveCommand(ByVal palPos As PalettePosition, charge As IPalettePositionCharge, ByVal printEngine As PrintEngineBase) As IGenericCommand
            ' The command is only created and filled here, not executed; PrintPalettenBelegAbf
            ' collects it in a list and runs it later with the other charge commands.
            Dim result As IGenericCommand = printEngine.CreateCommand(Data.CommandType.Function, "AbaPutPalettePrintPositionChargen")

            ' @PalettePrintId comes from the position and @PrintId from the engine, so a charge
            ' row is tied both to its pallet position and to the current print run.
            result.Parameters.AddWithValue("@PalettePrintId", palPos.PrintId)
			result.Parameters.AddWithValue("@PrintId", printEngine.PrintId)
			result.Parameters.AddWithValue("@PrintPos", palPos.PrintPos)
			result.Parameters.AddWithValue("@ChargenNummer", charge.ChargeId)
			result.Parameters.AddWithValue("@Menge", charge.Menge)
			result.Parameters.AddWithValue("@MengeOE", charge.MengeOE)
			result.Parameters.AddWithValue("@Einzelpreis", charge.Einzelpreis)
			result.Parameters.AddWithValue("@PosBetrag", charge.PosBetrag)
			result.Parameters.AddWithValue("@MakeTime", charge.MakeTime)
			result.Parameters.AddWithValue("@MakeUser", charge.MakeUser)
			result.Parameters.AddWithValue("@Leergut", charge.Leergut)

            Return result
		End Function

        ''' <summary>
        ''' Colli charge rows carry the colli number and HostId in addition, but no Einzelpreis or
        ''' PosBetrag, unlike the plain position charge command above.
        ''' </summary>
        Public Shared Function PalettePositionColliChargePrintSaveCommand(ByVal palPos As PalettePosition, collo As Integration.Colli, charge As Integration.Charge, ByVal printEngine As PrintEngineBase) As IGenericCommand
            Dim result As IGenericCommand = printEngine.CreateCommand(Data.CommandType.Function, "AbaPutPalettePrintPositionColliChargen")

            result.Parameters.AddWithValue("@PalettePrintId", palPos.PrintId)
			result.Parameters.AddWithValue("@PrintId", printEngine.PrintId)
            result.Parameters.AddWithValue("@PrintPos", palPos.PrintPos)
			result.Parameters.AddWithValue("@ColliNummer", collo.ColliNummer)
			result.Parameters.AddWithValue("@ChargenNummer", charge.ChargeId)
			result.Parameters.AddWithValue("@Menge", charge.Menge)
			result.Parameters.AddWithValue("@MengeOE", charge.MengeOE)
			result.Parameters.AddWithValue("@MakeTime", charge.MakeTime)
			result.Parameters.AddWithValue("@MakeUser", charge.MakeUser)
			result.Parameters.AddWithValue("@Leergut", charge.Leergut)
			result.Parameters.AddWithValue("@HostId", charge.HostId)

            Return result
		End Function

        ''' <summary>
        ''' Serial number rows pass only the number and its Menge besides the three linking keys
        ''' shared with the other position-level commands.
        ''' </summary>
        Public Shared Function PalettePositionSerienNrPrintSaveCommand(ByVal palPos As PalettePosition, serienNummer As SeriennummernEintrag, _
                                                                       ByVal printEngine As PrintEngineBase) As IGenericCommand
            Dim result As IGenericCommand = printEngine.CreateCommand(Data.CommandType.Function, "AbaPutPalettePrintPositionSerienNummern")

            result.Parameters.AddWithValue("@PalettePrintId", palPos.PrintId)
			result.Parameters.AddWithValue("@PrintId", printEngine.PrintId)
            result.Parameters.AddWithValue("@PrintPos", palPos.PrintPos)
            result.Parameters.AddWithValue("@SerienNummer", serienNummer.Seriennummer)
            result.Parameters.AddWithValue("@Menge", serienNummer.Menge)

            Return result
        End Function

        ''' <summary>
        ''' One row per colli; the charges inside the colli are written separately through
        ''' PalettePositionColliChargePrintSaveCommand with the same keys plus ColliNummer.
        ''' </summary>
        Public Shared Function PalettePositionColliPrintSaveCommand(ByVal palPos As PalettePosition, collo As Integration.Colli, ByVal printEngine As PrintEngineBase) As IGenericCommand
            Dim result As IGenericCommand = printEngine.CreateCommand(Data.CommandType.Function, "AbaPutPalettePrintPositionColli")

            result.Parameters.AddWithValue("@PalettePrintId", palPos.PrintId)
			result.Parameters.AddWithValue("@PrintId", printEngine.PrintId)
            result.Parameters.AddWithValue("@PrintPos", palPos.PrintPos)
			result.Parameters.AddWithValue("@ColliNummer", collo.ColliNummer)

            Return result
        End Function

        ''' <summary>
        ''' Diese Funktion übernimmt die Rückmeldung der Inhalte der Palette
        ''' </summary>
        Public Shared Function PalettePositionPrintSaveCommand(ByVal palPos As PalettePosition, ByVal printEngine As PrintEngineBase) As IGenericCommand
            Dim result As IGenericCommand = printEngine.CreateCommand(Data.CommandType.Function, "AbaPutPalettePrintPosition")

            ' IsHeader is true whenever the position has sub-positions; the caller writes those
            ' sub-positions before their parent position.
            result.Parameters.AddWithValue("@IsHeader", palPos.HasSubPositionen)
            result.Parameters.AddWithValue("@PalettePrintId", palPos.PrintId)
            result.Parameters.AddWithValue("@PrintId", printEngine.PrintId)
            result.Parameters.AddWithValue("@PrintPos", palPos.PrintPos)
            result.Parameters.AddWithValue("@Menge", palPos.Menge)
            result.Parameters.AddWithValue("@MengeOE", palPos.Menge)

            ' Without an original document the @AuftragPalPo parameter is not added at all, so the
            ' command then has one parameter fewer.
            If palPos.OriginalDokument IsNot Nothing Then
                result.Parameters.AddWithValue("@AuftragPalPo", palPos.OriginalDokument.PrintId)
            End If

            result.Parameters.AddWithValue("@Lagerort", palPos.Lagerort)
            result.Parameters.AddWithValue("@Lagerplatz", palPos.Lagerplatz)
            result.Parameters.AddWithValue("@Seriennummer", palPos.Seriennummer)
            ' palPos.Palette is dereferenced without a check, so a position with no pallet throws
            ' a NullReferenceException here.
            result.Parameters.AddWithValue("@PaletteNr", palPos.Palette.PalId)
            result.Parameters.AddWithValue("@VersandeinheitNr", palPos.Palette.Versandeinheit)
            result.Parameters.AddWithValue("@Leergut", palPos.Leergut)
			result.Parameters.AddWithValue("@HostId", palPos.HostId)

			Return result
		End Function

		''' <summary>
		''' Diese Methode wird zurzeit verwendet wenn die ReportingEngine benutzt wird.
		''' </summary>
        Public Shared Function PalettenFormatiertPrintSaveCommand(ByVal versandeinheit As String, ByVal vereinheitVersandeinheit As String, palettenId As String, vereinheitPalettenId As String, ByVal printEngine As PrintEngineBase) As IGenericCommand
            ' The four strings are the joined lists built in PrintPalettenBelegAbf.Prepare, e.g.
            ' "A, B, C" then a line break, then "D" for four pallets. Unlike the other commands no
            ' PrintId or InfodruckId is bound here.
            Dim result As IGenericCommand = printEngine.CreateCommand(Data.CommandType.Function, "AbaPutPalettePrintColliFormatiert")

			result.Parameters.AddWithValue("@PaletteNr", palettenId)
			result.Parameters.AddWithValue("@VereinheitPaletteNr", vereinheitPalettenId)
			result.Parameters.AddWithValue("@Versandeinheit", versandeinheit)
			result.Parameters.AddWithValue("@VereinheitVersandeinheit", vereinheitVersandeinheit)

            Return result
		End Function

		''' <summary>
		''' Diese Funktion übernimmt die Rückmeldung der Inhalte der Palette
		''' </summary>
        Public Shared Function PalettePrintSaveCommand(ByVal palette As Palette, ByVal printEngine As PrintEngineBase) As IGenericCommand
            ' One header row per pallet, keyed by the engine's InfodruckId and PrintId; the
            ' position rows reference the same print run through @PrintId and name the pallet
            ' again through @PaletteNr.
            Dim result As IGenericCommand = printEngine.CreateCommand(Data.CommandType.Function, "AbaPutPalettePrintKopf")

            result.Parameters.AddWithValue("@InfoDruckId", printEngine.InfodruckId)
            result.Parameters.AddWithValue("@PrintId", printEngine.PrintId)
            result.Parameters.AddWithValue("@PaletteNr", palette.PalId)
			result.Parameters.AddWithValue("@PVolumen", palette.Volumen)
			result.Parameters.AddWithValue("@PGewicht", palette.Gewicht)
			result.Parameters.AddWithValue("@PVersandeinheit", palette.Versandeinheit)
			result.Parameters.AddWithValue("@PKopfInfo", palette.PalKopfInfo)
			result.Parameters.AddWithValue("@PFussInfo", palette.PalFussInfo)
			result.Parameters.AddWithValue("@PAktionDatum", palette.PalAktionDatum)
			result.Parameters.AddWithValue("@PText01", palette.PalText01)
			result.Parameters.AddWithValue("@PText02", palette.PalText02)
			result.Parameters.AddWithValue("@PText03", palette.PalText03)
			result.Parameters.AddWithValue("@PText04", palette.PalText04)
			result.Parameters.AddWithValue("@HostId", palette.HostId)

            Return result
        End Function

        ''' <summary>
        ''' wirkung is supplied by the caller (WirkungLadungstraeger in PrintPalettenBelegAbf), and
        ''' lt.Verursacher must already be set, because both are bound as they are when this runs.
        ''' </summary>
        Public Shared Function LadungstraegerPrintSaveCommand(ByVal lt As ILadungstraeger, ByVal wirkung As Short, ByVal printEngine As PrintEngineBase) As IGenericCommand
            Dim result As IGenericCommand = printEngine.CreateCommand(Data.CommandType.Function, "AbaPutLadungstraegerPrint")

            ' AuftragId is read from the engine's BelegBasis, so that must be set when the command
            ' is built.
            result.Parameters.AddWithValue("@AuftragId", printEngine.BelegBasis.BelKopfId)
            result.Parameters.AddWithValue("@InfoDruckId", printEngine.InfodruckId)
			result.Parameters.AddWithValue("@PrintId", printEngine.PrintId)
            result.Parameters.AddWithValue("@LtTypeId", lt.LtTypeId)
            result.Parameters.AddWithValue("@Kennzeichen", lt.Kennzeichen)
            result.Parameters.AddWithValue("@Wirkung", wirkung)
            result.Parameters.AddWithValue("@Anzahl", lt.Anzahl)
			result.Parameters.AddWithValue("@Verursacher", lt.Verursacher)

			Return result
		End Function
	End Class

End Namespace
