Imports System.IO
Imports RenlarexHost
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The batch COM face 182 over 173, on the company of vrnz-xml-seed.sql (batches K-100/C1, C2, R-200/WE-1, WE-2,
''' H-300/G-1; C1 made from WE-1 and G-1).</summary>
Public Class ComJobTests
    Implements IDisposable

    Private ReadOnly _file As String = Path.Combine(Path.GetTempPath(), "vrnzc-" & Guid.NewGuid().ToString("N") & ".db")

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(_file)
    End Sub

    Private Function Open() As Renlarex.OfficeLine.Engine.Mandant
        Return HostSession.Open(_file, 1, {Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "vrnz-xml-seed.sql")}, HostSession.DefaultUser)
    End Function

    ' COM-03: a COM client asks the batch functions by ProgId: batch existence and the combined
    ' article-batch key; the batch licence is refused by the licence library.
    <Fact>
    Public Sub ComClientReachesBatchFunctionsByProgId()
        Using man = Open()
            Dim oMan As Object = New Renlarex.OfficeLine.Interop90.Mandant(man)
            Dim bf As Object = CreateObject("obdeDor.BasicFunctions")
            Assert.True(bf.gbChargeExist(oMan, "K-100", 0, "C1"))
            Assert.False(bf.gbChargeExist(oMan, "K-100", 0, "C9"))
            Dim key As String = bf.gsArtikelCharge2ArtCharge("K-100", 0, "C1")
            Dim artikel As String = Nothing, ausp As Integer = -1, charge As String = Nothing
            bf.gArtCharge2ArtikelCharge(key, artikel, ausp, charge)
            Assert.Equal({"K-100", "0", "C1"}, {artikel, ausp.ToString(), charge})
            Assert.False(bf.gbHatLizenzChargenverwaltung(oMan))
        End Using
    End Sub

End Class
