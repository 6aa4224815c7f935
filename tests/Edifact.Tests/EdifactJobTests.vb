Imports System.IO
Imports belnetor.OfficeLine.Wawi.Edifact.Tools
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Shared.Customizing
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Xunit
Imports Zahlungsavis = belnetor.OfficeLine.Pelriro.Zahlungsavis

''' <summary>The EDIFACT tools (013), their COM face (116) and the payment advice (123) on data\edi-seed.sql: invoice 4711
''' of D10000 (GLN 4012345000009) with the record layouts AR100/RG100/PR100 and the incoming layout ZA200.</summary>
Public Class EdifactJobTests

    ''' <summary>The tools after the menu dispatch of mode 102, whose licence check refuses (its box answered with OK):
    ''' that check is what hands the company to the tools.</summary>
    Private Shared Function Opened(man As Mandant) As clsMain
        Dim edi As New clsMain
        Assert.Equal("", AnswerOk(Function() edi.OpenParameters(102, man, Nothing)))
        Return edi
    End Function

    Private Shared Function Satz(edi As clsMain, man As Mandant, art As String) As String
        Dim beleg As New Beleg(man, Erfassungsart.Verkauf)
        Assert.True(beleg.Load(4711))
        Return edi.AusgabeSatzEDI2(beleg, 1, art & "100", 40, art)
    End Function

    ' EDI-01: menu dispatch: mode 110 opens the licence form without a check, 102 (partner master) is refused by the
    ' licence library and hands back no form.
    <Fact>
    Public Sub OpenParameters_LicenceFormOpensOthersRefused()
        Using man = Open()
            Dim edi As New clsMain
            Assert.StartsWith("function:=2;name:=frmabaEDILizenz", edi.OpenParameters(110, man, Nothing))
            Assert.Equal("", AnswerOk(Function() edi.OpenParameters(102, man, Nothing)))
        End Using
    End Sub

    ' EDI-02, EDI-03, EDI-04, EDI-05, EDI-07: the outgoing invoice, delivery-note, order, order-confirmation and
    ' goods-receipt records stop at their licence check (refused): the record stays blank.
    <Theory>
    <InlineData("RG")> <InlineData("LS")> <InlineData("AU")> <InlineData("OR")> <InlineData("WE")>
    Public Sub AusgabeSatz_LicensedTypes_AreRefused(art As String)
        Using man = Open()
            Assert.Equal(Space(40), Satz(Opened(man), man, art))
        End Using
    End Sub

    ' EDI-06: outgoing price-list record PR100 from the document's fields by its layout rows.
    <Fact>
    Public Sub AusgabeSatz_PR_WritesRecordByLayout()
        Using man = Open()
            Assert.Equal("PR100300123    20261215EUR0             ", Satz(Opened(man), man, "PR"))
        End Using
    End Sub

    ' EDI-08: outgoing AR record: constant, number (left, padded), date yyyyMMdd, currency, test flag (0: none set), blanks.
    <Fact>
    Public Sub AusgabeSatz_AR_WritesRecordByLayout()
        Using man = Open()
            Assert.Equal("AR100300123    20261215EUR0             ", Satz(Opened(man), man, "AR"))
        End Using
    End Sub

    ' EDI-06: a layout field FixterminWoche of the header gets the delivery week (year * 100 + DIN week), not the date.
    <Fact>
    Public Sub AusgabeSatz_PR_FixterminWocheWritesWeek()
        Using man = Open()
            Using cmd = man.MainDevice.RealConnection.CreateCommand()
                cmd.CommandText = "UPDATE ELBELORVKBelege SET Liefertermin = '2026-12-15' WHERE Mandant = 1 AND BelID = 4711;" &
                    "INSERT INTO EDI2PRSA (sa, Version, FeldID, Feldname, Von, Laenge, ELBELORTabelle, khkfeldname, Konvertierung, Konstante, Typ) VALUES" &
                    " ('PR101', 1, 1, 'Satzart', 1, 5, NULL, NULL, 999, 'PR101', 'AN'), ('PR101', 1, 2, 'Woche', 6, 6, 'KHKVKBelege', 'FixterminWoche', 0, NULL, 'N')"
                cmd.ExecuteNonQuery()
            End Using
            Dim beleg As New Beleg(man, Erfassungsart.Verkauf)
            Assert.True(beleg.Load(4711))
            Assert.Equal("PR101202651", Opened(man).AusgabeSatzEDI2(beleg, 1, "PR101", 11, "PR"))
        End Using
    End Sub

    ' EDI-09: an incoming order becomes a new document of the company the tools hold; the EDI user fields collected
    ' from its records (only USER_ names, each once) go to the document's user fields of their class (VKBeleg);
    ' here the new document is filled from 4711 so that it has the sales user fields.
    <Fact>
    Public Sub IncomingOrder_NewDocumentGetsEdiUserFields()
        Using man = Open()
            Dim edi = Opened(man)
            Dim felder As New UserDefinedFieldCollection
            edi.AddUserFieldEDI("VKBeleg.USER_Kunde", "K-9", felder)
            edi.AddUserFieldEDI("VKBeleg.USER_Kunde", "K-1", felder)
            edi.AddUserFieldEDI("Kunde", "K-2", felder)
            edi.AddUserFieldEDI("EKBeleg.USER_Kontor", "EK-1", felder)
            Assert.Equal(2, felder.Count)
            Dim beleg = edi.GetNewAbfBeleg(Erfassungsart.eaLieferscheinVK, False)
            Assert.Same(man, beleg.Mandant)
            Assert.True(beleg.Load(4711))
            edi.CopyUserFieldsEdifactToBeleg(man, beleg, felder)
            Assert.Equal("K-9", CStr(beleg.UserProperties("USER_Kunde").Value))
            Assert.True(String.IsNullOrEmpty(CStr(beleg.UserProperties("USER_Kontor").Value)))
        End Using
    End Sub

    ' EDI-17: value lookups on document 4711 and currency conversion into the home currency; a field that is no
    ' column comes back as its own name (error 50895 recorded).
    <Fact>
    Public Sub ValueLookups_DocumentFieldsAndCurrency()
        Using man = Open()
            Dim edi = Opened(man)
            Assert.Equal(300123, CInt(edi.oWertKHKVKBelege(4711, "Belegnummer")))
            Assert.Equal("Kunde Nord GmbH", CStr(edi.oWertKHKVKBelege(4711, "A1Name1")))
            Assert.Equal("KeineSpalte", CStr(edi.oWertKHKVKBelege(4711, "KeineSpalte")))
            Assert.Equal(119D, edi.dUmrechnungCalcEW("EUR", 119D, New Date(2026, 12, 17)))
        End Using
    End Sub

    ' EDI-14: incoming payment advice: the line of data\za-eingang.txt is split by the ZA200 layout into the value fields.
    <Fact>
    Public Sub EingabeSatz_ZA_FillsValueFields()
        Using man = Open()
            Dim edi = Opened(man)
            Dim zeile = File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "za-eingang.txt"))(0)
            Assert.True(edi.EingabeSatzEDI2(zeile, "ZA200", 1, "ZA"))
            Assert.Equal("300123", edi.Wert1String)
            Assert.Equal("20261217", edi.Wert2String)
            Assert.Equal(119.0, edi.Wert1decimal)
        End Using
    End Sub

    ' EDI-16: partner lookups: address from the account and by its number, the company's own address, account from the
    ' GLN, the partner's customer number and GLN for protocol RG.
    <Fact>
    Public Sub PartnerLookups_ByAccountAndGln()
        Using man = Open()
            Dim edi = Opened(man)
            Assert.Equal("Kunde Nord GmbH", edi.AdresseAusKonto("D10000", 1))
            Assert.Equal("KUNDE NORD", edi.AdresseAusNummer(501, 13))
            Assert.Equal("MUEHLE SUED", edi.eigeneAdresse(13))
            Assert.Equal("D10000", edi.FKTILN("4012345000009"))
            Assert.Equal("LIEF-77", edi.KundenNummer1_1("D10000", "RG"))
            Assert.Equal("4012345000009", edi.ILNKunde("D10000", "RG"))
        End Using
    End Sub

    ' EDI-18: automatic frame-contract assignment of an incoming position: D10000's only contract for S-300 has ended
    ' (its 2026 term still runs), so the position gets the "ended" warning and no contract; an article without a contract gets
    ' nothing; a running contract is assigned.
    <Fact>
    Public Sub Rahmenvertrag_EndedContract_WarnsWithoutAssignment()
        Using man = Open()
            Using cmd = man.MainDevice.RealConnection.CreateCommand()
                cmd.CommandText = "INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Basismengeneinheit, Verkaufsmengeneinheit, UmrechnungsfaktorVK, Aktiv) VALUES ('S-300', 1, 'Schraube M10', 'Stk', 'Stk', 1, -1);" &
                    "INSERT INTO ELBELORRahmenvertrag (Id, Mandant, Typ, Bezeichnung1, Artikelnummer, AuspraegungId, Kto, Rahmenmenge, Rahmenpreis, Wkz, Vertragsbeginn, Vertragsende, IstBeendet, Aktiv, UmrechnungsfaktorVKEK, UmrechnungsfaktorVPVKEK)" &
                    " VALUES (900, 1, 'VK', 'Vertrag 2026', 'S-300', 0, 'D10000', 500, 0.2, 'EUR', '2026-01-01', '2026-12-31', -1, -1, 1, 1)"
                cmd.ExecuteNonQuery()
            End Using
            Dim edi = Opened(man)
            Dim beleg As New Beleg(man, Erfassungsart.Verkauf)
            Assert.True(beleg.Load(4711))
            Dim pos As New BelegPosition(beleg) With {.Artikelnummer = "S-300", .Menge = 5, .MengeBasis = 5, .Liefertermin = New Date(2026, 12, 20)}
            edi.RahmenvertragZuordnungAutomatisch(man, beleg, pos)
            Assert.Equal(0, pos.RahmenvertragPositionsHandle)
            Assert.Equal("Artikel S-300: Rahmenvertrag 900 ist beendet.", pos.DataServiceTransfer.RahmenvertragFehler)

            Dim ohne As New BelegPosition(beleg) With {.Artikelnummer = "A-999", .Menge = 1, .MengeBasis = 1, .Liefertermin = New Date(2026, 12, 20)}
            edi.RahmenvertragZuordnungAutomatisch(man, beleg, ohne)
            Assert.True(String.IsNullOrEmpty(ohne.DataServiceTransfer.RahmenvertragFehler))

            ' the running 2027 contract 901 (400 open) is the one current contract of a February position: it is assigned
            Using cmd = man.MainDevice.RealConnection.CreateCommand()
                cmd.CommandText = "INSERT INTO ELBELORRahmenvertrag (Id, Mandant, Typ, Bezeichnung1, Artikelnummer, AuspraegungId, Kto, Rahmenmenge, Rahmenpreis, Wkz, Vertragsbeginn, Vertragsende, IstBeendet, Aktiv, UmrechnungsfaktorVKEK, UmrechnungsfaktorVPVKEK)" &
                    " VALUES (901, 1, 'VK', 'Vertrag 2027', 'S-300', 0, 'D10000', 400, 0.2, 'EUR', '2027-01-01', '2027-12-31', 0, -1, 1, 1)"
                cmd.ExecuteNonQuery()
            End Using
            Dim laufend As New BelegPosition(beleg) With {.Artikelnummer = "S-300", .Menge = 5, .MengeBasis = 5, .Liefertermin = New Date(2027, 2, 10)}
            edi.RahmenvertragZuordnungAutomatisch(man, beleg, laufend)
            Assert.Equal(901, laufend.RahmenvertragPositionsHandle)
        End Using
    End Sub

    ' EDI-19: resetting the EDI locks answers True for a company, False without one.
    <Fact>
    Public Sub EDIReset_ResetsForCompanyOnly()
        Using man = Open()
            Dim edi As New clsMain
            Assert.True(edi.EDIReset(man))
            Assert.False(edi.EDIReset(Nothing))
        End Using
    End Sub

    ' EDI-20: the invoice 4711 (counts positively) transformed into the credit note 4712 (negatively): the target's EDI
    ' flag is cleared; the other way round (source 4712 into 4711) it stays.
    <Fact>
    Public Sub Transform_ClearsEdiFlagOnlyFromPositiveToNegative()
        Using man = Open()
            Dim handler As New GARRITIXHandler
            Dim gutschrift As New Beleg(man, Erfassungsart.Verkauf)
            Assert.True(gutschrift.Load(4712))
            gutschrift.UserProperty("USER_EDIFACTR") = "X"
            Assert.True(handler.Entry(New GarritixContextBelegTransform(man, GarritixDefinitionManager.GarritixListId.belCustomizingTransform, gutschrift, 4711)))
            Assert.Equal("", CStr(gutschrift.UserProperty("USER_EDIFACTR")))

            Dim rechnung As New Beleg(man, Erfassungsart.Verkauf)
            Assert.True(rechnung.Load(4711))
            rechnung.UserProperty("USER_EDIFACTR") = "X"
            Assert.True(handler.Entry(New GarritixContextBelegTransform(man, GarritixDefinitionManager.GarritixListId.belCustomizingTransform, rechnung, 4712)))
            Assert.Equal("X", CStr(rechnung.UserProperty("USER_EDIFACTR")))
        End Using
    End Sub

    ' COM-01: the COM face by CreateObject (ProgId obvetorIEdifactTools90.clsMain), late bound as a VB6 client calls it:
    ' menu dispatch refused, then the AR record of document 4711 and the partner lookup.
    <Fact>
    Public Sub ComFace_CreateObject_DispatchesToTools()
        Using man = Open()
            Dim edi As Object = CreateObject("obvetorIEdifactTools90.clsMain")
            Dim oMan As Object = New Renlarex.OfficeLine.Interop90.Mandant(man)
            Assert.Equal("", AnswerOk(Function() CStr(edi.gsOpenParameters(102, oMan, Nothing))))
            Dim beleg As New Beleg(man, Erfassungsart.Verkauf)
            Assert.True(beleg.Load(4711))
            Dim abf As Object = New Renlarex.OfficeLine.Wawi.BelegEngine.Interop90.AbfBeleg(beleg)
            Assert.Equal("AR100300123    20261215EUR0             ", CStr(edi.AusgabeSatzEDI2(abf, 1, "AR100", 40, "AR")))
            Assert.Equal("D10000", CStr(edi.FKTILN("4012345000009")))
            Assert.True(CBool(edi.gReset(oMan)))
        End Using
    End Sub

    ' VPZA-01: member accounts of an association account stop at the payment-advice licence (refused): nothing found.
    <Fact>
    Public Sub Zahlungsavis_ErmittelnKonten_StopsAtLicence()
        Using man = Open()
            Assert.Equal("", AnswerOk(Function() New Zahlungsavis.clsMain().ErmittelnKonten(man, "D10000")))
        End Using
    End Sub

    ' VPZA-02: the licence check of the payment advice, silent, is refused with the licence library's reason.
    <Fact>
    Public Sub Zahlungsavis_Lizenzpruefung_IsRefused()
        Using man = Open()
            Dim errors As New ApplicationStateInfo
            Assert.False(New Zahlungsavis.abaBasicFunctions().Lizenzpruefung(man, Zahlungsavis.abaEnum.SECURITY_APPS.SECURITY_APP_Zahlungsavis, Nothing, True, errors))
            Assert.NotEqual("", errors.GetDescriptionSummary())
        End Using
    End Sub

End Class
