Imports System.IO
Imports belnetor.OfficeLine.Wawi.Edifact.Tools
Imports RenlarexHost
Imports Xunit

''' <summary>EDI-17's pallet lookups (013 sWertPalette/dWertPalette) on data\edi-seed.sql + data\edi-17-palette.sql.</summary>
Public Class PalettenWertTests

    ' EDI-17: a field of pallet 5001's label row as text and as number; the label row of pallet 5002 is deleted and
    ' gives nothing.
    <Fact>
    Public Sub PalletLookups_ReadLabelRowOfPallet()
        Dim file = NewFile()
        HostSession.Seed(file, {Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "edi-17-palette.sql")})
        Using man = Open(file)
            Dim edi As New clsMain
            Assert.Equal("", AnswerOk(Function() edi.OpenParameters(102, man, Nothing)))
            Assert.Equal("CH-77", edi.sWertPalette(5001, "Charge"))
            Assert.Equal(24.0, edi.dWertPalette(5001, "Menge"))
            Assert.Equal("", edi.sWertPalette(5002, "Charge"))
        End Using
    End Sub

End Class
