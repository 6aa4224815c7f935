Imports System.Data
Imports belnetor.OfficeLine.Integration
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Xunit

''' <summary>Jobs of 011 (belnetor.OfficeLine.Integration) on the seeds vbb-seed.sql / vbb-pps-seed.sql.</summary>
Public Class IntegrationJobTests

    ' VBB-01: a receipt of 24 pieces A-100 (cartons of 12) on bin HL-01 booked in a new stock job.
    <Fact>
    Public Sub LagerPlatzBuchung_BooksReceiptInJob()
        Using man = TestDatabase.Open()
            Dim buchung = BasicFunctions.CreateLagerPlatzBuchung(man, "A-100", 0, New LagerPosition With {.MengeBasis = 24}, "ZU", "WE 4711", 0, 102)
            Assert.Equal(2D, buchung.MengeLager)
            Assert.Equal(6D, buchung.Einstandspreis)
            Dim job = LagerHelper.GetNewLagerJob(man, New Date(2026, 12, 18), 2026, "Wareneingang")
            Dim errors As New ApplicationStateInfo
            Dim saved, failed As Integer
            LagerHelper.SaveBuchungen(man, job, New List(Of belnetorLagerplatzBuchung) From {buchung}, errors, True, saved, failed)
            Assert.Equal(1, saved)
            Assert.Equal(0, failed)
            Assert.Equal(2D, Convert.ToDecimal(Scalar(man, "SELECT Bestand FROM ELBELORLagerplatzbestaende WHERE PlatzID = 102 AND Artikelnummer = 'A-100'")))
            Assert.Equal("Wareneingang", Scalar(man, "SELECT j.Standardtext FROM ELBELORLagerplatzbuchungen b JOIN ELBELORLagerplatzbuchungenJobs j ON j.Job = b.Job WHERE b.Referenz = 'WE 4711'"))
        End Using
    End Sub

    ' SaveBuchungen: a reference over 31 characters stops the run before anything is booked; no job is an error.
    <Fact>
    Public Sub SaveBuchungen_RejectsLongReferenceAndMissingJob()
        Using man = TestDatabase.Open()
            Dim lang = BasicFunctions.CreateLagerPlatzBuchung(man, "A-100", 0, New LagerPosition With {.MengeBasis = 12}, "ZU", New String("R"c, 32), 0, 102)
            Dim kurz = BasicFunctions.CreateLagerPlatzBuchung(man, "A-100", 0, New LagerPosition With {.MengeBasis = 12}, "ZU", "kurz", 0, 102)
            Dim errors As New ApplicationStateInfo
            Dim saved, failed As Integer
            LagerHelper.SaveBuchungen(man, LagerHelper.GetNewLagerJob(man, New Date(2026, 12, 18), 2026, "x"), New List(Of belnetorLagerplatzBuchung) From {lang, kurz}, errors, True, saved, failed)
            Assert.Equal(0, saved)
            Assert.Equal(1, failed)
            Assert.Contains("zu lang", errors.GetDescriptionSummary())
            Assert.Equal(0L, Convert.ToInt64(Scalar(man, "SELECT COUNT(*) FROM ELBELORLagerplatzbuchungen")))
            Assert.Throws(Of ArgumentNullException)(Sub() LagerHelper.SaveBuchungen(man, Nothing, New List(Of belnetorLagerplatzBuchung) From {kurz}, errors, True))
        End Using
    End Sub

    ' CreateLagerPlatzBuchung: an issue needs a source bin and a transfer both bins (both messages at once); an issue of
    ' an article without withdrawal method takes the whole quantity from stock handle 0; batch duty carries the batches.
    <Fact>
    Public Sub CreateLagerPlatzBuchung_BinAndWithdrawalRules()
        Using man = TestDatabase.Open()
            Assert.Throws(Of OfficeLineException)(Function() BasicFunctions.CreateLagerPlatzBuchung(man, "A-100", 0, New LagerPosition With {.MengeBasis = 12}, "AB", "x", 0, 0))
            Dim beide = Assert.Throws(Of OfficeLineException)(Function() BasicFunctions.CreateLagerPlatzBuchung(man, "A-100", 0, New LagerPosition With {.MengeBasis = 12}, "UM", "x", 0, 0))
            Assert.Equal(2, beide.Message.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).Length)

            Dim abgang = BasicFunctions.CreateLagerPlatzBuchung(man, "A-100", 0, New LagerPosition With {.MengeBasis = 12}, "AB", "x", 102, 0)
            Assert.Equal(0, abgang.AbbuchBestand.BestandsHandle)
            Assert.Equal(1D, abgang.AbbuchBestand.Abbuchmenge)
            Assert.False(abgang.ChargenPflichtigkeit)

            Dim pos As New LagerPosition With {.MengeBasis = 5, .ChargenCollection = New ChargenEintragCollection}
            pos.ChargenCollection.Add(New ChargenEintrag With {.Charge = "CH-01", .Menge = 5})
            Dim charge = BasicFunctions.CreateLagerPlatzBuchung(man, "B-200", 0, pos, "AB", "x", 103, 0)
            Assert.True(charge.ChargenPflichtigkeit)
            Assert.Same(pos.ChargenCollection, charge.ChargenCollection)
            Assert.Equal(0D, charge.AbbuchBestand.Abbuchmenge)
        End Using
    End Sub

    ' VBB-02: picking stores and bins (blocked store only when allowed, base bins), bin names, site lists, batch stock.
    <Fact>
    Public Sub LagerIntegration_Queries()
        Using man = TestDatabase.Open()
            Assert.Equal({"HL"}, LagerIntegration.GetKommissionierLagerorte(man, True, False).ToArray())
            Assert.Equal({"HL", "SP"}, LagerIntegration.GetKommissionierLagerorte(man, True, True).ToArray())
            Assert.Equal({101, 102, 103}, LagerIntegration.GetKommissionierLagerplaetze(man, True, False, False, {" HL "}).ToArray())
            Assert.Equal({101, 201}, LagerIntegration.GetKommissionierLagerplaetze(man, True, True, True).ToArray())
            Assert.Equal(201, LagerIntegration.GetBasisLagerplatzID(man, "SP"))
            Assert.Equal("HL", LagerIntegration.Lagerplatz2Lagerkennung(man, 103))
            Assert.Equal("Regal 2", LagerIntegration.GetLagerplatzBezeichnung(man, 103))
            Assert.Equal("HL;SP", LagerIntegration.Lagerstandort2LagerkennungenList(man, "Nord"))
            Assert.Equal("Nord", LagerIntegration.GetLagerstandort(man, 102))
            Assert.Equal(20D, LagerIntegration.GetChargenBestand(man, "B-200", "CH-02", 103))
            Assert.Equal(30D, LagerIntegration.GetChargenBestand(man, "B-200", "CH-01", 0) + LagerIntegration.GetChargenBestand(man, "B-200", "CH-02", 0))
            Assert.Equal(0S, LagerIntegration.GetSerienNrBestand(man, "B-200", "SN-1", 0))
        End Using
    End Sub

    ' Stock positions per bin: adding to a bin already listed sums the quantities and joins batches and serial numbers;
    ' subtracting reduces the bin and takes its batch quantities and serial numbers out; an unlisted bin is an error.
    <Fact>
    Public Sub LagerPositionen_AddAndSubtract()
        Dim positionen As New LagerPositionCollection
        LagerIntegration.AddLagerPos(positionen, Position(102, "HL-01", 1, "CH-01", "SN-1"))
        LagerIntegration.AddLagerPos(positionen, Position(102, "HL-01", 1, "CH-01", "SN-2"))
        LagerIntegration.AddLagerPos(positionen, Position(103, "HL-02", 1, "CH-02", "SN-3"))
        Assert.Equal(2, positionen.Count)
        Dim hl01 = positionen(0)
        Assert.Equal(2D, hl01.Menge)
        Assert.Equal(2D, hl01.ChargenCollection.Cast(Of ChargenEintrag)().Single().Menge)
        Assert.Equal({"SN-1", "SN-2"}, hl01.SeriennummernEintraege.Cast(Of SeriennummernEintrag)().Select(Function(e) e.Seriennummer).ToArray())

        LagerIntegration.SubstractLagerPositionCollection(positionen, Position(102, "HL-01", 1, "CH-01", "SN-1"))
        Assert.Equal(1D, hl01.Menge)
        Assert.Equal(1D, hl01.ChargenCollection.Cast(Of ChargenEintrag)().Single().Menge)
        Assert.Equal({"SN-2"}, hl01.SeriennummernEintraege.Cast(Of SeriennummernEintrag)().Select(Function(e) e.Seriennummer).ToArray())
        Assert.Throws(Of OfficeLineException)(Function() LagerIntegration.SubstractLagerPositionCollection(positionen, Position(101, "HL", 1, "CH-01", "SN-9")))
    End Sub

    ' Batch collections (Extensions.ChargenEintragCollection): subtracting reduces the batch of that name (case
    ' ignored); a batch the collection lacks is an error unless missing batches are ignored.
    <Fact>
    Public Sub ChargenEintraege_SubstructMissingBatch()
        Dim chargen As New ChargenEintragCollection
        chargen.Add(New ChargenEintrag With {.Charge = "CH-01", .Menge = 5})
        Global.belnetor.OfficeLine.Integration.Extensions.ChargenEintragCollection.Substruct(chargen, New ChargenEintrag With {.Charge = "ch-01", .Menge = 2})
        Assert.Equal(3D, chargen.Cast(Of ChargenEintrag)().Single().Menge)
        Assert.Throws(Of ArgumentNullException)(Sub() Global.belnetor.OfficeLine.Integration.Extensions.ChargenEintragCollection.Substruct(chargen, New ChargenEintrag With {.Charge = "CH-02", .Menge = 1}))
        Global.belnetor.OfficeLine.Integration.Extensions.ChargenEintragCollection.Substruct(chargen, New ChargenEintrag With {.Charge = "CH-02", .Menge = 1}, True, False)
        Assert.Equal(3D, chargen.Cast(Of ChargenEintrag)().Single().Menge)
    End Sub

    ' Pulling from the last batch backwards: a quantity of 0 pulls nothing and leaves the batches, as Pull does.
    <Fact>
    Public Sub ChargenEintraege_PullDescendingZeroPullsNothing()
        Dim chargen As New ChargenEintragCollection
        chargen.Add(New ChargenEintrag With {.Charge = "CH-01", .Menge = 4})
        chargen.Add(New ChargenEintrag With {.Charge = "CH-02", .Menge = 5})
        Assert.Empty(Global.belnetor.OfficeLine.Integration.Extensions.ChargenEintragCollection.PullDescending(chargen, 0))
        Assert.Equal({4D, 5D}, chargen.Cast(Of ChargenEintrag)().Select(Function(c) c.Menge).ToArray())
        Dim gezogen = Global.belnetor.OfficeLine.Integration.Extensions.ChargenEintragCollection.PullDescending(chargen, 6)
        Assert.Equal({"CH-01:1", "CH-02:5"}, gezogen.Cast(Of ChargenEintrag)().Select(Function(c) c.Charge & ":" & c.Menge.ToString("0")).ToArray())
    End Sub

    ' A batch made with the company holds the user fields of class "Charge"; its clone keeps them and takes new values.
    <Fact>
    Public Sub Charge_CloneKeepsUserFields()
        Using man = TestDatabase.Open()
            Dim charge As New Charge(man) With {.Charge = "CH-01", .Menge = 5}
            charge("USER_MaschinenNr") = "M-7"
            Dim kopie = charge.Clone()
            Assert.Equal(Of Object)("M-7", kopie("USER_MaschinenNr"))
            kopie("USER_MaschinenNr") = "M-8"
            Assert.Equal(Of Object)("M-8", kopie("USER_MaschinenNr"))
            Assert.Equal(Of Object)("M-7", charge("USER_MaschinenNr"))
        End Using
    End Sub

    Private Shared Function Position(platz As Integer, kurz As String, menge As Decimal, charge As String, serienNr As String) As LagerPosition
        Dim pos As New LagerPosition With {.PlatzHandle = platz, .Kurzbezeichnung = kurz, .Menge = menge, .MengeBasis = menge}
        pos.ChargenCollection.Add(New ChargenEintrag With {.Charge = charge, .Menge = menge})
        pos.SeriennummernEintraege.Add(New SeriennummernEintrag With {.Seriennummer = serienNr})
        Return pos
    End Function

    ' VBB-03: base, stock and sales units of A-100 (1 carton = 12 pieces, 1 pack = 6, 1 box = 4 packs).
    <Fact>
    Public Sub ArtikelHelper_ConvertsUnits()
        Using man = TestDatabase.Open()
            Dim artikel As New ArtikelHelperOL(man, "A-100", 0, New ApplicationStateInfo)
            Assert.Equal(2D, artikel.GetMenge(24D, ArtikelMengenart.LagerMengeneinheit))
            Assert.Equal(24D, artikel.GetMengeBasis(2D, ArtikelMengenart.LagerMengeneinheit))
            Assert.Equal(4D, artikel.GetMenge(24D, ArtikelMengenart.VerpackungsMengeneinheit))
            Assert.Equal(48D, artikel.GetMengeBasis(2D, ArtikelMengenart.VerpackungsMengeneinheitVK))
            Dim pos = artikel.ToLagerPositionWithArtikelnummer(36D, 102)
            Assert.Equal(3D, pos.Menge)
            Assert.Equal("A-100", pos.Artikelnummer)
            Assert.Equal(0.25D, artikel.GetLetzterMEK())
            Assert.Equal(2S, ArtikelHelperOL.ArtikelChargenPflichtKennzeichen(man, "B-200"))

            Dim calc As New MengeCalculator With {.UmrechnungsfaktorLME = 12, .DezimalstellenLager = 3}
            Assert.Equal(1.5D, calc.GetMenge(18D, ArtikelMengenart.LagerMengeneinheit))
            Assert.Equal(18D, calc.GetMengeBasis(1.5D, ArtikelMengenart.LagerMengeneinheit))
        End Using
    End Sub

    ' Pallet positions compare their collis (019 PalettePosition.Equals): a copy equals its source, a colli with another
    ' quantity does not.
    <Fact>
    Public Sub ColliCollection_EqualsComparesTheCollis()
        Dim quelle As New ColliCollection
        Dim colli = quelle.AddColli(7)
        colli.GRAI = "G-7"
        colli.Menge = 5
        Dim kopie As New ColliCollection
        Dim kopieColli As New Colli
        colli.CopyTo(kopieColli, True)
        kopie.Add(kopieColli)
        Assert.True(quelle.Equals(kopie))
        kopieColli.Menge = 6
        Assert.False(quelle.Equals(kopie))
    End Sub

    ' VBB-04: finishing order 500 (3 pieces) first reports its sub-order 501 (2 kg B-200 per piece = 6 kg onto HL-02);
    ' the variant follows the lot size; a locked order refuses a second session; creating an order stops at the ERP's
    ' PPS licence (PPSAvailable).
    <Fact>
    Public Sub PpsHelpers_SubOrderVariantLockLicence()
        Dim file = TestDatabase.NewFile()
        Using man = TestDatabase.Open(file)
            Dim errors As New ApplicationStateInfo
            Assert.True(PPSIntegration.FertigMeldenUnterFa(man, 500, 3D, errors))
            Assert.Equal(36D, Convert.ToDecimal(Scalar(man, "SELECT Bestand FROM ELBELORLagerplatzbestaende WHERE BestandsID = 900")))
            Assert.Equal(6D, Convert.ToDecimal(Scalar(man, "SELECT Istmenge FROM ELBELORPpsFaBelege WHERE BelID = 501")))
            Assert.Equal("Automatische Fertigmeldung für Fertigungsauftrag 500", Scalar(man, "SELECT Meldung FROM ELBELORPpsRueckmeldungen WHERE BelID = 501"))
            Assert.Equal(0L, Convert.ToInt64(Scalar(man, "SELECT COUNT(*) FROM ELBELORPpsRueckmeldungen WHERE BelID = 500")))

            Assert.Equal("1", PPSIntegration.GetPpsRessourcenKopfVariante(man, "B-200", 0, 50D))
            Assert.Equal("2", PPSIntegration.GetPpsRessourcenKopfVariante(man, "B-200", 0, 150D))
            Assert.Equal("", PPSIntegration.GetPpsRessourcenKopfVariante(man, "", 0, 1D))
            Assert.Equal("1", PPSIntegration.GetPpsRessourcenKopfVariante1(man, "B-200", 0))
            Assert.Equal(103, PPSIntegration.GetFALagerplatzID(man, 501))
            Assert.Equal(1, PPSIntegration.GetFaPosition(man, 500, "B-200", 0, "MA"))

            Scalar(man, "INSERT INTO USysSecurityUser (UserName, Name) VALUES ('hans', 'Hans Lager')")
            Using sema = PPSIntegration.LockFa(man, 500, errors)
                Assert.NotNull(sema)
                Using man2 = TestDatabase.Open(file, "hans")
                    Dim errors2 As New ApplicationStateInfo
                    Assert.Null(PPSIntegration.LockFa(man2, 500, errors2))
                    Assert.Equal(1, errors2.NumberOfErrors)
                End Using
            End Using
            Assert.Throws(Of ArgumentNullException)(Function() PPSIntegration.LockFa(man, 0, errors))

            Assert.False(PPSIntegration.PPSAvailable(man))
            Assert.Null(PPSIntegration.CreateFertigungsauftrag(man, "A-100", 0, "", False, errors))
            Assert.Null(PPSIntegration.PPSGesamtfertigmeldung(man, 500, New LagerPositionWithArtikel, errors))
        End Using
    End Sub

    ' VBB-05: counters of dbo.obvetorGetTan per key; an increment reserves a block of numbers.
    <Fact>
    Public Sub BelnetorTan_CountsPerKey()
        Using man = TestDatabase.Open()
            Assert.Equal(1, BasicFunctions.GetBelnetorTan(man, "Bonus"))
            Assert.Equal(2, BasicFunctions.GetBelnetorTan(man, "Bonus", 5))
            Assert.Equal(7, BasicFunctions.GetBelnetorTan(man, "Bonus"))
            Assert.Equal(1, BasicFunctions.GetBelnetorTan(man, "dbo.obvetorGetTan", "Aktion"))
        End Using
    End Sub

    ' VBB-06 (011): errors first, then warnings, become rows of tELBELORProtokoll with the connection id.
    <Fact>
    Public Sub Protokoll_SavesErrorsThenWarnings()
        Using man = TestDatabase.Open()
            Dim errors As New ApplicationStateInfo
            errors.AppendWarning(25021, "Bestand knapp")
            errors.AppendError(25020, "Lager gesperrt")
            Dim protokoll As New Protokoll
            protokoll.AddErrors(errors, 7, "Lager")
            Assert.Equal({"Lager gesperrt", "Bestand knapp"}, protokoll.Select(Function(p) p.FehlerText).ToArray())
            protokoll.ForEach(Sub(p) p.connId = man.MultiUserServiceMain.ConnectionId)
            ProtokollDataProvider.Save(man, protokoll)
            Assert.Equal(2L, Convert.ToInt64(Scalar(man, "SELECT COUNT(*) FROM tELBELORProtokoll WHERE ProtokollTyp = 7 AND ConnID = " & man.MultiUserServiceMain.ConnectionId)))
            Assert.Equal("True", Scalar(man, "SELECT Text7 FROM tELBELORProtokoll WHERE FehlerID = 25021"))
        End Using
    End Sub

    ' VBB-07: the mail goes to the fixed host "exchange"; with no such host here the failure lands in errors, the
    ' sender falls back to the user's address (an empty sender without one fails at the address), and without an
    ' errors list it is thrown.
    <Fact>
    Public Sub SendMail_ErrorsWhenHostUnreachable()
        Using man = TestDatabase.Open()
            Dim errors As New ApplicationStateInfo
            BasicFunctions.SendMail(man, "", "einkauf@belnetor.test", "", "Bestellung", "Text", "", errors)
            Assert.Equal(1, errors.NumberOfErrors)
            Assert.DoesNotContain("address", errors.GetDescriptionSummary())
            Scalar(man, "UPDATE USysSecurityUser SET EMail = NULL")
            errors = New ApplicationStateInfo
            BasicFunctions.SendMail(man, "", "einkauf@belnetor.test", "", "Bestellung", "Text", "", errors)
            Assert.Contains("address", errors.GetDescriptionSummary())
            Assert.ThrowsAny(Of Exception)(Sub() BasicFunctions.SendMail(man, "lager@belnetor.test", "einkauf@belnetor.test", "", "x", "y", "", Nothing))
        End Using
    End Sub

    ' A document type's user fields (Extensions.BelegartExt) come from the company that asks: two companies in one
    ' process whose sales type VBX has another export mode each get their own.
    <Fact>
    Public Sub BelegartUserProperties_PerCompany()
        Dim modi As New List(Of Object)
        For Each modus In {1, 2}
            Using man = TestDatabase.Open()
                Scalar(man, "INSERT INTO ELBELORVKBelegarten (Kennzeichen, Bezeichnung, USER_ExportModus) VALUES ('VBX', 'Export', " & modus & ")")
                Dim belegart As New Renlarex.OfficeLine.Wawi.BelegBasic.Belegart With {.Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Verkauf, .Kennzeichen = "VBX"}
                modi.Add(Convert.ToInt32(Extensions.BelegartExt.UserProperties(belegart, man)("USER_ExportModus").Value))
            End Using
        Next
        Assert.Equal(New Object() {1, 2}, modi.ToArray())
    End Sub

    ' VBB-08: objects and static calls by "Assembly, Type"; a missing assembly gives Nothing, a missing type throws.
    <Fact>
    Public Sub ObjectFactory_CreatesAndCalls()
        Using man = TestDatabase.Open()
            Const asm As String = "belnetor.OfficeLine.Integration, "
            Assert.IsType(Of MengeCalculator)(ObjectFactory.Create(asm & "belnetor.OfficeLine.Integration.MengeCalculator"))
            Assert.Equal(101, ObjectFactory.ExecuteStaticMethod(asm & "belnetor.OfficeLine.Integration.LagerIntegration", "GetBasisLagerplatzID", man, "HL"))
            Assert.Null(ObjectFactory.ExecuteStaticMethod("Fehlt.Assembly, Fehlt.Typ", "Run"))
            Assert.Throws(Of TypeLoadException)(Function() ObjectFactory.ResolveType(asm & "belnetor.OfficeLine.Integration.Fehlt"))
            Assert.Throws(Of ArgumentOutOfRangeException)(Function() ObjectFactory.ResolveType("OhneKomma"))
        End Using
    End Sub

End Class
