''' <summary>
''' Keeps EDI_RG210 records in a List. Add stores a new instance filled from each field-backed
''' property of the caller's record, so the caller can Clear and refill its own instance between
''' adds. UserProperties is handed over by reference, so the source and the stored copy share one
''' collection object.
''' </summary>
Public Class EDI_RG210col
    Inherits List(Of EDI_RG210)


    Public Sub Add(ByRef RGImport210 As EDI_RG210)
        Dim objRGImport As New EDI_RG210
        objRGImport.Key = RGImport210.Key
        objRGImport.Code = RGImport210.Code
        objRGImport.Kalkulatiosstufe = RGImport210.Kalkulatiosstufe
        objRGImport.Prozentsatz = RGImport210.Prozentsatz
        objRGImport.Betrag = RGImport210.Betrag
        objRGImport.Beschreibung = RGImport210.Beschreibung
        objRGImport.Menge = RGImport210.Menge
        objRGImport.Mengeneinheit = RGImport210.Mengeneinheit
        objRGImport.Mengenart = RGImport210.Mengenart
        objRGImport.Basisbetrag = RGImport210.Basisbetrag
        objRGImport.ediRate = RGImport210.ediRate
        objRGImport.MengeneinheitRate = RGImport210.MengeneinheitRate
        objRGImport.MwStSatz = RGImport210.MwStSatz
        objRGImport.Konditionsart = RGImport210.Konditionsart
        objRGImport.PosNR = RGImport210.PosNR
        objRGImport.Fehlernummer = RGImport210.Fehlernummer
        objRGImport.Fehlertext = RGImport210.Fehlertext
        objRGImport.UserProperties = RGImport210.UserProperties
        MyBase.Add(objRGImport)
    End Sub
    Public Sub New()

    End Sub

End Class
