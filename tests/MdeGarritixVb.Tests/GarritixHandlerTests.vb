Imports Xunit

''' <summary>156's GARRITIX handler, fired by the host runner as the ERP fires it.</summary>
Public Class GarritixHandlerTests

    <Fact>
    Public Sub List144_deactivates_the_target_documents_of_the_production_order_only()
        Dim file = NewFile()
        Assert.Equal(0, RunHost(file, "garritix", "144", "FaBelID=7001"))
        Using man = Open(file)
            Assert.Equal(-1L, CLng(Scalar(man, "SELECT IstBearbeitet FROM abaMdeBelege WHERE MdeBelID = 2612180101")))
            Assert.Equal(-1L, CLng(Scalar(man, "SELECT IstVerarbeitet FROM abaMdeBelege WHERE MdeBelID = 2612180101")))
            Assert.Equal(0L, CLng(Scalar(man, "SELECT IstBearbeitet FROM abaMdeBelege WHERE MdeBelID = 2612180102")))
        End Using
        IO.File.Delete(file)
    End Sub

End Class
