Imports System.IO
Imports belnetor.OfficeLine.Wawi.Verleihung
Imports belnetor.OfficeLine.Wawi.Verleihung.GARRITIX
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Shared.Customizing
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Xunit
Imports L = Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId

''' <summary>Rental jobs of 127/135 (VVLH-01…05) on the seed vlh-seed.sql: delivery note 7001 (5 x LT-EURO in two lots),
''' delivery note 7002 with the booked rental job 501, the open job 500, D10000's rental stock of 12.</summary>
Public Class VerleihungJobTests

    ''' <summary>The host runner with 127's GARRITIX plug-in on the database file.</summary>
    Private Shared Function Runner(file As String, ParamArray args As String()) As Integer
        Dim plugin = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "belnetor.OfficeLine.Wawi.Verleihung.GARRITIX.dll")
        Try
            Return RenlarexHost.Program.Main({"--db", file, "--plugin", plugin}.Concat(args).ToArray())
        Finally
            GarritixDefinitionManager.Clear()
        End Try
    End Function

    Private Shared Function Wert(file As String, sql As String) As Decimal
        Using man = TestDatabase.Open(file)
            Return Convert.ToDecimal(If(Scalar(man, sql), 0D))
        End Using
    End Function

    ' VVLH-01: saving delivery note 7001 posts the lot provisions (deposit 3 and 2 x 12.346, freight 3 x 1.50) with cost
    ' centre/unit and keeps the journal numbers on the lot rows; its new rental job stops at the licence (190 refuses).
    <Fact>
    Public Sub BelegSpeichern_BooksLotProvisions()
        Dim file = TestDatabase.NewFile()
        Assert.Equal(0, Runner(file, "garritix", "Beleg_Speichern", "BelID=7001"))
        Assert.Equal(66.23D, Wert(file, "SELECT SUM(Betrag) FROM ELBELORBuchungsjournal WHERE KontoSoll IN ('1590', '1591')"))
        Assert.Equal(3D, Wert(file, "SELECT COUNT(*) FROM ELBELORKostenbuchungen WHERE Kostenstelle = 'KST-100' AND Kostentraeger = 'KTR-100'"))
        Assert.Equal(2D, Wert(file, "SELECT FibuTanFraht FROM abaVerleihBelegPositionenPartie WHERE Partie = 'P-2612-01'"))
        Assert.Equal(2D, Wert(file, "SELECT COUNT(*) FROM abaVerleihbuchungenJobs"))
        Assert.Equal(0D, Wert(file, "SELECT COUNT(*) FROM ELBELORVKBelege WHERE BelID = 7001 AND USER_VerleihJobID <> 0"))
    End Sub

    ' VVLH-02: opening delivery note 7002 takes its booked job 501 back (D10000's stock 12 -> 8, job and movement
    ' gone); opening 7001 after its save takes its journal entries and lot rows back.
    <Fact>
    Public Sub BelegOeffnen_UndoesRentalAndLotBookings()
        Dim file = TestDatabase.NewFile()
        Assert.Equal(0, Runner(file, "garritix", "BelegDatenOeffnen", "BelID=7002"))
        Assert.Equal(8D, Wert(file, "SELECT Bestand FROM abaVerleihbestaende WHERE Empfaenger = 'D10000'"))
        Assert.Equal(0D, Wert(file, "SELECT COUNT(*) FROM abaVerleihbuchungen WHERE Job = 501"))
        Assert.Equal(0D, Wert(file, "SELECT COUNT(*) FROM abaVerleihbuchungenJobs WHERE Job = 501"))

        Assert.Equal(0, Runner(file, "garritix", "Beleg_Speichern+Transaktionen_Storno", "BelID=7001"))
        Assert.Equal(0D, Wert(file, "SELECT COUNT(*) FROM ELBELORBuchungsjournal"))
        Assert.Equal(0D, Wert(file, "SELECT COUNT(*) FROM abaVerleihBelegPositionenPartie WHERE BelID = 7001"))
    End Sub

    ' VVLH-03: a transformed document and a new position start without rental ids; copied positions get the lots.
    <Fact>
    Public Sub TransformNewAndCopy_ResetIdsCopyLots()
        Using man = TestDatabase.Open()
            Dim handler As New GARRITIXHandler
            Dim beleg As New Beleg(man, Erfassungsart.Verkauf)
            Assert.True(beleg.Load(7002))
            Assert.Equal(501, CInt(beleg.UserProperty(abaEnum.FIELD_VERLEIH_JOB_ID)))
            Assert.True(handler.Entry(New GarritixContextBelegTransform(man, L.VerkaufBelegToLieferschein, beleg, 0)))
            Assert.Equal(0, CInt(beleg.UserProperty(abaEnum.FIELD_VERLEIH_JOB_ID)))

            Dim ls As New Beleg(man, Erfassungsart.Verkauf)
            Assert.True(ls.Load(7001))
            Dim pos = ls.Positionen(0)
            pos.UserDefinedProperty(abaEnum.FIELD_VERLEIH_BUCHUNG_ID) = 9001
            Assert.True(handler.Entry(New GarritixContextBelegPosition(man, L.VK_POS_Zeile_Neu, pos)))
            Assert.Equal(0, CInt(pos.UserDefinedProperty(abaEnum.FIELD_VERLEIH_BUCHUNG_ID)))

            Dim kopie As New BelegPosition(ls) With {.Artikelnummer = "LT-EURO", .Menge = 5, .MengeBasis = 5}
            Assert.True(handler.Entry(New GarritixContextBelegPositionCopy(man, L.PositionsKopieren_VK_rechterlinker, pos, kopie)))
            Assert.Equal({"P-2612-01:3", "P-2612-02:2"},
                         PartieDataProvider.GetPartieCollection(man, kopie).Cast(Of ChargenEintrag)().Select(Function(c) c.Charge & ":" & CInt(c.Menge)).ToArray())
        End Using
    End Sub

    ' VVLH-04: the position print fills the lot table, the footer print the customer's rental stock with its load
    ' carrier, in the Access print database (DAO stand-in), for print job 17 of connection 1.
    <Fact>
    Public Sub Print_FillsLotAndStockTables()
        Dim file = TestDatabase.NewFile()
        Dim printDb = Path.Combine(Path.GetTempPath(), "vlh-print-" & Guid.NewGuid().ToString("N") & ".db")
        RenlarexHost.HostSession.CreateDatabase(printDb, 1, RenlarexHost.HostSession.DefaultUser)
        Using conn As New Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & printDb)
            conn.Open()
            Using cmd = conn.CreateCommand()
                cmd.CommandText = IO.File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "vlh-print.sql"))
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Assert.Equal(0, Runner(file, "garritix", "PrintVKArtikelpos+PrintVKFusstext", "BelID=7001", "PrintDataBase=" & printDb))
        Using conn As New Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & printDb)
            conn.Open()
            Using cmd = conn.CreateCommand()
                cmd.CommandText = "SELECT group_concat(Partie || ':' || CAST(Menge AS int) || ':' || ME || ':' || ID, ' ') FROM abaTblPrintVerleihBelPosPartie"
                Assert.Equal("P-2612-01:3:Stk:17 P-2612-02:2:Stk:17", cmd.ExecuteScalar())
                cmd.CommandText = "SELECT Artikelnummer || ':' || Ladungstraeger || ':' || CAST(Bestand AS int) FROM abaTblPrintVerleihbestand"
                Assert.Equal("LT-EURO:EURO:12", cmd.ExecuteScalar())
            End Using
        End Using
    End Sub

    ' VVLH-05: movements into job 500: an issue booked online raises D10000's stock, an offline one waits until the job
    ' (or all open movements of the recipient) is processed; deleting the job takes every booked movement back; a new job stops at the licence check.
    <Fact>
    Public Sub Verleihbuchungen_AddProcessDeleteInit()
        Using man = TestDatabase.Open()
            Dim vb As New Verleihbuchungen
            Assert.True(vb.AbfVerleihbuchungJobAddItem(man, Ausgabe(3D, True)))
            Assert.Equal(15D, Bestand(man))
            Assert.True(vb.AbfVerleihbuchungJobAddItem(man, Ausgabe(2D, False)))
            Assert.Equal(15D, Bestand(man))
            vb.AbfVerleihbuchungenJobProcess(man, 500, Nothing)
            Assert.Equal(17D, Bestand(man))
            Assert.Equal(0L, Convert.ToInt64(Scalar(man, "SELECT COUNT(*) FROM abaVerleihbuchungen WHERE Job = 500 AND Status <> 0")))
            Assert.True(vb.AbfVerleihbuchungJobAddItem(man, Ausgabe(1D, False)))
            vb.AbfVerleihbuchungenVerleihProcess(man, "D10000", Nothing)
            Assert.Equal(18D, Bestand(man))

            Dim errors As New ApplicationStateInfo
            Assert.True(vb.AbfVerleihbuchungJobDelete(man, 500, True, errors), errors.GetDescriptionSummary())
            Assert.Equal(12D, Bestand(man))
            Assert.Equal(0L, Convert.ToInt64(Scalar(man, "SELECT COUNT(*) FROM abaVerleihbuchungenJobs WHERE Job = 500")))

            errors = New ApplicationStateInfo
            Assert.Equal(0, vb.AbfVerleihbuchungJobInit(man, 1, New Date(2026, 12, 18), "LS 1", "", 0, 8, Nothing, errors, True))
            Assert.Equal(1, errors.NumberOfErrors)
        End Using
    End Sub

    ' AddItem rules: no recipient, or lots that do not add up to the quantity, store the movement unbooked with its
    ' message; quantity 0 stores nothing; a return lowers the stock.
    <Fact>
    Public Sub Verleihbuchung_Checks()
        Using man = TestDatabase.Open()
            Dim vb As New Verleihbuchungen
            Dim ohneEmpfaenger = Ausgabe(1D, True)
            ohneEmpfaenger.Empfaenger = ""
            Assert.True(vb.AbfVerleihbuchungJobAddItem(man, ohneEmpfaenger))
            Assert.Contains("Empfänger", ohneEmpfaenger.Meldungen)

            Scalar(man, "UPDATE ELBELORArtikel SET USER_VerleihungPartiepflicht = -1 WHERE Artikelnummer = 'LT-EURO'")
            Dim partie = Ausgabe(4D, True)
            partie.PartieCollection.Add(New ChargenEintrag With {.Charge = "P-2612-01", .Menge = 3})
            Assert.True(vb.AbfVerleihbuchungJobAddItem(man, partie))
            Assert.False(partie.Online)
            Assert.Contains("P-2612", partie.PartieCollection(0).Charge)
            Assert.Equal(12D, Bestand(man))
            Assert.Equal(2L, Convert.ToInt64(Scalar(man, "SELECT COUNT(*) FROM abaVerleihbuchungen WHERE Job = 500 AND Status <> 0")))

            Assert.True(vb.AbfVerleihbuchungJobAddItem(man, Ausgabe(0D, True)))
            Assert.Equal(2L, Convert.ToInt64(Scalar(man, "SELECT COUNT(*) FROM abaVerleihbuchungen WHERE Job = 500")))

            Scalar(man, "UPDATE ELBELORArtikel SET USER_VerleihungPartiepflicht = 0 WHERE Artikelnummer = 'LT-EURO'")
            Dim ruecknahme = Ausgabe(5D, True)
            ruecknahme.Kennung = 2
            Assert.True(vb.AbfVerleihbuchungJobAddItem(man, ruecknahme))
            Assert.Equal(7D, Bestand(man))
        End Using
    End Sub

    Private Shared Function Ausgabe(menge As Decimal, online As Boolean) As Verleihbuchung
        Return New Verleihbuchung With {.Job = 500, .Kennung = 1, .Artikelnummer = "LT-EURO", .Empfaenger = "D10000",
                                         .MengeBasis = menge, .Online = online, .dtBewegungsdatum = New Date(2026, 12, 18), .Referenz = "LS 4711"}
    End Function

    Private Shared Function Bestand(man As Mandant) As Decimal
        Return Convert.ToDecimal(Scalar(man, "SELECT Bestand FROM abaVerleihbestaende WHERE Empfaenger = 'D10000' AND Artikelnummer = 'LT-EURO'"))
    End Function

End Class
