' Each test takes a new database file, opens it, calls one MDE function directly and checks its
' return value, the errors collected in an ApplicationStateInfo, or the rows written, then deletes
' the file. The cases cover licence and device checks, reading an MDE file, freight notes, stock
' tolerances, print processes, transport units and follow-up release types.
Imports belnetor.OfficeLine.Wawi.MDE
Imports Renlarex.OfficeLine.Shared
Imports Xunit

''' <summary>015's MDE functions (VMDE-13…15, 17…19) on the company the host runner opens.</summary>
Public Class MdeBasicFunctionsTests

    <Fact>
    Public Sub ReadMdeFileInTable_stops_at_the_licence_of_mobile_capture()
        Dim mdeFile = IO.Path.GetTempFileName()
        IO.File.WriteAllLines(mdeFile, {"10MDE01", "30A-100;5", "99"})
        Dim file = NewFile()
        Using man = Open(file)
            ' errors starts as Nothing, so ReadMdeFileInTable must set it; otherwise the summary
            ' call on the next line would throw.
            Dim errors As ApplicationStateInfo = Nothing
            Assert.False(MdeBasicFunctions.ReadMdeFileInTable(man, 7, "KOS", mdeFile, Nothing, errors))
            Assert.Contains("keine Lizenz", errors.GetDescriptionSummary())
        End Using
        IO.File.Delete(mdeFile)
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub Licence_check_refuses_and_only_the_own_computer_passes_the_device_check()
        ' Security is fetched by name from the MDE assembly, and both methods are called with
        ' Nothing as the target, that is, as Shared methods.
        Dim security = GetType(MdeBasicFunctions).Assembly.GetType("belnetor.OfficeLine.Wawi.MDE.Security")
        Dim file = NewFile()
        Using man = Open(file)
            Dim errors As New ApplicationStateInfo
            Assert.False(CBool(security.GetMethod("Lizenzpruefung").Invoke(Nothing, {man, MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_VK, Nothing, False, errors})))
            Assert.Contains("keine Lizenz", errors.GetDescriptionSummary())
            ' The device check passes for the local machine name.
            Assert.True(CBool(security.GetMethod("ValidateMdeDevice").Invoke(Nothing, {man, MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_VK, Environment.MachineName, False, New ApplicationStateInfo})))
        End Using
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub Freight_note_of_a_delivery_writes_its_packing_list_header()
        Dim file = NewFile()
        Using man = Open(file)
            Dim helper As New MdeFrachtzettelHelper(man, 7201)
            helper.PrepareFrachtzettel()
            Assert.Equal(0, helper.Errors.Count)
            ' Filtering by the helper's JobID ensures that the rows written by this particular
            ' call are the ones being read.
            Assert.Equal("D72000", CStr(Scalar(man, "SELECT A0Empfaenger FROM obvetorMdePackliste WHERE BelID = 7201 AND JobID = " & helper.JobID)))
            Assert.Equal("Lieferschein", CStr(Scalar(man, "SELECT Belegart FROM obvetorMdePackliste WHERE BelID = 7201")))
        End Using
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub Stock_tolerance_takes_the_most_specific_definition()
        Dim file = NewFile()
        Using man = Open(file)
            Dim beleg As New MdeBeleg
            beleg.Initialize(man, 2026)
            Assert.True(beleg.Load("ERP", 0, 2612190201, MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, 0))
            Using engine As New LagerToleranzEngine(man, beleg, Nothing, New ApplicationStateInfo)
                ' A-100 gets 3 percent and B-200 gets 10 percent, the more specific definition
                ' winning for each article; mode Keine yields no tolerance item at all.
                Assert.Equal(3D, engine.GetToleranzItem("A-100", 0, MdeEnum.MdeToleranzModus.ZugangsbuchungBeiMengenDifferenz).UeberlieferungProzent)
                Assert.Equal(10D, engine.GetToleranzItem("B-200", 0, MdeEnum.MdeToleranzModus.ZugangsbuchungBeiMengenDifferenz).UeberlieferungProzent)
                Assert.Null(engine.GetToleranzItem("A-100", 0, MdeEnum.MdeToleranzModus.Keine))
            End Using
        End Using
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub Print_process_of_a_form_variant_outranks_the_general_one()
        Dim file = NewFile()
        Using man = Open(file)
            ' Variant B has its own process 7302 and variant A falls back to the general 7301; PPS
            ' has no process, which gives 0.
            Assert.Equal(7302, MdeBasicFunctions.DruckprozessOL(man, "KOS", "VVA", 0, "B"))
            Assert.Equal(7301, MdeBasicFunctions.DruckprozessOL(man, "KOS", "VVA", 0, "A"))
            Assert.Equal(0, MdeBasicFunctions.DruckprozessOL(man, "PPS", "VVA", 0, "A"))
        End Using
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub Print_check_for_automatic_processing_wants_an_automatic_document_type()
        Dim file = NewFile()
        Using man = Open(file)
            Assert.True(MdeBasicFunctions.CheckDruckprozesse(man, False, New ApplicationStateInfo))
            Dim errors As New ApplicationStateInfo
            ' With automatic processing requested, the check must fail on this seed and report
            ' exactly one error.
            Assert.False(MdeBasicFunctions.CheckDruckprozesse(man, True, errors))
            Assert.Equal(1, errors.NumberOfErrors)
        End Using
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub Transport_unit_is_created_once_and_closed()
        Dim file = NewFile()
        Using man = Open(file)
            Assert.True(MdeBasicFunctions.TransporteinheitErstellen(man, "NTE-7001", 7101, "HH-AB-1", "Meier", New ApplicationStateInfo))
            Dim errors As New ApplicationStateInfo
            ' Creating the same unit a second time is refused with exactly one error.
            Assert.False(MdeBasicFunctions.TransporteinheitErstellen(man, "NTE-7001", 0, "", "", errors))
            Assert.Equal(1, errors.NumberOfErrors)
            Assert.True(MdeBasicFunctions.TransporteinheitSchliessen(man, "NTE-7001", New ApplicationStateInfo))
            ' Closing stamps today's date and keeps the driver given at creation.
            Assert.Equal(DateTime.Today, CDate(Scalar(man, "SELECT GeschlossenDatum FROM abaTransporteinheiten WHERE Transporteinheit = 'NTE-7001'")))
            Assert.Equal("Meier", CStr(Scalar(man, "SELECT Fahrer FROM abaTransporteinheiten WHERE Transporteinheit = 'NTE-7001'")))
        End Using
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub Follow_up_release_types_include_the_follow_ups_of_the_follow_ups()
        Dim file = NewFile()
        Using man = Open(file)
            Dim folge = New MdeBelegArtHelper().GetFolgeFreigabeMdeBelegarten(man, "FGA")
            ' The keys are sorted before comparing so that the test does not depend on dictionary
            ' order; indirect follow-ups must be included as well.
            Assert.Equal({"FGAB", "FGC"}, folge.Keys.OrderBy(Function(k) k).ToArray())
        End Using
        IO.File.Delete(file)
    End Sub

End Class
