Imports System.IO
Imports belnetor.OfficeLine.Integration.Pps
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine
Imports Xunit

''' <summary>155 GesamtFM (total completion with retrograde booking) on vpps10.sql + vpps09-seed.sql: order 1001, 10 x P-100
''' from 2 x M-200 each (M-200 booked retrogradely) and operation MONT at AP1; receipt with the total completion, the open
''' remainder booked.</summary>
Public Class PpsGesamtFMTests

    Private Shared ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory

    ' VPPS-09: the runner's chain (order, settings, GesamtFM, Prepare, Execute). The total completion itself is made by
    ' PPSIntegration.PPSGesamtfertigmeldung, which stops at the PPS module licence (PPSAvailable): no completion in the
    ' list, the execution books nothing.
    <Fact>
    Public Sub GesamtFM_Run_StopsAtPpsLicence_NothingBooked()
        Dim file = NewPpsFile()
        Dim out = Runner(file, "--plugin", Path.Combine(Bin, "belnetor.Sage100.Integration.Pps.dll"), "--plugin", Path.Combine(Bin, "belnetor.OfficeLine.Integration.Pps.dll"),
                         "invoke", "belnetor.Sage100.Integration.Pps.FertigungsAuftragProvider.Get", "1001",
                         "--then", "belnetor.OfficeLine.Integration.Pps.RetrogradConfigGesamtRM.new", "$1",
                         "--then", "belnetor.OfficeLine.Integration.Pps.GesamtFM.new", "$2",
                         "--then", "$3.Prepare", "1001", "0", "--then", "$3.PpsGesamtRms", "--then", "$3.Execute", "--then", "$3.Errors")
        Assert.Contains("MaterialZugangArt=" & Rueckmeldung.MaterialZugangArten.Zugang.ToString() & ", MaterialZeitBuchungsArt=", out)   ' a value of several names
        Assert.Contains("$5 $3.PpsGesamtRms = []", out)
        Assert.Contains("$7 $3.Errors = []", out)
        Assert.Contains("Rows written: none", out)
        Using man = Open(file)
            Assert.Equal(0, CInt(man.MainDevice.Lookup.GetValue("COUNT(*)", "ELBELORPpsRueckmeldungen", "Mandant = 1")))
            Assert.Equal(100D, CDec(man.MainDevice.Lookup.GetValue("Bestand", "ELBELORLagerplatzbestaende", "Mandant = 1 AND Artikelnummer = 'M-200'")))
        End Using
    End Sub

    ' VPPS-09 (rules of Prepare): the finished-goods posting books the open remainder on the order's place, marked as used
    ' by the total completion and made automatically; a second Prepare is refused; without receipt no finished-goods posting.
    <Fact>
    Public Sub Prepare_FinishedGoodsPosting_OpenRemainder_UserFields()
        Using man = Open(NewPpsFile())
            Dim fa = belnetor.Sage100.Integration.Pps.FertigungsAuftragProvider.Get(man, 1001)
            Dim fm = New GesamtFM(man, New RetrogradConfigGesamtRM(man, fa))
            fm.Prepare(1001, 0)
            Dim rm = Assert.Single(fm.Rueckmeldungen)
            Assert.Equal(6S, rm.RueckmeldungTyp)
            Assert.Equal(10D, rm.Menge)
            Assert.Equal(10D, rm.MengeGut)
            Assert.Equal(2, rm.LagerplatzHandle)
            Assert.True(CBool(rm.UserProperties(man)("USER_IstVerwendetInGesamtFM").Value))
            Assert.Equal(CShort(RueckmeldungArt.Auto), CShort(rm.UserProperties(man)("USER_RueckmeldungArt").Value))
            Assert.Throws(Of InvalidOperationException)(Sub() fm.Prepare(1001, 0))

            Dim config = New RetrogradConfigGesamtRM(man, fa) With {.MaterialZugangArt = Rueckmeldung.MaterialZugangArten.Keine}
            Dim ohneZugang = New GesamtFM(man, config)
            ohneZugang.Prepare(1001, 0)
            Assert.Empty(ohneZugang.Rueckmeldungen)
        End Using
    End Sub

    ' VPPS-09 (retrograde rule): exchange material always; by article the article's USER_RetrogradBuchen decides; a site that
    ' always books retrogradely books everything, also when the order's site says so; an order without site books by article.
    <Fact>
    Public Sub BookMaPosition_ByModeAndArticle()
        Using man = Open(NewPpsFile())
            Dim fa = belnetor.Sage100.Integration.Pps.FertigungsAuftragProvider.Get(man, 1001)
            Dim config = New RetrogradConfigGesamtRM(man, fa)
            Assert.Equal(RetrogradBuchenModus.Artikelbezogen, config.GetBuchenModus(fa))
            Dim pos = Function(nr As String, art As String) New Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition With {.RessourceNummer = nr, .Materialteileart = art}
            Assert.True(config.BookMaPosition(fa, pos("M-200", "LA")))
            Assert.False(config.BookMaPosition(fa, pos("MONT", "")))
            Assert.True(config.BookMaPosition(fa, pos("MONT", "IT")))
            config.RetrogradBuchenModus = RetrogradBuchenModus.StandortImmerRetrogradBuchen
            Assert.True(config.BookMaPosition(fa, pos("MONT", "")))
            Using cmd = man.MainDevice.RealConnection.CreateCommand()
                cmd.CommandText = "INSERT INTO abaStandorte (Mandant, Standort, ModusRetrogradBuchen) VALUES (1, 'S1', 1)"
                cmd.ExecuteNonQuery()
            End Using
            fa.UserDefinedFields("USER_Standort").Value = "S1"
            Assert.True(New RetrogradConfigGesamtRM(man, fa).BookMaPosition(fa, pos("MONT", "")))
        End Using
    End Sub

    ' VPPS-09 (operation totals): with "target = actual when no feedback" they are booked only while no operation feedback of
    ' the order's work places exists.
    <Fact>
    Public Sub BookAGPositionen_OnlyWithoutOperationFeedback()
        Using man = Open(NewPpsFile())
            Dim fa = belnetor.Sage100.Integration.Pps.FertigungsAuftragProvider.Get(man, 1001)
            Dim config = New RetrogradConfigGesamtRM(man, fa) With {.BehandlungRueckmeldungen = BehandlungRueckmeldungen.sollGleichIstBeiNichtVorhandenerRM}
            Assert.True(config.BookAGPositionen(fa))
            Using cmd = man.MainDevice.RealConnection.CreateCommand()
                cmd.CommandText = "INSERT INTO ELBELORPpsRueckmeldungen (Mandant, BelID, Typ, Arbeitsplatznummer) VALUES (1, 1001, 1, 'AP1')"
                cmd.ExecuteNonQuery()
            End Using
            Assert.False(config.BookAGPositionen(fa))
            config.BehandlungRueckmeldungen = BehandlungRueckmeldungen.officeLinePpsStandard
            Assert.True(config.BookAGPositionen(fa))
        End Using
    End Sub

End Class
