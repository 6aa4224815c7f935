' Tests the filling of a picking area from another area and the relocation converter on a fresh
' copy of the test company database for each test. Each transfer test calls Initialize, sets
' source area, target area, demand date, MDE document type and movement type, then calls Validate,
' Prepare and Execute in that order. It then reads the created target position (type C-UM,
' IstSollBeleg = -1) as one pipe-joined string. The variants change the seed data before the run,
' or test the converter and the area check on their own.
Imports belnetor.OfficeLine.Wawi.MDE
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Xunit

''' <summary>VMDE-11: 015's transfer between picking areas (vmde-conv-umlagerung.sql): the sales demand of 12 pieces of
''' U-200 in area KOMMI, which holds 2, becomes an MDE target document moving the rest from area NACHSCHUB.</summary>
Public Class MdeKommLagerTests

    <Fact>
    Public Sub Umlagerung_MovesTheDemandNotHeldInTheTargetAreaFromTheSourceArea()
        Dim man = Open()
        Using umlagerung As New MdeKommLagerUmlagerungsBelege()
            Assert.True(umlagerung.Initialize(man, 7, New Message(), New ApplicationStateInfo()))
            umlagerung.Quellbereich = "NACHSCHUB"
            umlagerung.Zielbereich = "KOMMI"
            umlagerung.Bedarfstermin = New Date(2026, 12, 22)
            umlagerung.MdeBelegart = "C-UM"
            umlagerung.Lagerbewegungsart = "LU"
            Assert.True(umlagerung.Validate())
            umlagerung.Prepare()
            umlagerung.Execute()
            ' The error count is read inside the Using block, while the transfer object is still
            ' alive; the result check below needs only the database.
            Assert.Equal(0, umlagerung.Errors.NumberOfErrors)
        End Using
        ' Traced: the demand of 12 less the 2 pieces held in KOMMI leaves 10, moved from place 61
        ' (source place) to place 62 (the position's place).
        Assert.Equal("U-200|10|61|62", Scalar(man, "SELECT p.Artikelnummer || '|' || CAST(p.MengeBasis AS INTEGER) || '|' || p.HerkunftsLPKennung || '|' || p.LagerPlatzID " &
                                                 "FROM abaMdeBelegePositionen p JOIN abaMdeBelege b ON b.MdeBelID = p.MdeBelID WHERE b.MdeBelegkennzeichen = 'C-UM' AND b.IstSollBeleg = -1"))
    End Sub

    ''' <summary>An article with demand and no stock at all in the target area is moved in full.</summary>
    <Fact>
    Public Sub Umlagerung_MovesTheWholeDemandWhenTheTargetAreaHoldsNoStock()
        Dim man = Open()
        ' With this stock row gone, the expected move rises from 10 to the full 12 while both
        ' places stay the same, so the row is the target area's stock.
        Scalar(man, "DELETE FROM ELBELORLagerplatzbestaende WHERE Mandant = 1 AND BestandsID = 962")
        Using umlagerung As New MdeKommLagerUmlagerungsBelege()
            Assert.True(umlagerung.Initialize(man, 7, New Message(), New ApplicationStateInfo()))
            umlagerung.Quellbereich = "NACHSCHUB"
            umlagerung.Zielbereich = "KOMMI"
            umlagerung.Bedarfstermin = New Date(2026, 12, 22)
            umlagerung.MdeBelegart = "C-UM"
            umlagerung.Lagerbewegungsart = "LU"
            Assert.True(umlagerung.Validate())
            umlagerung.Prepare()
            umlagerung.Execute()
            Assert.Equal(0, umlagerung.Errors.NumberOfErrors)
        End Using
        ' Same query as the first test; only the quantity differs.
        Assert.Equal("U-200|12|61|62", Scalar(man, "SELECT p.Artikelnummer || '|' || CAST(p.MengeBasis AS INTEGER) || '|' || p.HerkunftsLPKennung || '|' || p.LagerPlatzID " &
                                                 "FROM abaMdeBelegePositionen p JOIN abaMdeBelege b ON b.MdeBelID = p.MdeBelID WHERE b.MdeBelegkennzeichen = 'C-UM' AND b.IstSollBeleg = -1"))
    End Sub

    ''' <summary>The position carries the move in storage units too: with U-200 stocked in packs of 2 (KOMMI holds 2 packs),
    ''' the 8 pieces still needed are 4 packs.</summary>
    <Fact>
    Public Sub Umlagerung_GivesTheMoveInStorageUnits()
        Dim man = Open()
        ' Gives U-200 a storage unit of 2 pieces, so the position's Menge is in packs and
        ' MengeBasis stays in pieces.
        Scalar(man, "UPDATE ELBELORArtikel SET Lagermengeneinheit = 'Pak', UmrechnungsFaktorLME = 2 WHERE Mandant = 1 AND Artikelnummer = 'U-200'")
        Using umlagerung As New MdeKommLagerUmlagerungsBelege()
            Assert.True(umlagerung.Initialize(man, 7, New Message(), New ApplicationStateInfo()))
            umlagerung.Quellbereich = "NACHSCHUB"
            umlagerung.Zielbereich = "KOMMI"
            umlagerung.Bedarfstermin = New Date(2026, 12, 22)
            umlagerung.MdeBelegart = "C-UM"
            umlagerung.Lagerbewegungsart = "LU"
            Assert.True(umlagerung.Validate())
            umlagerung.Prepare()
            umlagerung.Execute()
            Assert.Equal(0, umlagerung.Errors.NumberOfErrors)
        End Using
        ' Traced: 2 packs in KOMMI are 4 pieces, so 12 − 4 = 8 pieces are still needed, and 8 / 2
        ' = 4 packs; the test expects MengeArt 3 for this position.
        Assert.Equal("U-200|8|4|3", Scalar(man, "SELECT p.Artikelnummer || '|' || CAST(p.MengeBasis AS INTEGER) || '|' || CAST(p.Menge AS INTEGER) || '|' || p.MengeArt " &
                                               "FROM abaMdeBelegePositionen p JOIN abaMdeBelege b ON b.MdeBelID = p.MdeBelID WHERE b.MdeBelegkennzeichen = 'C-UM' AND b.IstSollBeleg = -1"))
    End Sub

    ''' <summary>Filling the picking store (MdeBelegConverterKomOld) with no bin given: the 5 A-100 of a delivery on place 11
    ''' and the 5 of one on place 12 become two relocation positions, one per bin.</summary>
    <Fact>
    Public Sub KomOld_KeepsRelocationsFromDifferentBinsApart()
        Dim man = Open()
        ' Moves the second delivery's position to place 12 while the first stays on place 11, so
        ' the two sources differ only in their bin.
        Scalar(man, "UPDATE abaMdeBelegePositionen SET LagerPlatzID = 12 WHERE MachineID = 'VMDE' AND MdeBelID = 2612190012")
        Dim quellen As New List(Of MdeBeleg)
        ' Each source document is loaded from device VMDE; a failed Load would stop the test
        ' before any conversion.
        For Each mdeBelId As Long In {2612190003L, 2612190012L}
            Dim quelle As New MdeBeleg()
            Assert.True(quelle.Initialize(man, 2026S))
            Assert.True(quelle.Load("VMDE", 0, mdeBelId, MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, 0))
            quellen.Add(quelle)
        Next
        Dim ziel As New MdeBeleg()
        ziel.Initialize(man, 2026S, "C-UM")
        Dim converter As New MdeBelegConverterKomOld()
        converter.Initialize(man, New MdeKommLagerFuellen())
        For Each quelle As MdeBeleg In quellen
            ' Both sources go into the same target document, so a converter that merged by article
            ' alone would give one position of 10.
            Assert.True(converter.ConvertMdeBelegPos2MdeBelegPos(quelle.MdePositionen(0), ziel, 1, 0, 0, 0, True, 0, "", "", New ApplicationStateInfo()))
        Next
        ' Sorting makes the check independent of the order in which the converter adds positions,
        ' and it expects exactly two positions.
        Assert.Equal({"11:5", "12:5"}, ziel.MdePositionen.Cast(Of MdeBelegPosition).Select(Function(p) p.LagerplatzID & ":" & p.MengeBasis).OrderBy(Function(s) s).ToArray())
    End Sub

    ''' <summary>Source and target area must differ.</summary>
    <Fact>
    Public Sub Umlagerung_RefusesTheSameAreaAsSourceAndTarget()
        Dim man = Open()
        Using umlagerung As New MdeKommLagerUmlagerungsBelege()
            Assert.True(umlagerung.Initialize(man, 7, New Message(), New ApplicationStateInfo()))
            umlagerung.Quellbereich = "KOMMI"
            umlagerung.Zielbereich = "KOMMI"
            umlagerung.Bedarfstermin = New Date(2026, 12, 22)
            umlagerung.MdeBelegart = "C-UM"
            umlagerung.Lagerbewegungsart = "LU"
            ' Validate already refuses equal areas, so Prepare and Execute are never reached, and
            ' the refusal text names both fields.
            Assert.False(umlagerung.Validate())
            Assert.Contains("Quellbereich / Zielbereich", umlagerung.Errors.GetDescriptionSummary())
        End Using
    End Sub

End Class
