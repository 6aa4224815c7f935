Imports belnetor.OfficeLine.Wawi.RENROZO.PPS
Imports Renlarex.OfficeLine.Engine
Imports Xunit

''' <summary>The stock jobs of 021 on the company of data/vpps21.sql + vpps23.sql (bin HL-01 of warehouse HL, kept
''' historically: 100 x M-200, 50 of them on pallet 1101).</summary>
Public Class PpsLagerTests
    Implements IDisposable

    Private ReadOnly _file As String = NewFile()

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(_file)
    End Sub

    ' VPPS-06: the historic stock of the warehouses kept historically (bin stock with the mean purchase price, pallets in stock).
    <Fact>
    Public Sub HistoricStockOfFlaggedWarehouse()
        Using man = Open(_file)
            BasicFunctions.SaveLagerbestaendeHistorisch(man)
            Assert.Equal(100D, CDec(Scalar(man, "SELECT Bestand FROM abaLagerplatzbestaendeHistorie WHERE Mandant = 1 AND ID = 1 AND PlatzID = 1 AND Artikelnummer = 'M-200'")))
            Assert.Equal(1.5D, CDec(Scalar(man, "SELECT MittlererEK FROM abaLagerplatzbestaendeHistorie WHERE Mandant = 1 AND ID = 1")))
            Assert.Equal(1101L, CLng(Scalar(man, "SELECT Versandeinheit FROM abaLagerplatzbestaendeHistoriePaletten WHERE Mandant = 1 AND ID = 1")))
            ' a warehouse not kept historically is left out
            Execute(man, "UPDATE ELBELORLagerorte SET USER_HistLagerbestaendeSpeichern = 0 WHERE Mandant = 1")
            BasicFunctions.SaveLagerbestaendeHistorisch(man)
            Assert.Equal(0L, CLng(Scalar(man, "SELECT COUNT(*) FROM abaLagerplatzbestaendeHistorie WHERE Mandant = 1 AND ID = 2")))
        End Using
    End Sub

    ' VPPS-02: the stock update books the counted difference (100 -> 90) as a withdrawal against the snapshot, records the booking
    ' in the history and takes the quantity from the pallets of the bin (pallet 1101: 50 -> 40).
    <Fact>
    Public Sub StockUpdateBooksDifferenceWithHistory()
        Using man = Open(_file)
            Dim manager = Aktualisieren(man, 90)
            Assert.Equal(0, manager.Errors.Count)
            Assert.Equal(90D, CDec(Scalar(man, "SELECT Bestand FROM ELBELORLagerplatzbestaende WHERE Mandant = 1 AND BestandsID = 1001")))
            Assert.Equal(10D, CDec(Scalar(man, "SELECT MengeBasis FROM ELBELORLagerplatzbuchungen WHERE Mandant = 1 AND Bewegungsart = 'AM' AND HerkunftsLPKennung = 1")))
            Assert.Equal(10D, CDec(Scalar(man, "SELECT MengeBasis FROM abaLagerplatzbestaendeHistorieBuchungen WHERE Mandant = 1 AND ID = 1 AND Artikelnummer = 'M-200'")))
            Assert.Equal(40D, CDec(Scalar(man, "SELECT MengeBasis FROM abaPalettenPos WHERE Mandant = 1 AND Versandeinheit = 1101")))
            Assert.Equal(#12/19/2026#, manager.LetzteLeerung)
        End Using
    End Sub

    ' A place counted at 0 in the snapshot: its pallets are emptied and leave the stock.
    <Fact>
    Public Sub PlaceCountedAtZeroEmptiesItsPallets()
        Using man = Open(_file)
            Dim manager = Aktualisieren(man, 90, Sub() Execute(man, "UPDATE abaLagerplatzbestaendeHistorie SET BestandBerechnet = 0 WHERE Mandant = 1 AND ID = 1"))
            Assert.Equal(0, manager.Errors.Count)
            Assert.Equal(0D, CDec(Scalar(man, "SELECT MengeBasis FROM abaPalettenPos WHERE Mandant = 1 AND Versandeinheit = 1101")))
            Assert.Equal(0L, CLng(Scalar(man, "SELECT IstInBestand FROM abaPaletten WHERE Mandant = 1 AND Versandeinheit = 1101")))
        End Using
    End Sub

    ' A count above the stock books a receipt (ZM) onto the bin; the pallets keep their quantity.
    <Fact>
    Public Sub CountAboveStockBooksReceipt()
        Using man = Open(_file)
            Dim manager = Aktualisieren(man, 104)
            Assert.Equal(0, manager.Errors.Count)
            Assert.Equal(104D, CDec(Scalar(man, "SELECT Bestand FROM ELBELORLagerplatzbestaende WHERE Mandant = 1 AND BestandsID = 1001")))
            Assert.Equal(4D, CDec(Scalar(man, "SELECT MengeBasis FROM ELBELORLagerplatzbuchungen WHERE Mandant = 1 AND Bewegungsart = 'ZM' AND ZielLPKennung = 1")))
            Assert.Equal(50D, CDec(Scalar(man, "SELECT MengeBasis FROM abaPalettenPos WHERE Mandant = 1 AND Versandeinheit = 1101")))
        End Using
    End Sub

    ' The same manager run again for a second count (90 -> 85): it books only its own 5, not the first run's 10 once more.
    <Fact>
    Public Sub SecondRunBooksOnlyItsOwnDifference()
        Using man = Open(_file)
            Dim manager = Aktualisieren(man, 90)
            Dim artRm As New ArtikelRueckmeldung(man, "M-200", 0, 1)
            artRm.InitializeLagerplatzDetails(1)
            artRm.SetBestandAlt(90, 90)
            artRm.BestandNeu = 85
            Dim rueckmeldungen As New ArtikelRueckmeldungCol()
            rueckmeldungen.Add(artRm)
            manager.Execute(rueckmeldungen)
            Assert.Equal(0, manager.Errors.Count)
            Assert.Equal(85D, CDec(Scalar(man, "SELECT Bestand FROM ELBELORLagerplatzbestaende WHERE Mandant = 1 AND BestandsID = 1001")))
        End Using
    End Sub

    ' The feedbacks of M-200 offered for a counted difference: a return (type 7, 4) is offset against the earlier
    ' withdrawal (type 2, 10), leaving 6 withdrawn; the return itself is used up.
    <Fact>
    Public Sub ReturnIsOffsetAgainstEarlierWithdrawal()
        Dim list As New ArtikelRMList()
        For Each rm In {New ArtikelRM(0, 0, 1) With {.RueckmeldungTyp = 2, .DatumZeitStart = #12/1/2026#},
                        New ArtikelRM(0, 0, 1) With {.RueckmeldungTyp = 7, .DatumZeitStart = #12/2/2026#}}
            rm.SetMenge(If(rm.RueckmeldungTyp = 2, 10D, 4D))
            list.Add(rm)
        Next
        Dim rest = Assert.Single(list.ToArtikelRMListSubstructedVS())
        Assert.Equal(2, rest.RueckmeldungTyp)
        Assert.Equal(6D, rest.LagerPosition.Menge)
    End Sub

    ' The snapshot (ID 1), then the count of M-200 on HL-01 (100 before) booked as stock bookings (Abbuchungsart 1).
    Private Shared Function Aktualisieren(man As Mandant, bestandNeu As Decimal, Optional nachSnapshot As Action = Nothing) As LagerAktualisierenManager
        BasicFunctions.SaveLagerbestaendeHistorisch(man)
        If nachSnapshot IsNot Nothing Then nachSnapshot()
        Dim artRm As New ArtikelRueckmeldung(man, "M-200", 0, 1)
        artRm.InitializeLagerplatzDetails(1)
        artRm.SetBestandAlt(100, 100)
        artRm.BestandNeu = bestandNeu
        Dim rueckmeldungen As New ArtikelRueckmeldungCol()
        rueckmeldungen.Add(artRm)
        Dim manager As New LagerAktualisierenManager(man, "HL", #12/19/2026#)
        manager.SetAbbuchungsArt(1)
        manager.Execute(rueckmeldungen)
        Return manager
    End Function

End Class
