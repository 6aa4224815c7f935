' Keeps a list of segment 140 conditions whose Add stores a new copy of each passed condition, so
' one working instance can be refilled per segment without changing entries already stored.
Option Explicit On

''' <summary>
''' Summary description for EDI_RG140col.
''' </summary>
Public Class EDI_RG140col
	Inherits System.Collections.Generic.List(Of EDI_RG140)

	''' <summary>
	''' Copies each property through its accessor, including ediRate and Mengenart, so a property
	''' added to EDI_RG140 must also be copied here. A Nothing argument fails on the first read, and
	''' Insert, AddRange or a call through a List(Of EDI_RG140) reference store the instance
	''' uncopied.
	''' </summary>
	Public Overloads Sub Add(ByRef RGImport140 As EDI_RG140)
		Dim objRGImport140 As New EDI_RG140()
		objRGImport140.Key = RGImport140.Key
		objRGImport140.Code = RGImport140.Code
		objRGImport140.Kalkulatiosstufe = RGImport140.Kalkulatiosstufe
		objRGImport140.Prozentsatz = RGImport140.Prozentsatz
		objRGImport140.Betrag = RGImport140.Betrag
		objRGImport140.Beschreibung = RGImport140.Beschreibung
		objRGImport140.Menge = RGImport140.Menge
		objRGImport140.Mengeneinheit = RGImport140.Mengeneinheit
		objRGImport140.Mengenart = RGImport140.Mengenart
		objRGImport140.Basisbetrag = RGImport140.Basisbetrag
		objRGImport140.ediRate = RGImport140.ediRate
		objRGImport140.MengeneinheitRate = RGImport140.MengeneinheitRate
		objRGImport140.MwStSatz = RGImport140.MwStSatz
		objRGImport140.Konditionsart = RGImport140.Konditionsart
		objRGImport140.Fehlernummer = RGImport140.Fehlernummer
		objRGImport140.Fehlertext = RGImport140.Fehlertext
		objRGImport140.UserProperties = RGImport140.UserProperties
		MyBase.Add(objRGImport140)
	End Sub
	Public Sub New()
		MyBase.New()
	End Sub
End Class
