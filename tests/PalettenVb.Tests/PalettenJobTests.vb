Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Xunit

''' <summary>The pallet jobs VPAL-01 … VPAL-05 of 019 on the company of data/vpal-1.sql (pallet 1001: PA-100 40 pieces on bin 1001).</summary>
Public Class PalettenJobTests
    Implements IDisposable

    ' each test's own copy of the company database, removed afterwards
    Private ReadOnly _file As String = NewFile()

    Private Function OpenDb() As Renlarex.OfficeLine.Engine.Mandant
        Return Open(_file)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(_file)
    End Sub

    Private Shared Function Menge(man As Renlarex.OfficeLine.Engine.Mandant, ve As Long) As Decimal
        Return CDec(Scalar(man, "SELECT MengeBasis FROM abaPalettenPos WHERE Mandant = 1 AND Versandeinheit = " & ve & " AND Belegjahr = 2026 AND StID = 1"))
    End Function

    ' VPAL-01: a sales document takes 10 of the 40 pieces of pallet 1001 (30 left); the split goes through a picking document and is tracked as an issue.
    <Fact>
    Public Sub DocumentTakesPalletPosition()
        Using man = OpenDb()
            Dim beleg As New Beleg(man, Erfassungsart.Verkauf)
            Assert.True(beleg.Load(1001))
            Dim palMan = belnetor.OfficeLine.Wawi.RENROZO.Paletten.BasicFunctions.GetPalettenManager(man, beleg)
            Dim pos = palMan.AddPalette("1001", 2026S, 1, New LagerPosition With {.PlatzHandle = 1001, .Menge = 10, .MengeBasis = 10}, Nothing, Nothing, beleg.Positionen(0))
            Assert.Equal(10D, pos.MengeBasis)
            Assert.True(palMan.ExecuteBeforeOL(), palMan.Errors.GetDescriptionSummary())
            Assert.True(palMan.ExecuteAfterOL(), palMan.Errors.GetDescriptionSummary())
            Assert.Equal(10D, CDec(Scalar(man, "SELECT MengeBasis FROM abaKomBelegePositionen WHERE Mandant = 1 AND Artikelnummer = 'PA-100'")))
            Assert.Equal(1001L, CLng(Scalar(man, "SELECT Versandeinheit FROM abaKomBelegePositionenPal WHERE Mandant = 1")))
            Assert.Equal(30D, Menge(man, 1001))
            ' tracked as a sales document (5) issuing (Abgang = 2) for document 1001
            Assert.Equal(2L, CLng(Scalar(man, "SELECT LagerWirkung FROM abaTrackingEvent WHERE EventTyp = 5 AND EventHauptId = 1001 AND EventTypDetaliert = 'VPA'")))
        End Using
    End Sub

    ' VPAL-01 from the README's start: the host runner's chain with null for the collis takes the 10 pieces as well.
    <Fact>
    Public Sub DocumentTakesPalletPosition_HostRunnerWithoutCollis()
        Const N = "belnetor.OfficeLine.Wawi.RENROZO.Paletten"
        Assert.Equal(0, RunHost(_file, "invoke", "Renlarex.OfficeLine.Wawi.BelegEngine.Beleg.new", "Verkauf", "--then", "$1.Load", "1001", "--then",
                                N & ".BasicFunctions.GetPalettenManager", "$1", "--then", "$1.Positionen", "--then", "$4.get_Item", "0", "--then", "$3.AddPalette",
                                "1001", "2026", "1", "{PlatzHandle=1001;MengeBasis=10;Menge=10}", "null", "null", "$5", "--then", "$3.ExecuteBeforeOL", "--then", "$3.ExecuteAfterOL"))
        Using man = OpenDb()
            Assert.Equal(30D, Menge(man, 1001))
        End Using
    End Sub

    ' VPAL-01: a stock booking of the article search moves the pallet to its target place.
    <Fact>
    Public Sub StockBookingMovesPallet()
        Using man = OpenDb()
            Dim buchung As New belnetorLagerplatzBuchung(man, Date.Today, 2026S)
            buchung.Lagerbewegungsart = New Lagerbewegungsart(man, Date.Today) With {.Bewegungsart = "PAU"}
            Dim palMan = belnetor.OfficeLine.Wawi.RENROZO.Paletten.BasicFunctions.GetPalettenManager(man, buchung)
            Dim pos = palMan.AddPalette("1001", 2026S, 1, New LagerPosition With {.PlatzHandle = 1001, .Menge = 40, .MengeBasis = 40}, Nothing, Nothing, buchung, 1002)
            Assert.NotNull(pos)
            Assert.True(palMan.ExecuteBeforeOL(), palMan.Errors.GetDescriptionSummary())
            Assert.True(palMan.ExecuteAfterOL(), palMan.Errors.GetDescriptionSummary())
            Assert.Equal(1002L, CLng(Scalar(man, "SELECT LagerplatzID FROM abaPaletten WHERE Versandeinheit = 1001")))
            Assert.Equal(1002L, CLng(Scalar(man, "SELECT ZielLagerPlatzId FROM abaTrackingEvent WHERE EventTyp = 1 AND EventTypDetaliert = 'PAU'")))
        End Using
    End Sub

    ' VPAL-01: a production finish feedback (type 6, FM) books a new pallet in at the feedback's place.
    <Fact>
    Public Sub FinishFeedbackBooksNewPallet()
        Using man = OpenDb()
            Dim rm As New Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung With {.RueckmeldungTyp = 6, .Artikelnummer = "PA-100"}
            Dim palMan = belnetor.OfficeLine.Wawi.RENROZO.Paletten.BasicFunctions.GetPalettenManager(man, rm)
            Dim pal = CType(palMan.GetNewPalette("1003", 2026S), Palette)
            Dim lagerPos As New LagerPosition With {.PlatzHandle = 1001, .Menge = 12, .MengeBasis = 12}
            Dim pos = palMan.AddPosition2Palette(pal, "PA-100", 0, lagerPos)
            Assert.NotNull(palMan.AddPalette(pos, lagerPos, Nothing, Nothing, rm))
            Assert.True(palMan.ExecuteBeforeOL(), palMan.Errors.GetDescriptionSummary())
            Assert.True(palMan.ExecuteAfterOL(), palMan.Errors.GetDescriptionSummary())
            Assert.Equal(12D, Menge(man, 1003))
            Assert.Equal(1001L, CLng(Scalar(man, "SELECT LagerplatzID FROM abaPaletten WHERE Versandeinheit = 1003")))
            Assert.Equal(-1L, CLng(Scalar(man, "SELECT IstInBestand FROM abaPaletten WHERE Versandeinheit = 1003")))
        End Using
    End Sub

    ' Batch article PA-200 (batches with stock, Chargenpflicht 3): 40 pieces of batch CH-1 on bin 1001 of store PA.
    Private Shared Sub SeedBatchStock(man As Renlarex.OfficeLine.Engine.Mandant)
        Execute(man, "INSERT INTO ELBELORLagerorte (Lagerkennung, Mandant, Bezeichnung) VALUES ('PA', 1, 'Paletten')")
        Execute(man, "INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, Lagermengeneinheit, Verkaufsmengeneinheit, Lagerfuehrung, DezimalstellenBasis, Chargenpflicht) VALUES ('PA-200', 1, 'Schnittkäse', 'PA-200', 'Stk', 'Stk', 'Stk', -1, 0, 3)")
        Execute(man, "INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID) VALUES ('PA-200', 1, 0)")
        Execute(man, "INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Bestand) VALUES (1, 1002, 1001, 'PA-200', 0, 40)")
        Execute(man, "INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge) VALUES (1, 'PA-200', 0, 'CH-1')")
        Execute(man, "INSERT INTO ELBELORLagerplatzbestaendeChargen (Mandant, BestandsID, Charge, Menge) VALUES (1, 1002, 'CH-1', 40)")
    End Sub

    ' VPAL-01: a finished-goods feedback (type 6) of 10 pieces of a batch article takes its 10 pieces of batch CH-1 from the
    ' stock of 40 on bin 1001.
    <Fact>
    Public Sub FinishFeedbackTakesBatchFromStock()
        Using man = OpenDb()
            SeedBatchStock(man)
            Dim rm As New Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung With {.RueckmeldungTyp = 6, .Artikelnummer = "PA-200", .Menge = 10}
            PalettenDataProvider.FillRueckmeldung(man, rm)
            Dim platz = Assert.Single(rm.Lagerplaetze)
            Assert.Equal(1001, platz.PlatzHandle)
            Dim charge = Assert.Single(platz.ChargenCollection)
            Assert.Equal("CH-1", charge.Charge)
            Assert.Equal(10D, charge.Menge)
        End Using
    End Sub

    ' VPAL-01: a finished-goods feedback of 50 pieces with 40 of batch CH-1 in stock keeps its 50 pieces: the batch's 40 and
    ' the 10 left open, not the 50 again on top of the batch.
    <Fact>
    Public Sub FinishFeedbackBeyondStockKeepsReportedQuantity()
        Using man = OpenDb()
            SeedBatchStock(man)
            Dim rm As New Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung With {.RueckmeldungTyp = 6, .Artikelnummer = "PA-200", .Menge = 50}
            PalettenDataProvider.FillRueckmeldung(man, rm)
            Dim platz = Assert.Single(rm.Lagerplaetze)
            Assert.Equal(40D, Assert.Single(platz.ChargenCollection).Menge)
            Assert.Equal(50D, platz.Menge)
            Assert.Equal(50D, platz.MengeBasis)
        End Using
    End Sub

    ' VPAL-02: an imported pallet is created in stock with its position, released, and tracked as an import.
    <Fact>
    Public Sub ImportCreatesPalletInStock()
        Using man = OpenDb()
            Dim imp As New PalettenManagerImport(man, Nothing, True)
            Dim pal = imp.GetNewPalette("1002", 2026S, 0)
            pal.LagerplatzID = 1001
            pal.IstInBestand = True
            Dim pos = imp.AddPosition2Palette(pal, "PA-100", 0)
            pos.SetMenge(New LagerPosition With {.Menge = 24, .MengeBasis = 24}, Nothing)
            imp.ImportPalette(pal)
            imp.ImportPalettePos(pos)
            Assert.True(imp.Execute(), imp.Errors.GetDescriptionSummary())
            Assert.Equal(24D, Menge(man, 1002))
            ' released: IstFreigegeben -1 (true) and status 3 (abaGetFreigabeStatusPalette)
            Assert.Equal(-1L, CLng(Scalar(man, "SELECT IstFreigegeben FROM abaPaletten WHERE Versandeinheit = 1002")))
            Assert.Equal(3L, CLng(Scalar(man, "SELECT FreigabeStatus FROM abaPaletten WHERE Versandeinheit = 1002")))
            Assert.Equal(1001L, CLng(Scalar(man, "SELECT ZielLagerPlatzId FROM abaTrackingEvent WHERE EventTyp = 18 AND LagerWirkung = 9")))
        End Using
    End Sub

    ' VPAL-02: a pallet already in stock is not imported again.
    <Fact>
    Public Sub ImportOfPalletInStockIsRefused()
        Using man = OpenDb()
            Dim imp As New PalettenManagerImport(man, Nothing, True)
            Dim pal = imp.GetPalette("1001", 2026S)
            imp.ImportPalette(pal)
            Assert.True(imp.Errors.NumberOfErrors > 0)
            Assert.Equal(40D, Menge(man, 1001))
        End Using
    End Sub

    ' VPAL-03: the count list takes the counted 30 pieces over and archives its pallet rows.
    <Fact>
    Public Sub InventoryTakesCountOver()
        Using man = OpenDb()
            Dim inv As New PalettenManagerInventur(man, 1001, TrackingEventType.Inventur, "Z-PA-1001", 1001, "", True)
            Assert.True(inv.Execute(), inv.Errors.GetDescriptionSummary())
            Assert.Equal(30D, Menge(man, 1001))
            Assert.Equal(1001L, CLng(Scalar(man, "SELECT LetzteInventurBelegID FROM abaPaletten WHERE Versandeinheit = 1001")))
            Assert.Equal(30D, CDec(Scalar(man, "SELECT MengeBasis FROM abaIVPalettenPosHistorie WHERE ZaehllisteID = 1001")))
            Assert.Null(Scalar(man, "SELECT 1 FROM abaIVPaletten WHERE ZaehllisteID = 1001"))
        End Using
    End Sub

    ' VPAL-03: with the inventory method "table based with pallet details" (3) the count list is taken over as well.
    <Fact>
    Public Sub InventoryWithPalletDetailsTakesCountOver()
        Using man = OpenDb()
            Execute(man, "UPDATE KHKIVBelege SET USER_MDEInventurmethode = 3 WHERE ZaehllisteID = 1001")
            Dim inv As New PalettenManagerInventur(man, 1001, TrackingEventType.Inventur, "Z-PA-1001", 1001, "", True)
            Assert.True(inv.Execute(), inv.Errors.GetDescriptionSummary())
            Assert.Equal(30D, Menge(man, 1001))
        End Using
    End Sub

    ' VPAL-04: a whole pallet moved with a transfer movement type books its stock to the new place.
    <Fact>
    Public Sub StockMoveBooksPalletStock()
        Using man = OpenDb()
            Dim lager As New PalettenManagerLager(man, Nothing, TrackingEventType.Lagerbuchung, "", 0, "", True)
            lager.AddPalette(lager.GetPalette("1001", 2026S), "PAU", 1002)
            Assert.True(lager.Execute(), lager.Errors.GetDescriptionSummary())
            Assert.Equal(1002L, CLng(Scalar(man, "SELECT LagerplatzID FROM abaPaletten WHERE Versandeinheit = 1001")))
            Assert.Equal(40D, CDec(Scalar(man, "SELECT MengeBasis FROM ELBELORLagerplatzbuchungen WHERE Bewegungsart = 'PAU' AND HerkunftsLPKennung = 1001 AND ZielLPKennung = 1002")))
            Assert.Equal(40D, CDec(Scalar(man, "SELECT Bestand FROM ELBELORLagerplatzbestaende WHERE PlatzID = 1002 AND Artikelnummer = 'PA-100'")))
        End Using
    End Sub

    ' VPAL-04: an event queued for pallet 1001 carries the company, the user and the queue's causer (transfer PAU, id 7,
    ' machine M1) from the moment it is queued.
    <Fact>
    Public Sub QueuedEventCarriesCompanyUserAndCauser()
        Using man = OpenDb()
            Dim lager As New PalettenManagerLager(man, Nothing, TrackingEventType.Lagerbuchung, "", 0, "", True)
            Dim pal = lager.GetPalette("1001", 2026S)
            Dim queue As New TrackingQueue With {.VerursacherTyp = TrackingEventType.Lagerbuchung, .VerursacherTypDetaliert = "PAU", .VerursacherId = 7, .MachineId = "M1"}
            Dim evt As New TrackingEvent(False) With {.Palette = pal}
            queue.enqueue(man, evt)
            Assert.Equal(1S, evt.MandantId)
            Assert.Equal("sa", evt.Benutzer)
            Assert.Equal(pal.Versandeinheit, evt.Versandeinheit)
            Assert.Equal(TrackingEventType.Lagerbuchung, evt.VerursacherTyp)
            Assert.Equal("PAU", evt.VerursacherTypDetaliert)
            Assert.Equal(7L, evt.VerursacherHauptId)
            Assert.Equal("M1", evt.VerursacherMaschineId)
        End Using
    End Sub

    ' VPAL-04: saving pallet 1001 of company 1 leaves the batch, serial number and package rows of company 2 under the
    ' same shipping unit, year and position as they are.
    <Fact>
    Public Sub StockMoveKeepsOtherCompanysPalletRows()
        Using man = OpenDb()
            Execute(man, "INSERT INTO abaPalettenPosChargen (Mandant, Versandeinheit, Belegjahr, StID, Charge, Menge) VALUES (2, 1001, 2026, 1, 'M2-CH', 5)")
            Execute(man, "INSERT INTO abaPalettenPosSerienNr (Mandant, Versandeinheit, Belegjahr, Seriennummer, StID, Menge) VALUES (2, 1001, 2026, 'M2-SN', 1, 1)")
            Execute(man, "INSERT INTO abaPalettenPosCollis (Mandant, Versandeinheit, Belegjahr, StID, ColliID, Menge) VALUES (2, 1001, 2026, 1, 1, 5)")
            Dim lager As New PalettenManagerLager(man, Nothing, TrackingEventType.Lagerbuchung, "", 0, "", True)
            lager.AddPalette(lager.GetPalette("1001", 2026S), "PAU", 1002)
            Assert.True(lager.Execute(), lager.Errors.GetDescriptionSummary())
            Assert.Equal(5D, CDec(Scalar(man, "SELECT Menge FROM abaPalettenPosChargen WHERE Mandant = 2 AND Charge = 'M2-CH'")))
            Assert.NotNull(Scalar(man, "SELECT 1 FROM abaPalettenPosSerienNr WHERE Mandant = 2 AND Seriennummer = 'M2-SN'"))
            Assert.NotNull(Scalar(man, "SELECT 1 FROM abaPalettenPosCollis WHERE Mandant = 2 AND ColliID = 1"))
        End Using
    End Sub

    ' VPAL-04: a manual correction sets the counted quantity and place, tracked as withdrawal and entry.
    <Fact>
    Public Sub ManualCorrectionSetsQuantity()
        Using man = OpenDb()
            Dim manuell As New PalettenManagerManuell(man, Nothing, TrackingEventType.Korrektur, "", 0, "", True)
            Dim pal = manuell.GetPalette("1001", 2026S)
            pal.LagerplatzID = 1002
            CType(pal.Positionen(0), PalettePosition).SetMenge(New LagerPosition With {.Menge = 35, .MengeBasis = 35}, Nothing)
            manuell.AddPalette(pal)
            Assert.True(manuell.Execute(), manuell.Errors.GetDescriptionSummary())
            Assert.Equal(35D, Menge(man, 1001))
            Assert.Equal(1002L, CLng(Scalar(man, "SELECT LagerplatzID FROM abaPaletten WHERE Versandeinheit = 1001")))
            Assert.Equal(2L, CLng(Scalar(man, "SELECT COUNT(*) FROM abaTrackingEvent WHERE EventTyp = 14")))
        End Using
    End Sub

    ' VPAL-05: a mixed pallet picked from bin 1001 to 1002 gets its picking document, stock booking and pallet.
    <Fact>
    Public Sub MixedPalletIsPicked()
        Using man = OpenDb()
            Dim palMan As New PalettenManager(man, New Paletten.BehaviorConfiguration(), True)
            Dim kom = palMan.KommBelegManager
            kom.SetDestinationPalette(CType(Nothing, Palette))
            Assert.True(kom.InitMischpalette(Date.Today, "", "", "", 0))
            kom.AddPosition("PA-100", 0, 10D, "Stk", Renlarex.OfficeLine.Engine.ArtikelMengenart.ArtikelMengenartBasis, 10D, New ChargenCollection(), New SeriennummernEintragCollection(), 1001, 1002)
            Dim ve = kom.CurrentKomBeleg.ResultPalette.Versandeinheit
            Assert.True(palMan.ExecuteBeforeOL(), palMan.Errors.GetDescriptionSummary())
            Assert.True(palMan.ExecuteAfterOL(), palMan.Errors.GetDescriptionSummary())
            Assert.Equal(10D, Menge(man, CLng(ve)))
            Assert.Equal("IU", CStr(Scalar(man, "SELECT Belegkennzeichen FROM abaKomBelege")))
            Assert.Equal(10D, CDec(Scalar(man, "SELECT Bestand FROM ELBELORLagerplatzbestaende WHERE PlatzID = 1002 AND Artikelnummer = 'PA-100'")))
            Assert.Equal(30D, CDec(Scalar(man, "SELECT Bestand FROM ELBELORLagerplatzbestaende WHERE PlatzID = 1001 AND Artikelnummer = 'PA-100'")))
        End Using
    End Sub

    ' VPAL-05: the mixed pallet keeps the production date it is given, and the picking booking carries the cost price
    ' of the picked quantity (average purchase price 2.50 × 10).
    <Fact>
    Public Sub MixedPalletKeepsDateAndCostPrice()
        Using man = OpenDb()
            Execute(man, "UPDATE ELBELORArtikelVarianten SET MittlererEK = 2.5 WHERE Artikelnummer = 'PA-100'")
            Dim palMan As New PalettenManager(man, New Paletten.BehaviorConfiguration(), True)
            Dim kom = palMan.KommBelegManager
            kom.SetDestinationPalette(CType(Nothing, Palette))
            Assert.True(kom.InitMischpalette(#2026-12-01#, "", "", "", 0))
            kom.AddPosition("PA-100", 0, 10D, "Stk", Renlarex.OfficeLine.Engine.ArtikelMengenart.ArtikelMengenartBasis, 10D, New ChargenCollection(), New SeriennummernEintragCollection(), 1001, 1002)
            Assert.Equal(#2026-12-01#, kom.CurrentKomBeleg.ResultPalette.Herstellungsdatum)
            Assert.True(palMan.ExecuteBeforeOL(), palMan.Errors.GetDescriptionSummary())
            Assert.Equal(25D, CDec(Scalar(man, "SELECT Einstandspreis FROM ELBELORLagerplatzbuchungen WHERE Bewegungsart = 'IU'")))
        End Using
    End Sub

    ' VPAL-05: without the transfer movement type IU the picking document books nothing and reports it.
    <Fact>
    Public Sub PickingWithoutMovementTypeIsRefused()
        Using man = OpenDb()
            Execute(man, "DELETE FROM ELBELORLagerbewegungsarten WHERE Bewegungsart = 'IU'")
            Dim palMan As New PalettenManager(man, New Paletten.BehaviorConfiguration(), True)
            Dim kom = palMan.KommBelegManager
            kom.SetDestinationPalette(CType(Nothing, Palette))
            kom.InitMischpalette(Date.Today, "", "", "", 0)
            kom.AddPosition("PA-100", 0, 10D, "Stk", Renlarex.OfficeLine.Engine.ArtikelMengenart.ArtikelMengenartBasis, 10D, New ChargenCollection(), New SeriennummernEintragCollection(), 1001, 1002)
            Assert.False(palMan.ExecuteBeforeOL())
            Assert.Contains("Lagerbewegungsart 'IU' ist ungültig!", palMan.Errors.GetDescriptionSummary())
            Assert.Null(Scalar(man, "SELECT 1 FROM ELBELORLagerplatzbuchungen"))
        End Using
    End Sub

    ' VPAL-04: a deep copy of a pallet line that holds one sub-line of 40 pieces gives the copy that sub-line, under the
    ' copied line.
    <Fact>
    Public Sub PositionCopyKeepsSubPosition()
        Using man = OpenDb()
            Dim source As New PalettePosition(man, Nothing)
            Dim subSource = source.AddSubPosition()
            subSource.SetMenge(40D, 0S)
            source.SubPositionen.Add(subSource)
            Dim target As New PalettePosition(man, Nothing)
            source.CopyTo(target)
            Dim subTarget = CType(target.SubPositionen.Single(), PalettePosition)
            Assert.Equal(40D, subTarget.MengeBasis)
            Assert.Same(target, subTarget.ParentPosition)
        End Using
    End Sub

End Class
