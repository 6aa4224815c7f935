' Drives the document import on a fresh copy of the seeded test database. The first test loads the
' import definition named Lieferschein, initialises a BelegImporter with it and imports the CSV
' from the output data folder. It then checks that rows reach the staging table while the licence
' check stops the MDE step. The second test builds two MDE positions with identical references and
' calls the importer's private reference subtraction through reflection.
Imports System.IO
Imports System.Reflection
Imports belnetor.OfficeLine.Wawi.MDE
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
        ' Counted before the import, so the later equality proves that the refused import added no
        ' MDE document, whatever the seeds already hold.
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

    ''' <summary>A reference of another line taken off a line: each of its batches, serials and pallets goes.</summary>
    <Fact>
    Public Sub SubstractMdePosRef_TakesEveryBatchSerialAndPalletOfTheReference()
        Dim man = Open()
        Dim refs As New List(Of MdePositionReferenz)
        ' Both positions get a reference with the same two batches, serials and pallets, so
        ' subtracting the second from the first must leave nothing behind in any of the three
        ' collections.
        For Each p In {New MdeBelegPosition(), New MdeBelegPosition()}
            p.Initialize(man)
            Dim r = p.addMdePositionReferenz()
            r.AddMdePositionCharge("CH-1").Menge = 2D
            r.AddMdePositionCharge("CH-2").Menge = 3D
            r.AddMdePositionSeriennummer("SN-1")
            r.AddMdePositionSeriennummer("SN-2")
            r.AddMdePositionPalette("VE-1").MengeBasis = 2D
            r.AddMdePositionPalette("VE-2").MengeBasis = 3D
            refs.Add(r)
        Next
        ' SubstractMdePosRef is private and Shared, so it is found with the NonPublic and Static
        ' flags and invoked with Nothing as its target. The arguments are the first reference's
        ' parent position, the second reference and False.
        GetType(BelegImporter).GetMethod("SubstractMdePosRef", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, New Object() {refs(0).Parent, refs(1), False})
        Assert.Empty(refs(0).MdePosRefChargen)
        Assert.Empty(refs(0).MdePosRefSeriennummern)
        Assert.Empty(refs(0).MdePosRefPaletten)
    End Sub

End Class
