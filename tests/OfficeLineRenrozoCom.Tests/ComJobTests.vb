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

    ' COM-03: a COM client counts the pallets holding a batch: one pallet holds K-100/C1, none holds C2.
    <Fact>
    Public Sub ComClientCountsPalletsOfBatch()
        Using man = Open()
            Using cmd = man.MainDevice.RealConnection.CreateCommand()
                cmd.CommandText = "INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr) VALUES (1, 340123450000001014, 2026);" &
                    "INSERT INTO abaPalettenPos (Mandant, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID) VALUES (1, 340123450000001014, 2026, 1, 'K-100', 0);" &
                    "INSERT INTO abaPalettenPosChargen (Mandant, Versandeinheit, Belegjahr, StID, Charge) VALUES (1, 340123450000001014, 2026, 1, 'C1')"
                cmd.ExecuteNonQuery()
            End Using
            Dim oMan As Object = New Renlarex.OfficeLine.Interop90.Mandant(man)
            Dim cf As Object = CreateObject("obdeDor.ChargenFunctions")
            Assert.Equal(1, CInt(cf.glChargeCountPaletten(oMan, "K-100", 0, "C1", False, 0)))
            Assert.Equal(0, CInt(cf.glChargeCountPaletten(oMan, "K-100", 0, "C2", False, 0)))
        End Using
    End Sub

    ' COM-03: a COM client asks a target-batch collection for a "resource::batch" key: K-100::C1 is in it, K-100::C2 not.
    <Fact>
    Public Sub ComClientAsksTargetBatchExists()
        Using man = Open()
            Dim oMan As Object = New Renlarex.OfficeLine.Interop90.Mandant(man)
            Dim pos As Object = New Renlarex.OfficeLine.Pps.Fertigungsauftrag.Interop90.FaBelegPosition(
                New Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition With {.RessourceNummer = "K-100"})
            Dim soll As Object = CreateObject("obdeDor.abaSollCharge")
            soll.Initialize(oMan, pos)
            soll.Charge = "C1"
            Dim col As Object = CreateObject("obdeDor.abaSollChargen")
            col.Add(soll)
            Assert.True(col.Exists("K-100::C1"))
            Assert.False(col.Exists("K-100::C2"))
        End Using
    End Sub

End Class
