Imports System.IO
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Xunit

''' <summary>The jobs VPAL-06 … VPAL-11 of 019 on the company of data/vpal-2.sql (delivery notes 2001/2002/2004 of D20000,
''' pre-picking 2003, transport unit PB-TE-2001, pallet production order 2501, article PB-100).</summary>
Public Class PalettenVersandJobTests

    ''' <summary>smtp-sink on 127.0.0.1:2526 (the seed's mail settings) writing each mail into a new folder, for the run of body.</summary>
    Private Shared Function WithSmtpSink(body As Action) As String
        Dim dir = Path.Combine(Path.GetTempPath(), "vpal-mail-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Diagnostics.Process.Start("chmod", "777 " & dir).WaitForExit()
        Dim user = If(Environment.UserName = "root", "-u nobody ", "")
        Using sink = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("/usr/sbin/smtp-sink", $"-a {user}-d {dir}/%H%M%S. 127.0.0.1:2526 10") With {.UseShellExecute = False})
            Try
                For i = 1 To 50
                    Try
                        Using New Net.Sockets.TcpClient("127.0.0.1", 2526)
                        End Using
                        Exit For
                    Catch ex As Net.Sockets.SocketException
                        Threading.Thread.Sleep(100)
                    End Try
                Next
                body()
            Finally
                sink.Kill()
                sink.WaitForExit()
            End Try
        End Using
        Return dir
    End Function

    Private Shared Function TempDir() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "vpal-export-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ' VPAL-06: the load carriers of delivery note 2001: supplier and return rows from abaVKLadungstraeger, the automatic
    ' ones from its pallet (one PB-EURO, a PB-ZWL separator per carton); saving writes the three lists back.
    <Fact>
    Public Sub DocumentLoadCarriersLoadAndSave()
        Using man = Open()
            Dim beleg As New Beleg(man, Erfassungsart.Verkauf)
            Assert.True(beleg.Load(2001))
            Dim container As New LadungstraegerContainer()
            Assert.True(container.Load(man, beleg))
            Assert.Equal(3, container.GetLadungstraegerCol(man, PalettenEnum.AbfLadungstraegerVerursacher.Lief).Cast(Of Ladungstraeger)().Single().Anzahl)
            Assert.Equal(2, container.GetLadungstraegerCol(man, PalettenEnum.AbfLadungstraegerVerursacher.Rueck).Cast(Of Ladungstraeger)().Single().Anzahl)
            Dim auto = container.GetLadungstraegerCol(man, PalettenEnum.AbfLadungstraegerVerursacher.Auto).Cast(Of Ladungstraeger)().ToList()
            Assert.Equal({"PB-EURO", "PB-ZWL"}, auto.Select(Function(l) l.Kennzeichen).OrderBy(Function(k) k).ToArray())
            Assert.True(container.Save(man, Nothing))
            Assert.Equal(4L, CLng(Scalar(man, "SELECT COUNT(*) FROM abaVKLadungstraeger WHERE Mandant = 1 AND BelId = 2001")))
            Assert.Equal(1L, CLng(Scalar(man, "SELECT Anzahl FROM abaVKLadungstraeger WHERE BelId = 2001 AND Verursacher = 0 AND Ladungstraeger = 'PB-ZWL'")))
        End Using
    End Sub

    ' VPAL-06: a separator counted per carton layer comes as often as the pallet has layers times its factor.
    <Fact>
    Public Sub SeparatorsPerLayerFollowTheLayers()
        Using man = Open()
            Execute(man, "UPDATE abaVKPalettenLadungstraeger SET Berechnungsart = 1, AnzahlFaktor = 2 WHERE BelID = 2001 AND Ladungstraeger = 'PB-ZWL'")
            Execute(man, "UPDATE abaVKPalettenPos SET AnzahlLagen = 5 WHERE BelID = 2001")
            Dim beleg As New Beleg(man, Erfassungsart.Verkauf)
            Assert.True(beleg.Load(2001))
            Dim container As New LadungstraegerContainer()
            Assert.True(container.Load(man, beleg))
            Dim zwl = container.GetLadungstraegerCol(man, PalettenEnum.AbfLadungstraegerVerursacher.Auto).Cast(Of Ladungstraeger)().Single(Function(l) l.Kennzeichen = "PB-ZWL")
            Assert.Equal(10, zwl.Anzahl)
        End Using
    End Sub

    ' VPAL-07: the label configuration of PB-100 for D20000: the account row overrides label, printer and count, and its
    ' separator row replaces the article's carrier; saving the account row keeps a changed printer.
    <Fact>
    Public Sub LabelConfigOfAccount()
        Using man = Open()
            Dim config = EtikettenConfigDataProvider.GetConfig(man, "PB-100", 0, "D20000", True, False)
            Assert.Equal("D20000", config.Kto)
            Assert.Equal("PAL_D20000", config.PalettenetikettName)
            Assert.Equal("ZEBRA2", config.PalettenetikettDrucker)
            Assert.Equal(2, config.PalettenetikettAnzahl)
            Assert.Equal(12, config.StckLage)
            Assert.Equal("", config.Ladungstraeger.Kennzeichen)
            Dim zwl = config.Lagentrenner.Cast(Of Ladungstraeger)().Single()
            Assert.Equal("PB-ZWL", zwl.Kennzeichen)
            Assert.Equal(2, zwl.AnzahlFaktor)

            Dim konto = EtikettenConfigDataProvider.ReadConfigKonto(man, "PB-100", 0, "D20000")
            konto.PalettenetikettDrucker = "ZEBRA9"
            EtikettenConfigDataProvider.SaveConfigKonto(man, konto)
            Assert.Equal("ZEBRA9", CStr(Scalar(man, "SELECT PalettenetikettDrucker FROM abaPalEtikettenConfig WHERE Kto = 'D20000' AND Artikelnummer = 'PB-100'")))
        End Using
    End Sub

    ' VPAL-07: an account without its own row gets the '*' row and keeps the article's pallet carrier.
    <Fact>
    Public Sub LabelConfigFallsBackToEveryAccountRow()
        Using man = Open()
            Dim config = EtikettenConfigDataProvider.GetConfig(man, "PB-100", 0, "D29999", True, False)
            Assert.Equal("*", config.Kto)
            Assert.Equal("PAL_STD", config.PalettenetikettName)
            Assert.Equal("PB-EURO", config.Ladungstraeger.Kennzeichen)
            Assert.Empty(config.Lagentrenner)
        End Using
    End Sub

    ' VPAL-08: the pallets of delivery note 2001 go to a file (heading and one line per pallet batch), each line is
    ' logged, the pallet gets the new transport unit and the file is mailed to the recipient's contact "Palettenexport".
    <Fact>
    Public Sub DocumentPalletsExportedAndMailed()
        Using man = Open()
            Dim dir = TempDir()
            Dim datei = Path.Combine(dir, "pal_$BelID$.txt")
            Dim exportBelegId As Integer = 0
            Dim ok As Boolean
            Dim mails = WithSmtpSink(Sub() ok = ExportHelper.ExportBelegPaletten2(man, 2001, Erfassungsart.Verkauf, exportBelegId, datei))
            Assert.True(ok)
            Dim lines = File.ReadAllLines(Path.Combine(dir, "pal_2001.txt"))
            Assert.Equal(2, lines.Length)
            Assert.StartsWith("BelID;Vorgang;Belegnummer;A0Empfaenger;", lines(0))
            Dim te = CStr(Scalar(man, "SELECT Transporteinheit FROM abaPaletten WHERE Versandeinheit = 340123450000002018"))
            Assert.Equal($"{exportBelegId};0;2001;D20000;20261218;;;;1;PB-100;0;Emmentaler 1 kg;340123450000002018;2026;202612150000;60;PB-CH-2001;202612150000;20270315;  ;{te};2501", lines(1))
            Assert.Equal("PB-CH-2001", CStr(Scalar(man, $"SELECT Charge FROM abaPalettenExportProtokoll WHERE BelID = {exportBelegId} AND BelPosID = 1")))
            Assert.NotNull(Scalar(man, $"SELECT ExportiertDatum FROM abaTransporteinheiten WHERE Transporteinheit = '{te}'"))
            Dim mail = File.ReadAllText(Directory.GetFiles(mails).Single())
            Assert.Contains("To: lager@kaeserei.test", mail)
            Assert.Contains("Subject: Paletten", mail)
            Assert.Contains("filename=pal_2001.txt", mail)
        End Using
    End Sub

    ' VPAL-08: the recipient placeholder of the file name takes the document's account D20000.
    <Fact>
    Public Sub DocumentPalletsExportedUnderRecipientAccount()
        Using man = Open()
            Dim dir = TempDir()
            Dim ok As Boolean
            WithSmtpSink(Sub() ok = ExportHelper.ExportBelegPaletten2(man, 2001, Erfassungsart.Verkauf, 0, Path.Combine(dir, "pal_$A0Empfaenger$.txt")))
            Assert.True(ok)
            Assert.True(File.Exists(Path.Combine(dir, "pal_D20000.txt")))
        End Using
    End Sub

    ' VPAL-08: the closed transport unit PB-TE-2001 goes to the file named at its target storage as fixed-width lines
    ' and is mailed to the storage's address; the unit gets its export date.
    <Fact>
    Public Sub TransportUnitExportedToStorageFile()
        Using man = Open()
            Dim dir = TempDir()
            Dim datei = Path.Combine(dir, "te_$&$.txt")
            Dim errors As New ApplicationStateInfo
            Dim ok As Boolean
            Dim mails = WithSmtpSink(Sub() ok = ExportHelper.TransporteinheitExport(man, "PB-TE-2001", True, 0, datei, 0, "", True, errors))
            Assert.True(ok, errors.GetDescriptionSummary())
            Dim line = File.ReadAllLines(Path.Combine(dir, "te_PB-TE-2001.txt")).Single()
            Assert.StartsWith("PB-TE-20340123450000002025         PB-100000000048  2026121600002027031620", line)
            Assert.EndsWith("PB-CH-2002      2502", line)
            Assert.NotNull(Scalar(man, "SELECT ExportiertDatum FROM abaTransporteinheiten WHERE Transporteinheit = 'PB-TE-2001'"))
            Assert.Contains("To: lager-pbl@firma.test", File.ReadAllText(Directory.GetFiles(mails).Single()))
        End Using
    End Sub

    ' VPAL-08: a transport unit that is not closed yet is refused before any file is written.
    <Fact>
    Public Sub OpenTransportUnitIsNotExported()
        Using man = Open()
            Execute(man, "UPDATE abaTransporteinheiten SET GeschlossenDatum = NULL WHERE Transporteinheit = 'PB-TE-2001'")
            Dim dir = TempDir()
            Dim errors As New ApplicationStateInfo
            Assert.False(ExportHelper.TransporteinheitExport(man, "PB-TE-2001", True, 0, Path.Combine(dir, "te.txt"), 0, "", True, errors))
            Assert.Contains("Transporteinheit 'PB-TE-2001' ist noch nicht geschlossen.", errors.GetDescriptionSummary())
            Assert.Empty(Directory.GetFiles(dir))
        End Using
    End Sub

    ' VPAL-09: the SSCC-96 of pallet 2025 with the company prefix 4012345 (header 49, filter 2, partition 5, serial padded
    ' to 10 digits, 7 unallocated), through the host runner, and split back into its parts.
    <Fact>
    Public Sub Sscc96BuiltAndSplit()
        Dim file = NewFile()
        Dim out As New StringWriter()
        Dim stdout = Console.Out
        Console.SetOut(out)
        Try
            Assert.Equal(0, RunHost(file, "invoke", "belnetor.OfficeLine.Wawi.RENROZO.Paletten.RFID.GetRFID_SSCC96", "2025"))
        Finally
            Console.SetOut(stdout)
        End Try
        Assert.Contains("GetRFID_SSCC96 = ""4925401234500000020250000000""", out.ToString())

        Dim header = "", filter = "", partition = "", prefix = "", serial = "", rest = ""
        Dim errors As New ApplicationStateInfo
        Call New RFID().ParseRFID_SSCC96("4925401234500000020250000000", header, filter, partition, prefix, serial, rest, errors)
        Assert.Equal(0, errors.Count)
        Assert.Equal({"49", "2", "5", "4012345", "0000002025", "0000000"}, {header, filter, partition, prefix, serial, rest})
    End Sub

    ' VPAL-09: a filter value above 8 cannot be an SSCC-96; a company prefix shorter than 6 digits is refused.
    <Fact>
    Public Sub Sscc96RejectsFilterAndShortPrefix()
        Dim header = "", filter = "", partition = "", prefix = "", serial = "", rest = ""
        Dim errors As New ApplicationStateInfo
        Call New RFID().ParseRFID_SSCC96("4995401234500000020250000000", header, filter, partition, prefix, serial, rest, errors)
        Assert.Contains("Invalid Filter Value", errors.GetDescriptionSummary())
        Assert.Equal("", prefix)
        Dim prefixErrors As New ApplicationStateInfo
        Assert.False(New RFID().ValidateCompanyPrefix_SSCC96("40123", prefixErrors))
        Assert.Contains("mindestens 6 Zeichen", prefixErrors.GetDescriptionSummary())
    End Sub

    ' VPAL-10: pallet 2032 of pallet order 2501 is booked into stock on place 2001 as finished goods of internal order
    ' 2601 (the licence option queried in Init answers no; the code only keeps that answer); order and components drop to
    ' the rest.
    <Fact>
    Public Sub FinishedGoodsPalletBookedIntoStock()
        Using man = Open()
            Dim pal = PalettenDataProvider.GetPalette(man, New PalettenCollection(man, Nothing, Nothing), "340123450000002032", 2026S)
            Dim ifa As New abaIFA()
            ifa.Initialize(man, Nothing, True)
            Assert.True(ifa.Init(2501, False, False), ifa.Errors.GetDescriptionSummary())
            Assert.True(ifa.Fertigmeldung(pal), ifa.Errors.GetDescriptionSummary())
            Assert.Equal(60D, CDec(Scalar(man, "SELECT Bestand FROM ELBELORLagerplatzbestaende WHERE PlatzID = 2001 AND Artikelnummer = 'PB-100'")))
            Assert.Equal("ZF", CStr(Scalar(man, "SELECT Bewegungsart FROM ELBELORLagerplatzbuchungen WHERE ZielLPKennung = 2001 AND Artikelnummer = 'PB-100'")))
            Assert.Equal(60D, CDec(Scalar(man, "SELECT MengeBasis FROM KHKIFAuftraege WHERE BelID = 2601")))
            Assert.Equal(72D, CDec(Scalar(man, "SELECT MengeBasis FROM KHKIFAuftraegeStuecklisten WHERE BelID = 2601")))
        End Using
    End Sub

    ' VPAL-10: two pallets completed on one order object (60 and 30 pieces): the internal order drops by both to 30, its
    ' component to 30 * 1.2 = 36, and the pallet order's actual quantity rises by both to 90.
    <Fact>
    Public Sub TwoFinishedGoodsPalletsLowerTheOrderByBoth()
        Using man = Open()
            Dim ifa As New abaIFA()
            ifa.Initialize(man, Nothing, True)
            Assert.True(ifa.Init(2501, False, False), ifa.Errors.GetDescriptionSummary())
            For Each ve In {"340123450000002032", "340123450000002049"}
                Dim pal = PalettenDataProvider.GetPalette(man, New PalettenCollection(man, Nothing, Nothing), ve, 2026S)
                Assert.True(ifa.Fertigmeldung(pal), ifa.Errors.GetDescriptionSummary())
            Next
            Assert.Equal(30D, CDec(Scalar(man, "SELECT MengeBasis FROM KHKIFAuftraege WHERE BelID = 2601")))
            Assert.Equal(36D, CDec(Scalar(man, "SELECT MengeBasis FROM KHKIFAuftraegeStuecklisten WHERE BelID = 2601")))
            Assert.Equal(90D, CDec(Scalar(man, "SELECT Istmenge FROM abaPalettenFertigungsAuftraege WHERE BelID = 2501")))
        End Using
    End Sub

    ' VPAL-10: a pallet order without an internal production order cannot be initialised.
    <Fact>
    Public Sub UnknownPalletOrderIsRefused()
        Using man = Open()
            Dim ifa As New abaIFA()
            ifa.Initialize(man, Nothing, True)
            Assert.False(ifa.Init(2599, False, False))
            Assert.Equal(5006, ifa.Errors.Cast(Of ApplicationStateInfoItem)().Single().Number)
        End Using
    End Sub

    ' VPAL-11: delivery note 2004 takes the stock pallets of pre-picking 2003 of its process line; the line is split by
    ' storage place (30 on place 2001, 18 on place 2002).
    <Fact>
    Public Sub PrePickedPalletsFillAndSplitTheLine()
        Using man = Open()
            Dim beleg As New Beleg(man, Erfassungsart.Verkauf)
            Assert.True(beleg.Load(2004))
            Call New BelegTransformVorkommisionierungHandler(man).SynchMitPalettenVonVorkommissionierung(beleg)
            Dim byPlace = beleg.Positionen.ToDictionary(Function(p) p.Lagerplatz.Single().PlatzHandle, Function(p) p.MengeBasis)
            Assert.Equal(2, byPlace.Count)
            Assert.Equal(30D, byPlace(2001))
            Assert.Equal(18D, byPlace(2002))
        End Using
    End Sub

End Class
