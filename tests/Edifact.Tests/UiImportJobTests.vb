Imports System.IO
Imports belnetor.OfficeLine.Wawi.UI.Basic
Imports belnetor.OfficeLine.Wawi.UI.Basic.BusinessLogic
Imports belnetor.OfficeLine.Wawi.UI.PelriroImport
Imports Renlarex.OfficeLine.Shared
Imports Xunit

''' <summary>The import screens' basics (023) and the booking-import task (142) on vui-seed.sql: import definition ART of the
''' address import (';', '"', title row; Matchcode text 20 mandatory, Menge decimal with ',') and a staging table.</summary>
Public Class UiImportJobTests

    Private Shared ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    Private Shared ReadOnly ImportFile As String = Path.Combine(Bin, "data", "vui-import.txt")

    ' VUI-01: the runner loads definition ART with its columns, saves it under another name and adds a column to it.
    <Fact>
    Public Sub ImportDefinition_LoadSaveColumn_Run()
        Dim file = NewUiFile()
        Dim out = Runner(file, "--plugin", Path.Combine(Bin, "belnetor.OfficeLine.Wawi.UI.Basic.dll"),
                         "invoke", "belnetor.OfficeLine.Wawi.UI.Basic.BusinessLogic.UiImportDefinition.new",
                         "--then", "$1.Initialize", "SECURITY_APP_UI_ADRESSEN", "--then", "$1.Load", "ART",
                         "--then", "$1.DefinitionName=KOPIE", "--then", "$1.Save",
                         "--then", "$1.SaveColumn", "{Name=Ort;Index=3;Description=Ort;Type=String;Size=30}")
        Assert.Contains("$3 $1.Load = True", out)
        Assert.Contains("$4 $1.Save = True", out)
        Assert.Contains("$5 $1.SaveColumn = True", out)
        Using man = Open(file)
            Dim def As New UiImportDefinition
            def.Initialize(man, UIEnum.SECURITY_APPS.SECURITY_APP_UI_ADRESSEN, New ApplicationStateInfo)
            Assert.True(def.Load("KOPIE"))
            Assert.Equal(";", def.ColumnSeparator)
            Assert.True(def.HasColumnTitles)
            Dim ort = Assert.Single(def.SpaltenCollection)
            Assert.Equal("Ort", ort.Name)
            Assert.Equal(30S, ort.Size)
        End Using
    End Sub

    ' VUI-01 (errors): an unknown definition does not load and says so; a name longer than the column is refused.
    <Fact>
    Public Sub ImportDefinition_UnknownOrTooLongName_Refused()
        Using man = Open(NewUiFile())
            Dim def As New UiImportDefinition
            def.Initialize(man, UIEnum.SECURITY_APPS.SECURITY_APP_UI_ADRESSEN, New ApplicationStateInfo)
            Assert.False(def.Load("GIBTESNICHT"))
            Assert.Contains("GIBTESNICHT", def.Errors.GetDescriptionSummary())
            def.DefinitionName = New String("X"c, 51)
            Assert.False(def.Save())
            Assert.Equal(0, CInt(man.MainDevice.Lookup.GetValue("COUNT(*)", "abaUAIImportDefinition", "Mandant = 1 AND Importdefinition LIKE 'XXX%'")))
        End Using
    End Sub

    ' VUI-02: the runner previews the file (every line) and imports it into the staging table: the title row skipped, a
    ' quoted field keeps its separator, the decimal comma read as a decimal sign, rows numbered by their line.
    <Fact>
    Public Sub FileImport_PreviewAndStagingRows_Run()
        Dim file = NewUiFile()
        Dim out = Runner(file, "--plugin", Path.Combine(Bin, "belnetor.OfficeLine.Wawi.UI.Basic.dll"),
                         "invoke", "belnetor.OfficeLine.Wawi.UI.Basic.BusinessLogic.FileImporter.new", ImportFile, "SECURITY_APP_UI_ADRESSEN", "ART", "abaUITestStaging",
                         "--then", "$1.ImportPrewView", "5", "--then", "$1.Import", "--then", "$1.ImportedRecords")
        Assert.Contains("CollectionKey=""3""", out)
        Assert.Contains("$4 $1.ImportedRecords = 2", out)
        Using man = Open(file)
            Using r = man.MainDevice.GenericConnection.ExecuteReader("SELECT ID, Matchcode, Menge, ImportId FROM abaUITestStaging ORDER BY ID")
                Assert.True(r.Read())
                Assert.Equal(2, r.GetInt32("ID"))
                Assert.Equal("MUELLER; KG", r.GetString("Matchcode"))
                Assert.Equal(12.5D, r.GetDecimal("Menge"))
                Assert.Equal(1, r.GetInt32("ImportId"))
                Assert.True(r.Read())
                Assert.Equal("SCHMIDT", r.GetString("Matchcode"))
                Assert.False(r.Read())
            End Using
        End Using
    End Sub

    ' VUI-04: the UI-import licence check refuses (190 finds no licence) and says why.
    <Fact>
    Public Sub UiImportLicence_Refused()
        Using man = Open(NewUiFile())
            Dim errors As New ApplicationStateInfo
            Assert.False(LicenseProvider.ValidateLicense(man, UIEnum.SECURITY_APPS.SECURITY_APP_UI_ADRESSEN, Nothing, True, errors))
            Assert.Contains("Lizenzprüfung für Universalimport-Adressen ist fehlgeschlagen", errors.GetDescriptionSummary())
            Assert.Null(Security.GetLicense(man, UIEnum.SECURITY_APPS.SECURITY_APP_UNKNOWN, New ApplicationStateInfo))
        End Using
    End Sub

    ' VUI-10: creating the booking-import task stops at the licence check of the accounting import: no task, the reasons in
    ' the importer's errors.
    <Fact>
    Public Sub PelriroImportTask_StopsAtLicence_Run()
        Dim out = Runner(NewUiFile(), "--plugin", Path.Combine(Bin, "belnetor.OfficeLine.Wawi.UI.PelriroImport.dll"),
                         "invoke", "belnetor.OfficeLine.Wawi.UI.PelriroImport.PelriroImporter.new", "--then", "$1.Initialize",
                         "--then", "$1.CreateImportTask", ImportFile, "DATEV", "12", "7", "2026-12-18", "false", "--then", "$1.Errors")
        Assert.Contains("$3 $1.CreateImportTask = null", out)
        Assert.Contains("Für Universalimport-Pelriro (7) ist keine Lizenz vorhanden.", out)
    End Sub

    ' VUI-11: the sales-plan import (no caller in the product) is started as the runner does: plan, importer, definition; the
    ' import stops at the licence check of the sales-plan import, nothing is imported.
    <Fact>
    Public Sub AbsatzImport_StopsAtLicence_Run()
        Dim out = Runner(NewUiFile(), "--plugin", Path.Combine(Bin, "belnetor.OfficeLine.Wawi.UI.Absatz.dll"),
                         "invoke", "Renlarex.OfficeLine.Wawi.Absatzplanung.Plan.new", "--then", "$1.Initialize",
                         "--then", "belnetor.OfficeLine.Wawi.UI.Absatz.BusinessLogic.AbsatzImporter.new", "--then", "$3.Initialize", "$1",
                         "--then", "belnetor.OfficeLine.Wawi.UI.Basic.BusinessLogic.UiImportDefinition.new", "--then", "$5.Initialize", "SECURITY_APP_UI_ABSATZ",
                         "--then", "$3.Import", "$5", "--then", "$3.Errors")
        Assert.Contains("$4 $3.Initialize = True", out)
        Assert.Contains("$7 $3.Import = False", out)
        Assert.Contains("Die Lizenzprüfung für Universalimport-Absatzplanung ist fehlgeschlagen.", out)
    End Sub

    ' VUI-08: the address import (addresses mode, definition ART) is started as the runner does; it stops at the licence
    ' check of the address import, nothing is imported.
    <Fact>
    Public Sub AdressImport_StopsAtLicence_Run()
        Dim out = Runner(NewUiFile(), "--plugin", Path.Combine(Bin, "belnetor.OfficeLine.Wawi.UI.Adressen.dll"),
                         "invoke", "belnetor.OfficeLine.Wawi.UI.Adressen.BusinessLogic.AdressImporter.new", "--then", "$1.Initialize", "UiAdressImportModeAdressen",
                         "--then", "belnetor.OfficeLine.Wawi.UI.Basic.BusinessLogic.UiImportDefinition.new", "--then", "$3.Initialize", "SECURITY_APP_UI_ADRESSEN",
                         "--then", "$3.Load", "ART", "--then", "$1.ImportAdressen", "$3", "--then", "$1.Errors")
        Assert.Contains("$2 $1.Initialize = True", out)
        Assert.Contains("$6 $1.ImportAdressen = False", out)
        Assert.Contains("Die Lizenzprüfung für Universalimport-Adressen ist fehlgeschlagen.", out)
    End Sub

    ' VUI-05: the pallet factory reaches the pallet assembly (019) by its type string: the import manager and data provider.
    <Fact>
    Public Sub PalettenFactory_CreatesManagerOfPalletAssembly()
        Using man = Open(NewUiFile())
            Dim imp = PalettenIntegrationFactory.CreatePalettenManagerImport(man, New ApplicationStateInfo, True)
            Assert.Equal("belnetor.OfficeLine.Wawi.RENROZO.Paletten.PalettenManagerImport", imp.GetType().FullName)
            Assert.NotNull(PalettenIntegrationFactory.CreatePalettenDataProvider())
        End Using
    End Sub

End Class
