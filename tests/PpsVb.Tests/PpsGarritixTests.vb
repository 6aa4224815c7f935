Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Shared.Customizing
Imports Xunit

''' <summary>181's handler on production feedback and production order events (VPAL-18, VPAL-19), fired the way the host
''' fires them (Mandant.ExecuteGARRITIX), on the company of data/vpps10.sql + vpps21.sql (FA 1001 takes 2 x M-200 a
''' piece from bin HL-01, where pallet 1101 holds 50 M-200; FA 1002 locked).</summary>
Public Class PpsGarritixTests
    Implements IDisposable

    Private ReadOnly _file As String = NewFile()

    Public Sub New()
        GarritixDefinitionManager.Register(New belnetor.OfficeLine.Wawi.RENROZO.PPS.GARRITIX.GARRITIXHandler())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        GarritixDefinitionManager.Clear()
        IO.File.Delete(_file)
    End Sub

    Private Shared Function Feedback(man As Renlarex.OfficeLine.Engine.Mandant, menge As Decimal) As Rueckmeldung
        Dim rm As New Rueckmeldung()
        rm.Init(man)
        rm.RueckmeldungTyp = 2
        rm.Artikelnummer = "M-200"
        rm.BelegHandle = 1001
        rm.BelegPositionsHandle = 2001
        rm.Menge = menge
        rm.LagerplatzHandle = 1
        Return rm
    End Function

    ' VPAL-18: a material withdrawal of the own production (type 2) of a pallet article takes its stock places from the
    ' pallets in stock before it is saved.
    <Fact>
    Public Sub WithdrawalTakesPalletStock()
        Using man = Open(_file)
            Dim rm = Feedback(man, 20D)
            Dim bag As New ParameterBag()
            bag.ObjectValues("Rueckmeldung") = rm
            Assert.True(man.ExecuteGARRITIX(GarritixDefinitionManager.GarritixListId.Rueckmeldungen_Before_Saving, New GarritixContextParameterBag(bag)))
            Assert.Equal(1, rm.Lagerplaetze(0).PlatzHandle)
            Assert.Equal(20D, rm.Lagerplaetze.Cast(Of Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition)().Sum(Function(l) l.MengeBasis))
            ' the 20 pieces come from pallet 1101 (FIFO), which the feedback now carries
            Dim paletten = belnetor.OfficeLine.Wawi.RENROZO.Paletten.PalettenDataProvider.GetPaletten(man, rm)
            Assert.Equal("1101", paletten.Cast(Of belnetor.OfficeLine.Wawi.RENROZO.Paletten.Palette)().Single().Versandeinheit.ToString())
        End Using
    End Sub

    ' VPAL-18 (active batch): a withdrawal of a batch-managed article spread over two bins (6 + 4) takes the work place's
    ' active batch on each bin with that bin's quantity, not the whole 10 twice.
    <Fact>
    Public Sub ActiveBatchTakesEachBinsQuantity()
        Using man = Open(_file)
            Execute(man, "INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, DezimalstellenBasis, Lagermengeneinheit, DezimalstellenLager, UmrechnungsFaktorLME, Lagerfuehrung, Lagerplatzzuordnung, Chargenpflicht, Nachweispflicht, PlatzID, Entnahmeverfahren, Aktiv, IstFertigungsartikel) VALUES ('C-300', 1, 'Chargenmaterial', 'CHARGE', 'Stk', 2, 'Stk', 2, 1, -1, -1, 1, 0, 1, '', -1, 0)")
            Execute(man, "INSERT INTO abaAktiveChargen (RecordId, Mandant, Arbeitsplatz, Artikelnummer, AuspraegungID, Charge, BeginnDatum) VALUES (1, 1, 'AP1', 'C-300', 0, 'CH-7', '2026-12-01')")
            Dim rm = Feedback(man, 10D)
            rm.Artikelnummer = "C-300"
            rm.Arbeitsplatznummer = "AP1"
            rm.Lagerplaetze = New Renlarex.OfficeLine.Wawi.LagerEngine.LagerPositionCollection
            rm.Lagerplaetze.Add(New Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition With {.PlatzHandle = 1, .Menge = 6D, .MengeBasis = 6D}, "1")
            rm.Lagerplaetze.Add(New Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition With {.PlatzHandle = 2, .Menge = 4D, .MengeBasis = 4D}, "2")
            Dim bag As New ParameterBag()
            bag.ObjectValues("Rueckmeldung") = rm
            Assert.True(man.ExecuteGARRITIX(GarritixDefinitionManager.GarritixListId.Rueckmeldungen_Before_Saving, New GarritixContextParameterBag(bag)))
            Assert.Equal({"CH-7:6", "CH-7:4"}, rm.Lagerplaetze.Cast(Of Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition)().Select(Function(l) String.Join(",", l.ChargenCollection.Cast(Of Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag)().Select(Function(c) c.Charge & ":" & CInt(c.Menge)))).ToArray())
        End Using
    End Sub

    ' VPAL-19: saving a locked production order is refused with the lock's message.
    <Fact>
    Public Sub LockedOrderIsNotSaved()
        Using man = Open(_file)
            Dim fa As New Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg(man)
            Assert.True(fa.Load(1002))
            Dim ex = Assert.Throws(Of OfficeLineException)(Function() man.ExecuteGARRITIX(GarritixDefinitionManager.GarritixListId.FertigungsAuftrag_Beleg_Before_Save, New Renlarex.OfficeLine.Pps.Fertigungsauftrag.GarritixContextSave(man, GarritixDefinitionManager.GarritixListId.FertigungsAuftrag_Beleg_Before_Save, fa)))
            Assert.Contains("1002", ex.Message)
        End Using
    End Sub

    ' VPAL-19 / VPPS-05: FA 1001 has reserved pallet 1101 (50 M-200 on bin HL-01); when it ends, its reserved pallets go to
    ' the reservations' target place (bin PR-01, company property 250207812) by an IU booking.
    <Fact>
    Public Sub EndedOrderMovesReservedPallets()
        Using man = Open(_file)
            Execute(man, "INSERT INTO abaReservierungen (Mandant, Type, BelID, BelPosID, BelPosStID, PlatzID, VorPosID, Artikelnummer, AuspraegungID, MengeLager, MengeBasis, ReservierungWirkung, Charge, IstGeloescht, IstTemporaer, Versandeinheit, Belegjahr, StId) VALUES (1, 80, 1001, 2001, 0, 1, 0, 'M-200', 0, 20, 20, -1, '', 0, 0, 1101, 2026, 1)")
            Execute(man, "INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Bezeichnung, Wert, PartnerId) VALUES (250207812, 0, 1, 'Ziellagerplatz Reservierung', '2', '*')")
            Dim fa As New Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg(man)
            Assert.True(fa.Load(1001))
            Assert.True(man.ExecuteGARRITIX(GarritixDefinitionManager.GarritixListId.FertigungsAuftrag_After_END, New Renlarex.OfficeLine.Pps.Fertigungsauftrag.GarritixContextBeleg(man, GarritixDefinitionManager.GarritixListId.FertigungsAuftrag_After_END, fa)))
            Assert.Equal(2L, CLng(Scalar(man, "SELECT LagerplatzID FROM abaPaletten WHERE Mandant = 1 AND Versandeinheit = 1101")))
            Assert.Equal(50D, CDec(Scalar(man, "SELECT MengeBasis FROM ELBELORLagerplatzbuchungen WHERE Mandant = 1 AND Bewegungsart = 'IU' AND HerkunftsLPKennung = 1 AND ZielLPKennung = 2")))
        End Using
    End Sub

    ' VPAL-19 / VPPS-04: saving a production order with scheduling on (company property 250207813, backwards 250207814 = 0)
    ' schedules it again from its end: P-100 keeps a day's buffer before and after (end incl. buffer 23.12., start incl. 21.12.).
    <Fact>
    Public Sub SavedOrderIsRescheduled()
        Using man = Open(_file)
            Execute(man, "INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Bezeichnung, Wert, PartnerId) VALUES (250207813, 0, 1, 'Terminierung', '1', '*')")
            Execute(man, "INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Bezeichnung, Wert, PartnerId) VALUES (250207814, 0, 1, 'Terminierung Richtung', '0', '*')")
            Dim fa As New Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg(man)
            Assert.True(fa.Load(1002))
            Assert.True(man.ExecuteGARRITIX(GarritixDefinitionManager.GarritixListId.FertigungsAuftrag_Beleg_After_Save, New Renlarex.OfficeLine.Pps.Fertigungsauftrag.GarritixContextSave(man, GarritixDefinitionManager.GarritixListId.FertigungsAuftrag_Beleg_After_Save, fa)))
            Assert.Equal(#12/23/2026#, CDate(Scalar(man, "SELECT USER_SollendterminInklPuffer FROM ELBELORPpsFaBelege WHERE Mandant = 1 AND BelID = 1002")))
            Assert.Equal(#12/21/2026#, CDate(Scalar(man, "SELECT USER_SollstartterminInklPuffer FROM ELBELORPpsFaBelege WHERE Mandant = 1 AND BelID = 1002")))
        End Using
    End Sub

End Class
