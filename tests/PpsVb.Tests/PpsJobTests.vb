Imports belnetor.OfficeLine.Wawi.RENROZO.PPS
Imports Xunit

''' <summary>The production jobs of 021 on the company of data/vpps10.sql + vpps21.sql (FA 1001: 10 x P-100, 10 made;
''' FA 1002 locked).</summary>
Public Class PpsJobTests
    Implements IDisposable

    ' each test's own copy of the company database, removed afterwards
    Private ReadOnly _file As String = NewFile()

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(_file)
    End Sub

    ' VPPS-01: the retrograde total completion of FA 1001 (10 made) stops where the host's total feedback is asked for:
    ' without the PPS module (PPSIntegration.PPSAvailable) no feedback is built, nothing is booked and the order stays open.
    <Fact>
    Public Sub TotalCompletionStopsAtPpsModule()
        Using man = Open(_file)
            Dim gesamtFm As New GesamtFmRetrograd(man)
            gesamtFm.ProcessGesamtFertigMeldung(1001, False, True)
            Assert.Equal(0, gesamtFm.Errors.Count)
            Assert.Equal(0L, CLng(Scalar(man, "SELECT COUNT(*) FROM ELBELORPpsRueckmeldungen")))
            Assert.Equal(0L, CLng(Scalar(man, "SELECT IstBeendet FROM ELBELORPpsFaBelege WHERE Mandant = 1 AND BelID = 1001")))
        End Using
    End Sub

    ' An order with nothing made has nothing to report: the total completion only ends it.
    <Fact>
    Public Sub TotalCompletionWithNothingMadeEndsOrder()
        Using man = Open(_file)
            Execute(man, "UPDATE ELBELORPpsFaBelege SET Istmenge = 0 WHERE Mandant = 1 AND BelID = 1001")
            Dim gesamtFm As New GesamtFmRetrograd(man)
            gesamtFm.ProcessGesamtFertigMeldung(1001, False, True)
            Assert.Equal(0, gesamtFm.Errors.Count)
            Assert.Equal(-1L, CLng(Scalar(man, "SELECT IstBeendet FROM ELBELORPpsFaBelege WHERE Mandant = 1 AND BelID = 1001")))
            Assert.Equal(0L, CLng(Scalar(man, "SELECT COUNT(*) FROM ELBELORPpsRueckmeldungen")))
        End Using
    End Sub

    ' VPPS-06: the lock status of production orders: 1001 free, 1002 locked (False, or the exception when asked to throw).
    <Fact>
    Public Sub LockedOrderIsRefused()
        Using man = Open(_file)
            Assert.True(BasicFunctions.ValidateFertigungsauftragSperrstatus(man, 1001, False))
            Assert.False(BasicFunctions.ValidateFertigungsauftragSperrstatus(man, 1002, False))
            Dim ex = Assert.Throws(Of Renlarex.OfficeLine.Shared.OfficeLineException)(Sub() BasicFunctions.ValidateFertigungsauftragSperrstatus(man, 1002, True))
            Assert.Contains("1002", ex.Message)
        End Using
    End Sub

    ' VPPS-03: FA 1201's sub-orders 1202 and 1203 (M-200) are collected and marked for merging; the merged order is asked of the
    ' host (PPSIntegration.CreateFertigungsauftrag), which without the PPS module builds none: no order is added, both stay as they are.
    <Fact>
    Public Sub MergeOfSubOrdersStopsAtPpsModule()
        Using man = Open(_file)
            Dim fa As New Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg(man)
            Assert.True(fa.Load(1201))
            Dim anzahl = CLng(Scalar(man, "SELECT COUNT(*) FROM ELBELORPpsFaBelege WHERE Mandant = 1"))
            Using merge As New AutoFaZusammenfassen(man, fa)
                merge.Execute()
                Assert.Equal(0, merge.Errors.Count)
            End Using
            Assert.Equal(anzahl, CLng(Scalar(man, "SELECT COUNT(*) FROM ELBELORPpsFaBelege WHERE Mandant = 1")))
            Assert.Equal(10D, CDec(Scalar(man, "SELECT SUM(Fertigungmenge) FROM ELBELORPpsFaBelege WHERE Mandant = 1 AND BelID IN (1202, 1203)")))
        End Using
    End Sub

    ' VPPS-03: loading FA 1201 onto the work places pulls its sub-orders 1202 and 1203 (one structure) into it when the
    ' company asks for it (250207839): their material lines R-10 and R-20 take the places of the sub-order lines 5201/5202,
    ' the sub-orders are deleted. R-10's 2 per unit of 1202 (4) become 0.8 per unit of 1201 (10): a demand of 8, not 20.
    <Fact>
    Public Sub SubOrdersArePulledIntoTheMainOrder()
        Using man = Open(_file)
            Execute(man, "UPDATE ELBELORPpsFaBelege SET StrukturID = 1201 WHERE Mandant = 1 AND BelID IN (1201, 1202, 1203)")
            Execute(man, "IF COL_LENGTH('ELBELORPpsFaBelegePositionen', 'USER_IstPackstueck') IS NULL BEGIN ALTER TABLE ELBELORPpsFaBelegePositionen ADD USER_IstPackstueck smallint NULL END")
            Execute(man, "INSERT INTO ELBELORPpsFaBelegePositionen (BelPosID, BelID, Mandant, Position, RessourceTyp, RessourceNummer, Menge, PlatzID) VALUES (6001, 1202, 1, 1, 'MA', 'R-10', 2, 1), (6101, 1203, 1, 1, 'MA', 'R-20', 3, 2)")
            Execute(man, "INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Wert, PartnerId) VALUES (250207839, 0, 1, '-1', '*')")
            Dim fa As New Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg(man)
            Assert.True(fa.Load(1201, True))
            Dim mover As New FertigungsPositionMover()
            mover.Initialize(man, fa, Nothing)
            Assert.True(mover.UnterFaEinfuegen())
            Assert.Equal("R-10", Scalar(man, "SELECT RessourceNummer FROM ELBELORPpsFaBelegePositionen WHERE Mandant = 1 AND BelID = 1201 AND Position = 1"))
            Assert.Equal("R-20", Scalar(man, "SELECT RessourceNummer FROM ELBELORPpsFaBelegePositionen WHERE Mandant = 1 AND BelID = 1201 AND Position = 2"))
            Assert.Equal(8D, CDec(Scalar(man, "SELECT Sollmenge FROM ELBELORPpsFaBelegePositionen WHERE Mandant = 1 AND BelID = 1201 AND Position = 1")))
            Assert.Equal(0L, CLng(Scalar(man, "SELECT COUNT(*) FROM ELBELORPpsFaBelegePositionen WHERE Mandant = 1 AND RessourceTyp = 'UA'")))
            Assert.Equal(0L, CLng(Scalar(man, "SELECT COUNT(*) FROM ELBELORPpsFaBelege WHERE Mandant = 1 AND BelID IN (1202, 1203)")))
        End Using
    End Sub

    ' VPPS-06: taking internal order 801 over into a production order stops where the order is asked of the host: without the
    ' PPS module CreateFertigungsauftrag gives none and the code goes on with nothing; no order is written.
    <Fact>
    Public Sub TakeOverOfInternalOrdersStopsAtPpsModule()
        Using man = Open(_file)
            Assert.Throws(Of NullReferenceException)(Sub() BasicFunctions.UebernahmeIFAuftraegeInFaBelege(man, "P-100", "P-100", #12/1/2026#, #12/31/2026#, False))
            Assert.Equal(0L, CLng(Scalar(man, "SELECT COUNT(*) FROM ELBELORPpsFaBelege WHERE Mandant = 1 AND Memo LIKE '%Interner FA #801%'")))
        End Using
    End Sub

End Class
