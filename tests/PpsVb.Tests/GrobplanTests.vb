Imports belnetor.OfficeLine.Wawi.RENROZO.PPS.Grobplan
Imports belnetor.OfficeLine.Wawi.RENROZO.PPS.Grobplan.BusinessLogic
Imports Xunit

''' <summary>The rough production plan of 022 (VPPS-07/08) on the company of data/vpps10.sql + vpps22.sql (FA 1001 with 10 and
''' FA 1002 with 5 x P-100 in week 51 of 2026 at work place AP1, packing line L1).</summary>
Public Class GrobplanTests
    Implements IDisposable

    Private ReadOnly _file As String = NewFile()
    Private ReadOnly _xlsx As String = IO.Path.Combine(IO.Path.GetTempPath(), "pps-plan-" & Guid.NewGuid().ToString("N") & ".xlsx")

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(_file)
        IO.File.Delete(_xlsx)
    End Sub

    ' VPPS-07: the plan of week 51 holds AP1 with P-100 and both orders (15 pieces); executing it stores the week.
    <Fact>
    Public Sub PlanOfWeekHoldsOrdersOfWorkPlace()
        Using man = Open(_file)
            Dim manager As New GrobplanManager(man, 202651)
            manager.InitializeGrobplanCollection()
            Assert.Equal(0, manager.Errors.Count)
            Dim ap = Assert.Single(manager.GrobplanApCollection.Cast(Of Entity.Grobplan.GrobplanAp)())
            Assert.Equal("AP1", ap.Arbeitsplatz)
            Dim artikel = Assert.Single(ap.GrobplanApArtikelCollection.Cast(Of Entity.Grobplan.GrobplanApArtikel)())
            Assert.Equal("P-100", artikel.Artikelnummer)
            Assert.Equal(15D, artikel.Fertigungsmenge)
            manager.Execute()
            Assert.Equal(0, manager.Errors.Count)
            Assert.Equal(202651L, CLng(Scalar(man, "SELECT Kalenderwoche FROM abaPpsGrobplanKalenderwochen WHERE Mandant = 1")))
        End Using
    End Sub

    ' VPPS-07: the plan lists its work places and each work place's articles in key order. FA 1004 (4 x P-100) at AP2 of
    ' packing line L0 loads AP2 first, and FA 1003 (5 x M-200) at AP1 loads M-200 after P-100; the plan holds AP1 (M-200,
    ' P-100), then AP2.
    <Fact>
    Public Sub PlanListsWorkPlacesAndArticlesInKeyOrder()
        Using man = Open(_file)
            Execute(man, "INSERT INTO ELBELORPpsArbeitsplaetze (Arbeitsplatznummer, Mandant, Bezeichnung1, Matchcode, Aktiv, Pausenabzug, KostensatzRuesten, KostensatzBetrieb, USER_Verpackungslinie, USER_IstAnzeigeGrobplanZulaessig, USER_Kapazitaet) VALUES ('AP2', 1, 'Verpackung', 'VERPACKUNG', -1, 0, 40, 60, 'L0', -1, 40)")
            Execute(man, "INSERT INTO abaPpsGrobplanKonfigurationAnzeige (Mandant, UserName, Arbeitsplatznummer, Verpackungslinie, AnzeigeGrobplan, AnzeigeGrundproduktion) VALUES (1, 'sa', 'AP2', 'L0', -1, -1)")
            Execute(man, "UPDATE ELBELORArtikel SET USER_VPVKUmrechnung = 5 WHERE Mandant = 1 AND Artikelnummer = 'M-200'")
            Execute(man, "INSERT INTO ELBELORPpsFaBelege (BelID, Mandant, StrukturID, Belegjahr, Belegnummer, Artikelnummer, Bezeichnung1, Matchcode, Sollmenge, Fertigungmenge, Istmenge, Sollstarttermin, Sollendtermin, IstBegonnen, IstBeendet, AuspraegungID, PlatzID, Fertigungsart, Aktiv, IstEingelastet, Projekt, USER_Reihenfolge) " &
                         "VALUES (1003, 1, 0, 2026, 1003, 'M-200', 'Material', 'MATERIAL', 5, 5, 0, '2026-12-18', '2026-12-22', 0, 0, 0, 1, 'EF', -1, 0, '', 3), " &
                         "(1004, 1, 0, 2026, 1004, 'P-100', 'Produkt', 'PRODUKT', 4, 4, 0, '2026-12-18', '2026-12-22', 0, 0, 0, 2, 'EF', -1, 0, '', 1)")
            Execute(man, "INSERT INTO ELBELORPpsFaBelegePositionen (BelPosID, BelID, Mandant, Position, RessourceTyp, RessourceNummer, RessourceNummerAg, Matchcode, Menge, Sollmenge, Fertigungmenge, Istmenge, AuspraegungID, Aktiv) " &
                         "VALUES (5001, 1003, 1, 1, 'AG', 'MONT', 'AP1', 'MONTAGE', 1, 5, 5, 0, 0, -1), (5002, 1004, 1, 1, 'AG', 'VERP', 'AP2', 'VERPACKUNG', 1, 4, 4, 0, 0, -1)")
            Dim manager As New GrobplanManager(man, 202651)
            manager.InitializeGrobplanCollection()
            Assert.Equal(0, manager.Errors.Count)
            Dim aps = manager.GrobplanApCollection.Cast(Of Entity.Grobplan.GrobplanAp)().ToList()
            Assert.Equal({"AP1", "AP2"}, aps.Select(Function(a) a.Arbeitsplatz))
            Assert.Equal({"M-200", "P-100"}, aps(0).GrobplanApArtikelCollection.Cast(Of Entity.Grobplan.GrobplanApArtikel)().Select(Function(a) a.Artikelnummer))
        End Using
    End Sub

    ' VPPS-07: planned in the stock unit (250207827 = 3) of an article with 5 base units to a carton, the plan shows the
    ' orders' stock quantities as they are: 15 cartons.
    <Fact>
    Public Sub PlanInStockUnitShowsOrderQuantities()
        Using man = Open(_file)
            Execute(man, "UPDATE ELBELORArtikel SET Lagermengeneinheit = 'Kar', UmrechnungsFaktorLME = 5 WHERE Mandant = 1 AND Artikelnummer = 'P-100'")
            Execute(man, "INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Wert, PartnerId) VALUES (250207827, 0, 1, '3', '*')")
            Dim manager As New GrobplanManager(man, 202651)
            manager.InitializeGrobplanCollection()
            Assert.Equal(0, manager.Errors.Count)
            Dim ap = Assert.Single(manager.GrobplanApCollection.Cast(Of Entity.Grobplan.GrobplanAp)())
            Dim artikel = Assert.Single(ap.GrobplanApArtikelCollection.Cast(Of Entity.Grobplan.GrobplanApArtikel)())
            Assert.Equal(15D, artikel.Fertigungsmenge)
        End Using
    End Sub

    ' VPPS-07: the base production saved after the plan's run finds the week's row the plan stored (the interval bound as an OLE
    ' date number) and updates it.
    <Fact>
    Public Sub BaseProductionSavedAfterPlanUpdatesWeek()
        Using man = Open(_file)
            Dim manager As New GrobplanManager(man, 202651)
            manager.InitializeGrobplanCollection()
            manager.Execute()
            manager.InitializeGrundproduktion()
            manager.SaveGrundproduktion()
            Assert.Equal(0, manager.Errors.Count)
            Assert.Equal(1L, CLng(Scalar(man, "SELECT COUNT(*) FROM abaPpsGrobplanKalenderwochen WHERE Mandant = 1")))
        End Using
    End Sub

    ' VPPS-08: the plan exported to an Excel file (the Excel stand-in over ClosedXML) and read back.
    <Fact>
    Public Sub ExportWritesPlanToExcel()
        Using man = Open(_file)
            Dim manager As New GrobplanManager(man, 202651)
            manager.InitializeGrobplanCollection()
            Dim export As New ExportManager(man, _xlsx, GrobplanEnum.abaExcelExportModus.Grobplan)
            export.SetCollection(manager.GrobplanApCollection)
            export.ExportToExcel()
            Assert.Equal(0, export.Errors.Count)
            Using wb As New ClosedXML.Excel.XLWorkbook(_xlsx)
                Dim ws = wb.Worksheet(1)
                Assert.Equal("AP1", ws.Cell(4, 1).GetString())
                Assert.Equal("P-100", ws.Cell(4, 2).GetString())
                Assert.Equal(15D, ws.Cell(4, 4).GetValue(Of Decimal)())
                Assert.Contains("KW 51", ws.Cell(1, 5).GetString())
            End Using
        End Using
    End Sub

    ' The plan's week of a date follows DIN 1355: 1 January 2027 (a Friday) still lies in week 53 of 2026.
    <Fact>
    Public Sub WeekOfDateAtYearEnd()
        Using man = Open(_file)
            Assert.Equal(202651L, CLng(Scalar(man, "SELECT abaGetPpsKalenderwoche('2026-12-18')")))
            Assert.Equal(202653L, CLng(Scalar(man, "SELECT abaGetPpsKalenderwoche('2027-01-01')")))
        End Using
    End Sub

End Class
