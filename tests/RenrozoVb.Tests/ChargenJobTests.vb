Imports belnetor.OfficeLine.Wawi.RENROZO.Chargen
Imports Renlarex.OfficeLine.Shared
Imports Xunit

''' <summary>The jobs of the VB batch engine (173) and its GARRITIX handlers (018), on the company of data\vrnzc-seed.sql:
''' purchase invoice 501 (accounting transaction 900, supplier L70000) with batch B1 of CH-ART, B1 released, B2 locked.</summary>
Public Class ChargenJobTests

    ' VRNZ-02: after the hand-over to accounting the open item of the invoice is flagged for clarification, because its
    ' batch B1 is released and the setting flags released batches (option 1); the memo text is appended.
    <Fact>
    Public Sub FibuUebergabeFlagsOpenItemByBatchState()
        Dim file = NewFile()
        Assert.Equal(0, RunHost(file, "garritix", "AfterFibuUebergabe", "BelID=501", "Erfassungsart=EK"))
        Using man = Open(file)
            Assert.Equal(-1L, Scalar(man, "SELECT Klaerung FROM ELBELOROpHauptsatz WHERE Tan = 900"))
            Assert.Equal("Rechnung 1 QS-Klaerung", Scalar(man, "SELECT Memo FROM ELBELOROpHauptsatz WHERE Tan = 900"))
        End Using
    End Sub

    ' VRNZ-02 rules: the options of setting 250203896 by their numbers: a locked batch is not flagged under option 1 but
    ' under option 2 (Gesperrt); option 0 is off; an account without the user field set is never flagged.
    <Theory>
    <InlineData("1", "B2", -1S, 0L)>
    <InlineData("2", "B2", -1S, -1L)>
    <InlineData("3", "B2", -1S, -1L)>
    <InlineData("0", "B1", -1S, 0L)>
    <InlineData("1", "B1", 0S, 0L)>
    Public Sub FlagFollowsOptionAndAccount(optionValue As String, charge As String, kontoCheck As Short, expected As Long)
        Using man = Open()
            Execute(man, "UPDATE ELBELORMandanten SET Wert = '" & optionValue & "' WHERE Eigenschaft = 250203896")
            Execute(man, "UPDATE ELBELORKontokorrent SET USER_CheckFreigabeStatusChFuerStatusOP = " & kontoCheck & " WHERE Kto = 'L70000'")
            BasicFunctions.SetStatusOffenerPosten(man, New List(Of String) From {"CH-ART::0::" & charge}, 900, "L70000")
            Assert.Equal(expected, Scalar(man, "SELECT Klaerung FROM ELBELOROpHauptsatz WHERE Tan = 900"))
        End Using
    End Sub

    ' VRNZ-02 reverse (setting 250203897, option 1): the flag is cleared and the memo text removed only when every batch of
    ' the invoices that trace back to the batch is in Automatik (no release decision yet).
    <Fact>
    Public Sub ReverseClearsFlagOnlyWhenAllBatchesAutomatik()
        Using man = Open()
            Execute(man, "UPDATE ELBELOROpHauptsatz SET Klaerung = -1, Memo = 'Rechnung 1 QS-Klaerung' WHERE Tan = 900")
            BasicFunctions.SetStatusOffenerPostenReverse(man, "CH-ART", 0, "B1")
            Assert.Equal(-1L, Scalar(man, "SELECT Klaerung FROM ELBELOROpHauptsatz WHERE Tan = 900"))
            Execute(man, "UPDATE ELBELORChargen SET abaFreigabeStatus = 0 WHERE Charge = 'B1'")
            BasicFunctions.SetStatusOffenerPostenReverse(man, "CH-ART", 0, "B1")
            Assert.Equal(0L, Scalar(man, "SELECT Klaerung FROM ELBELOROpHauptsatz WHERE Tan = 900"))
            Assert.Equal("Rechnung 1", Scalar(man, "SELECT Memo FROM ELBELOROpHauptsatz WHERE Tan = 900"))
        End Using
    End Sub

    ' VRNZ-22: the release functions of the old interface stop at their own check and name the new methods.
    <Fact>
    Public Sub OldReleaseInterfaceRefuses()
        Using man = Open()
            Dim errors As New ApplicationStateInfo
            Dim ex = Assert.Throws(Of OfficeLineException)(Sub() ChargenFunctions.ChargeFreigeben(man, "CH-ART", 0, "B2", False, False, False, False, 0, errors))
            Assert.Contains("USE RVB.New Methods", ex.Message)
        End Using
    End Sub

    ' VRNZ-25: where batch B1 went: a manual usage of B1 for B9 is found by 025's procedure into the work table of the
    ' connection and job, B1 in the WE columns and B9 as the receiver.
    <Fact>
    Public Sub WareneinsatzOutFindsReceiver()
        Using man = Open()
            ChargenWareneinsatzDataProvider.InsertChargenWareneinsatz(man, "CH-ART", 0, "B9", "CH-ART", 0, "B1", "AP1", New DateTime(2026, 12, 18), "", "M1", 1)
            Dim jobId As Integer = 0
            Assert.True(ChargenWareneinsatzDataProvider.FillTableWareneinsatzOutNew2(man, "CH-ART", 0, "B1", False, False, 0, False, jobId, False, False, "B1", 0, 0, 0, False))
            Assert.True(jobId > 0)
            Assert.Equal("B9", Scalar(man, "SELECT Charge FROM tAbaWareneinsatz WHERE JobID = " & jobId & " AND WECharge = 'B1'"))
            Using r = ChargenWareneinsatzDataProvider.ChargenWareneinsatzResultReader(man, jobId, belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnumChargen.WareneinsatzModes.ModeWEArtikel)
                Assert.True(r.Read())
                Assert.Equal("B1", r.GetString("WECharge"))
            End Using
        End Using
    End Sub

End Class

Public Class ChargenHandlerTests

    ' VRNZ-01: saving a purchase position writes its user fields to the batch (Herkunft of position 1 to B1); the QS check
    ' that follows (CH-ART is QS-checked with block reason 5) calls the old interface's ChargeSperrgrundAendern, which
    ' stops at its own check and names the new methods; the error goes to the document's error list as well.
    <Fact>
    Public Sub PositionSaveWritesUserFieldsThenStopsAtOldQsInterface()
        Using man = Open()
            Dim beleg As New Renlarex.OfficeLine.Wawi.BelegEngine.Beleg(man, Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf)
            Assert.True(beleg.Load(501))
            Dim pos = beleg.Positionen(0)
            Dim id = Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId.PositionSaveAfter
            Dim ex = Assert.Throws(Of OfficeLineException)(Function() New belnetor.OfficeLine.Wawi.RENROZO.Chargen.GARRITIX.GARRITIXHandler().Entry(New Renlarex.OfficeLine.Wawi.BelegEngine.GarritixContextBelegPosition(man, id, pos)))
            Assert.Contains("USE RVB.New Methods", ex.Message)
            Assert.Equal("DE", Scalar(man, "SELECT USER_Herkunft FROM ELBELORChargen WHERE Charge = 'B1'"))
            Assert.Null(Scalar(man, "SELECT USER_Herkunft FROM ELBELORChargen WHERE Charge = 'B2'"))
        End Using
    End Sub

    ' VRNZ-04: saving the production order stores the target batches of its material positions (abaPpsFaBelegePositionenChargen);
    ' each save rewrites the set of the position (the set's keys come from its first batch).
    <Fact>
    Public Sub FertigungsauftragSaveStoresTargetBatches()
        Using man = Open()
            Dim fa As New Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg(man)
            Assert.True(fa.Load(601))
            Dim pos = fa.Positionen(0)
            Dim soll = ChargenDataProvider.GetSollChargen(man, pos)
            Dim charge As New abaSollCharge(man, pos) With {.Charge = "B1", .Menge = 5D}
            soll.Add(charge)
            Dim id = Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId.FertigungsauftragSaveBefore
            Assert.True(New belnetor.OfficeLine.Wawi.RENROZO.Chargen.GARRITIX.GARRITIXHandler().Entry(New Renlarex.OfficeLine.Pps.Fertigungsauftrag.GarritixContextSave(man, id, fa)))
            Assert.Equal(5D, Convert.ToDecimal(Scalar(man, "SELECT Menge FROM abaPpsFaBelegePositionenChargen WHERE BelID = 601 AND BelPosID = 6011 AND Charge = 'B1'")))
            soll.Remove(charge)
            soll.Add(New abaSollCharge(man, pos) With {.Charge = "B2", .Menge = 3D})
            Assert.True(New belnetor.OfficeLine.Wawi.RENROZO.Chargen.GARRITIX.GARRITIXHandler().Entry(New Renlarex.OfficeLine.Pps.Fertigungsauftrag.GarritixContextSave(man, id, fa)))
            Assert.Equal("B2", Scalar(man, "SELECT group_concat(Charge) FROM abaPpsFaBelegePositionenChargen WHERE BelID = 601"))
        End Using
    End Sub

End Class

Public Class RueckmeldungHandlerTests

    ' VRNZ-03: a completion (type 6) saved for FA 601 gives its finished batch F1, which has no expiry yet, the oldest
    ' expiry of the material batches withdrawn for the order (B1: 31.01.2027); a batch that has one keeps it.
    <Fact>
    Public Sub FertigmeldungTakesOldestMhdOfWithdrawals()
        Using man = Open()
            Execute(man, "INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, Verfallsdatum) VALUES (1, 'FW-ART', 0, 'F2', '2027-05-01')")
            Dim lager As New Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition
            lager.ChargenCollection.Add(New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag With {.Charge = "F1", .Menge = 5D})
            lager.ChargenCollection.Add(New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag With {.Charge = "F2", .Menge = 1D})
            Dim rm As New Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung With {.RueckmeldungTyp = 6S, .Artikelnummer = "FW-ART", .AuspraegungsHandle = 0, .BelegHandle = 601,
                                                                                       .Lagerplaetze = New Renlarex.OfficeLine.Wawi.LagerEngine.LagerPositionCollection From {lager}}
            Dim bag As New ParameterBag
            bag.ObjectValues("Rueckmeldung") = rm
            Dim gx = Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId.RueckmeldungSaveBefore
            Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.Clear()
            Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.Register(New belnetor.OfficeLine.Wawi.RENROZO.Chargen.GARRITIX.GARRITIXHandler())
            Try
                Assert.True(man.ExecuteGARRITIX(gx, New Renlarex.OfficeLine.Pps.RueckmeldungEngine.GarritixContextParameterBag(bag)))
            Finally
                Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.Clear()
            End Try
            Assert.Equal(New DateTime(2027, 1, 31), Convert.ToDateTime(Scalar(man, "SELECT Verfallsdatum FROM ELBELORChargen WHERE Charge = 'F1'")))
            Assert.Equal(New DateTime(2027, 5, 1), Convert.ToDateTime(Scalar(man, "SELECT Verfallsdatum FROM ELBELORChargen WHERE Charge = 'F2'")))
        End Using
    End Sub

End Class

Public Class ChargenEngineTests

    ' VRNZ-21: the expiry of a batch of CH-ART made on 18.12.2026 is 10 days later (USER_MHD 10, unit d); the list
    ' RVB_ChargenMHDErmittlung runs on the way and leaves it.
    <Fact>
    Public Sub ChargeCalcMhdAddsArticleDuration()
        Using man = Open()
            Dim errors As New ApplicationStateInfo
            Assert.Equal(New DateTime(2026, 12, 28), ChargenFunctions.ChargeCalcMHD(man, "CH-ART", New DateTime(2026, 12, 18, 9, 30, 0), Nothing, 0, errors))
            Assert.Equal(0, errors.Count)
        End Using
    End Sub

    ' VRNZ-21: creating a batch first asks the licence library for the batch application, which refuses; no batch is made.
    <Fact>
    Public Sub CreateChargeStopsAtLicence()
        Using man = Open()
            Dim errors As New ApplicationStateInfo
            Dim item As New ChargenItem(man, "CH-ART", 0, "B7")
            Assert.Null(ChargenFunctions.CreateCharge(man, item, "", False, Nothing, errors))
            Assert.True(errors.Count > 0)
            Assert.Equal(0L, Scalar(man, "SELECT COUNT(*) FROM ELBELORChargen WHERE Charge = 'B7'"))
        End Using
    End Sub

    ' VRNZ-05: the batch-number list of the traceability (fired by name) with the method "Chargennummer (MHD)" makes the
    ' batch number the computed expiry; the expiry rule list "ältestes MHD aus Materialentnahmen" takes the oldest
    ' expiry of the order's withdrawals (FW-ART on FA 601: B1, 31.01.2027).
    <Fact>
    Public Sub SonderListsNumberBatchByMhdAndTakeOldestWithdrawal()
        Using man = Open()
            Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.Clear()
            Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.Register(New belnetor.OfficeLine.Wawi.RENROZO.Chargen.GARRITIX.GARRITIXSonder())
            Try
                Dim ctx As New GarritixContextChargen(New ChargenItem(man, "CH-ART", 0, "")) With {.Method = "Chargennummer (MHD)"}
                ctx.ChargenItem.ErstelltDatum = Date.Today
                Assert.True(man.ExecuteGARRITIX(belnetor.OfficeLine.Wawi.RENROZO.Basic.RueckverfolgbarkeitGarritixHelper.GetDefinitionListname(belnetor.OfficeLine.Integration.abaEnum.abaGarritixListId.garritixRueckverfolgbarkeitChargenpositionSaveBefore), ctx))
                Assert.Equal(Date.Today.AddDays(10).ToString("dd.MM.yyyy"), ctx.ChargenItem.Charge)
                Assert.Equal(Date.Today.AddDays(10), ctx.ChargenItem.Verfallsdatum)

                Dim wurst As New GarritixContextChargen(New ChargenItem(man, "FW-ART", 0, "F1"))
                wurst.ChargenItem.FaBelID = 601
                Assert.True(man.ExecuteGARRITIX(belnetor.OfficeLine.Wawi.RENROZO.Basic.RueckverfolgbarkeitGarritixHelper.GetDefinitionListname(belnetor.OfficeLine.Integration.abaEnum.abaGarritixListId.garritixRueckverfolgbarkeitAnalyseWareneingangsmenge), wurst))
                Assert.Equal(New DateTime(2027, 1, 31), wurst.ChargenItem.Verfallsdatum)
            Finally
                Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.Clear()
            End Try
        End Using
    End Sub

    ' VRNZ-05: a batch-number template whose formula cannot be computed ([x]) makes no batch number: the list is
    ' cancelled with an error instead of storing the half-replaced template.
    <Fact>
    Public Sub PlaceholderTemplateWithABadFormulaCancelsTheBatchNumber()
        Using man = Open()
            Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.Clear()
            Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.Register(New belnetor.OfficeLine.Wawi.RENROZO.Chargen.GARRITIX.GARRITIXSonder())
            Try
                Dim ctx As New GarritixContextChargen(New ChargenItem(man, "CH-ART", 0, "")) With {.Method = "B{YYYY}[x]"}
                man.ExecuteGARRITIX(belnetor.OfficeLine.Wawi.RENROZO.Basic.RueckverfolgbarkeitGarritixHelper.GetDefinitionListname(belnetor.OfficeLine.Integration.abaEnum.abaGarritixListId.garritixRueckverfolgbarkeitChargenpositionSaveBefore), ctx)
                Assert.True(ctx.Cancel)
                Assert.Equal("", ctx.ChargenItem.Charge)
            Finally
                Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.Clear()
            End Try
        End Using
    End Sub

End Class

Public Class PalettenFreigabeTests

    ' VRNZ-22: the pallets of a batch, all or those of one release state, by the positions that carry the batch.
    <Fact>
    Public Sub PalletsOfBatchByReleaseState()
        Using man = Open()
            Assert.Equal(2, ChargenFreigabeDataProvider.ChargeCountPaletten(man, "CH-ART", 0, "B1"))
            Assert.Equal(1, ChargenFreigabeDataProvider.ChargeCountPaletten(man, "CH-ART", 0, "B1", belnetor.OfficeLine.Integration.abaEnum.abaFREIGABE_STATUS.GESPERRT))
            Dim keys As New List(Of Long)
            Using r = ChargenFreigabeDataProvider.ChargeGetPalettenReader(man, "CH-ART", 0, "B1")
                While r.Read()
                    keys.Add(Convert.ToInt64(r.GetValue("Versandeinheit")))
                End While
            End Using
            Assert.Equal({5001L, 5002L}, keys.OrderBy(Function(k) k).ToArray())
        End Using
    End Sub

End Class

Public Class ProbenEtikettTests

    ' VRNZ-23: a sample label of batch B1 enters the label print queue (abaDruckChargenSerienNr) with printer, report and
    ' count, and the job id comes back on the result.
    <Fact>
    Public Sub SampleLabelEntersPrintQueue()
        Using man = Open()
            Dim errors As New ApplicationStateInfo
            Dim druck = ChargenFunctions.ProbenEtikett(man, "CH-ART", 0, "B1", "PRN1", "Probenetikett", 2S, False, True, errors)
            Assert.NotNull(druck)
            Assert.True(druck.DruckJobID > 0)
            Assert.Equal("B1", Scalar(man, "SELECT ChargeSerienNr FROM abaDruckChargenSerienNr WHERE ID = " & druck.DruckJobID))
            Assert.Equal(2L, Scalar(man, "SELECT AnzahlEtiketten FROM abaDruckChargenSerienNr WHERE ID = " & druck.DruckJobID))
        End Using
    End Sub

End Class

Public Class AnalyseTests

    ' VRNZ-24: an analysis of batch B1 (pH 7) is saved with the rating of the first rating row it meets (< 5: no, <= 10:
    ' rating 2), loads again with value and rating, and is deleted.
    <Fact>
    Public Sub AnalysisSavedRatedLoadedDeleted()
        Using man = Open()
            Dim errors As New ApplicationStateInfo
            Dim a As New dalnoViaAnalyse
            a.Initialize(man, 1)
            a.Artikelnummer = "CH-ART"
            a.AuspraegungID = 0
            a.Charge = "B1"
            a.IstwertNum = 7D
            Assert.True(a.Save(errors))
            Assert.Equal(2D, a.Bewertung)
            Dim b As New dalnoViaAnalyse
            b.Initialize(man, 1)
            Assert.True(b.Load(a.AnalysenID, errors))
            Assert.Equal(7D, b.IstwertNum)
            Assert.Equal(2D, b.Bewertung)
            Assert.True(b.Delete(a.AnalysenID, errors))
            Assert.Equal(0L, Scalar(man, "SELECT COUNT(*) FROM dalnoViaAnalysen WHERE Charge = 'B1'"))
        End Using
    End Sub

    ' VRNZ-24: an analysis saved with a text only (no numeric or date actual value) has no tolerance verdict: the
    ' tolerance function gives NULL, so the analysis is neither in nor out of tolerance.
    <Fact>
    Public Sub AnalysisWithoutNumericValueHasNoToleranceVerdict()
        Using man = Open()
            Dim errors As New ApplicationStateInfo
            Dim a As New dalnoViaAnalyse
            a.Initialize(man, 1)
            a.Artikelnummer = "CH-ART"
            a.AuspraegungID = 0
            a.Charge = "B1"
            a.IstwertText = "n. b."
            Assert.True(a.Save(errors))
            Assert.Null(a.IstAusserToleranz)
        End Using
    End Sub

End Class
