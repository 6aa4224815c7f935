' Keeps a list of segment 115 records whose Add stores a new copy of the passed record instead of
' the record itself, so a caller can fill, add, clear and refill one working instance per segment
' without changing entries already stored.
Option Explicit On

''' <summary>
''' Summary description for EDI_RG115col.
''' </summary>
Public Class EDI_RG115col
	Inherits System.Collections.Generic.List(Of EDI_RG115)

	''' <summary>
	''' Copies each property through its public accessor, so a property added to EDI_RG115 must also
	''' be copied here. A Nothing argument fails on the first read, and reading UserProperties
	''' creates a collection on the source if it had none. Only this overload copies: Insert,
	''' AddRange or a call through a List(Of EDI_RG115) reference stores the instance itself.
	''' </summary>
	Public Overloads Sub Add(ByRef RGImport As EDI_RG115)
		Dim objRGImport As New EDI_RG115()

		objRGImport.ADR_CODE = RGImport.ADR_CODE
		objRGImport.ILN = RGImport.ILN
		objRGImport.NAME1 = RGImport.NAME1
		objRGImport.NAME2 = RGImport.NAME2
		objRGImport.NAME3 = RGImport.NAME3
		objRGImport.Strasse1 = RGImport.Strasse1
		objRGImport.Strasse2 = RGImport.Strasse2
		objRGImport.Strasse3 = RGImport.Strasse3
		objRGImport.Postleitzahl = RGImport.Postleitzahl
		objRGImport.ORT = RGImport.ORT
		objRGImport.LAND = RGImport.LAND
		objRGImport.UmsatzsteuerID = RGImport.UmsatzsteuerID
		objRGImport.Steuernummer = RGImport.Steuernummer
		objRGImport.interneID = RGImport.interneID
		objRGImport.externeID = RGImport.externeID
		objRGImport.ABTEILUNG = RGImport.ABTEILUNG
		objRGImport.BEARBEITER = RGImport.BEARBEITER
		objRGImport.VerbindungsCode = RGImport.VerbindungsCode
		objRGImport.Verbindung = RGImport.Verbindung
		objRGImport.Kontonummer = RGImport.Kontonummer
		objRGImport.ELBELORKonto = RGImport.ELBELORKonto
		objRGImport.Fehlernummer = RGImport.Fehlernummer
		objRGImport.FehlerText = RGImport.FehlerText
		objRGImport.UserProperties = RGImport.UserProperties

		MyBase.Add(objRGImport)
	End Sub
	Public Sub New()
		MyBase.New()
	End Sub
End Class
