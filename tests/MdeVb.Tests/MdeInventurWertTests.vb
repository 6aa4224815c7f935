Imports belnetor.OfficeLine.Wawi.MDE
Imports Xunit

''' <summary>015's count-list opening (InventurHelper) on the MDE test company with data\vmde-inventur-wert.sql.</summary>
Public Class MdeInventurWertTests

    ''' <summary>VMDE-07: opening an article count list with a value limit of 25 drops the articles whose stock is worth
    ''' less at their valuation rate (A-100: 20 x 0.10 x 80 % = 1.60) and keeps the others (M-200: 100 x 1.50 x 80 %).</summary>
    <Fact>
    Public Sub PrepareInventurEroeffnung_Wertgrenze()
        Dim man = Open()
        Dim helper As New InventurHelper(man, 9, MdeEnum.aoMdeInventurTyp.MdeInventurTypArtikel, False)
        helper.WarenWert = 25D
        helper.PrepareInventurEroeffnung()
        Assert.Equal("M-200", CStr(Scalar(man, "SELECT group_concat(Artikelnummer) FROM KHKIVBelegePositionen WHERE ZaehllisteID = 9")))
        Assert.Equal(4, CInt(Scalar(man, "SELECT USER_MDEInventurmethode FROM KHKIVBelege WHERE ZaehllisteID = 9")))
    End Sub

End Class
