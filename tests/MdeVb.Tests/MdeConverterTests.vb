Imports belnetor.OfficeLine.Wawi.MDE
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Xunit

''' <summary>VMDE-01: 015's converter builds the MDE target document (type C-SO, vmde-conv-seed.sql) of sales order
''' 5501 (BelID 501, 8 pieces of A-100 open), as the release screens and tasks call it.</summary>
Public Class MdeConverterTests

    Private Shared Function Release(man As Renlarex.OfficeLine.Engine.Mandant) As Boolean
        Using converter As New MdeBelegConverterAbfBelege()
            Assert.True(converter.Initialize(man, 2026S, "C-SO", Erfassungsart.Verkauf, MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_OFF,
                                             True, New Message(), New ApplicationStateInfo()))
            Return converter.BelegFreigabe("501", "", MdeEnum.MDE_BELEGFREIGABE_POS_MODES.MDE_BELEGFREIGABE_POS_MODE_ALL, False, "sa")
        End Using
    End Function

    Private Const SollMenge As String = "SELECT SUM(r.MengeBasis) FROM abaMdeBelegePositionenReferenz r JOIN abaMdeBelege b ON b.MdeBelID = r.MdeBelID " &
                                        "WHERE b.IstSollBeleg = -1 AND b.MdeBelegkennzeichen = 'C-SO' AND r.ReferenzTyp = 'VK' AND r.ReferenzBelID = 501 AND r.VorPosID = 511"

    <Fact>
    Public Sub BelegFreigabe_BuildsTheTargetDocumentOfTheOpenOrderQuantity()
        Dim man = Open()
        Assert.True(Release(man))
        Assert.Equal(8D, CDec(Scalar(man, SollMenge)))
        Assert.Equal("A-100", Scalar(man, "SELECT p.Artikelnummer FROM abaMdeBelegePositionen p JOIN abaMdeBelege b ON b.MdeBelID = p.MdeBelID WHERE b.MdeBelegkennzeichen = 'C-SO'"))
    End Sub

    ''' <summary>With positions merged by article and storage place (type C-SZ, vmde-conv-zusammenfassen.sql), a resource
    ''' of A-100 on place 12 is not merged into the A-100 position on place 11, one on place 11 is.</summary>
    <Fact>
    Public Sub GetExistingMdePos_MergesAResourceOnlyIntoAPositionOnItsPlace()
        Dim man = Open()
        Dim mdeBeleg As New MdeBeleg()
        Assert.True(mdeBeleg.Initialize(man, 2026S))
        Assert.True(mdeBeleg.Load("VMDE", 0, 2612190003L, MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, 0))
        Using converter As New MdeBelegConverterAbfBelege()
            Assert.True(converter.Initialize(man, 2026S, "C-SZ", Erfassungsart.Verkauf, MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_OFF,
                                             True, New Message(), New ApplicationStateInfo()))
            converter.MdeBeleg = mdeBeleg
            Assert.Null(converter.GetExistingMdePos(New Renlarex.OfficeLine.Pps.Ressourcenliste.RessourcenPosition With {.RessourceNummer = "A-100", .PlatzHandle = 12}, Nothing, 12))
            Assert.Same(mdeBeleg.MdePositionen(0), converter.GetExistingMdePos(New Renlarex.OfficeLine.Pps.Ressourcenliste.RessourcenPosition With {.RessourceNummer = "A-100", .PlatzHandle = 11}, Nothing, 11))
        End Using
    End Sub

    ''' <summary>What a device has captured of the order position and is not processed yet is not released again.</summary>
    <Fact>
    Public Sub BelegFreigabe_LeavesOutWhatADeviceHasCapturedOfThePosition()
        Dim man = Open()
        Scalar(man, "INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, IstSollBeleg, IstVerarbeitet) VALUES ('VMDE', 1, 0, 2612190090, 'V-AB', 0, 0)")
        Scalar(man, "INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, MengeBasis, VorPosID, ReferenzTyp, ReferenzBelID, IstVerarbeitet) " &
                    "VALUES (1, 0, 2612190090, 1, 5011, 0, 'VMDE', 3, 511, 'VK', 501, 0)")
        Assert.True(Release(man))
        Assert.Equal(5D, CDec(Scalar(man, SollMenge)))
    End Sub

End Class
