''' <summary>
''' Keeps EDI_RG220 records in a List. Add stores a new instance copied field by field from the
''' caller's record, so the caller can reuse its own, while both records share the UserProperties
''' collection object.
''' </summary>
Public Class EDI_RG220col
    Inherits List(Of EDI_RG220)

    Public Sub Add(ByRef RGImport220 As EDI_RG220)
        Dim objRGImport As New EDI_RG220
        objRGImport.TextCode = RGImport220.TextCode
        objRGImport.Text1 = RGImport220.Text1
        objRGImport.Text2 = RGImport220.Text2
        objRGImport.Text3 = RGImport220.Text3
        objRGImport.Text4 = RGImport220.Text4
        objRGImport.Text5 = RGImport220.Text5
        objRGImport.PosNR = RGImport220.PosNR
        objRGImport.Fehlernummer = RGImport220.Fehlernummer
        objRGImport.Fehlertext = RGImport220.Fehlertext
        objRGImport.UserProperties = RGImport220.UserProperties
        MyBase.Add(objRGImport)
    End Sub
    Public Sub New()

    End Sub

End Class
