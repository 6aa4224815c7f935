Imports System.IO
Imports belnetor.OfficeLine.Wawi.Extension
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Shared.Customizing
Imports Xunit

''' <summary>The Wawi extension (164 handlers, 169 library) on telrirel-seed.sql + vext-seed.sql: period 12/2026 locked
''' for the Wawi, 11/2026 open; order 1 (December), order 4 (November); shipping type SPED; a stock-place limit of A-100.</summary>
Public Class ExtensionJobTests

    Private Shared ReadOnly Plugin As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "belnetor.OfficeLine.Wawi.Extension.GARRITIX.dll")

    ' VEXT-01: saving a sales document dated in the locked period is stopped (not saved); one of the open period is not.
    <Fact>
    Public Sub WawiVk_LockedPeriod_DocumentNotSaved()
        Dim file = NewFile()
        Dim gesperrt = Runner(file, "--plugin", Plugin, "garritix", "WawiVk", "BelID=1")
        Assert.Contains("DoNotSave", gesperrt)
        Assert.Contains("GARRITIX WawiVk: false", gesperrt)
        Dim offen = Runner(file, "--plugin", Plugin, "garritix", "WawiVk", "BelID=4")
        Assert.DoesNotContain("DoNotSave", offen)
        Assert.Contains("GARRITIX WawiVk: true", offen)
    End Sub

    ' VEXT-01 (rule): the period check itself: 2026012 locked, 2026011 open, the period of a date.
    <Fact>
    Public Sub IstGesperrtWawiPeriode_ByCompanyPeriodTable()
        Using man = Open()
            Assert.True(BasicFunctions.IstGesperrtWawiPeriode(man, 2026012, 0))
            Assert.False(BasicFunctions.IstGesperrtWawiPeriode(man, 2026011, 0))
            Assert.Equal(2026012, BasicFunctions.GetWawiPeriode(man, New Date(2026, 12, 18)))
        End Using
    End Sub

    ' VEXT-04: stock-place limits: A-100 has one active limit on place kind HL, another article none. Only the limit whose
    ' place holds less than its minimum is to be refilled: place 61 (7 < 20) up to 100, 93, in packs of 12 84; HL holds
    ' its minimum 10, place 62 more than its minimum.
    <Fact>
    Public Sub Lagerplatzbestandsgrenzen_CountByFilter()
        Dim file = NewFile()
        RenlarexHost.HostSession.Seed(file, {Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "vext04-seed.sql")})
        Using man = Open(file)
            Assert.Equal(1, LagerplatzbestandsGrenzenDataProvider.CountLagerplatzbestandsGrenzen(man, "", "", "HL", 0, "A-100", 0, True))
            Assert.Equal(0, LagerplatzbestandsGrenzenDataProvider.CountLagerplatzbestandsGrenzen(man, "", "", "HL", 0, "B-999", 0, True))
            Assert.Equal(1, LagerplatzbestandsGrenzenDataProvider.CountVwMdeKommLagerFuellenBestand(man, "", "", "", 0, "", 0, True))
            Assert.Equal(0, LagerplatzbestandsGrenzenDataProvider.CountVwMdeKommLagerFuellenBestand(man, "", "", "HL", 0, "", 0, True))
            Using r = LagerplatzbestandsGrenzenDataProvider.getVwMdeKommLagerFuellenBestandSelectCommand(man, "", "", "KOM", 0, "", 0, True).ExecuteReader()
                Assert.True(r.Read())
                Assert.Equal({"61", "A-100", "S1", "Z1", "7", "93", "84"}, {r.GetInt32("PlatzID").ToString(), r.GetString("Artikelnummer"), r.GetString("LagerStandort"),
                    r.GetString("LagerKommissionierzone"), r.GetDecimal("LagerplatzBestand").ToString("0"), r.GetDecimal("Nachfuellmenge").ToString("0"), r.GetDecimal("NachfuellMengeAbgerundet").ToString("0")})
                Assert.False(r.Read())
            End Using
        End Using
    End Sub

    ' VEXT-05: the shipping type SPED with its carrier; an unknown one does not exist.
    <Fact>
    Public Sub Versandart_LoadAndExists()
        Using man = Open()
            Assert.Equal("D100", VersandartenDataProvider.LoadVersandart(man, "SPED").Versender)
            Assert.True(VersandartenDataProvider.VersandartExists(man, "SPED"))
            Assert.False(VersandartenDataProvider.VersandartExists(man, "POST"))
        End Using
    End Sub

    ' VEXT-02: before a save the carrier comes from the document's shipping type (SPED -> D100); an unknown shipping
    ' type leaves it as it is.
    <Fact>
    Public Sub RefreshSpedition_FromShippingType()
        Using man = Open()
            Dim b As New Beleg(man, Erfassungsart.Verkauf)
            Assert.True(b.Load(1))
            b.UserProperty("USER_Spedition") = "ALT"
            b.Versand = "POST"
            BasicFunctions.RefreshSpeditionAusVersandartInBeleg(man, b)
            Assert.Equal("ALT", CStr(b.UserProperty("USER_Spedition")))
            b.Versand = "SPED"
            BasicFunctions.RefreshSpeditionAusVersandartInBeleg(man, b)
            Assert.Equal("D100", CStr(b.UserProperty("USER_Spedition")))
        End Using
    End Sub

    ' VEXT-03: the host runner's job on the empty delivery note 5 of order 1, then the handler's call on it: the order's
    ' positions come in with their remaining quantities (36 - 30 delivered = 6, and 10); a fully delivered position is
    ' dropped.
    <Fact>
    Public Sub LieferscheinTransformieren_RemainingQuantities()
        Dim file = NewFile()
        Assert.Contains("GARRITIX WawiLieferscheinTransformieren: true", Runner(file, "--plugin", Plugin, "garritix", "WawiLieferscheinTransformieren", "BelID=5"))
        Using man = Open(file)
            Dim b As New Beleg(man, Erfassungsart.Verkauf)
            Assert.True(b.Load(5))
            BasicFunctions.SetRestMengeInPositionen(man, b)
            Assert.Equal({6D, 10D}, b.Positionen.Select(Function(p) CDec(p.MengeBasis)).ToArray())
            Assert.Equal(-1S, b.GarritixProperties.ShortValues("belnetorRefreshForm"))

            Using cmd = man.MainDevice.RealConnection.CreateCommand()
                cmd.CommandText = "UPDATE ELBELORVKVorgaengePositionen SET GGGeliefert = 10 WHERE Mandant = 1 AND VorPosID = 12"
                cmd.ExecuteNonQuery()
            End Using
            Dim b2 As New Beleg(man, Erfassungsart.Verkauf)
            Assert.True(b2.Load(5))
            BasicFunctions.SetRestMengeInPositionen(man, b2)
            Assert.Equal({6D}, b2.Positionen.Select(Function(p) CDec(p.MengeBasis)).ToArray())
        End Using
    End Sub

    ' VEXT-03 (purchase): the empty goods receipt 10 of purchase order 9 gets the order's position with its remaining
    ' quantity (48 - 20 delivered = 28); the order is looked for in the purchase documents.
    <Fact>
    Public Sub WareneingangTransformieren_RemainingQuantitiesFromPurchaseOrder()
        Dim file = NewFile()
        RenlarexHost.HostSession.Seed(file, {Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "vext03ek-seed.sql")})
        Using man = Open(file)
            Dim b As New Beleg(man, Erfassungsart.Einkauf)
            Assert.True(b.Load(10))
            BasicFunctions.SetRestMengeInPositionen(man, b)
            Assert.Equal({28D}, b.Positionen.Select(Function(p) CDec(p.MengeBasis)).ToArray())
        End Using
    End Sub

    ' VEXT-06: packaging quantities of A-100 (12 per carton): 36 pieces are 3 cartons; 2 cartons set back give 24 pieces.
    <Fact>
    Public Sub RecalcMenge_BetweenPiecesAndCartons()
        Using man = Open()
            Dim b As New Beleg(man, Erfassungsart.Verkauf)
            Assert.True(b.Load(1))
            Dim pos = b.Positionen(0)
            BasicFunctions.RecalcMengeVpByMenge(man, pos)
            Assert.Equal(3D, CDec(pos.UserDefinedProperty("USER_MengeVP")))
            pos.UserDefinedProperty("USER_MengeVP") = 2D
            BasicFunctions.RecalcMengeByMengeVP(man, pos)
            Assert.Equal(24D, CDec(pos.MengeBasis))
        End Using
    End Sub

    ' VEXT-01 (stock bookings): a booking without movement type passes unchecked; one dated in the locked period
    ' 12/2026 is stopped with the period error; one in the open period 11/2026 goes through; a locked one whose movement
    ' type is set only on its movement-type object is stopped too.
    <Fact>
    Public Sub WawiLagerbuchung_LockedPeriodStopsBooking()
        Using man = Open()
            Dim handler As New belnetor.OfficeLine.Wawi.Extension.GARRITIX.GARRITIXHandler
            Dim ctx = Function(art As String, datum As Date) New GarritixContextLagerbuchung(man, GarritixDefinitionManager.GarritixListId.WawiLagerbuchung,
                New LagerplatzBuchung(man, datum, 2026) With {.Bewegungsart = art, .Bewegungsdatum = datum, .Artikelnummer = "A-100"})
            Assert.True(handler.Entry(ctx("", New Date(2026, 12, 10))))
            Dim ex = Assert.ThrowsAny(Of Exception)(Function() handler.Entry(ctx("WE", New Date(2026, 12, 10))))
            Assert.Contains("Die Periode 2026012 ist für Lagerbuchungen gesperrt.", ex.ToString())
            Assert.True(handler.Entry(ctx("WE", New Date(2026, 11, 10))))
            Dim nurArt = New LagerplatzBuchung(man, New Date(2026, 12, 10), 2026) With {.Bewegungsdatum = New Date(2026, 12, 10), .Artikelnummer = "A-100", .Lagerbewegungsart = New Lagerbewegungsart(man, New Date(2026, 12, 10))}
            nurArt.Lagerbewegungsart.Bewegungsart = "WE"
            ex = Assert.ThrowsAny(Of Exception)(Function() handler.Entry(New GarritixContextLagerbuchung(man, GarritixDefinitionManager.GarritixListId.WawiLagerbuchung, nurArt)))
            Assert.Contains("Die Periode 2026012 ist für Lagerbuchungen gesperrt.", ex.ToString())
        End Using
    End Sub

End Class
