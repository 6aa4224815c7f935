Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Xunit

''' <summary>VPPS-10: the production-feedback engine (188) on the seed vpps10.sql (FA 1001: 10 x P-100 from 2 x M-200 each).</summary>
Public Class RueckmeldungJobTests

    Private Shared Function Fertigmeldung(man As Mandant, menge As Decimal) As Rueckmeldung
        Dim rm As New Rueckmeldung
        rm.Init(man)
        rm.RueckmeldungTyp = Rueckmeldung.RueckmeldungsTypen.Fertigung
        rm.BelegHandle = 1001
        rm.Artikelnummer = "P-100"
        rm.MengeGut = menge
        rm.Menge = menge
        rm.LagerplatzHandle = 2
        rm.Lagerplaetze = New LagerPositionCollection
        rm.Lagerplaetze.Add(New LagerPosition With {.PlatzHandle = 2, .Menge = menge, .MengeBasis = menge}, "1")
        Return rm
    End Function

    Private Function Wert(man As Mandant, sql As String) As Decimal
        Return Convert.ToDecimal(If(Scalar(man, sql), 0D))
    End Function

    ' VPPS-10 (record): a finished-goods feedback of 4 x P-100 onto bin PR-01 books the receipt (split: P-100 is
    ' received as its first split article P-100A) and the order's actual quantity; loaded back and deleted, both go back.
    <Fact>
    Public Sub Fertigmeldung_SaveLoadDelete()
        Using man = TestDatabase.Open()
            Dim rm = Fertigmeldung(man, 4D)
            Assert.True(rm.Save(True, True, False), rm.Errors.GetDescriptionSummary())
            Assert.Equal(4D, Wert(man, "SELECT MengeGut FROM ELBELORPpsRueckmeldungen WHERE RueckmeldungID = " & rm.RueckmeldungsHandle & " AND BatchID = 0"))
            Assert.Equal(4D, Wert(man, "SELECT Bestand FROM ELBELORLagerplatzbestaende WHERE PlatzID = 2 AND Artikelnummer = 'P-100A'"))
            Assert.Equal(4D, Wert(man, "SELECT Istmenge FROM ELBELORPpsFaBelege WHERE BelID = 1001"))
            Assert.Equal({"P-100A:4", "P-100B:0"}, Zeilen(man, "SELECT Artikelnummer || ':' || CAST(Menge AS int) FROM ELBELORPpsRueckmeldungenSplit ORDER BY SplitIndex"))

            Dim geladen As New Rueckmeldung
            geladen.Init(man)
            Assert.True(geladen.Load(rm.RueckmeldungsHandle, 0))
            Assert.Equal(4D, geladen.MengeGut)
            Assert.Equal(1001, geladen.BelegHandle)
            Assert.True(geladen.Delete(True, False), geladen.Errors.GetDescriptionSummary())
            Assert.Equal(0D, Wert(man, "SELECT COUNT(*) FROM ELBELORPpsRueckmeldungen"))
            Assert.Equal(0D, Wert(man, "SELECT Bestand FROM ELBELORLagerplatzbestaende WHERE PlatzID = 2 AND Artikelnummer = 'P-100A'"))
            Assert.Equal(0D, Wert(man, "SELECT Istmenge FROM ELBELORPpsFaBelege WHERE BelID = 1001"))
        End Using
    End Sub

    ' VPPS-10 (record): the split definition of P-100 changed after a feedback was booked (now P-100B at 1 and M-200 at
    ' 3): the feedback still loads, the booked P-100A moving to the first free index.
    <Fact>
    Public Sub Fertigmeldung_LoadsAfterSplitDefinitionChanged()
        Using man = TestDatabase.Open()
            Dim rm = Fertigmeldung(man, 4D)
            Assert.True(rm.Save(True, True, False), rm.Errors.GetDescriptionSummary())
            Scalar(man, "DELETE FROM ELBELORPpsArtikelSplit WHERE ArtikelnummerSplit = 'P-100A'")
            Scalar(man, "UPDATE ELBELORPpsArtikelSplit SET SplitIndex = 1 WHERE ArtikelnummerSplit = 'P-100B'")
            Scalar(man, "INSERT INTO ELBELORPpsArtikelSplit (ArtikelnummerQuelle, Mandant, AuspraegungIDQuelle, SplitIndex, ArtikelnummerSplit, AuspraegungIDSplit) VALUES ('P-100', 1, 0, 3, 'M-200', 0)")

            Dim geladen As New Rueckmeldung
            geladen.Init(man)
            Assert.True(geladen.Load(rm.RueckmeldungsHandle, 0))
            Assert.Equal({"1:P-100B:0", "2:P-100B:0", "3:M-200:0", "4:P-100A:4"}, geladen.Split.Positionen.Values.OrderBy(Function(p) p.SplitIndex).Select(Function(p) p.SplitIndex & ":" & p.Artikelnummer & ":" & CInt(p.Menge)).ToArray())
        End Using
    End Sub

    ' VPPS-10 (total feedback): FA 1001 finished with 10: material 2 x 10 M-200 withdrawn from HL-01, the operation
    ' MONT booked at AP1 (set-up 0:30, then 10 x 0:06), the product received on PR-01; an inactive order books nothing.
    <Fact>
    Public Sub GesamtRueckmeldung_BooksMaterialTimeAndReceipt()
        Using man = TestDatabase.Open()
            Dim g As New GesamtRueckmeldung
            g.Init(man)
            g.BelegHandleFA = 1001
            g.IstMenge = 10
            g.DatumGesamtfertigmeldung = New Date(2026, 12, 18)
            g.MandantenJahr = 2026
            g.AutomatischBuchenMaterial = True
            g.AutomatischBuchenArbeitsplatz = True
            g.MaterialEntnahmeArt = Rueckmeldung.MaterialEntnahmeArten.Manuell
            g.MaterialZugangArt = Rueckmeldung.MaterialZugangArten.BeiGesamtRueckmeldung
            g.Lagerplaetze = New LagerPositionCollection
            g.Lagerplaetze.Add(New LagerPosition With {.PlatzHandle = 2, .Menge = 10, .MengeBasis = 10}, "1")
            Assert.True(g.Execute(False), If(g.Errors Is Nothing, "", g.Errors.GetDescriptionSummary()))
            Assert.Equal(80D, Wert(man, "SELECT Bestand FROM ELBELORLagerplatzbestaende WHERE BestandsID = 1001"))
            Assert.Equal(10D, Wert(man, "SELECT Bestand FROM ELBELORLagerplatzbestaende WHERE PlatzID = 2 AND Artikelnummer = 'P-100A'"))
            Assert.Equal({"2:20", "1:0", "1:10", "6:10"}, Zeilen(man, "SELECT Typ || ':' || CAST(MengeGut AS int) FROM ELBELORPpsRueckmeldungen ORDER BY RueckmeldungID"))
            Assert.Equal({"00:30:00", "01:00:00"}, Zeilen(man, "SELECT strftime('%H:%M:%S', DatumZeitEnde) FROM ELBELORPpsRueckmeldungen WHERE Typ = 1 ORDER BY RueckmeldungID"))
            Assert.Equal(10D, Wert(man, "SELECT Istmenge FROM ELBELORPpsFaBelege WHERE BelID = 1001"))

            Scalar(man, "UPDATE ELBELORPpsFaBelege SET Aktiv = 0 WHERE BelID = 1002")
            Dim inaktiv As New GesamtRueckmeldung
            inaktiv.Init(man)
            inaktiv.BelegHandleFA = 1002
            inaktiv.IstMenge = 1
            Assert.False(inaktiv.Execute(False))
            Assert.Equal(5044, inaktiv.Errors.Warnings.Single().Number)
            Assert.Equal(0D, Wert(man, "SELECT COUNT(*) FROM ELBELORPpsRueckmeldungen WHERE BelID = 1002"))
        End Using
    End Sub

    ' A feedback on an ended order, or of an unknown type, is not booked but parked as a batch record (status 1, the
    ' message kept); a batch record saved and then executed is booked; loading handle 0 is refused.
    <Fact>
    Public Sub Batch_ParksFailedAndExecutesSaved()
        Using man = TestDatabase.Open()
            Scalar(man, "UPDATE ELBELORPpsFaBelege SET IstBeendet = -1 WHERE BelID = 1002")
            Dim beendet = Fertigmeldung(man, 2D)
            beendet.BelegHandle = 1002
            Assert.True(beendet.Save(True, True, False))
            Assert.Equal(5037, beendet.Errors.Errors.First().Number)
            Dim unbekannt = Fertigmeldung(man, 1D)
            unbekannt.RueckmeldungTyp = 99
            unbekannt.Save(True, True, False)
            Assert.Equal({"1002:1:Der Fertigungsauftrag 1002 ist bereits beendet.", "1001:1:Der Rückmeldungstyp 99 ist unbekannt (Save)."},
                         Zeilen(man, "SELECT BelID || ':' || Status || ':' || trim(Meldung, char(13, 10, 32)) FROM ELBELORPpsRueckmeldungen WHERE BatchID <> 0 ORDER BY RueckmeldungID"))
            Assert.Equal(0D, Wert(man, "SELECT COUNT(*) FROM ELBELORLagerplatzbestaende WHERE PlatzID = 2"))

            Dim batch = Fertigmeldung(man, 3D)
            Assert.True(batch.SaveBatch())
            Assert.Equal(0D, Wert(man, "SELECT COUNT(*) FROM ELBELORLagerplatzbestaende WHERE PlatzID = 2"))
            Assert.True(batch.ExecuteBatch())
            Assert.Equal(3D, Wert(man, "SELECT Bestand FROM ELBELORLagerplatzbestaende WHERE PlatzID = 2 AND Artikelnummer = 'P-100A'"))
            Assert.Equal(0D, Wert(man, "SELECT BatchID FROM ELBELORPpsRueckmeldungen WHERE RueckmeldungID = " & batch.RueckmeldungsHandle))

            Dim leer As New Rueckmeldung
            leer.Init(man)
            Assert.Throws(Of RueckmeldungOfficeLineException)(Function() leer.Load(0, 0))
        End Using
    End Sub

    ' Split data of P-100 (two split articles) and the collective feedback's search for the operations of work
    ' place AP1 (only the loaded, unfinished FA 1002).
    <Fact>
    Public Sub SplitAndSammelrueckmeldungSearch()
        Using man = TestDatabase.Open()
            Dim sp As New Split(man)
            sp.Artikelnummer = "P-100"
            Assert.Equal(2, sp.SplitDatenRead())
            Dim sr As New Sammelrueckmeldung
            sr.Init(man)
            sr.FaPositionSearch("AP1")
            Assert.Equal(1, sr.ArbeitsplatzPositionen.Count)
            Scalar(man, "UPDATE ELBELORPpsFaBelege SET IstBeendet = -1 WHERE BelID = 1002")
            sr.FaPositionSearch("AP1")
            Assert.Equal(0, sr.ArbeitsplatzPositionen.Count)
        End Using
    End Sub

    Private Shared Function Zeilen(man As Mandant, sql As String) As String()
        Dim result As New List(Of String)
        Using cmd = man.MainDevice.RealConnection.CreateCommand()
            cmd.CommandText = sql
            Using r = cmd.ExecuteReader()
                While r.Read()
                    result.Add(Convert.ToString(r.GetValue(0)))
                End While
            End Using
        End Using
        Return result.ToArray()
    End Function

End Class
