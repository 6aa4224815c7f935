Imports System.IO
Imports belnetor.OfficeLine.Wawi.UI.Basic
Imports belnetor.OfficeLine.Wawi.UI.Basic.BusinessLogic
Imports belnetor.OfficeLine.Wawi.UI.Belege.BusinessLogic
Imports Xunit

''' <summary>VUI-06: a delivery-note file through the document import of 121.</summary>
Public Class BelegImporterTests

    Private Shared Function Lieferschein() As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "lieferschein.csv")
    End Function

    <Fact>
    Public Sub Import_LoadsTheFileAndStopsAtTheRefusedLicence()
        Dim file = NewFile()
        Dim man = Open(file)
        Dim mdeBelege = CLng(Scalar(man, "SELECT COUNT(*) FROM abaMdeBelege"))
        Dim importdef As New UiImportDefinition()
        importdef.Initialize(man, UIEnum.SECURITY_APPS.UI_BELEGE, Nothing)
        Assert.True(importdef.Load("Lieferschein"), importdef.Errors.GetDescriptionSummary())

        Dim importer As New BelegImporter()
        Assert.True(importer.Initialize(man, importdef, True), importer.Errors.GetDescriptionSummary())
        Assert.Equal("UIWE", importer.MdeBelegart.Kennzeichen)
        importer.Import(Lieferschein())

        ' the file is in the staging table, then the document import refuses: licence UI_BELEGE, no MDE document
        Assert.Equal(2L, CLng(Scalar(man, "SELECT COUNT(*) FROM abaUIBelege WHERE ImportID = " & importer.ImportId)))
        Assert.Equal("A-100", Scalar(man, "SELECT Artikelnummer FROM abaUIBelege WHERE ImportID = " & importer.ImportId & " AND ID = 2"))
        Assert.Contains("Universal-Belegimport", importer.Errors.GetDescriptionSummary())
        Assert.Equal(mdeBelege, CLng(Scalar(man, "SELECT COUNT(*) FROM abaMdeBelege")))
        Assert.Equal(0, importer.ImportedRecords)
    End Sub

End Class
