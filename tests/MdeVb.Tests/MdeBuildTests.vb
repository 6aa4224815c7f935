Imports belnetor.OfficeLine.Wawi.MDE
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Xunit

''' <summary>015's MDE jobs on vmde-seed.sql: a captured document of device VMDE is released by the engine its
''' document type names (MdeBuildEngineFactory), as the release tasks and screens call it.</summary>
Public Class MdeBuildTests

    Private Shared Function Load(man As Mandant, mdeBelId As Long) As MdeBeleg
        Dim mdeBeleg As New MdeBeleg()
        Assert.True(mdeBeleg.Initialize(man, 2026S))
        Assert.True(mdeBeleg.Load("VMDE", 0, mdeBelId, MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, 0), mdeBeleg.Errors.GetDescriptionSummary())
        Return mdeBeleg
    End Function

    Private Shared Function Release(man As Mandant, mdeBelId As Long) As IMdeBuildEngine
        Dim engine = MdeBuildEngineFactory.CreateBuildEngine(man, 2026S, Load(man, mdeBelId), New ApplicationStateInfo(), False)
        engine.Prepare()
        engine.Execute()
        Return engine
    End Function

    Private Shared Function Count(man As Mandant, sql As String) As Long
        Return CLng(Scalar(man, sql))
    End Function

    ''' <summary>VMDE-02</summary>
    <Fact>
    Public Sub MdeBeleg_SaveRewritesTheDocumentAndDeleteRemovesItWithItsPositions()
        Dim man = Open()
        Dim mdeBeleg = Load(man, 2612190016L)
        Assert.True(mdeBeleg.LockSemaphore(New ApplicationStateInfo()))
        mdeBeleg.Memo = "Umlagerung Regal 1"
        Assert.True(mdeBeleg.Save(MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, True), mdeBeleg.Errors.GetDescriptionSummary())
        Assert.Equal("Umlagerung Regal 1", Scalar(man, "SELECT Memo FROM abaMdeBelege WHERE MdeBelID = 2612190016"))
        Assert.Equal(1L, Count(man, "SELECT COUNT(*) FROM abaMdeBelegePositionen WHERE MdeBelID = 2612190016"))

        Assert.True(mdeBeleg.Delete(True, MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD), mdeBeleg.Errors.GetDescriptionSummary())
        Assert.Equal(0L, Count(man, "SELECT COUNT(*) FROM abaMdeBelege WHERE MdeBelID = 2612190016"))
        Assert.Equal(0L, Count(man, "SELECT COUNT(*) FROM abaMdeBelegePositionen WHERE MdeBelID = 2612190016"))
    End Sub

    ''' <summary>VMDE-03: the sales document is built, its save refused by the MDE VK licence.</summary>
    <Fact>
    Public Sub MdeBuildAbf_StopsAtTheRefusedMdeVkLicenceBeforeSaving()
        Dim man = Open()
        Dim engine = Release(man, 2612190011L)
        Assert.Contains("keine Lizenz", engine.Errors.GetDescriptionSummary())
        Assert.Equal(0L, Count(man, "SELECT COUNT(*) FROM ELBELORVKBelege WHERE Belegkennzeichen = 'VVL'"))
    End Sub

    ''' <summary>VMDE-03: in automatic processing a delivery note refused by the MDE VK licence leaves its MDE document unprocessed.</summary>
    <Fact>
    Public Sub MdeBuildAbfBelege_LeavesARefusedDocumentUnprocessedInAutomaticProcessing()
        Dim man = Open()
        Dim engine = MdeBuildEngineFactory.CreateBuildEngine(man, 2026S, Load(man, 2612190003L), New ApplicationStateInfo(), True)
        engine.Prepare()
        engine.Execute()
        Assert.Contains("keine Lizenz", engine.Errors.GetDescriptionSummary())
        Assert.Equal(0L, Count(man, "SELECT IstVerarbeitet FROM abaMdeBelege WHERE MdeBelID = 2612190003"))
    End Sub

    ''' <summary>VMDE-03: the delivery note built from order 5501, which has no delivery date, takes the capture date.</summary>
    <Fact>
    Public Sub MdeBuildAbfBelege_TakesTheCaptureDateWhenTheOrderHasNoDeliveryDate()
        Dim man = Open()
        Scalar(man, "UPDATE ELBELORVKBelege SET Liefertermin = NULL WHERE BelID = 501")
        Scalar(man, "UPDATE abaMdeBelege SET ReferenzBelID = 501 WHERE MachineID = 'VMDE' AND MdeBelID = 2612190003")
        Dim engine = DirectCast(Release(man, 2612190003L), MdeBuildAbfBelege)
        Assert.Equal(New Date(2026, 12, 19), engine.Beleg.Liefertermin)
    End Sub

    ''' <summary>VMDE-03: the order 5501 the MDE document refers to becomes a delivery note.</summary>
    <Fact>
    Public Sub MdeBuildAbfBelegTransform_TurnsTheReferencedOrderIntoADeliveryNote()
        Dim man = Open()
        Dim engine = Release(man, 2612190012L)
        Assert.Equal(0, engine.Errors.NumberOfErrors)
        Assert.Equal(1L, Count(man, "SELECT COUNT(*) FROM ELBELORVKBelege WHERE Belegkennzeichen = 'VVL' AND ReferenzBelID = 501"))
        Assert.Equal(8D, CDec(Scalar(man, "SELECT p.MengeBasis FROM ELBELORVKBelegePositionen p JOIN ELBELORVKBelege b ON b.BelID = p.BelID WHERE b.Belegkennzeichen = 'VVL'")))
        Assert.Equal(-1L, Count(man, "SELECT IstVerarbeitet FROM abaMdeBelege WHERE MdeBelID = 2612190012"))
    End Sub

    ''' <summary>VMDE-04: the captured pallet 2003 becomes one piece of the load carrier EPAL (company default) on the
    ''' shipping document.</summary>
    <Fact>
    Public Sub MdeBuildVersandVk_SavesTheShippingDocumentAndMarksTheMdeDocumentProcessed()
        Dim man = Open()
        Scalar(man, "INSERT INTO ELBELORArtikel (Mandant, Artikelnummer, Bezeichnung1, Basismengeneinheit, Aktiv) VALUES (1, 'EPAL', 'Europalette', 'Stk', -1)")
        Scalar(man, "INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert, Cache) VALUES (1, 250200478, 0, '*', 'EPAL', 0)")
        Scalar(man, "INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('abaPalette', 'MDE: Palette wurde versendet ', 3, 'versendet', 255, -1, 0, 0, 0)")
        Scalar(man, "INSERT INTO abaMdeBelegePositionenReferenzPal (Mandant, SessionID, MdeBelID, MdeBelPosID, MdeBelPosPalID, ReferenzBelPosID, ReferenzBelPosStID, Versandeinheit, Belegjahr, StID, Menge, MengeBasis, MachineID) VALUES (1, 0, 2612190014, 1, 1, 0, 0, 2003, 2026, 1, 5, 5, 'VMDE')")
        Dim engine = Release(man, 2612190014L)
        Assert.Equal(0, engine.Errors.NumberOfErrors)
        Assert.Equal(1L, Count(man, "SELECT COUNT(*) FROM ELBELOREKBelege WHERE Belegkennzeichen = 'EVS' AND A0Empfaenger = 'L10001'"))
        Assert.Equal(1D, CDec(Scalar(man, "SELECT MengeBasis FROM ELBELOREKBelegePositionen WHERE Artikelnummer = 'EPAL'")))
        Assert.Equal(1L, Count(man, "SELECT BelIdELBELOR FROM abaMdeBelege WHERE MdeBelID = 2612190014"))
    End Sub

    ''' <summary>VMDE-04 with a stock tolerance (type V-VT, vmde-toleranz-seed.sql): place 11 holds 20 of the 5 shipped, so
    ''' no correction receipt is booked, whatever the other place 12 of A-100 holds.</summary>
    <Fact>
    Public Sub MdeBuildVersandVk_ChecksTheToleranceAgainstTheStockOfThePositionsPlace()
        Dim man = Open()
        Scalar(man, "INSERT INTO ELBELORArtikel (Mandant, Artikelnummer, Bezeichnung1, Basismengeneinheit, Aktiv) VALUES (1, 'EPAL', 'Europalette', 'Stk', -1)")
        Scalar(man, "INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert, Cache) VALUES (1, 250200478, 0, '*', 'EPAL', 0)")
        Scalar(man, "INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Bestand) VALUES (1, 902, 12, 'A-100', 0, 2)")
        Dim engine = Release(man, 2612190031L)
        Assert.Equal(0, engine.Errors.NumberOfErrors)
        Assert.Equal(0L, Count(man, "SELECT COUNT(*) FROM ELBELORLagerplatzbuchungen WHERE Bewegungsart = 'ZM'"))
        Assert.Equal(20D, CDec(Scalar(man, "SELECT Bestand FROM ELBELORLagerplatzbestaende WHERE PlatzID = 11 AND Artikelnummer = 'A-100'")))
    End Sub

    ''' <summary>VMDE-05: the 5 pieces are picked from the captured pallet 2001 (10), which keeps 5.</summary>
    <Fact>
    Public Sub MdeBuildKomm_BuildsThePickingDocumentOnAPalletAndQueuesItsLabel()
        Dim man = Open()
        Scalar(man, "INSERT INTO abaMdeBelegePositionenReferenzPal (Mandant, SessionID, MdeBelID, MdeBelPosID, MdeBelPosPalID, ReferenzBelPosID, ReferenzBelPosStID, Versandeinheit, Belegjahr, StID, Menge, MengeBasis, MachineID) VALUES (1, 0, 2612190015, 1, 1, 0, 0, 2001, 2026, 1, 5, 5, 'VMDE')")
        Dim engine = Release(man, 2612190015L)
        Assert.Equal(0, engine.Errors.NumberOfErrors)
        Assert.Equal("D10001", Scalar(man, "SELECT A0Empfaenger FROM abaKomBelege"))
        Assert.Equal(2026L, Count(man, "SELECT Belegjahr FROM abaKomBelege"))
        Assert.Equal(5D, CDec(Scalar(man, "SELECT MengeBasis FROM abaKomBelegePositionen WHERE Artikelnummer = 'A-100'")))
        Assert.Equal(1L, Count(man, "SELECT COUNT(*) FROM abaPalettenPos WHERE Artikelnummer = 'A-100' AND MengeBasis = 5 AND Versandeinheit <> 2001"))
        Assert.Equal(5D, CDec(Scalar(man, "SELECT MengeBasis FROM abaPalettenPos WHERE Versandeinheit = 2001")))
        Assert.Equal(1L, Count(man, "SELECT COUNT(*) FROM abaDruckPaletten"))
    End Sub

    ''' <summary>VMDE-05 with a picking run (vmde-zwkomm-seed.sql): the start marker is no article, the run's 6 A-100 and
    ''' 4 A-200 go once from pallet 1951 onto the end marker's new pallet on its place 21.</summary>
    <Fact>
    Public Sub MdeBuildKomm_PicksTheRunOntoTheNewPalletOfItsEndMarker()
        Dim man = Open()
        Dim engine = Release(man, 2612190051L)
        Assert.Equal(0, engine.Errors.NumberOfErrors)
        Assert.Equal(1L, Count(man, "SELECT COUNT(*) FROM abaKomBelege"))
        Assert.Equal(12D, CDec(Scalar(man, "SELECT MengeBasis FROM abaPalettenPos WHERE Versandeinheit = 1951 AND StID = 1")))
        Assert.Equal(8D, CDec(Scalar(man, "SELECT MengeBasis FROM abaPalettenPos WHERE Versandeinheit = 1951 AND StID = 2")))
        Assert.Equal("A-100:6,A-200:4", Scalar(man, "SELECT GROUP_CONCAT(pp.Artikelnummer || ':' || pp.MengeBasis) FROM (SELECT pp.* FROM abaPalettenPos pp JOIN abaPaletten p ON p.Versandeinheit = pp.Versandeinheit AND p.Belegjahr = pp.Belegjahr WHERE p.LagerplatzID = 21 AND p.IstInBestand = -1 ORDER BY pp.Artikelnummer) pp"))
        Assert.Equal(-1L, Count(man, "SELECT IstVerarbeitet FROM abaMdeBelege WHERE MdeBelID = 2612190051"))
    End Sub

    ''' <summary>VMDE-05 with two picking runs: each run's article goes to its own end marker's pallet, one picking document
    ''' each.</summary>
    <Fact>
    Public Sub MdeBuildKomm_PutsEachRunOnThePalletOfItsOwnEndMarker()
        Dim man = Open()
        Dim engine = Release(man, 2612190053L)
        Assert.Equal(0, engine.Errors.NumberOfErrors)
        Assert.Equal(2L, Count(man, "SELECT COUNT(*) FROM abaKomBelege"))
        Assert.Equal("A-100:6|A-200:4", Scalar(man, "SELECT GROUP_CONCAT(x, '|') FROM (SELECT GROUP_CONCAT(pp.Artikelnummer || ':' || pp.MengeBasis) AS x FROM abaPalettenPos pp JOIN abaPaletten p ON p.Versandeinheit = pp.Versandeinheit AND p.Belegjahr = pp.Belegjahr WHERE p.LagerplatzID = 21 AND p.IstInBestand = -1 GROUP BY p.Versandeinheit ORDER BY x)"))
        Assert.Equal(14D, CDec(Scalar(man, "SELECT Bestand FROM ELBELORLagerplatzbestaende WHERE PlatzID = 11 AND Artikelnummer = 'A-100'")))
    End Sub

    ''' <summary>VMDE-06: the whole stock of the counted place (20) is booked out (movement EV) and the counted quantity
    ''' booked in (ZV), so the place holds the count.</summary>
    <Fact>
    Public Sub BestandKorrektur_SetsTheStockOfThePlaceToTheCountedQuantity()
        Dim man = Open()
        Dim engine = Release(man, 2612190017L)
        Assert.Equal(0, engine.Errors.NumberOfErrors)
        Assert.Equal(20D, CDec(Scalar(man, "SELECT MengeBasis FROM ELBELORLagerplatzbuchungen WHERE Bewegungsart = 'EV' AND Artikelnummer = 'A-100' AND HerkunftsLPKennung = 11")))
        Assert.Equal(5D, CDec(Scalar(man, "SELECT MengeBasis FROM ELBELORLagerplatzbuchungen WHERE Bewegungsart = 'ZV' AND ZielLPKennung = 11")))
        Assert.Equal(5D, CDec(Scalar(man, "SELECT Bestand FROM ELBELORLagerplatzbestaende WHERE PlatzID = 11 AND Artikelnummer = 'A-100'")))
        Assert.Equal(-1L, Count(man, "SELECT IstVerarbeitet FROM abaMdeBelege WHERE MdeBelID = 2612190017"))
    End Sub

    ''' <summary>VMDE-06: the counted 5 in two references (3 + 2) are booked in once each, so the place holds 5.</summary>
    <Fact>
    Public Sub BestandKorrektur_BooksEachReferenceWithItsOwnQuantity()
        Dim man = Open()
        Scalar(man, "UPDATE abaMdeBelegePositionenReferenz SET Menge = 3, MengeBasis = 3 WHERE MachineID = 'VMDE' AND MdeBelID = 2612190017")
        Scalar(man, "INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet) VALUES (1, 0, 2612190017, 1, 1, 0, 'VMDE', 2, 2, 0, 0, 0)")
        Dim engine = Release(man, 2612190017L)
        Assert.Equal(0, engine.Errors.NumberOfErrors)
        Assert.Equal(5D, CDec(Scalar(man, "SELECT SUM(MengeBasis) FROM ELBELORLagerplatzbuchungen WHERE Bewegungsart = 'ZV' AND ZielLPKennung = 11")))
        Assert.Equal(5D, CDec(Scalar(man, "SELECT Bestand FROM ELBELORLagerplatzbestaende WHERE PlatzID = 11 AND Artikelnummer = 'A-100'")))
    End Sub

    ''' <summary>VMDE-06: the bin-to-bin bookings stop at the refused MDE Lager licence, nothing is booked.</summary>
    <Fact>
    Public Sub MdeBuildLager_StopsAtTheRefusedMdeLagerLicence()
        Dim man = Open()
        Dim engine = Release(man, 2612190016L)
        Assert.Contains("Lager (29) ist keine Lizenz", engine.Errors.GetDescriptionSummary())
        Assert.Equal(0L, Count(man, "SELECT COUNT(*) FROM ELBELORLagerplatzbuchungen"))
    End Sub

    ''' <summary>VMDE-07: the count of count list 3 stops at the refused MDE Inventur licence, no count is written.</summary>
    <Fact>
    Public Sub MdeBuildInventur_StopsAtTheRefusedMdeInventurLicence()
        Dim man = Open()
        Dim engine = Release(man, 2612190018L)
        Assert.Contains("Inventur (31) ist keine Lizenz", engine.Errors.GetDescriptionSummary())
        Assert.Equal(0L, Count(man, "SELECT COUNT(*) FROM KHKIVBelegePositionen WHERE ZaehllisteID <> 9"))
    End Sub

    ''' <summary>VMDE-08: the completion report of 5 P-100 for FA 1001 is booked onto place 2 through P-100's own split line.</summary>
    <Fact>
    Public Sub MdeBuildPps_BooksTheCompletionReportOfTheOrderIntoStock()
        Dim man = Open()
        Dim engine = Release(man, 2612190019L)
        Assert.Equal(0, engine.Errors.NumberOfErrors)
        Assert.Equal(5D, CDec(Scalar(man, "SELECT Menge FROM ELBELORPpsRueckmeldungen WHERE BelID = 1001 AND Typ = 6 AND Artikelnummer = 'P-100'")))
        Assert.Equal(5D, CDec(Scalar(man, "SELECT Bestand FROM ELBELORLagerplatzbestaende WHERE Artikelnummer = 'P-100' AND PlatzID = 2")))
    End Sub

    ''' <summary>VMDE-08: a split of the article into other articles only is refused ("Split Positionen falsch"), nothing is booked.</summary>
    <Fact>
    Public Sub MdeBuildPps_RefusesASplitWithoutALineOfTheReportedArticle()
        Dim man = Open()
        Scalar(man, "DELETE FROM ELBELORPpsArtikelSplit WHERE ArtikelnummerQuelle = 'P-100' AND ArtikelnummerSplit = 'P-100'")
        Dim engine = Release(man, 2612190019L)
        Dim posRef = CType(engine, MdeBuildPps).MdeBelegHelper.VorbereiteterMdeBeleg.MdePositionen(0).MdePosReferenzen(0)
        Assert.Equal("Split Positionen falsch", posRef.Fehler())
        Assert.Equal(0L, Count(man, "SELECT COUNT(*) FROM ELBELORPpsRueckmeldungen"))
    End Sub

    ''' <summary>VMDE-08: 4 of the 10 M-200 on pallet 1901 counted, the other 6 become material usage of FA 1001.</summary>
    <Fact>
    Public Sub MdeBuildPpsKorrektur_ReportsTheMissingPalletQuantityAsMaterialUsage()
        Dim man = Open()
        Dim engine = Release(man, 2612190020L)
        Assert.Equal(0, engine.Errors.NumberOfErrors)
        Assert.Equal(6D, CDec(Scalar(man, "SELECT Menge FROM ELBELORPpsRueckmeldungen WHERE BelID = 1001 AND BelPosID = 2001 AND Typ = 2")))
        Assert.Equal(4D, CDec(Scalar(man, "SELECT MengeBasis FROM abaPalettenPos WHERE Versandeinheit = 1901")))
        Assert.Equal(94D, CDec(Scalar(man, "SELECT Bestand FROM ELBELORLagerplatzbestaende WHERE Artikelnummer = 'M-200' AND PlatzID = 1")))
    End Sub

    ''' <summary>VMDE-08: the ended FA 1001 is reopened for a correction of pallet 1901 that finds 14 instead of 10; no
    ''' feedback covers the 4 more, nothing is booked and the order is ended again.</summary>
    <Fact>
    Public Sub MdeBuildPpsKorrektur_EndsTheReopenedOrderAgainWhenTheCorrectionFails()
        Dim man = Open()
        Scalar(man, "UPDATE ELBELORPpsFaBelege SET IstBeendet = -1 WHERE BelID = 1001")
        Scalar(man, "UPDATE abaMdeBelegePositionenReferenzPal SET Menge = 14, MengeBasis = 14 WHERE MachineID = 'VMDE' AND MdeBelID = 2612190020")
        Dim engine = Release(man, 2612190020L)
        Assert.Contains("Nicht genug Rueckmeldungen gefunden", engine.Errors.GetDescriptionSummary())
        Assert.Equal(0L, Count(man, "SELECT COUNT(*) FROM ELBELORPpsRueckmeldungen"))
        Assert.Equal(-1L, Count(man, "SELECT IstBeendet FROM ELBELORPpsFaBelege WHERE BelID = 1001"))
    End Sub

    ''' <summary>VMDE-08: place 1 becomes the withdrawal place of material position 2001 of FA 1001.</summary>
    <Fact>
    Public Sub MdeBuildPpsLagerplatzFestlegen_SetsTheWithdrawalPlaceOfTheMaterialPosition()
        Dim man = Open()
        Dim engine = Release(man, 2612190021L)
        Assert.Equal(0, engine.Errors.NumberOfErrors)
        Assert.Equal(1L, Count(man, "SELECT PlatzID FROM abaPpsFaBelegePositionenLager WHERE BelID = 1001 AND BelPosID = 2001 AND PlatzIndex = 1"))
        Assert.Equal(-1L, Count(man, "SELECT IstVerarbeitet FROM abaMdeBelege WHERE MdeBelID = 2612190021"))
    End Sub

    ''' <summary>VMDE-08: without the PPS option of the ERP licence (PPSIntegration.PPSAvailable) no material usage is built.</summary>
    <Fact>
    Public Sub MbeBuildMaterialverbrauch_BuildsNoUsageWithoutThePpsLicence()
        Dim man = Open()
        Dim engine = Release(man, 2612190022L)
        Assert.NotEqual(0, engine.Errors.NumberOfErrors)
        Assert.Equal(0L, Count(man, "SELECT COUNT(*) FROM ELBELORPpsRueckmeldungen"))
        Assert.Equal(100D, CDec(Scalar(man, "SELECT Bestand FROM ELBELORLagerplatzbestaende WHERE Artikelnummer = 'M-200' AND PlatzID = 1")))
    End Sub

    ''' <summary>VMDE-09</summary>
    <Fact>
    Public Sub MdeZeitErfassung_OpensTheTimeOfTheOperationOfTheProductionOrder()
        Dim man = Open()
        Dim engine = Release(man, 2612190023L)
        Assert.Equal(0, engine.Errors.NumberOfErrors)
        Assert.Equal(2002L, Count(man, "SELECT ReferenzBelPosID FROM abaMdeRueckMeldungen WHERE ReferenzBelID = 1001 AND IstEnde = 0"))
    End Sub

    ''' <summary>VMDE-09: with no recipient text the document's production order and its first operation are used.</summary>
    <Fact>
    Public Sub MdeZeitErfassung_UsesTheOrderOfTheDocumentWhenTheRecipientIsEmpty()
        Dim man = Open()
        Scalar(man, "UPDATE abaMdeBelege SET Empfaenger = '' WHERE MachineID = 'VMDE' AND MdeBelID = 2612190023")
        Dim engine = Release(man, 2612190023L)
        Assert.Equal(0, engine.Errors.NumberOfErrors)
        Assert.Equal(2002L, Count(man, "SELECT ReferenzBelPosID FROM abaMdeRueckMeldungen WHERE ReferenzBelID = 1001 AND IstEnde = 0"))
    End Sub

    ''' <summary>Two batch lines of one batch on a reference line give one batch entry of their summed quantity for the stock booking.</summary>
    <Fact>
    Public Sub MdePositionReferenz_ToLagerPosSumsTwoLinesOfTheSameBatch()
        Dim man = Open()
        Dim posRef = Load(man, 2612190011L).MdePositionen(0).MdePosReferenzen(0)
        posRef.AddMdePositionCharge("CH-1").Menge = 2D
        posRef.AddMdePositionCharge("CH-1").Menge = 3D
        Dim chargen = posRef.ToLagerPos().ChargenCollection
        Assert.Single(chargen)
        Assert.Equal(5D, chargen(0).Menge)
    End Sub

    ''' <summary>VMDE-12: the captured time is not posted to PPS without the PPS time capture licence.</summary>
    <Fact>
    Public Sub Save2PPSRueckmeldung_IsRefusedWithoutThePpsTimeCaptureLicence()
        Dim man = Open()
        Release(man, 2612190023L)
        Dim rueckmeldung As New MdeRueckMeldung()
        Assert.True(rueckmeldung.Initialize(man))
        Assert.True(rueckmeldung.Load("VMDE", 1, 1001, 2002, MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, 0))
        Dim errors As New ApplicationStateInfo()
        Assert.False(rueckmeldung.Save2PPSRueckmeldung(Nothing, True, errors))
        Assert.Contains("PPS-Zeiterfassung (81) ist keine Lizenz", errors.GetDescriptionSummary())
        Assert.Equal(0L, Count(man, "SELECT COUNT(*) FROM ELBELORPpsRueckmeldungen"))
    End Sub

    ''' <summary>VMDE-12: 2 hours of work time of worker M1 (rate 0.5 per minute) give labour costs of 60 on the posting
    ''' that Save2PPSRueckmeldung builds before its licence check.</summary>
    <Fact>
    Public Sub Save2PPSRueckmeldung_PostsTheLabourCostsOfTheWorkTime()
        Dim man = Open()
        Scalar(man, "UPDATE ELBELORMitarbeiter SET Verrechnungssatz = 0.5 WHERE Mandant = 1 AND Nummer = 'M1'")
        Scalar(man, "INSERT INTO abaMdeRueckMeldungen (Mandant, MdeRueckMeldungID, ReferenzBelID, ReferenzBelPosID, MachineID, Typ, Mitarbeiternummer, IstRuesten, DatumZeitStart, DatumZeitEnde, IstEnde, Leistungsgrad) " &
                    "VALUES (1, 7, 1001, 2002, 'VMDE', 1, 'M1', 0, '2026-12-19 08:00:00', '2026-12-19 10:00:00', -1, 1)")
        Dim rueckmeldung As New MdeRueckMeldung()
        Assert.True(rueckmeldung.Initialize(man))
        Assert.True(rueckmeldung.Load("VMDE", 7, 1001, 2002, MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, 0))
        Dim posting As Object = GetType(MdeRueckMeldung).GetMethod("GetPpsRueckmeldung", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(rueckmeldung, Nothing)
        Assert.Equal(60D, Math.Round(CDec(posting.LohnKostenBetriebGesamtIst), 2))
    End Sub

    ''' <summary>VMDE-01: preparing a document drops only the empty batch entry of a position without batch obligation.</summary>
    <Fact>
    Public Sub PrepareMdeBeleg_DropsOnlyTheEmptyBatchEntryOfAPositionWithoutBatchObligation()
        Dim man = Open()
        Scalar(man, "INSERT INTO abaMdeBelegePositionenReferenzCh (Mandant, SessionID, MdeBelID, MdeBelPosID, MdeBelPosChID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Charge, Menge) " &
                    "VALUES (1, 0, 2612190012, 1, 1, 0, 0, 'VMDE', 'C1', 2), (1, 0, 2612190012, 1, 2, 0, 0, 'VMDE', '', 1), (1, 0, 2612190012, 1, 3, 0, 0, 'VMDE', 'C2', 2)")
        Dim helper As New MdeBelegHelper()
        helper.Initialize(man, Load(man, 2612190012L), True)
        helper.PrepareMdeBeleg()
        Dim chargen = helper.VorbereiteterMdeBeleg.MdePositionen(0).MdePosReferenzen(0).MdePosRefChargen.Select(Function(c) c.Charge).OrderBy(Function(c) c).ToArray()
        Assert.Equal({"C1", "C2"}, chargen)
    End Sub

    ''' <summary>VMDE-01: preparing a sales document refuses a delivery beyond the allowed share over the ordered quantity
    ''' of the order position (5 delivered + 5 of 8 ordered is 25 % over, 10 % allowed).</summary>
    <Fact>
    Public Sub PrepareMdeBeleg_RefusesADeliveryBeyondTheOrderedQuantityOfTheOrderPosition()
        Dim man = Open()
        Scalar(man, "INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert, Cache) VALUES (1, 250200469, 0, '*', '-1', 0), (1, 250200470, 0, '*', '10', 0)")
        Scalar(man, "UPDATE ELBELORVKVorgaengePositionen SET GGGeliefert = 5 WHERE Mandant = 1 AND VorPosID = 511")
        Scalar(man, "UPDATE abaMdeBelegePositionenReferenz SET VorPosID = 511 WHERE MachineID = 'VMDE' AND MdeBelID = 2612190012")
        Dim helper As New MdeBelegHelper()
        helper.Initialize(man, Load(man, 2612190012L), True)
        Assert.False(helper.PrepareMdeBeleg())
        Assert.Contains("Überliefern", helper.Errors.GetDescriptionSummary())
    End Sub

End Class
