' Each test takes a new database file, fires one GARRITIX list against it and checks the MDE
' document tables with SQL scalars, then deletes the file. Most lists are fired through the host
' runner with key=value arguments, as the ERP would fire them. List 166 is instead called on the
' handler directly, with an after-load context built by AfterLoad. Documents that do not belong to
' the order or sales document being processed serve as controls that must stay unchanged.
Imports Xunit

''' <summary>156's GARRITIX handler, fired by the host runner as the ERP fires it.</summary>
Public Class GarritixHandlerTests

    <Fact>
    Public Sub List144_deactivates_the_target_documents_of_the_production_order_only()
        Dim file = NewFile()
        Assert.Equal(0, RunHost(file, "garritix", "144", "FaBelID=7001"))
        Using man = Open(file)
            ' These flags hold -1 when set and 0 when not set, so target document 2612180101 must
            ' end up both edited and processed.
            Assert.Equal(-1L, CLng(Scalar(man, "SELECT IstBearbeitet FROM abaMdeBelege WHERE MdeBelID = 2612180101")))
            Assert.Equal(-1L, CLng(Scalar(man, "SELECT IstVerarbeitet FROM abaMdeBelege WHERE MdeBelID = 2612180101")))
            ' 2612180102 must keep 0; this proves that only the target documents of order 7001
            ' were deactivated.
            Assert.Equal(0L, CLng(Scalar(man, "SELECT IstBearbeitet FROM abaMdeBelege WHERE MdeBelID = 2612180102")))
        End Using
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub List111_saving_a_planned_in_order_replaces_its_target_document_by_a_new_release()
        Dim file = NewFile()
        ' The exit code is not checked here; the test relies only on the resulting table state.
        RunHost(file, "garritix", "111", "FaBelID=7001", "FaSave=1")
        Using man = Open(file)
            ' The old target document is gone, and exactly one new target document with
            ' IstSollBeleg -1 and MdeBelegkennzeichen PPS refers back to order 7001.
            Assert.Equal(0L, CLng(Scalar(man, "SELECT COUNT(*) FROM abaMdeBelege WHERE MdeBelID = 2612180101")))
            Assert.Equal(1L, CLng(Scalar(man, "SELECT COUNT(*) FROM abaMdeBelege WHERE ReferenzBelID = 7001 AND ReferenzTyp = 'FA' AND IstSollBeleg = -1 AND MdeBelegkennzeichen = 'PPS'")))
            ' The join on all five key columns ties the new position to order position 7011;
            ' article B-200 must carry base quantity 20.
            Assert.Equal(20D, CDec(Scalar(man, "SELECT p.MengeBasis FROM abaMdeBelegePositionen p INNER JOIN abaMdeBelegePositionenReferenz r ON r.Mandant = p.Mandant AND r.MachineID = p.MachineID AND r.SessionID = p.SessionID AND r.MdeBelID = p.MdeBelID AND r.MdeBelPosID = p.MdeBelPosID WHERE r.ReferenzBelPosID = 7011 AND p.Artikelnummer = 'B-200'")))
        End Using
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub List116_leaves_orders_of_another_production_type_unreleased()
        Dim file = NewFile()
        Using man = Open(file)
            ' Giving order 7001 another Fertigungsart before the run is what makes the handler
            ' skip its release.
            Scalar(man, "UPDATE ELBELORPpsFaBelege SET Fertigungsart = 'FF' WHERE BelID = 7001")
        End Using
        Assert.Equal(0, RunHost(file, "garritix", "116", "FaBelID=7001", "FaBag=1"))
        Using man = Open(file)
            ' There is still exactly one FA target document, and it is the original 2612180101, so
            ' nothing new was released.
            Assert.Equal(1L, CLng(Scalar(man, "SELECT COUNT(*) FROM abaMdeBelege WHERE ReferenzBelID = 7001 AND ReferenzTyp = 'FA'")))
            Assert.Equal(1L, CLng(Scalar(man, "SELECT COUNT(*) FROM abaMdeBelege WHERE MdeBelID = 2612180101")))
        End Using
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub List112_deleting_an_order_deletes_its_target_documents_only()
        Dim file = NewFile()
        RunHost(file, "garritix", "112", "FaBelID=7001")
        Using man = Open(file)
            Assert.Equal(0L, CLng(Scalar(man, "SELECT COUNT(*) FROM abaMdeBelege WHERE ReferenzBelID = 7001 AND ReferenzTyp = 'FA'")))
            ' 2612180102 survives the deletion, which shows that only the order's own target
            ' documents were removed.
            Assert.Equal(1L, CLng(Scalar(man, "SELECT COUNT(*) FROM abaMdeBelege WHERE MdeBelID = 2612180102")))
        End Using
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub List172_deleting_a_sales_document_deletes_its_target_document()
        Dim file = NewFile()
        ' Proxy=AfterDelete picks the after-delete stage of the sales document proxy; the call
        ' must exit with 0.
        Assert.Equal(0, RunHost(file, "garritix", "172", "BelID=7201", "Erfassungsart=VK", "Proxy=AfterDelete"))
        Using man = Open(file)
            Assert.Equal(0L, CLng(Scalar(man, "SELECT COUNT(*) FROM abaMdeBelege WHERE MdeBelID = 2612190201")))
        End Using
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub List166_a_released_document_can_no_longer_be_edited()
        Dim file = NewFile()
        Using man = Open(file)
            Dim ctx = AfterLoad(man)
            ' Entry returns True even though it refuses editing; the refusal shows only in
            ' IstBearbeitbar and in the errors.
            Assert.True(New belnetor.OfficeLine.Wawi.MDE.GARRITIX.GARRITIXHandler().Entry(ctx))
            Assert.False(ctx.IstBearbeitbar)
            Assert.Contains("bereits freigegeben", ctx.Errors.GetDescriptionSummary())
        End Using
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub List166_a_document_on_a_handheld_is_refused_with_an_error()
        Dim file = NewFile()
        Using man = Open(file)
            ' Marking the document as being worked on at handheld MDE01 makes the handler refuse
            ' it with exactly one error.
            Scalar(man, "UPDATE abaMdeBelege SET InBearbeitung = 'MDE01' WHERE MdeBelID = 2612190201")
            Dim ctx = AfterLoad(man)
            Call New belnetor.OfficeLine.Wawi.MDE.GARRITIX.GARRITIXHandler().Entry(ctx)
            Assert.False(ctx.IstBearbeitbar)
            Assert.Equal(1, ctx.Errors.NumberOfErrors)
            Assert.Contains("in Bearbeitung", ctx.Errors.GetDescriptionSummary())
        End Using
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub List140_books_a_serial_number_counted_elsewhere_out_of_its_old_bin()
        Dim file = NewFile()
        ' After count list 7005 is booked, there must be an EV booking out of bin 7101, stock
        ' record 7001 must be at 0, and no uncounted serial numbers of that list may remain.
        RunHost(file, "garritix", "140", "ZaehlisteId=7005")
        Using man = Open(file)
            Assert.Equal(7101L, CLng(Scalar(man, "SELECT HerkunftsLPKennung FROM ELBELORLagerplatzbuchungen WHERE Bewegungsart = 'EV' AND Artikelnummer = 'S-700'")))
            Assert.Equal(0D, CDec(Scalar(man, "SELECT Bestand FROM ELBELORLagerplatzbestaende WHERE BestandsID = 7001")))
            Assert.Equal(0L, CLng(Scalar(man, "SELECT COUNT(*) FROM KHKIVBelegePositionenSerienNr WHERE ZaehllisteID = 7005 AND Gezaehlt = 0")))
        End Using
        IO.File.Delete(file)
    End Sub

    Private Function AfterLoad(man As Renlarex.OfficeLine.Engine.Mandant) As Renlarex.OfficeLine.Wawi.BelegProxyEngine.GarritixContextBelegProxyAfterLoad
        Dim beleg = New Renlarex.OfficeLine.Wawi.BelegEngine.Beleg(man, Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Verkauf)
        Assert.True(beleg.Load(7201))
        ' The number 166 is cast to the list id so that the context represents the after-load list
        ' for the loaded sales document 7201.
        Return New Renlarex.OfficeLine.Wawi.BelegProxyEngine.GarritixContextBelegProxyAfterLoad(man, CType(166, Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId), beleg)
    End Function

End Class
