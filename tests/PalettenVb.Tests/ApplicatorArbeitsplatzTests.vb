Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten.Jobs
Imports Xunit

''' <summary>VPAL-16 with the work places of data/vpal-16-arbeitsplatz.sql: whether an imported pallet counts as scanned
''' comes from its machine's row in abaPalettenArbeitsplaetze (property 250203929 = 4).</summary>
Public Class ApplicatorArbeitsplatzTests
    Implements IDisposable

    Private ReadOnly _file As String = NewFile()

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(_file)
    End Sub

    ' VPAL-16: machine 07 scans its pallets at once: imported pallet 31011 gets its production time as scan date and the
    ' applicator row is marked imported.
    <Fact>
    Public Sub ApplicatorImportMarksPalletScannedByWorkPlace()
        Using man = Open(_file)
            Dim appl As New ApplicatorJob()
            appl.Import(man)
            Assert.Equal(New Date(2026, 12, 18, 10, 0, 0), CDate(Scalar(man, "SELECT GescanntDatum FROM abaPaletten WHERE Versandeinheit = 31011")))
            Assert.Equal("-1|0", CStr(Scalar(man, "SELECT IstImportiert || '|' || IstFehler FROM abaPalEtiApplikatorPaletten WHERE Versandeinheit = 3101")))
        End Using
    End Sub

End Class
