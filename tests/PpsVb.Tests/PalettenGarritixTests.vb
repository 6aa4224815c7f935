Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten.GARRITIX
Imports Renlarex.OfficeLine.Shared.Customizing
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Xunit

''' <summary>The pallet GARRITIX jobs VPAL-12 … VPAL-14 of 020 on the company of data/vpal-1.sql + vpal-12.sql (delivery note
''' 1201 of type VPA: PA-100 10 pieces from pallet 1001 on bin 1001; stock booking 1250 with pallet 1001).</summary>
Public Class PalettenGarritixTests
    Implements IDisposable

    ' each test's own copy of the company database, removed afterwards
    Private ReadOnly _file As String = NewFile()

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(_file)
    End Sub

    Private Shared Function Id(n As Integer) As GarritixDefinitionManager.GarritixListId
        Return CType(n, GarritixDefinitionManager.GarritixListId)
    End Function

    Private Shared Function LoadBeleg(man As Renlarex.OfficeLine.Engine.Mandant, belId As Integer) As Beleg
        Dim beleg As New Beleg(man, Erfassungsart.Verkauf)
        Assert.True(beleg.Load(belId))
        Return beleg
    End Function

    ' VPAL-12: load (57), before save (63), the host's save, save (64): the unchanged line keeps its 10 pieces of pallet
    ' 1001 and books nothing again; changed to 12, its 10 go back onto pallet 1001 (40 left) and 12 are split off onto one
    ' new pallet, stored with the document.
    <Fact>
    Public Sub SaveKeepsDocumentPallets()
        Using man = Open(_file)
            Dim handler As New GARRITIXHandler()
            Dim beleg = LoadBeleg(man, 1201)
            Assert.True(handler.Entry(New GarritixContextBeleg(man, Id(57), beleg)))
            For Each menge In {10D, 12D}
                CType(PalettenDataProvider.GetPaletten(man, beleg.Positionen(0))("1001:2026").Positionen(0), PalettePosition).SetMenge(menge)
                Dim beforeSave As New GarritixContextBelegBeforeSave(man, Id(63), beleg)
                Assert.True(handler.Entry(beforeSave))
                Assert.False(beforeSave.DoNotSave, beleg.Errors.GetDescriptionSummary())
                Assert.True(beleg.Save())
                Assert.True(handler.Entry(New GarritixContextBeleg(man, Id(64), beleg)))
                If menge = 10D Then Assert.Equal(0L, CLng(Scalar(man, "SELECT COUNT(*) FROM abaKomBelege")))
            Next
            Assert.Equal(1L, CLng(Scalar(man, "SELECT COUNT(*) FROM abaKomBelege")))
            Assert.Equal(38D, CDec(Scalar(man, "SELECT MengeBasis FROM abaPalettenPos WHERE Mandant = 1 AND Versandeinheit = 1001 AND StID = 1")))
            Dim ve = CLng(Scalar(man, "SELECT Versandeinheit FROM abaVKPalettenPos WHERE Mandant = 1 AND BelID = 1201 AND BelPosID = 1201"))
            Assert.NotEqual(1001L, ve)
            Assert.Equal(12D, CDec(Scalar(man, "SELECT MengeBasis FROM abaVKPalettenPos WHERE Mandant = 1 AND BelID = 1201 AND BelPosID = 1201")))
            ' tracked as an issue (Abgang = 2) of the sales document type VPA
            Assert.Equal(2L, CLng(Scalar(man, "SELECT LagerWirkung FROM abaTrackingEvent WHERE EventTyp = 5 AND EventHauptId = 1201 AND IstReverced = 0")))
        End Using
    End Sub

    ' VPAL-13: the recalculation (65) of a document type finalised from its pallets: 10 x 0.54 kg gross, 10 x 0.5 kg net, one pallet.
    <Fact>
    Public Sub RecalcWeighsFromPallets()
        Using man = Open(_file)
            Dim beleg = LoadBeleg(man, 1201)
            Assert.True(New GARRITIXHandler().Entry(New GarritixContextBeleg(man, Id(65), beleg)))
            Assert.Equal(5.4D, CDec(beleg.UserProperties("USER_Bruttogewicht").Value))
            Assert.Equal(5D, CDec(beleg.UserProperties("USER_Nettogewicht").Value))
            Assert.Equal(1, CInt(beleg.UserProperties("USER_AnzahlVersandeinheiten").Value))
        End Using
    End Sub

    ' VPAL-14: a stock booking saved (109) stores the pallets it holds again with their full data.
    <Fact>
    Public Sub StockBookingStoresItsPallets()
        Using man = Open(_file)
            Dim buchung As New LagerplatzBuchung(man, Date.Today, 2026S) With {.BuchungsHandle = 1250, .BuchungsHandleNew = 1250, .Bewegungsart = "PAU"}
            Assert.True(New GARRITIXHandler().Entry(New GarritixContextLagerbuchung(man, Id(109), buchung)))
            Assert.Equal(1L, CLng(Scalar(man, "SELECT AnzahlLagen FROM abaLagerPaletten WHERE Mandant = 1 AND BuchungsID = 1250 AND Versandeinheit = 1001")))
            Assert.Equal(40D, CDec(Scalar(man, "SELECT MengeBasis FROM abaLagerPalettenPos WHERE Mandant = 1 AND BuchungsID = 1250")))
        End Using
    End Sub

    ' A document type without pallets saves without touching pallets (only the weights would be recalculated).
    <Fact>
    Public Sub DocumentTypeWithoutPalletsLeavesPallets()
        Using man = Open(_file)
            Execute(man, "UPDATE ELBELORVKBelegarten SET USER_MitPaletten = 0 WHERE Kennzeichen = 'VPA'")
            Dim beleg = LoadBeleg(man, 1201)
            Dim beforeSave As New GarritixContextBelegBeforeSave(man, Id(63), beleg)
            Assert.True(New GARRITIXHandler().Entry(beforeSave))
            Assert.Equal(1001L, CLng(Scalar(man, "SELECT Versandeinheit FROM abaVKPalettenPos WHERE Mandant = 1 AND BelID = 1201 AND BelPosID = 1201")))
            Assert.Equal(0L, CLng(Scalar(man, "SELECT COUNT(*) FROM abaKomBelege")))
        End Using
    End Sub

    ' belnetorIgnoreRecalc on the document skips the recalculation.
    <Fact>
    Public Sub IgnoreRecalcKeepsWeights()
        Using man = Open(_file)
            Dim beleg = LoadBeleg(man, 1201)
            beleg.GarritixProperties.ShortValues("belnetorIgnoreRecalc") = -1
            Assert.True(New GARRITIXHandler().Entry(New GarritixContextBeleg(man, Id(65), beleg)))
            Assert.Null(beleg.UserProperties("USER_Bruttogewicht").Value)
        End Using
    End Sub

    ' A copied line takes the source line's pallets only when the source is marked belnetorPalettenCopyValues.
    <Fact>
    Public Sub CopyTakesPalletsOnlyWhenMarked()
        Using man = Open(_file)
            Dim beleg = LoadBeleg(man, 1201)
            Dim von = beleg.Positionen(0)
            Dim unmarked As New BelegPosition(beleg) With {.Positionstyp = von.Positionstyp, .Artikelnummer = von.Artikelnummer}
            Assert.True(New GARRITIXHandler().Entry(New GarritixContextBelegPositionCopy(man, Id(92), von, unmarked)))
            Assert.False(unmarked.GARRITIXProperties.ExistParameter("belnetorPaletten"))
            von.GARRITIXProperties.ShortValues("belnetorPalettenCopyValues") = -1
            Dim marked As New BelegPosition(beleg) With {.Positionstyp = von.Positionstyp, .Artikelnummer = von.Artikelnummer}
            Assert.True(New GARRITIXHandler().Entry(New GarritixContextBelegPositionCopy(man, Id(92), von, marked)))
            Assert.Equal(1, CType(marked.GARRITIXProperties.ObjectValues("belnetorPaletten"), System.Collections.ICollection).Count)
        End Using
    End Sub

End Class
