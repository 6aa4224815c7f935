' Prepares pallet print data for every pallet of a collection by delegating to PalettePrintHelper,
' per position or per document, with one index shared by all pallets.
Imports belnetor.OfficeLine.Integration.Paletten
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten

Namespace PrintAddIn

	Public Class PalettenPrintHelper

#Region " Public Methods "

		''' <summary>
		''' Returns True without work when the tables are not valid. A printIndex above zero is
		''' reused, otherwise GetMaxPrintIndex(0) supplies one. After the first pallet that returns
		''' False the rest are skipped: with three pallets and the second failing, the third is not
		''' prepared and the result is False.
		''' </summary>
		Public Shared Function PrintPreparePosition(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
												  ByVal paletten As PalettenCollection, _
												  ByVal beleg As Beleg, _
												  ByVal pos As BelegPosition, _
												  ByVal printAddIn As PalettenPrintAddIn, _
												  ByVal printIndex As Int32) As Boolean

			If Not printAddIn.ValidateTables Then
				Return True
			End If

			Dim result As Boolean = True

			Dim posIndex As Int32
			If printIndex > 0 Then
				posIndex = printIndex
			Else
				posIndex = printAddIn.GetMaxPrintIndex(0)
			End If

			For intCount As Int32 = 0 To paletten.Count - 1

				Dim pal As Palette = paletten(intCount)

				If result Then
					result = PalettePrintHelper.PrintPreparePosition(man, pal, printAddIn, beleg, pos, posIndex)
				End If

			Next

			Return result

		End Function

		''' <summary>
		''' Same index and stop-on-failure rule as PrintPreparePosition, but invalid print tables
		''' return False here instead of True.
		''' </summary>
		Public Shared Function PrintPrepareBeleg(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
												 ByVal paletten As PalettenCollection, _
												 ByVal beleg As Beleg, _
												 ByVal printAddIn As PalettenPrintAddIn, _
												 ByVal printIndex As Int32) As Boolean

			Dim result As Boolean = True

			If Not printAddIn.ValidateTables Then
				Return False
			End If

			Dim posIndex As Int32
			If printIndex > 0 Then
				posIndex = printIndex
			Else
				posIndex = printAddIn.GetMaxPrintIndex(0)
			End If

			For intCount As Int32 = 0 To paletten.Count - 1

				Dim pal As Palette = paletten(intCount)

				If result Then
					result = PalettePrintHelper.PrintPrepareBeleg(man, pal, printAddIn, beleg, posIndex)
				End If

			Next

			Return result

		End Function

#End Region


	End Class

End Namespace
