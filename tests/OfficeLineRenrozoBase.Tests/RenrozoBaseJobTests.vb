Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports Renlarex.OfficeLine.Shared
Imports Xunit

''' <summary>The jobs of the traceability basics (131) and their COM face (170), on the company of data\vrnz-base-seed.sql.</summary>
Public Class RenrozoBaseJobTests

    ' VRNZ-06: licence checks go to the licence library, which refuses: the pallet licence's key does not verify,
    ' batches have no licence, and rental (routed to 135's provider) has none either.
    <Fact>
    Public Sub LicenceChecksAreRefused()
        Using man = Open()
            Assert.False(BasicFunctions.HatLizenzPalettenverwaltung(man))
            Assert.False(BasicFunctions.HatLizenzChargenverwaltung(man))
            Dim errors As New ApplicationStateInfo
            Assert.False(LicenseProvider.bLicValid(man, abaEnum.SECURITY_APPS.SECURITY_APP_PALETTEN, Nothing, True, errors))
            Assert.Contains("ungültig", errors.GetDescriptionSummary())
            Dim rentalErrors As New ApplicationStateInfo
            Dim lic = LicenseProvider.GetLicense(man, abaEnum.SECURITY_APPS.SECURITY_APP_VERLEIHUNG, Nothing, True, rentalErrors)
            Assert.False(lic.bIstVollversion)
            Assert.Contains("keine Lizenz", rentalErrors.GetDescriptionSummary())
        End Using
    End Sub

    ' VRNZ-07: pallet, batch and serial TANs count up by the increment per key; GetLast* read the counter or the default.
    <Fact>
    Public Sub TanCountersCountPerKey()
        Using man = Open()
            Assert.Equal(1, BasicFunctions.GetPalettenTan(man, "PAL"))
            Assert.Equal(6, BasicFunctions.GetPalettenTan(man, "PAL", 5))
            Assert.Equal(1, BasicFunctions.GetChargenTan(man, "CH"))
            Assert.Equal(2, BasicFunctions.GetSeriennummernTan(man, "SN", 2))
            Assert.Equal(1, BasicFunctions.GetLastChargenTan(man, "CH"))
            Assert.Equal(2, BasicFunctions.GetLastSeriennummernTan(man, "SN"))
            Assert.Equal(7, BasicFunctions.GetLastSeriennummernTan(man, "XX", 7))
        End Using
    End Sub

    ' VRNZ-08: a new shift takes the next number of the abaSchicht counter and becomes the current one; the shift of a
    ' production time is the last one begun before it.
    <Fact>
    Public Sub NewShiftBecomesCurrent()
        Using man = Open()
            Dim s As New Schicht
            Assert.False(s.bInit(man, 99))
            s.Schichtart = 3
            s.Schichtnummer = 1
            Assert.True(s.Save())
            Assert.Equal(13, s.SchichtID)
            Assert.Equal(13, BasicFunctions.CurrentSchichtID(man))
            Assert.Equal(3S, BasicFunctions.CurrentSchichtArt(man))
            Assert.Equal(1S, BasicFunctions.CurrentSchichtNummer(man))
            Assert.Equal(12, Schicht.GetSchichtId(man, New DateTime(2026, 12, 18, 15, 30, 0)))
            Assert.Equal(0, Schicht.GetSchichtId(man, New DateTime(2026, 12, 18, 5, 0, 0)))
            Dim old As New Schicht
            Assert.True(old.bInit(man, 11))
            Assert.Equal("Meier", old.Bearbeiter)
        End Using
    End Sub

    ' A new shift is stored with its editor and start, so the shift of a later production time is the new one.
    <Fact>
    Public Sub NewShiftKeepsEditorAndStart()
        Using man = Open()
            Dim s As New Schicht
            s.bInit(man, 99)
            s.Schichtart = 1
            s.Schichtnummer = 3
            s.Schichtbeginn = New DateTime(2026, 12, 19, 6, 0, 0)
            Assert.True(s.Save())
            Assert.Equal(s.SchichtID, Schicht.GetSchichtId(man, New DateTime(2026, 12, 19, 7, 0, 0)))
            Dim neu As New Schicht
            Assert.True(neu.bInit(man, s.SchichtID))
            Assert.Equal(man.Benutzer.Name, neu.Bearbeiter)
        End Using
    End Sub

    ' VRNZ-09: the label reports of the configured AppDesigner packages (language-neutral only, by name, quoted), and the
    ' designations put in for the placeholders (company property, else the built-in default).
    <Fact>
    Public Sub LabelListsAndPlaceholders()
        Using man = Open()
            Assert.Equal("'BEL::Etiketten::Palette'", BasicFunctions.EtikttenPartnerPackages(man, abaEnum.abaETIKETT_TYPEN.PalettenEti))
            Assert.Equal("""rpt-pal-a4"";""Palettenetikett """"gross""""""|""rpt-pal-a5"";""Palettenetikett A5""",
                         BasicFunctions.EtikettenListeAppDesigner(man, abaEnum.abaETIKETT_TYPEN.PalettenEti, "|"))
            Assert.Equal("""rpt-ch"";""Chargenetikett""", BasicFunctions.EtikettenListeAppDesigner(man, abaEnum.abaETIKETT_TYPEN.ChargenEti, "", "Chargenetikett"))
            Const text As String = "$PaletteLang$ $PalettenLang$ $GesperrtLang$ $FreigegebenKurz$ $Mischpalette$"
            Assert.Equal("Palette Versandeinheiten Gesperrt (Labor) frei Mischpalette", RVBStringsMatchReplacer.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, text))
            Assert.Equal("Palette Versandeinheiten Gesperrt (Labor) frei Mischpalette", BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, text))
        End Using
    End Sub

    ' Each company gets its own designations, also after another company had placeholders replaced in the process.
    <Fact>
    Public Sub PlaceholdersPerCompany()
        Using man = Open(), other = Open()
            Scalar(other, "UPDATE ELBELORMandanten SET Wert = 'Gebinde' WHERE Eigenschaft = 250203712")
            Assert.Equal("Palette", RVBStringsMatchReplacer.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, "$PaletteLang$"))
            Assert.Equal("Gebinde", RVBStringsMatchReplacer.ReplaceBezRueckverfolgbarkeitPlatzhalter(other, "$PaletteLang$"))
        End Using
    End Sub

    ' VRNZ-10: a batch label job enters the print queue, is listed as open, and leaves it when marked printed.
    <Fact>
    Public Sub LabelJobLeavesQueueWhenPrinted()
        Using man = Open()
            Dim job As New ChargeSerienNrDruck(man, "K-100", 0, "PRN1", "Chargenetikett", 2, False)
            Dim id = CInt(RENROZOBasicSql.ChargenSerienNrDruckInsertCommand(man, job, "CH-1", "C").ExecuteScalar())
            job.setDruckJobID(id)
            Assert.False(job.IstGedruckt)
            Assert.Equal(id, CInt(RENROZOBasicSql.PrintChargenSerienNrSelectCommand(man, "C").ExecuteScalar()))
            job.IstGedruckt = True
            Assert.Equal(-1L, Scalar(man, "SELECT IstGedruckt FROM abaDruckChargenSerienNr WHERE ID = " & id))
            Assert.Null(RENROZOBasicSql.PrintChargenSerienNrSelectCommand(man, "C").ExecuteScalar())
            job.IstGedruckt = False
            Assert.Equal(id, CInt(RENROZOBasicSql.PrintChargenSerienNrSelectCommand(man, "C").ExecuteScalar()))
        End Using
    End Sub

    ' VRNZ-11: after a print the report engine runs the follow-up process, which marks the open protocol rows of the
    ' printed type up to the printed ID as printed.
    <Fact>
    Public Sub FollowUpMarksPrintedProtocolRows()
        Dim file = NewFile()
        Assert.Equal(0, RunHost(file, "process", "FollowUpProcessProtVerarbeitung", "rpDruckArt=1", "intMaxID=4", "rpProtokollTyp=3"))
        Using man = Open(file)
            Assert.Equal("-1,-1,5,0,0", String.Join(",", From i In {1, 2, 3, 4, 5} Select Scalar(man, "SELECT StatusKz FROM tELBELORProtokoll WHERE ID = " & i)))
        End Using
    End Sub

    ' The follow-up process leaves the rows alone without a print type or max ID, and refuses a context that is no
    ' Office Line connection.
    <Fact>
    Public Sub FollowUpWithoutItsVariablesChangesNothing()
        Using man = Open()
            Dim p As New BusinessProcesses.FollowUpProcessProtVerarbeitung
            Dim ctx As New Renlarex.OfficeLine.ControlCenter.Shared.OfficeLineConnectionInfo With {.Mandant = man}
            Dim vars As New Dictionary(Of String, Object) From {{"rpDruckArt", 0}, {"intMaxID", 9}, {"rpProtokollTyp", 3}}
            Assert.True(p.Execute(ctx, vars, Nothing, Nothing))
            vars("rpDruckArt") = 1 : vars("intMaxID") = 0
            Assert.True(p.Execute(ctx, vars, Nothing, Nothing))
            vars("intMaxID") = 9
            Assert.False(p.Execute(New Renlarex.Shared.RealTimeData.Common.ApplicationContext With {.Mandant = man}, vars, Nothing, Nothing))
            Assert.Equal(0L, Scalar(man, "SELECT COUNT(*) FROM tELBELORProtokoll WHERE StatusKz = -1"))
        End Using
    End Sub

    ' COM-02: a COM client creates the traceability basics by ProgId and calls them with the COM Mandant.
    <Fact>
    Public Sub ComClientReachesBasicsByProgId()
        Using man = Open()
            Dim oMan As Object = New Renlarex.OfficeLine.Interop90.Mandant(man)
            Dim bf As Object = CreateObject("draroRel.BasicFunctions")
            Assert.Equal(3, bf.glGetPalettenTan(oMan, "PAL", 3))
            Assert.Equal("BRARARIX", bf.gsVarianteProduktion(oMan))
            Assert.Equal("ELBELORPpsBelege", bf.gsTableFertigungsauftraege(oMan))
            Assert.Equal(4711, bf.glBetriebsnummer(oMan))
            Assert.Equal(12, bf.glCurrentSchichtID(oMan))
            bf.gSetDatumPalettenVerarbeitet(oMan, "AUTO", New DateTime(2026, 12, 18, 10, 0, 0))
            Assert.Equal(New DateTime(2026, 12, 18, 10, 0, 0), bf.gdtGetDatumPalettenVerarbeitet(oMan, "AUTO"))
            Dim en As Object = CreateObject("draroRel.abaEnum")
            Assert.Equal("ELBELORPpsBelege", en.TABLE_FA_BELEGE_PPS)
        End Using
    End Sub

    ' The release-status names come from the company's designations (Undefined named like Ungeprueft, no default); the
    ' merge of release states only ever tightens a released or unchecked status.
    <Fact>
    Public Sub ReleaseStatusNamesAndMerge()
        Using man = Open()
            Assert.Equal("frei", BasicFunctions.FreigabeStatusBezeichnung(man, abaEnum.abaFREIGABE_STATUS.Freigegeben, True))
            Assert.Equal("Gesperrt (Labor)", BasicFunctions.FreigabeStatusBezeichnung(man, abaEnum.abaFREIGABE_STATUS.Gesperrt, False))
            Assert.Equal("", BasicFunctions.FreigabeStatusBezeichnung(man, abaEnum.abaFREIGABE_STATUS.Undefined, True))
        End Using
        Dim S = abaEnum.abaFREIGABE_STATUS.Sonderfreigabe, F = abaEnum.abaFREIGABE_STATUS.Freigegeben
        Dim G = abaEnum.abaFREIGABE_STATUS.Gesperrt, U = abaEnum.abaFREIGABE_STATUS.Ungeprueft
        Assert.Equal(G, BasicFunctions.GetFreigabestatus(F, G))
        Assert.Equal(U, BasicFunctions.GetFreigabestatus(F, U))
        Assert.Equal(F, BasicFunctions.GetFreigabestatus(F, S))
        Assert.Equal(G, BasicFunctions.GetFreigabestatus(G, F))
        Assert.Equal(U, BasicFunctions.GetFreigabestatus(U, F))
        Assert.Equal(S, BasicFunctions.GetFreigabestatus(abaEnum.abaFREIGABE_STATUS.Undefined, S))
    End Sub

    ' Without a production variant the variant read raises the code's own error (the production order table rests on it).
    <Fact>
    Public Sub MissingVariantRaises()
        Using man = Open()
            Using cmd = man.MainDevice.RealConnection().CreateCommand()
                cmd.CommandText = "DELETE FROM ELBELORMandanten WHERE Eigenschaft = 250203919"
                cmd.ExecuteNonQuery()
            End Using
            Dim ex = Assert.ThrowsAny(Of Exception)(Sub() BasicFunctions.GetVarianteProduktion(man))
            Assert.Contains("Variante der Produktion", ex.Message)
        End Using
    End Sub

End Class
