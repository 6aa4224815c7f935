' Registers the handler, loads the MDE document of key UISRV from the seeded data and lets the
' factory build its ERP document, then checks what the handler wrote and which errors the build
' reports. Each test registers before loading so that the build fires the handler. Each clears the
' registry in Finally, so a failed assertion cannot leave the handler active for later tests.
Imports belnetor.OfficeLine.Wawi.MDE
Imports belnetor.OfficeLine.Wawi.UI.Belege
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Shared.Customizing
Imports Xunit

''' <summary>VUI-07: 015's MDE build of an imported goods receipt fires 121's handler, which copies the staged columns.</summary>
Public Class PostImporterTests

    <Fact>
    Public Sub MdeBuild_CopiesTheDeliveryNoteOntoTheDocumentAndStopsAtTheRefusedMdeLicence()
        Dim man = Open()
        Dim handler As New GarritixHandler()
        GarritixDefinitionManager.Register(handler)
        Try
            Dim mdeBeleg As New MdeBeleg()
            Assert.True(mdeBeleg.Initialize(man, 2026S))
            Assert.True(mdeBeleg.Load("UISRV", 0, 2612180900L, MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, 0), mdeBeleg.Errors.GetDescriptionSummary())
            Dim errors As New ApplicationStateInfo()
            ' DirectCast throws if the factory returns any other engine type, so the cast itself
            ' pins down which build engine this document gets.
            Dim engine = DirectCast(MdeBuildEngineFactory.CreateBuildEngine(man, 2026S, mdeBeleg, errors, False), MdeBuildAbfBelege)
            engine.Execute()

            ' the staged delivery-note number (import 900, row 2) is on the ERP document; its save is refused (MDE EK licence)
            Assert.Equal("LS-88", engine.Beleg.Referenznummer)
            Assert.Contains("keine Lizenz", engine.Errors.GetDescriptionSummary())
            ' An empty EK document table shows that the refused save wrote no document.
            Assert.Equal(0L, CLng(Scalar(man, "SELECT COUNT(*) FROM ELBELOREKBelege")))
        Finally
            GarritixDefinitionManager.Clear()
        End Try
    End Sub

    <Fact>
    Public Sub MdeBuild_ReportsAStagedValueThatDoesNotFitItsDocumentField()
        Dim man = Open()
        ' the delivery-note number "LS-88" goes to the integer document number
        Scalar(man, "UPDATE abaUIBelegeMapping SET ZielFeld = 'Belegnummer' WHERE Mandant = 1 AND ImportSpalte = 'Referenznummer'")
        Dim handler As New GarritixHandler()
        GarritixDefinitionManager.Register(handler)
        Try
            Dim mdeBeleg As New MdeBeleg()
            Assert.True(mdeBeleg.Initialize(man, 2026S))
            Assert.True(mdeBeleg.Load("UISRV", 0, 2612180900L, MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, 0), mdeBeleg.Errors.GetDescriptionSummary())
            Dim errors As New ApplicationStateInfo()
            Dim engine = DirectCast(MdeBuildEngineFactory.CreateBuildEngine(man, 2026S, mdeBeleg, errors, False), MdeBuildAbfBelege)
            engine.Execute()

            ' Only an error naming the import column is checked. The mapping update above routes
            ' the text value LS-88 to the integer Belegnummer field, so that value cannot be
            ' converted.
            Assert.Contains("Importspalte Referenznummer", engine.Errors.GetDescriptionSummary())
        Finally
            GarritixDefinitionManager.Clear()
        End Try
    End Sub

End Class
