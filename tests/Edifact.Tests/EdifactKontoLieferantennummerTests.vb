Imports belnetor.OfficeLine.Wawi.Edifact.Tools
Imports RenlarexHost
Imports Xunit

''' <summary>EDI-16 on data\edi-seed.sql plus data\edi-16-liefnr.sql: two customer accounts share one GLN.</summary>
Public Class EdifactKontoLieferantennummerTests

    ' EDI-16: the account of a GLN that two accounts share is found by the supplier number the customer knows us by;
    ' without a supplier number the lookup reports error 50165 (several accounts) and finds none.
    <Fact>
    Public Sub KontoAusIln_MehrereKonten_LieferantennummerEntscheidet()
        Dim file = NewFile()
        HostSession.Seed(file, {IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "edi-16-liefnr.sql")})
        Using man = Open(file)
            Dim edi As New clsMain
            Assert.Equal("", AnswerOk(Function() edi.OpenParameters(102, man, Nothing)))
            Dim kto As String = "", fehler As Integer = 0
            edi.KTO_aus_ILN_LiefnrNeu("BY", "4012345000009", kto, fehler, "L-4711")
            Assert.Equal(("D10001", 0), (kto, fehler))
            kto = "" : fehler = 0
            edi.KTO_aus_ILN_Liefnr("BY", "4012345000009", kto, fehler, "L-0815")
            Assert.Equal(("D10000", 0), (kto, fehler))
            kto = "" : fehler = 0
            edi.KTO_aus_ILN_LiefnrNeu("BY", "4012345000009", kto, fehler, "")
            Assert.Equal(("", 50165), (kto, fehler))
        End Using
    End Sub

End Class
