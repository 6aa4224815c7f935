Imports belnetor.OfficeLine.Wawi.RENROZO.Print
Imports belnetor.OfficeLine.Wawi.RENROZO.Print.PrintAddIn
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Xunit

''' <summary>The print data of pallets, load carriers and batches (140) on the company of data/vprt-1.sql: delivery note 7001
''' (VPR) with PR-100 60 pieces of batch PR-CH-1 on pallet 7001, load carriers PR-EURO 3 delivered / 1 taken back, the
''' analysis certificate printed by print process 70.</summary>
Public Class PrintJobTests
    Implements IDisposable

    Private Const Print As String = "belnetor.OfficeLine.Wawi.RENROZO.Print.PrintAddIn."

    ' each test's own copies of the company and print databases, removed afterwards
    Private ReadOnly _file As String = NewFile()
    Private ReadOnly _print As String = NewPrintFile()

    Public Sub Dispose() Implements IDisposable.Dispose
        Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools()
        IO.File.Delete(_file)
        IO.File.Delete(_print)
    End Sub

    Private Function Fire(listIds As String, ParamArray more As String()) As Integer
        Return RunHost(_file, {"garritix", listIds, "BelID=7001", "Belegdruck=1", "InfodruckHandle=5"}.Concat(more).ToArray())
    End Function

    ' VPRT-01 (128 invoice print start): the document's pallets and its load carriers, the supplier's (1) and the returned
    ' ones (2), into the print run's temporary tables; the delivery note books out (-1), so the captions are swapped.
    <Fact>
    Public Sub InvoicePrintStart_WritesPalletsAndLoadCarriers()
        Assert.Equal(0, Fire("128", "CurrentTableItemIndex=1"))
        Assert.Equal(7001L, CLng(Scalar(_file, "SELECT PalID FROM tAbaPrintPalettenVK WHERE BelPosID = 0 AND InfodruckId = 5")))
        Assert.Equal("340123450000007013", CStr(Scalar(_file, "SELECT Versandeinheit FROM tAbaPrintPalettenFormatiertVK")))
        Assert.Equal("3:Rückgabe", CStr(Scalar(_file, "SELECT Anzahl || ':' || VerursacherBezeichnung FROM tAbaPrintLadungstraegerVK WHERE Verursacher = 1")))
        Assert.Equal("1:Lieferung", CStr(Scalar(_file, "SELECT Anzahl || ':' || VerursacherBezeichnung FROM tAbaPrintLadungstraegerVK WHERE Verursacher = 2")))
        Assert.Equal(1L, CLng(Scalar(_file, "SELECT COUNT(*) FROM tELBELORPrintMain WHERE ID = 1 AND InfodruckId = 5")))
    End Sub

    ' VPRT-01 (46 position print): the position's pallet with its batch, the batch details (expiry date, production order,
    ' pallet numbers) and the batch's analysis for the certificate.
    <Fact>
    Public Sub PositionPrint_WritesPalletPositionBatchAndAnalysis()
        Assert.Equal(0, Fire("46", "Position=1", "CurrentTableItemIndex=2"))
        Assert.Equal(60D, CDec(Scalar(_file, "SELECT Menge FROM tAbaPrintPalettenPosChVK WHERE Charge = 'PR-CH-1' AND ID = 2")))
        Assert.Equal("2027-04-30:7501:60:3 40 12345 000000701 3",
                     CStr(Scalar(_file, "SELECT substr(Verfallsdatum, 1, 10) || ':' || FABelID || ':' || CAST(Chargenmenge AS int) || ':' || PalettennummernLang FROM tAbaPrintChargenDetailsVK")))
        Assert.Equal("pH-Wert:5.3", CStr(Scalar(_file, "SELECT MerkmalBezeichnung || ':' || Istwert FROM tAbaPrintChargenAnalysenVK WHERE AnalysenID = 970001")))
    End Sub

    ' VPRT-01 (46 prepared as info print, then 151 reports): rows prepared under connection 0 are handed to the printing connection.
    <Fact>
    Public Sub InfoPrint_HandedToPrintingConnection()
        Assert.Equal(0, Fire("46", "Position=1", "IstPrepareInfoDruck=1"))
        Assert.Equal(1L, CLng(Scalar(_file, "SELECT COUNT(*) FROM tAbaPrintChargenDetailsVK WHERE ConnID = 0")))
        Assert.Equal(0, Fire("151"))
        Assert.Equal(0L, CLng(Scalar(_file, "SELECT COUNT(*) FROM tAbaPrintPalettenVK WHERE ConnID = 0")))
        Assert.Equal(1L, CLng(Scalar(_file, "SELECT COUNT(*) FROM tAbaPrintChargenDetailsVK WHERE ConnID > 0")))
    End Sub

    ' VPRT-01 (133 print start): the temporary tables are emptied for the printing connection only.
    <Fact>
    Public Sub PrintStart_ClearsOwnConnectionOnly()
        Assert.Equal(0, Fire("46", "Position=1"))
        Dim first = CLng(Scalar(_file, "SELECT ConnID FROM tAbaPrintPalettenVK"))
        Assert.Equal(0, Fire("46+133", "Position=1"))
        Assert.Equal(first, CLng(Scalar(_file, "SELECT MAX(ConnID) FROM tAbaPrintPalettenVK")))
        Assert.Equal(1L, CLng(Scalar(_file, "SELECT COUNT(*) FROM tAbaPrintChargenDetailsVK")))
    End Sub

    ' Print mode "report engine for purchase documents only" (property 40029 = 2): a sales document prints nothing of 140.
    <Fact>
    Public Sub PrintModeOfOtherKind_WritesNothing()
        ExecuteCompany(_file, "INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 40029, 0, '*', '2')")
        Assert.Equal(0, Fire("128+46", "Position=1"))
        Assert.Equal(0L, CLng(Scalar(_file, "SELECT COUNT(*) FROM tAbaPrintPalettenVK")))
        Assert.Equal(0L, CLng(Scalar(_file, "SELECT COUNT(*) FROM tAbaPrintChargenDetailsVK")))
    End Sub

    ' Without a certificate report in the document type's print process the batch data is left out; the pallet data is not.
    <Fact>
    Public Sub WithoutCertificateReport_NoBatchRows()
        ExecuteCompany(_file, "DELETE FROM ELBELORDruckbelege")
        Assert.Equal(0, Fire("46", "Position=1"))
        Assert.Equal(1L, CLng(Scalar(_file, "SELECT COUNT(*) FROM tAbaPrintPalettenPosVK")))
        Assert.Equal(0L, CLng(Scalar(_file, "SELECT COUNT(*) FROM tAbaPrintChargenDetailsVK")))
    End Sub

    ' A print list that gets no print context: the error goes into the "Errors" of the parameter bag and Entry answers False;
    ' without that bag entry the error is thrown.
    <Fact>
    Public Sub WrongContext_ErrorToBagOrThrown()
        Using man = Open(_file)
            Dim beleg As New Beleg(man, Erfassungsart.Verkauf)
            Assert.True(beleg.Load(7001))
            Dim errors As New ApplicationStateInfo
            Dim ctx As New GarritixContextBeleg(man, CType(128, Customizing.GarritixDefinitionManager.GarritixListId), beleg)
            ctx.ParameterBag.ObjectValues("Errors") = errors
            Assert.False(New GARRITIXHandler().Entry(ctx))
            Assert.Equal(1, errors.Count)
            Assert.Throws(Of InvalidCastException)(Function() New GARRITIXHandler().Entry(New GarritixContextBeleg(man, CType(128, Customizing.GarritixDefinitionManager.GarritixListId), beleg)))
        End Using
    End Sub

    ' VPRT-02 (pallet print add-in, through the runner): the document's pallet and its load carriers into the Access print database.
    <Fact>
    Public Sub PalletAddIn_WritesPrintDatabase()
        Assert.Equal(0, RunHost(_file, "invoke", "DAO.DBEngine.new", "--then", "$1.OpenDatabase", _print,
                                "--then", Print & "PalettenPrintAddIn.new", "$2",
                                "--then", "Renlarex.OfficeLine.Wawi.BelegEngine.Beleg.new", "Verkauf", "--then", "$4.Load", "7001",
                                "--then", "$4.Positionen", "--then", "$6.get_Item", "0",
                                "--then", "belnetor.OfficeLine.Wawi.RENROZO.Paletten.PalettenDataProvider.GetPaletten", "$7",
                                "--then", Print & "PalettenPrintHelper.PrintPreparePosition", "$8", "$4", "$7", "$3", "0",
                                "--then", "belnetor.OfficeLine.Wawi.RENROZO.Paletten.BasicFunctions.GetLadungstraegerContainer", "$4",
                                "--then", "$10.Load", "$4",
                                "--then", Print & "LadungstraegerPrintHelper.PrintPrepareBeleg", "$10", "$3", "$4", "false"))
        Assert.Equal("22:7101:00007001", CStr(Scalar(_print, "SELECT ID || ':' || BelPosID || ':' || Palette FROM abaTblPrintPositionPaletten")))
        Assert.Equal("PR-CH-1:60", CStr(Scalar(_print, "SELECT Charge || ':' || CAST(Menge AS int) FROM abaTblPrintPositionPalettenPosChargen")))
        Assert.Equal("23:3:Rückgabe", CStr(Scalar(_print, "SELECT ID || ':' || Anzahl || ':' || VerursacherBezeichnung FROM abaTblPrintLadungstraeger WHERE Verursacher = 1")))
    End Sub

    ' VPRT-02 (batch print add-in): batch details and analysis of the position (remarks cut to the column's size), then the
    ' expiry date of the host's batch row.
    <Fact>
    Public Sub BatchAddIn_WritesDetailsAnalysisAndExpiry()
        Using man = Open(_file)
            Dim beleg As New Beleg(man, Erfassungsart.Verkauf)
            Assert.True(beleg.Load(7001))
            Using db As New DAO.Database(_print)
                Dim addIn As New ChargenPrintAddIn(man, db)
                Execute(_print, "UPDATE tblPrintMain SET ConnId = " & man.MultiUserServiceMain.ConnectionId & "; UPDATE tblPrintCharge SET ConnId = " & man.MultiUserServiceMain.ConnectionId)
                Assert.True(ChargenPrintHelper.PrintPreparePosition(man, addIn, beleg.Positionen(0), 0))
                Assert.True(ChargenPrintHelper.PrintPrepareBeleg(man, addIn, beleg))
            End Using
        End Using
        Assert.Equal("21:60:60:00000701", CStr(Scalar(_print, "SELECT ID || ':' || CAST(Liefermenge AS int) || ':' || CAST(Chargenmenge AS int) || ':' || PalettennummernKurz FROM abaTblPrintChargenDetails WHERE Charge = 'PR-CH-1'")))
        Assert.Equal("5.3:Probe aus Reifekelle", CStr(Scalar(_print, "SELECT Istwert || ':' || Bemerkungen FROM abaTblPrintChargenAnalysen")))
        Assert.StartsWith("2027-04-30", CStr(Scalar(_print, "SELECT Verfallsdatum FROM tblPrintCharge WHERE ID = 22")))
    End Sub

    ' The add-ins check their print tables: a missing table fails the document run but lets the position run go on;
    ' a missing field of the batch table is named.
    <Fact>
    Public Sub MissingPrintTables_Reported()
        Execute(_print, "DROP TABLE abaTblPrintLadungstraeger; ALTER TABLE tblPrintCharge RENAME COLUMN Verfallsdatum TO MHD")
        Using man = Open(_file)
            Dim beleg As New Beleg(man, Erfassungsart.Verkauf)
            Assert.True(beleg.Load(7001))
            Using db As New DAO.Database(_print)
                Dim paletten As New PalettenPrintAddIn(man, db)
                Dim pal = belnetor.OfficeLine.Wawi.RENROZO.Paletten.PalettenDataProvider.GetPaletten(man, beleg, False)
                Assert.False(PalettenPrintHelper.PrintPrepareBeleg(man, pal, beleg, paletten, 0))
                Assert.Equal("abaTblPrintLadungstraeger", paletten.MissingPrintTables)
                Assert.True(PalettenPrintHelper.PrintPreparePosition(man, pal, beleg, beleg.Positionen(0), paletten, 0))
                Dim chargen As New ChargenPrintAddIn(man, db)
                Assert.False(chargen.ValidateTables())
                Assert.Equal("tblPrintCharge.Verfallsdatum", chargen.MissingPrintTableFields)
            End Using
        End Using
        Assert.Equal(0L, CLng(Scalar(_print, "SELECT COUNT(*) FROM abaTblPrintPositionPaletten")))
    End Sub

    ' A missing print table that is created afterwards lets the next check of the same add-in pass.
    <Fact>
    Public Sub MissingPrintTable_CreatedLater_Passes()
        Dim ddl = CStr(Scalar(_print, "SELECT sql FROM sqlite_master WHERE name = 'abaTblPrintLadungstraeger'"))
        Execute(_print, "DROP TABLE abaTblPrintLadungstraeger")
        Using man = Open(_file)
            Using db As New DAO.Database(_print)
                Dim paletten As New PalettenPrintAddIn(man, db)
                Assert.False(paletten.ValidateTables())
                Execute(_print, ddl)
                Assert.True(paletten.ValidateTables())
                Assert.Equal("", paletten.MissingPrintTables)
            End Using
        End Using
    End Sub

    ' Print mode of the add-ins (property 40029): "sales documents" (2) prints a sales document, "purchase documents" (1) not.
    <Fact>
    Public Sub PrintByPrintAddIn_FollowsPrintMode()
        ExecuteCompany(_file, "INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 40029, 0, '*', '2')")
        Using man = Open(_file)
            Dim beleg As New Beleg(man, Erfassungsart.Verkauf)
            Assert.True(beleg.Load(7001))
            Using db As New DAO.Database(_print)
                Dim addIn As New PalettenPrintAddIn(man, db)
                Assert.True(addIn.PrintByPrintAddIn(man, beleg))
                man.MainDevice.GenericConnection.ExecuteNonQuery("UPDATE ELBELORMandanten SET Wert = '1' WHERE Eigenschaft = 40029")
                Assert.False(addIn.PrintByPrintAddIn(man, beleg))
            End Using
        End Using
    End Sub

End Class
