' Keeps a list of text records whose Add stores a property-by-property copy, so one EDI_RG130 can
' be cleared and refilled after each Add.
Option Explicit On

	''' <summary>
	''' Summary description for EDI_RG130col.
	''' </summary>
Public Class EDI_RG130col
	Inherits System.Collections.Generic.List(Of EDI_RG130)

	''' <summary>
	''' A Nothing argument fails on the first property read, and only this overload makes a copy.
	''' </summary>
	Public Overloads Sub Add(ByRef RGImport130 As EDI_RG130)
		Dim objRGImport130 As New EDI_RG130()

		objRGImport130.TextCode = RGImport130.TextCode
		objRGImport130.Text1 = RGImport130.Text1
		objRGImport130.Text2 = RGImport130.Text2
		objRGImport130.Text3 = RGImport130.Text3
		objRGImport130.Text4 = RGImport130.Text4
		objRGImport130.Text5 = RGImport130.Text5
		objRGImport130.Fehlernummer = RGImport130.Fehlernummer
		objRGImport130.Fehlertext = RGImport130.Fehlertext
		objRGImport130.UserProperties = RGImport130.UserProperties

		MyBase.Add(objRGImport130)
	End Sub
	Public Sub New()
		MyBase.New()
	End Sub
End Class
