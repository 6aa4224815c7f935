Imports System.Diagnostics
Imports System.IO
Imports System.Threading
Imports belnetor.OfficeLine.Wawi.RENROZO.Seriennummern
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Xunit
Imports SnBasicFunctions = belnetor.OfficeLine.Wawi.RENROZO.Seriennummern.BasicFunctions

''' <summary>The jobs of the VB serial numbers (141) on the company of data\vrnzs-seed.sql: SN-ART with SN1001 (machine M1,
''' on pallet 5101) and SN1002 (machines M1,M2), both unchecked; production order 701 makes SN-ART from ROTOR.</summary>
Public Class SeriennummernJobTests

    Private Const Artikel As String = "SN-ART"

    Private Shared Function Status(man As Renlarex.OfficeLine.Engine.Mandant, seriennummer As String) As Object
        Return Scalar(man, "SELECT abaFreigabeStatus FROM abaSeriennummern WHERE Artikelnummer = 'SN-ART' AND Seriennummer = '" & seriennummer & "'")
    End Function

    ' VRNZ-18: a block reason on SN1001 blocks the serial number and its pallet 5101 (status 1); the full release lifts the
    ' reason and releases both (status 3).
    <Fact>
    Public Sub SperrenUndFreigebenMitPalette()
        Using man = Open()
            Dim errors As New ApplicationStateInfo
            Dim count As Integer = 0
            SeriennummernFunctions.SeriennummerSperrgrundAendern(man, Artikel, 0, "SN1001", False, 5, "Qualitaet", "Nacharbeit", "Kratzer", False, False, True, True, count, errors)
            Assert.Equal(1L, Status(man, "SN1001"))
            Assert.Equal(1L, Scalar(man, "SELECT FreigabeStatus FROM abaPaletten WHERE Versandeinheit = 5101"))
            Assert.Equal(-1L, Scalar(man, "SELECT IstGesperrt FROM abaSeriennummernSperrgruende WHERE Seriennummer = 'SN1001' AND Sperrgrund = 5"))

            count = 0
            SeriennummernFunctions.SeriennummerFreigeben(man, Artikel, 0, "SN1001", False, True, True, count, errors)
            Assert.Equal(0, errors.Count)
            Assert.Equal(3L, Status(man, "SN1001"))
            Assert.Equal(0L, Scalar(man, "SELECT IstGesperrt FROM abaSeriennummernSperrgruende WHERE Seriennummer = 'SN1001' AND Sperrgrund = 5"))
            Assert.Equal(3L, Scalar(man, "SELECT FreigabeStatus FROM abaPaletten WHERE Versandeinheit = 5101"))
        End Using
    End Sub

    ' VRNZ-18: a special release is refused while a block reason is active (5106, nothing written); on an unblocked serial
    ' number it is stored and releases it.
    <Fact>
    Public Sub SonderfreigabeNurOhneAktivenSperrgrund()
        Using man = Open()
            Dim errors As New ApplicationStateInfo
            SeriennummernFunctions.SeriennummerSperrgrundAendern(man, Artikel, 0, "SN1001", False, 5, "", "", "", False, False, True, False, 0, errors)
            SeriennummernFunctions.SeriennummerSonderfreigabeAendern(man, Artikel, 0, "SN1001", True, 3, "Kunde", False, True, False, 0, errors)
            Assert.Equal(5106, errors(0).Number)
            Assert.Equal(0L, Scalar(man, "SELECT COUNT(*) FROM abaSeriennummernSonderfreigaben"))

            SeriennummernFunctions.SeriennummerSonderfreigabeAendern(man, Artikel, 0, "SN1002", True, 3, "Kunde", False, True, False, 0, Nothing)
            Assert.Equal(-1L, Scalar(man, "SELECT Aktiv FROM abaSeriennummernSonderfreigaben WHERE Seriennummer = 'SN1002'"))
            Assert.Equal(3L, Status(man, "SN1002"))
        End Using
    End Sub

    ' VRNZ-18: without the user's right to release serial numbers the release stops with 5105 before it writes.
    <Fact>
    Public Sub FreigabeOhneBerechtigung()
        Using man = Open()
            Execute(man, "INSERT INTO USysSecurityPrivileges (UserName, Mandant, Permission, [Option], Recht, Erlaubt) VALUES ('sa', 1, 'dalnoViaverwaltung.Funktionen.Seriennummer.Freigeben', 'Freigeben', 'R', 0)")
            Dim errors As New ApplicationStateInfo
            SeriennummernFunctions.SeriennummerFreigeben(man, Artikel, 0, "SN1002", False, True, False, 0, errors)
            Assert.Equal(5105, errors(0).Number)
            Assert.Equal(2L, Status(man, "SN1002"))
        End Using
    End Sub

    ' VRNZ-18: inactivating with pallets is refused while a pallet holding the number is in stock (5102 names it);
    ' without pallets the number is flagged inactive.
    <Fact>
    Public Sub InaktivSetzenPrueftPalettenImBestand()
        Using man = Open()
            Dim errors As New ApplicationStateInfo
            Assert.False(SeriennummernFunctions.SeriennummerInaktivSetzen(man, Artikel, 0, "SN1001", errors, True))
            Assert.Equal(5102, errors(0).Number)
            Assert.Contains("5101", errors(0).Description)
            Assert.True(SeriennummernFunctions.SeriennummerInaktivSetzen(man, Artikel, 0, "SN1001", errors, False))
            Assert.Equal(-1L, Scalar(man, "SELECT USER_IstInaktiv FROM abaSeriennummern WHERE Seriennummer = 'SN1001'"))
        End Using
    End Sub

    ' VRNZ-18: a new serial number stops at the licence of the serial-number management (92, refused); setting a serial
    ' number on an article without forcing a new one takes the latest (SN1002).
    <Fact>
    Public Sub NeueSeriennummerBrauchtLizenz()
        Using man = Open()
            Dim errors As New ApplicationStateInfo
            Assert.Null(SeriennummernFunctions.CreateSeriennummer(man, New SeriennummernItem(man, Artikel, 0, ""), False, errors))
            Assert.Contains("Lizenz", errors.GetDescriptionSummary())
            Assert.Equal(2L, Scalar(man, "SELECT COUNT(*) FROM abaSeriennummern WHERE Artikelnummer = 'SN-ART'"))

            Dim item As New SeriennummernItem(man, Artikel, 0, "")
            Assert.True(SeriennummernFunctions.ArtikelSetSeriennummer(man, item))
            Assert.Equal("SN1002", item.Seriennummer)
        End Using
    End Sub

    ' VRNZ-18: the sample label takes the article's printer over the company's (ZEBRA2), report and count from the company;
    ' the queued job is read back; new workstations are added once, case-insensitively.
    <Fact>
    Public Sub ProbenEtikettUndArbeitsplaetze()
        Using man = Open()
            Dim errors As New ApplicationStateInfo
            Dim druck = SeriennummernFunctions.ProbenEtikett(man, Artikel, 0, "SN1002", "", "", 0, False, False, errors)
            Assert.Equal("ZEBRA2", druck.Drucker)
            Assert.Equal("SNETI", druck.Bericht)
            Assert.Equal(2S, druck.AnzahlEtiketten)
            Assert.Equal("S", Scalar(man, "SELECT Kennzeichen FROM abaDruckChargenSerienNr WHERE ChargeSerienNr = 'SN1002'"))
            Assert.Single(SeriennummernFunctions.ProbenEtiketten(man, errors))

            Assert.True(SeriennummernFunctions.SeriennummerAddArbeitsplatz(man, Artikel, 0, "SN1002", "m2,M3"))
            Assert.Equal("M1,M2,M3", Scalar(man, "SELECT USER_MaschinenNr FROM abaSeriennummern WHERE Seriennummer = 'SN1002'"))
        End Using
    End Sub

    ' VRNZ-19: the labels of order 701 draw an SGTIN from the article's EAN and a new serial number, feed back the rotor
    ' withdrawal with its serial R-77 (its pallet 5102 leaves stock) and link R-77 to the new serial number.
    <Fact>
    Public Sub EtikettenFuerFertigungsauftrag()
        Using man = Open()
            Dim helper As New EtikettErstellhelper(man, 701, False)
            helper.Rueckmeldungen(0).Lagerplaetze(0).SeriennummernEintraege.Add(New SeriennummernEintrag With {.Seriennummer = "R-77"})
            helper.Execute()
            Assert.Equal("", helper.Errors.GetDescriptionSummary())
            Assert.Equal("3074F4E4E4424C8000000001", helper.SgtinDestination)
            Dim neu = helper.SeriennummernDestination(0).Seriennummer
            Assert.Equal(neu, Scalar(man, "SELECT Seriennummer FROM abaSeriennummernWareneinsatz WHERE WESeriennummer = 'R-77' AND FABelID = 701"))
            Assert.Equal(4D, Convert.ToDecimal(Scalar(man, "SELECT Bestand FROM ELBELORLagerplatzbestaende WHERE Artikelnummer = 'ROTOR'")))
            Assert.Equal(0L, Scalar(man, "SELECT IstInBestand FROM abaPaletten WHERE Versandeinheit = 5102"))
        End Using
    End Sub

    ' VRNZ-20: a material usage links the rotor serial R-77 to SN1002; the rotor's serial number is recorded first (the
    ' rotor is serial-bound); the same link again writes no second row.
    <Fact>
    Public Sub WareneinsatzJeSeriennummer()
        Using man = Open()
            Dim usage = SnBasicFunctions.BuildWareneinsatzSeriennummerObject(man, Artikel, 0, "SN1002", "ROTOR", 0, "R-77", "eingebaut", New DateTime(2026, 12, 18))
            Assert.True(SnBasicFunctions.InsertWareneinsatzSeriennummer(man, usage))
            Assert.True(SnBasicFunctions.InsertWareneinsatzSeriennummer(man, SnBasicFunctions.BuildWareneinsatzSeriennummerObject(man, Artikel, 0, "SN1002", "ROTOR", 0, "R-77", "", Date.Today)))
            Assert.Equal(1L, Scalar(man, "SELECT COUNT(*) FROM abaSeriennummernWareneinsatz WHERE Seriennummer = 'SN1002' AND WESeriennummer = 'R-77'"))
            Assert.Equal("<System>", Scalar(man, "SELECT MachineID FROM abaSeriennummernWareneinsatz"))
            Assert.Equal(1L, Scalar(man, "SELECT COUNT(*) FROM abaSeriennummern WHERE Artikelnummer = 'ROTOR' AND Seriennummer = 'R-77'"))
        End Using
    End Sub

End Class

''' <summary>VRNZ-26: 173's input dialog (frmSysInput through basNLSConst.ShowSysInput) as Bfct.InputChargennummer opens it, from
''' the host runner in its own process on a private X server (Xvfb :96); the dialog is typed into and answered with xdotool.</summary>
Public Class SysInputDialogTests

    Private Shared ReadOnly Display As New Lazy(Of String)(
        Function()
            Dim xvfb = Process.Start(New ProcessStartInfo("Xvfb", ":96 -screen 0 800x600x24 -nolisten tcp") With {.UseShellExecute = False, .RedirectStandardError = True})
            AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() If Not xvfb.HasExited Then xvfb.Kill()
            AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() If Not xvfb.HasExited Then xvfb.Kill()
            Thread.Sleep(1000)
            Return ":96"
        End Function)

    Private Shared Function XDoTool(args As String) As String
        Dim psi As New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("DISPLAY") = Display.Value
        Using p = Process.Start(psi)
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output.Trim()
        End Using
    End Function

    ''' <summary>Runs InputChargennummer for CH-ART with B7 prefilled, types text into the dialog and presses the button.</summary>
    Private Shared Function Eingabe(text As String, button As String) As String
        Dim psi As New ProcessStartInfo("mono", String.Join(" ", {Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RenlarexHost.exe"), "--db", NewFile(),
            "--plugin", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "belnetor.OfficeLine.Wawi.RENROZO.Chargen.dll"),
            "invoke", "belnetor.OfficeLine.Wawi.RENROZO.Chargen.Bfct.InputChargennummer", "CH-ART", "B7"})) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("DISPLAY") = Display.Value
        Using runner = Process.Start(psi)
            Dim output = runner.StandardOutput.ReadToEndAsync()
            Dim dialog As String = ""
            For i = 1 To 120
                dialog = XDoTool("search --name ""^Chargennummer eingeben$""")
                If dialog <> "" Then Exit For
                Thread.Sleep(500)
            Next
            Assert.NotEqual("", dialog)
            XDoTool("windowfocus --sync " & dialog.Split(ChrW(10))(0))
            XDoTool("key ctrl+a")
            XDoTool("type --delay 50 " & text)
            XDoTool("search --name ""^" & button & "$"" mousemove --window %1 5 5 click 1")
            Assert.True(runner.WaitForExit(60000))
            Return output.Result
        End Using
    End Function

    ' VRNZ-26: OK hands back the entered batch number (result -1); Cancel keeps the prefilled one (result 0).
    <Fact>
    Public Sub OkUndAbbrechen()
        Dim ok = Eingabe("B12-2026", "OK")
        Assert.Contains("InputChargennummer = -1", ok)
        Assert.Contains("charge = ""B12-2026""", ok)

        Dim cancel = Eingabe("B13", "Abbrechen")
        Assert.Contains("InputChargennummer = 0", cancel)
        Assert.Contains("charge = ""B7""", cancel)
    End Sub

End Class
