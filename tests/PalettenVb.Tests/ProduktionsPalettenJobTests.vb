Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten.Jobs
Imports Renlarex.OfficeLine.Shared
Imports Xunit

''' <summary>The jobs VPAL-15 … VPAL-17 of 151 on the company of data/vpal-3.sql (order 3001 of PC-300 with internal order
''' 3601, label job 3002 on machine 07, applicator rows 3101/3102, scanned pallet 3201).</summary>
Public Class ProduktionsPalettenJobTests
    Implements IDisposable

    ' each test's own copy of the company database, removed afterwards
    Private ReadOnly _file As String = NewFile()

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(_file)
    End Sub

    Private Function Job(man As Renlarex.OfficeLine.Engine.Mandant) As EtikettenJob
        Dim j As New EtikettenJob()
        j.Initialize(man, True)
        Return j
    End Function

    ' VPAL-15: a job made from production order 3001 takes its article, target bin and the quantity still to print (960
    ' pieces less the 480 printed on pallet 3201) and the article's pallet of 40 cartons of 12; saved as a new job.
    <Fact>
    Public Sub JobFromProductionOrderIsSaved()
        Using man = Open(_file)
            Dim j = Job(man)
            Assert.True(j.InitJobForAdminFa(3001, 0, "Bauknecht PPS"))
            Assert.True(j.Save(), j.Errors.GetDescriptionSummary())
            Assert.Equal(480D, CDec(Scalar(man, "SELECT Sollmenge FROM abaPalettenEtikettenJobs WHERE PalettenJob = " & j.JobId)))
            Assert.Equal(480D, CDec(Scalar(man, "SELECT MengeBasis FROM abaPalettenEtikettenJobs WHERE PalettenJob = " & j.JobId)))
            Assert.Equal(3002L, CLng(Scalar(man, "SELECT ZielLagerplatzID FROM abaPalettenEtikettenJobs WHERE PalettenJob = " & j.JobId)))
        End Using
    End Sub

    ' VPAL-15: a finished production order is refused (error 5003), no job is started.
    <Fact>
    Public Sub FinishedProductionOrderIsRefused()
        Using man = Open(_file)
            Execute(man, "UPDATE abaPalettenFertigungsAuftraege SET IstBeendet = -1 WHERE BelID = 3001")
            Dim errors As New ApplicationStateInfo
            Assert.False(Job(man).InitJobForAdminFa(3001, 0, "Bauknecht PPS", Nothing, errors))
            Assert.Equal(5003, errors.Cast(Of ApplicationStateInfoItem)().Single().Number)
        End Using
    End Sub

    ' VPAL-15: job 3002 released with the applicator gets the machine's print job; a pallet made from it carries the job's
    ' 40 cartons (480 pieces) for order 3001; ending the job ends the print job.
    <Fact>
    Public Sub ReleasedJobCreatesPallet()
        Using man = Open(_file)
            Dim j = Job(man)
            Assert.True(j.Read(3002))
            Assert.True(j.Freigeben(False, True), j.Errors.GetDescriptionSummary())
            Assert.Equal(3002L, CLng(Scalar(man, "SELECT PalettenJob FROM abaPalEtiApplikator WHERE MaschinenNr = '07'")))
            Dim nve As String = ""
            Assert.True(j.CreatePalette(False, False, nve), j.Errors.GetDescriptionSummary())
            Assert.Equal(480D, CDec(Scalar(man, "SELECT MengeBasis FROM abaPalettenPos WHERE Versandeinheit = " & CLng(nve))))
            Assert.Equal(3001L, CLng(Scalar(man, "SELECT ProdAuftragNr FROM abaPaletten WHERE PalettenEtikettenJob = 3002 AND Versandeinheit = " & CLng(nve))))
            j.Beenden()
            Assert.Equal(-1L, CLng(Scalar(man, "SELECT IstBeendet FROM abaPalEtiApplikator WHERE MaschinenNr = '07'")))
        End Using
    End Sub

    ' VPAL-15: a given shipping unit whose pallet number (40000) lies above the 16-bit range becomes a pallet of that
    ' number.
    <Fact>
    Public Sub GivenShippingUnitAbove16BitIsCreated()
        Using man = Open(_file)
            Dim j = Job(man)
            Assert.True(j.Read(3002))
            Assert.True(j.Freigeben(False, True), j.Errors.GetDescriptionSummary())
            Dim nve As String = "340123450000400005"
            Assert.True(j.CreatePalette(False, False, nve), j.Errors.GetDescriptionSummary())
            Assert.Equal(40000L, CLng(Scalar(man, "SELECT PalID FROM abaPaletten WHERE Versandeinheit = '340123450000400005'")))
        End Using
    End Sub

    ' VPAL-15: a job that is not released makes no pallet.
    <Fact>
    Public Sub JobNotReleasedMakesNoPallet()
        Using man = Open(_file)
            Dim j = Job(man)
            Assert.True(j.Read(3002))
            Dim vorher = CLng(Scalar(man, "SELECT COUNT(*) FROM abaPaletten"))
            Assert.False(j.CreatePalette(False, False))
            Assert.Equal(vorher, CLng(Scalar(man, "SELECT COUNT(*) FROM abaPaletten")))
        End Using
    End Sub

    ' VPAL-16: the applicator's pallet 3101 becomes pallet 31011 of job 3002 (40 cartons, 480 pieces); the row with batch
    ' C-3102 is marked failed, the batch management licence being refused.
    <Fact>
    Public Sub ApplicatorImportCreatesPallets()
        Using man = Open(_file)
            Dim appl As New ApplicatorJob()
            appl.Import(man)
            Assert.Equal(480D, CDec(Scalar(man, "SELECT MengeBasis FROM abaPalettenPos WHERE Versandeinheit = 31011")))
            Assert.Equal(3002L, CLng(Scalar(man, "SELECT PalettenEtikettenJob FROM abaPaletten WHERE Versandeinheit = 31011")))
            Assert.Equal("-1|0", CStr(Scalar(man, "SELECT IstImportiert || '|' || IstFehler FROM abaPalEtiApplikatorPaletten WHERE Versandeinheit = 3101")))
            Assert.Contains("Lizenz", CStr(Scalar(man, "SELECT Meldungen FROM abaPalEtiApplikatorPaletten WHERE Versandeinheit = 3102 AND IstFehler = -1")))
        End Using
    End Sub

    ' VPAL-16: rows 3101 and 3102 name bin 3001, the following row 3103 of the same print job 3002 names none: its pallet
    ' goes to the job's target bin 3002.
    <Fact>
    Public Sub ApplicatorRowWithoutBinTakesJobsBin()
        Using man = Open(_file)
            Execute(man, "UPDATE abaPalEtiApplikatorPaletten SET PlatzID = 3001 WHERE Versandeinheit IN (3101, 3102)")
            Execute(man, "INSERT INTO abaPalEtiApplikatorPaletten (Versandeinheit, Belegjahr, MaschinenNr, Artikelnummer, AuspraegungID, Herstellungsdatum, ProdAuftragNr, IstAnbruchPalette, MengeHandelseinheiten, LfdNummerInFA, AnzahlIEKartonProLage, AnzahlLagen, IstImportiert, IstGeaendert, IstAenderungImportiert, IstFehler) VALUES (3103, 2026, '07', 'PC-300', 0, '2026-12-18 10:10:00', 3001, 0, 40, '3', 10, 4, 0, 0, 0, 0)")
            Dim appl As New ApplicatorJob()
            appl.Import(man)
            Assert.Equal(3001L, CLng(Scalar(man, "SELECT ZielLagerplatzID FROM abaPaletten WHERE PalID = 3101")))
            Assert.Equal(3002L, CLng(Scalar(man, "SELECT ZielLagerplatzID FROM abaPaletten WHERE PalID = 3103")))
        End Using
    End Sub

    ' VPAL-16: with no open job on machine 07 each row gets a temporary print job; the one of the failed row (batch
    ' C-3102) is ended too, so no temporary job stays open.
    <Fact>
    Public Sub ApplicatorImportEndsTemporaryJobOfFailedRow()
        Using man = Open(_file)
            Execute(man, "UPDATE abaPalettenEtikettenJobs SET IstBeendet = -1 WHERE PalettenJob = 3002")
            Dim appl As New ApplicatorJob()
            appl.Import(man)
            Assert.Equal(-1L, CLng(Scalar(man, "SELECT IstFehler FROM abaPalEtiApplikatorPaletten WHERE Versandeinheit = 3102")))
            Assert.Equal(2L, CLng(Scalar(man, "SELECT COUNT(*) FROM abaPalettenEtikettenJobs WHERE IstTemporaer <> 0")))
            Assert.Equal(0L, CLng(Scalar(man, "SELECT COUNT(*) FROM abaPalettenEtikettenJobs WHERE IstTemporaer <> 0 AND IstBeendet = 0")))
        End Using
    End Sub

    ' VPAL-15: order 3001 takes its material batch from resource line 3011 (0.15 kg milk a piece from bin 3001); job 3002
    ' (960 pieces) needs 144 kg, which the first of the two 150 kg milk pallets on bin 3001 covers.
    <Fact>
    Public Sub MaterialBatchStockCoversRequiredAmount()
        Using man = Open(_file)
            Execute(man, "UPDATE ELBELORArtikel SET USER_ChargennummerRegel = 12 WHERE Artikelnummer = 'PC-300'")
            Execute(man, "INSERT INTO ELBELORPpsFaBelegePositionen (BelPosID, BelID, Mandant, Position, RessourceTyp, RessourceNummer, AuspraegungID, PlatzID, Menge, Lagermengeneinheit, USER_UebernahmeChargeInFertigartikel) VALUES (3011, 3001, 1, 1, 'MA', 'PC-MILCH', 0, 3001, 0.15, 'kg', -1)")
            Execute(man, "INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr, PalID, IstInBestand, LagerplatzID, FreigabeStatus, Aktiv, IstGeloescht, BewegungsId) VALUES (1, 3301, 2026, 3301, -1, 3001, 3, -1, 0, 1), (1, 3302, 2026, 3302, -1, 3001, 3, -1, 0, 2)")
            Execute(man, "INSERT INTO abaPalettenPos (Mandant, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Menge, MengeArt, MengeBasis, MengeBasisEinheit, Mengeneinheit) VALUES (1, 3301, 2026, 1, 'PC-MILCH', 0, 150, 0, 150, 'kg', 'kg'), (1, 3302, 2026, 1, 'PC-MILCH', 0, 150, 0, 150, 'kg', 'kg')")
            Dim j = Job(man)
            Assert.True(j.Read(3002))
            Assert.Equal("3301", j.GetMaterialChargenPalettenBestand().Single().Versandeinheit)
        End Using
    End Sub

    ' VPAL-17: scanned pallet 3201 of order 3001 is booked into stock on bin 3002 as finished goods of internal order 3601;
    ' the completion step then takes its material (480 x 0.15 kg milk from bin 3001) and marks it reported.
    <Fact>
    Public Sub ScannedPalletIsProcessed()
        Using man = Open(_file)
            Dim vm As New VerarbeitenManager(man, False, True)
            vm.Execute1(3001, "INTERNE_FA", 0, "", 0, "-1", False)
            Assert.Equal(0, vm.Errors.Count)
            Assert.Equal(480D, CDec(Scalar(man, "SELECT Bestand FROM ELBELORLagerplatzbestaende WHERE PlatzID = 3002 AND Artikelnummer = 'PC-300'")))
            Assert.Equal(480D, CDec(Scalar(man, "SELECT MengeBasis FROM KHKIFAuftraege WHERE BelID = 3601")))
            Assert.Equal("-1|-1|0", CStr(Scalar(man, "SELECT IstScanVerarbeitet || '|' || IstInBestand || '|' || IstVerarbeitet2Fertigmeldung FROM abaPaletten WHERE Versandeinheit = 3201")))
            vm.Execute2(3001, "INTERNE_FA")
            Assert.Equal(128D, CDec(Scalar(man, "SELECT Bestand FROM ELBELORLagerplatzbestaende WHERE PlatzID = 3001 AND Artikelnummer = 'PC-MILCH'")))
            Assert.Equal(-1L, CLng(Scalar(man, "SELECT IstVerarbeitet2Fertigmeldung FROM abaPaletten WHERE Versandeinheit = 3201")))
        End Using
    End Sub

    ' VPAL-17: with the PPS variant the feedback needs the PPS licence, which is refused: the pallet stays unprocessed.
    <Fact>
    Public Sub PpsFeedbackWithoutLicenceLeavesPallet()
        Using man = Open(_file)
            Dim vm As New VerarbeitenManager(man, False, True)
            vm.Execute1(3001, "BRARARIX", 0, "", 0, "-1", False)
            Assert.NotEqual(0, vm.Errors.Count)
            Assert.Equal(0L, CLng(Scalar(man, "SELECT IstScanVerarbeitet FROM abaPaletten WHERE Versandeinheit = 3201")))
            Assert.Equal(0L, CLng(Scalar(man, "SELECT COUNT(*) FROM ELBELORLagerplatzbestaende WHERE PlatzID = 3002")))
        End Using
    End Sub

End Class
