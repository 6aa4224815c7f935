Imports belnetor.OfficeLine.Wawi.MDE
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Xunit

''' <summary>VMDE-01 with the sales release by stock (company property 250200452): before 015's converter builds the
''' MDE target document C-SO of order 5501 (8 × A-100), it checks the order's articles against the stock left for it
''' (abaMdeGetIstFreigabeVkBelegZulaessig) and names the articles still to release that may not be
''' (abaVwMdeFreigabeMengenVK).</summary>
Public Class MdeFreigabeVkBestandTests

    Private Shared Function OpenMitBestand(bestand As Integer) As Mandant
        Dim file = NewFile()
        Dim man = Open(file)
        Scalar(man, "INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert, Cache) VALUES (1, 250200452, 0, '*', '-1', 0)")
        Scalar(man, "UPDATE ELBELORLagerplatzbestaende SET Bestand = " & bestand & " WHERE Mandant = 1 AND Artikelnummer = 'A-100'")
        Return Open(file)
    End Function

    Private Shared Function Release(man As Mandant, errors As ApplicationStateInfo) As Boolean
        Using converter As New MdeBelegConverterAbfBelege()
            Assert.True(converter.Initialize(man, 2026S, "C-SO", Erfassungsart.Verkauf, MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_OFF,
                                             True, New Message(), New ApplicationStateInfo()))
            Dim ok = converter.BelegFreigabe("501", "", MdeEnum.MDE_BELEGFREIGABE_POS_MODES.MDE_BELEGFREIGABE_POS_MODE_ALL, False, "sa")
            converter.Errors.CopyTo(errors)
            Return ok
        End Using
    End Function

    Private Const SollBelege As String = "SELECT COUNT(*) FROM abaMdeBelege WHERE MdeBelegkennzeichen = 'C-SO' AND ReferenzBelID = 501"

    <Fact>
    Public Sub BelegFreigabe_ReleasesTheOrderWhileItsStockLasts()
        Dim man = OpenMitBestand(20)
        Dim errors As New ApplicationStateInfo()
        Assert.True(Release(man, errors), errors.GetDescriptionSummary())
        Assert.Equal(1L, CLng(Scalar(man, SollBelege)))
    End Sub

    ''' <summary>Without stock the order is not released, and the refusal names the article still to release.</summary>
    <Fact>
    Public Sub BelegFreigabe_RefusesTheOrderWithoutStockNamingTheArticle()
        Dim man = OpenMitBestand(0)
        Dim errors As New ApplicationStateInfo()
        Assert.False(Release(man, errors))
        Assert.Contains("'A-100'", errors.GetDescriptionSummary())
        Assert.Equal(0L, CLng(Scalar(man, SollBelege)))
    End Sub

End Class
