Imports System.IO
Imports belnetor.OfficeLine.Wawi.UI.Basic
Imports belnetor.OfficeLine.Wawi.UI.Basic.BusinessLogic
Imports belnetor.OfficeLine.Wawi.UI.Paletten.BusinessLogic
Imports RenlarexHost
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Xunit

''' <summary>The pallet import (125) on vui-seed.sql + vui09-seed.sql: definition PAL of program 53 (NVE, year, article,
''' quantity, batch) and its column mapping; data\vui09-paletten.txt holds two rows of one NVE.</summary>
Public Class PalettenImportJobTests

    Private Shared ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    Private Shared ReadOnly PalettenFile As String = Path.Combine(Bin, "data", "vui09-paletten.txt")

    Private Shared Function NewPalFile() As String
        Dim file = NewUiFile()
        HostSession.Seed(file, {Path.Combine(Bin, "data", "vui09-seed.sql")})
        Return file
    End Function

    Private Shared Function LoadPal(man As Mandant) As UiImportDefinition
        Dim def As New UiImportDefinition
        def.Initialize(man, UIEnum.SECURITY_APPS.SECURITY_APP_UI_PALETTEN, New ApplicationStateInfo)
        Assert.True(def.Load("PAL"))
        Return def
    End Function

    ' VUI-09: the runner imports the pallet file: both rows reach the staging table, then the import of the pallets stops
    ' at the licence check of the pallet import (190 refuses); no pallet is stored.
    <Fact>
    Public Sub PalettenImport_StopsAtLicence_Run()
        Dim file = NewPalFile()
        Dim out = Runner(file, "--plugin", Path.Combine(Bin, "belnetor.OfficeLine.Wawi.UI.Paletten.dll"),
                         "invoke", "belnetor.OfficeLine.Wawi.UI.Paletten.BusinessLogic.PalettenImporter.new",
                         "--then", "belnetor.OfficeLine.Wawi.UI.Basic.BusinessLogic.UiImportDefinition.new",
                         "--then", "$2.Initialize", "SECURITY_APP_UI_PALETTEN", "--then", "$2.Load", "PAL",
                         "--then", "$1.Initialize", "$2", "true", "--then", "$1.Import", PalettenFile,
                         "--then", "$1.TotalRecords", "--then", "$1.Errors")
        Assert.Contains("$5 $1.Initialize = True", out)
        Assert.Contains("$7 $1.TotalRecords = 2", out)
        Assert.Contains("Die Lizenzprüfung für Universal-Palettenimport ist fehlgeschlagen.", out)
        Using man = Open(file)
            Assert.Equal(2, CInt(man.MainDevice.Lookup.GetValue("COUNT(*)", "abaUIPaletten", "Mandant = 1 AND Importdefinition = 'PAL' AND Versandeinheit = 340123450000000017")))
            Assert.Equal(0, CInt(man.MainDevice.Lookup.GetValue("COUNT(*)", "abaPaletten", "Mandant = 1")))
        End Using
    End Sub

    ' VUI-09 (order): Import before Initialize is refused with error 25020 and nothing is staged.
    <Fact>
    Public Sub PalettenImport_NotInitialized_Throws()
        Using man = Open(NewPalFile())
            Dim imp As New PalettenImporter()
            imp.Importdefinition = LoadPal(man)
            Dim ex = Assert.Throws(Of OfficeLineException)(Sub() imp.Import(PalettenFile))
            Assert.Contains("nicht initialisiert", ex.Message)
            Assert.Equal(1, imp.Errors.NumberOfErrors)
            Assert.Equal(0, CInt(man.MainDevice.Lookup.GetValue("COUNT(*)", "abaUIPaletten", "Mandant = 1")))
        End Using
    End Sub

    ' VUI-09 (empty file): a file with only its title row gives a warning "0 von 0" and does not go on to the pallets
    ' (no licence check, no error).
    <Fact>
    Public Sub PalettenImport_EmptyFile_OnlyWarns()
        Dim leer = Path.Combine(Path.GetTempPath(), "vui09-leer-" & Guid.NewGuid().ToString("N") & ".txt")
        IO.File.WriteAllText(leer, "Versandeinheit;Belegjahr;Artikelnummer;Menge;Charge" & vbLf)
        Try
            Using man = Open(NewPalFile())
                Dim imp As New PalettenImporter()
                Assert.True(imp.Initialize(man, LoadPal(man), True))
                imp.Import(leer)
                Assert.Equal(1, imp.CountProtokollWarnings())
                Assert.Equal(0, imp.CountProtokollErrors())
                Assert.Equal(0, imp.Errors.Count)
            End Using
        Finally
            IO.File.Delete(leer)
        End Try
    End Sub

    ' VUI-09 (command-line start): a given year replaces the document year, 0 keeps this year; the transport unit is taken.
    <Fact>
    Public Sub PalettenImport_CommandLineInitialize_YearAndTransportUnit()
        Using man = Open(NewPalFile())
            Dim imp As New PalettenImporter()
            Assert.True(imp.Initialize(man, LoadPal(man), True, 2025S, "LKW-7"))
            Assert.Equal(2025S, imp.Belegjahr)
            Assert.Equal("LKW-7", imp.Transporteinheit)
            Dim imp2 As New PalettenImporter()
            Assert.True(imp2.Initialize(man, LoadPal(man), True, 0S, ""))
            Assert.Equal(CShort(Today.Year), imp2.Belegjahr)
        End Using
    End Sub

    ' VUI-09 (stock option): with "put into stock" set and no picking place in the company, Initialize fails and says so.
    <Fact>
    Public Sub PalettenImport_InStockWithoutPickingPlace_Refused()
        Using man = Open(NewPalFile())
            Dim def = LoadPal(man)
            def.Options = "VEInBestandSetzen:=1"
            Dim imp As New PalettenImporter()
            Assert.False(imp.Initialize(man, def, True))
            Assert.Contains("Kommissionierlagerplatz", imp.Errors.GetDescriptionSummary())
        End Using
    End Sub

End Class
