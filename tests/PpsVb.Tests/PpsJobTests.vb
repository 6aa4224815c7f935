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

End Class
