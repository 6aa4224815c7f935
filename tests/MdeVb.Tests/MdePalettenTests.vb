Imports belnetor.OfficeLine.Wawi.MDE
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Xunit

''' <summary>016's pallet jobs on vmde-pal-seed.sql: a captured document of device VMDP is released by the 016 engine its
''' document type names (MdeBuildEngineFactory), as the release tasks and screens call it.</summary>
Public Class MdePalettenTests

    Private Shared Function Release(man As Mandant, mdeBelId As Long) As IMdeBuildEngine
        Dim mdeBeleg As New MdeBeleg()
        Assert.True(mdeBeleg.Initialize(man, 2026S))
        Assert.True(mdeBeleg.Load("VMDP", 0, mdeBelId, MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, 0), mdeBeleg.Errors.GetDescriptionSummary())
        Dim engine = MdeBuildEngineFactory.CreateBuildEngine(man, 2026S, mdeBeleg, New ApplicationStateInfo(), False)
        engine.Prepare()
        engine.Execute()
        Return engine
    End Function

    Private Shared Function Count(man As Mandant, sql As String) As Long
        Return CLng(Scalar(man, sql))
    End Function

    Private Shared Function Verarbeitet(man As Mandant, mdeBelId As Long) As Long
        Return Count(man, "SELECT IstVerarbeitet FROM abaMdeBelege WHERE MachineID = 'VMDP' AND MdeBelID = " & mdeBelId)
    End Function

    ''' <summary>VMDE-20: the counted quantity (7) replaces the pallet position's 10.</summary>
    <Fact>
    Public Sub PalBestand_SetsThePalletPositionToTheCountedQuantity()
        Dim man = Open()
        Release(man, 2612190201L)
        Assert.Equal(7D, CDec(Scalar(man, "SELECT MengeBasis FROM abaPalettenPos WHERE Versandeinheit = 2001")))
        Assert.Equal(-1L, Verarbeitet(man, 2612190201L))
    End Sub

    ''' <summary>VMDE-20: the pallet in stock is booked out whole (EV 10) and in with the count (ZV 6).</summary>
    <Fact>
    Public Sub PalBestandKorrektur_BooksThePalletOutWholeAndInWithTheCount()
        Dim man = Open()
        Release(man, 2612190203L)
        Assert.Equal(10D, CDec(Scalar(man, "SELECT MengeBasis FROM ELBELORLagerplatzbuchungen WHERE Bewegungsart = 'EV' AND HerkunftsLPKennung = 11")))
        Assert.Equal(6D, CDec(Scalar(man, "SELECT MengeBasis FROM ELBELORLagerplatzbuchungen WHERE Bewegungsart = 'ZV' AND ZielLPKennung = 11")))
        Assert.Equal(16D, CDec(Scalar(man, "SELECT Bestand FROM ELBELORLagerplatzbestaende WHERE BestandsID = 901")))
        Assert.Equal(6D, CDec(Scalar(man, "SELECT MengeBasis FROM abaPalettenPos WHERE Versandeinheit = 2003")))
    End Sub

    ''' <summary>VMDE-21: 20 pieces at 10 a pallet (the handling unit's target quantity) become two pallets.</summary>
    <Fact>
    Public Sub PalEtikettierung_SplitsTheCapturedQuantityIntoPalletsOfTheHandlingUnit()
        Dim man = Open()
        Release(man, 2612190206L)
        Assert.Equal(2L, Count(man, "SELECT COUNT(*) FROM abaPalettenPos WHERE Versandeinheit > 2011 AND Artikelnummer = 'A-100' AND Menge = 10"))
        Assert.Equal(2L, Count(man, "SELECT COUNT(*) FROM abaDruckPaletten"))
    End Sub

    ''' <summary>VMDE-21: a second handling unit after the same article line finds its quantity used up and is skipped;
    ''' the two pallets of the first are built and the document is processed.</summary>
    <Fact>
    Public Sub PalEtikettierung_SkipsASecondHandlingUnitOfTheSameArticleLine()
        Dim man = Open()
        Scalar(man, "INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status, SollmengeHandelseinheitJePalette, MitUebernameInArtikelstamm) VALUES (1, 'VMDP', 0, 2612190206, 3, 3, 1000, 'A-100', 'Schraube M6', 1, 'Stk', 1, 0, 11, 11, 11, 0, 10, 0)")
        Scalar(man, "INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet) VALUES (1, 0, 2612190206, 3, 0, 0, 'VMDP', 1, 1, 0, 0, 0)")
        Release(man, 2612190206L)
        Assert.Equal(2L, Count(man, "SELECT COUNT(*) FROM abaPalettenPos WHERE Versandeinheit > 2011 AND Artikelnummer = 'A-100' AND Menge = 10"))
        Assert.Equal(-1L, Verarbeitet(man, 2612190206L))
    End Sub

    ''' <summary>VMDE-21: the counted pallet is built and its label position's settings go into the article.</summary>
    <Fact>
    Public Sub PalEtikettierungInventur_BuildsThePalletAndTakesTheLabelSettingsIntoTheArticle()
        Dim man = Open()
        Release(man, 2612190207L)
        Assert.Equal(12D, CDec(Scalar(man, "SELECT Menge FROM abaPalettenPos WHERE Versandeinheit > 2011")))
        Assert.Equal(2L, Count(man, "SELECT USER_PalettenetikettAnzahl FROM ELBELORArtikel WHERE Artikelnummer = 'A-100'"))
    End Sub

    ''' <summary>VMDE-21: an article counted with zero builds no pallet; the document is still processed and the label
    ''' position's settings still go into the article.</summary>
    <Fact>
    Public Sub PalEtikettierungInventur_BuildsNoPalletForAnArticleCountedWithZero()
        Dim man = Open()
        For Each t In {"abaMdeBelegePositionen", "abaMdeBelegePositionenReferenz"}
            Scalar(man, "UPDATE " & t & " SET Menge = 0, MengeBasis = 0 WHERE MachineID = 'VMDP' AND MdeBelID = 2612190207 AND MdeBelPosID = 1")
        Next
        Release(man, 2612190207L)
        Assert.Equal(0L, Count(man, "SELECT COUNT(*) FROM abaPalettenPos WHERE Versandeinheit > 2011"))
        Assert.Equal(2L, Count(man, "SELECT USER_PalettenetikettAnzahl FROM ELBELORArtikel WHERE Artikelnummer = 'A-100'"))
        Assert.Equal(-1L, Verarbeitet(man, 2612190207L))
    End Sub

    ''' <summary>VMDE-22</summary>
    <Fact>
    Public Sub PalFreigabe_LocksThePalletWithALockReason()
        Dim man = Open()
        Release(man, 2612190202L)
        Assert.Equal(1L, Count(man, "SELECT FreigabeStatus FROM abaPaletten WHERE Versandeinheit = 2002"))
        Assert.Equal(-1L, Count(man, "SELECT IstGesperrt FROM abaPalettenSperrgruende WHERE Versandeinheit = 2002"))
    End Sub

    ''' <summary>VMDE-23: both scanned pallets go into one new pallet, whose label is queued.</summary>
    <Fact>
    Public Sub PalInPalBuilder_PutsTheScannedPalletsIntoOneNewPallet()
        Dim man = Open()
        Release(man, 2612190205L)
        Dim vater = Count(man, "SELECT VaterVersandeinheit FROM abaPaletten WHERE Versandeinheit = 2005")
        Assert.True(vater > 0)
        Assert.Equal(vater, Count(man, "SELECT VaterVersandeinheit FROM abaPaletten WHERE Versandeinheit = 2006"))
        Assert.Equal(1L, Count(man, "SELECT COUNT(*) FROM abaDruckPaletten WHERE Versandeinheit = " & vater))
    End Sub

    ''' <summary>VMDE-23: the picked line reaches the goods-receipt document, scanned with its new father pallet.</summary>
    <Fact>
    Public Sub PalInPalEinkauf_WritesTheFollowUpDocumentWithTheFatherPallet()
        Dim man = Open()
        Release(man, 2612190208L)
        Dim vater = Count(man, "SELECT VaterVersandeinheit FROM abaPaletten WHERE Versandeinheit = 2007")
        Assert.Equal(1L, Count(man, "SELECT COUNT(*) FROM abaMdeBelege WHERE MdeBelegkennzeichen = 'VP-WE'"))
        Assert.Equal(vater, Count(man, "SELECT GescanntMitVersandeinheit FROM abaMdeBelegePositionenReferenzPal WHERE MachineID <> 'VMDP' AND Versandeinheit = 2007"))
        Assert.Equal("2612190208", Scalar(man, "SELECT Wert FROM abaMdeBelegeEigenschaften WHERE Eigenschaft = 'SourceMdeBelID'"))
    End Sub

    ''' <summary>VMDE-23: the picked pallet is packed for the customer and the delivery document VP-LS follows.</summary>
    <Fact>
    Public Sub PalInPalVerkauf_PacksThePickedPalletAndWritesTheDeliveryDocument()
        Dim man = Open()
        Release(man, 2612190209L)
        Assert.True(Count(man, "SELECT VaterVersandeinheit FROM abaPaletten WHERE Versandeinheit = 2008") > 0)
        Assert.Equal("D10001", Scalar(man, "SELECT Empfaenger FROM abaMdeBelege WHERE MdeBelegkennzeichen = 'VP-LS'"))
    End Sub

    ''' <summary>VMDE-23: the target place 12 closes the counted pallet into a new father there; the follow-up document
    ''' carries the father as an intermediate-address line.</summary>
    <Fact>
    Public Sub PalInPalInventur_ClosesTheCountedPalletIntoAFatherOnTheTargetPlace()
        Dim man = Open()
        Release(man, 2612190210L)
        Dim vater = Count(man, "SELECT VaterVersandeinheit FROM abaPaletten WHERE Versandeinheit = 2009")
        Assert.Equal(12L, Count(man, "SELECT LagerplatzID FROM abaPaletten WHERE Versandeinheit = " & vater))
        Assert.Equal(1L, Count(man, "SELECT COUNT(*) FROM abaMdeBelegePositionen p JOIN abaMdeBelege b ON b.MachineID = p.MachineID AND b.MdeBelID = p.MdeBelID WHERE b.MdeBelegkennzeichen = 'VP-IV' AND p.PosType = 1010"))
        Assert.Equal(-1L, Count(man, "SELECT IstBearbeitet FROM abaMdeBelege WHERE MachineID = 'VMDP' AND MdeBelID = 2612190210"))
    End Sub

    ''' <summary>VMDE-23: 4 of pallet 2010's 10 are split off, moved to the picking place (IU) and packed onto a new pallet
    ''' there; 2010 keeps 6.</summary>
    <Fact>
    Public Sub PalInPalOnlineKomm_SplitsThePickedQuantityOffAndPacksItOntoANewPallet()
        Dim man = Open()
        For Each t In {"abaMdeBelegePositionen", "abaMdeBelegePositionenReferenz", "abaMdeBelegePositionenReferenzPal"}
            Scalar(man, "UPDATE " & t & " SET Menge = 4, MengeBasis = 4 WHERE MachineID = 'VMDP' AND MdeBelID = 2612190211 AND MdeBelPosID = 1")
        Next
        Release(man, 2612190211L)
        Assert.Equal(4D, CDec(Scalar(man, "SELECT MengeBasis FROM ELBELORLagerplatzbuchungen WHERE Bewegungsart = 'IU' AND HerkunftsLPKennung = 11 AND ZielLPKennung = 21")))
        Assert.Equal(6D, CDec(Scalar(man, "SELECT MengeBasis FROM abaPalettenPos WHERE Versandeinheit = 2010")))
        Dim vater = Count(man, "SELECT p.VaterVersandeinheit FROM abaPaletten p JOIN abaPalettenPos pp ON pp.Versandeinheit = p.Versandeinheit WHERE pp.Artikelnummer = 'A-100' AND pp.MengeBasis = 4 AND p.LagerplatzID = 21")
        Assert.Equal(21L, Count(man, "SELECT LagerplatzID FROM abaPaletten WHERE Versandeinheit = " & vater))
    End Sub

    ''' <summary>VMDE-24</summary>
    <Fact>
    Public Sub PalNachDruck_QueuesTheLabelOfTheScannedPalletAgain()
        Dim man = Open()
        Release(man, 2612190204L)
        Assert.Equal(1L, Count(man, "SELECT COUNT(*) FROM abaDruckPalettenPos WHERE Versandeinheit = 2004"))
        Assert.Equal(-1L, Verarbeitet(man, 2612190204L))
    End Sub

    ''' <summary>VMDE-25: the pallet is built, the PPS feedback is not (no PPS module licence: PPSIntegration.PPSAvailable).</summary>
    <Fact>
    Public Sub PpsRueckmeldung_BuildsThePalletButNoFeedbackWithoutThePpsLicence()
        Dim man = Open()
        Release(man, 2612190213L)
        Assert.Equal(5D, CDec(Scalar(man, "SELECT Menge FROM abaPalettenPos WHERE Artikelnummer = 'P-100'")))
        Assert.Equal(0L, Count(man, "SELECT COUNT(*) FROM ELBELORPpsRueckmeldungen"))
    End Sub

    ''' <summary>VMDE-25: the overall feedback of FA 1001 books the finished goods (type 6, 5 pieces) with the new pallet,
    ''' whose SSCC the feedback names as stored.</summary>
    <Fact>
    Public Sub PpsGesamtRueckmeldung_BooksTheFinishedGoodsWithTheNewPallet()
        Dim man = Open()
        Release(man, 2612190214L)
        Dim versandeinheit = Count(man, "SELECT Versandeinheit FROM abaPaletten WHERE ProdAuftragNr = 1001")
        Assert.Equal("Versandeinheit: " & versandeinheit & ":2026", Scalar(man, "SELECT Meldung FROM ELBELORPpsRueckmeldungen WHERE BelID = 1001 AND Typ = 6 AND MengeGut = 5"))
        Assert.Equal(-1L, Verarbeitet(man, 2612190214L))
    End Sub

    ''' <summary>VMDE-26: the collective document becomes one target document VP-KB without its empty line.</summary>
    <Fact>
    Public Sub SammelbelegOnlineKomm_WritesOneTargetDocumentWithoutTheEmptyLine()
        Dim man = Open()
        Release(man, 2612190212L)
        Assert.Equal(1L, Count(man, "SELECT COUNT(*) FROM abaMdeBelegePositionen p JOIN abaMdeBelege b ON b.MachineID = p.MachineID AND b.MdeBelID = p.MdeBelID WHERE b.MdeBelegkennzeichen = 'VP-KB'"))
        Assert.Equal(-1L, Verarbeitet(man, 2612190212L))
    End Sub

    ''' <summary>A pallet in stock with two positions (mixed pallet) is refused by the count correction; nothing is booked.</summary>
    <Fact>
    Public Sub PalBestandKorrektur_RefusesAMixedPallet()
        Dim man = Open()
        Scalar(man, "INSERT INTO abaPalettenPos (Mandant, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Bezeichnung1, Menge, MengeArt, MengeBasis, MengeBasisEinheit, Mengeneinheit) VALUES (1, 2003, 2026, 2, 'A-100', 0, 'Schraube M6', 1, 0, 1, 'Stk', 'Stk')")
        Release(man, 2612190203L)
        Assert.Equal(0L, Count(man, "SELECT COUNT(*) FROM ELBELORLagerplatzbuchungen"))
        Assert.Contains("Mischpaletten", CStr(Scalar(man, "SELECT MdeFehler FROM abaMdeBelege WHERE MachineID = 'VMDP' AND MdeBelID = 2612190203")))
    End Sub

End Class
