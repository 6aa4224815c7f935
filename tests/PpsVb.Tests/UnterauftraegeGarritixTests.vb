Imports System.IO
Imports Renlarex.OfficeLine.Shared.Customizing
Imports Xunit

''' <summary>VPAL-19 through the host runner: 181's events on FA 1201 and its sub-orders 1202/1203 (vpps23.sql), put into one
''' structure.</summary>
Public Class UnterauftraegeGarritixTests

    Private Shared Function NewStructure() As String
        Dim file = NewFile()
        Using man = Open(file)
            Execute(man, "UPDATE ELBELORPpsFaBelege SET StrukturID = 1201 WHERE Mandant = 1 AND BelID IN (1201, 1202, 1203)")
            Execute(man, "IF COL_LENGTH('ELBELORPpsFaBelegePositionen', 'USER_IstPackstueck') IS NULL BEGIN ALTER TABLE ELBELORPpsFaBelegePositionen ADD USER_IstPackstueck smallint NULL END")
            Execute(man, "INSERT INTO ELBELORPpsFaBelegePositionen (BelPosID, BelID, Mandant, Position, RessourceTyp, RessourceNummer, Menge, PlatzID) VALUES (6001, 1202, 1, 1, 'MA', 'R-10', 2, 1), (6101, 1203, 1, 1, 'MA', 'R-20', 3, 2)")
            Execute(man, "INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Wert, PartnerId) VALUES (250207839, 0, 1, '-1', '*'), (250207836, 0, 1, '2', '*')")
        End Using
        Return file
    End Function

    ''' <summary>The runner on the file with 181's DLL; its error output.</summary>
    Private Shared Function Run(file As String, ParamArray command As String()) As String
        Dim old = Console.Error
        Dim sw As New StringWriter()
        Console.SetError(sw)
        Try
            RenlarexHost.Program.Main({"--db", file, "--plugin", GetType(belnetor.OfficeLine.Wawi.RENROZO.PPS.GARRITIX.GARRITIXHandler).Assembly.Location}.Concat(command).ToArray())
        Finally
            Console.SetError(old)
            GarritixDefinitionManager.Clear()
        End Try
        Return sw.ToString()
    End Function

    ' VPAL-19: loading FA 1201 onto the work places (FertigungsAuftrag_Before_Einlasten) pulls the lines of its sub-orders in.
    <Fact>
    Public Sub BeforeEinlasten_MovesSubOrderLines()
        Dim file = NewStructure()
        Run(file, "garritix", "FertigungsAuftrag_Before_Einlasten", "FaBelID=1201")
        Using man = Open(file)
            Assert.Equal("R-10", Scalar(man, "SELECT RessourceNummer FROM ELBELORPpsFaBelegePositionen WHERE Mandant = 1 AND BelID = 1201 AND Position = 1"))
            Assert.Equal(0L, CLng(Scalar(man, "SELECT COUNT(*) FROM ELBELORPpsFaBelege WHERE Mandant = 1 AND BelID IN (1202, 1203)")))
        End Using
    End Sub

    ' VPAL-19: ending FA 1201 while its sub-orders are open is refused, naming them (250207836 = 2, PreventClose).
    <Fact>
    Public Sub BeforeEnd_NamesOpenSubOrders()
        Assert.Contains("Die Unteraufträge 1202, 1203 sind nicht beendet.", Run(NewStructure(), "garritix", "FertigungsAuftrag_Before_END", "FaBelID=1201"))
    End Sub

End Class
