Imports belnetor.OfficeLine.Shared
Imports Xunit

''' <summary>Jobs of 143 (belnetor.OfficeLine.Shared) on the seeds vbb-seed.sql / vbb-143-seed.sql.</summary>
Public Class SharedJobTests

    ' VBB-06 (143): with autoflush each entry is written at once under one protocol id; buffered entries only on Flush.
    <Fact>
    Public Sub Protokoll_AutoflushAndFlush()
        Using man = TestDatabase.Open()
            Dim sofort As New Protokoll(man, True)
            sofort.AddInfo("Lager", "K1", "gestartet")
            sofort.AddError("Lager", "K2", "Platz gesperrt")
            Assert.Equal(2L, Convert.ToInt64(Scalar(man, "SELECT COUNT(*) FROM abaProtokoll WHERE ProtokollID = 1")))
            Assert.Equal(1L, Convert.ToInt64(Scalar(man, "SELECT Level FROM abaProtokoll WHERE [Key] = 'K2'")))

            Dim gepuffert As New Protokoll(man, False)
            gepuffert.AddWarning("Lager", "K3", "knapp")
            Assert.Equal(1, gepuffert.Items().Count)
            Assert.Equal(0L, Convert.ToInt64(Scalar(man, "SELECT COUNT(*) FROM abaProtokoll WHERE [Key] = 'K3'")))
            gepuffert.Autoflush = True
            Assert.Empty(gepuffert.Items())
            Assert.Equal(2L, Convert.ToInt64(Scalar(man, "SELECT ProtokollID FROM abaProtokoll WHERE [Key] = 'K3'")))
        End Using
    End Sub

    ' A protocol continued under its id numbers its entries after the ones already stored.
    <Fact>
    Public Sub Protokoll_ContinuedUnderItsId()
        Using man = TestDatabase.Open()
            Dim erst As New Protokoll(man, True)
            erst.AddInfo("Lager", "K1", "gestartet")
            Dim weiter As New Protokoll(man, True, erst.ProtokollId)
            weiter.AddInfo("Lager", "K2", "fortgesetzt")
            Assert.Equal(2L, Convert.ToInt64(Scalar(man, "SELECT [Index] FROM abaProtokoll WHERE [Key] = 'K2'")))
        End Using
    End Sub

    ' VBB-09: an own setting of an area wins over the one for all areas ('*'); an unknown area gets '*'; an update is
    ' written to abaEigenschaften.
    <Fact>
    Public Sub PropertyManager_AreaAndUpdate()
        Using man = TestDatabase.Open()
            Dim pm = PropertyManager.Instance(man)
            Assert.Equal("lager", pm(PropertyTypeEnum.Allgemein, 500, "LAGER").Wert)
            Assert.Equal("alle", pm(PropertyTypeEnum.Allgemein, 500, "VERSAND").Wert)
            Assert.Null(pm(PropertyTypeEnum.Allgemein, 501, "").Wert)
            Dim item = pm(PropertyTypeEnum.Allgemein, 500, "LAGER")
            item.Wert = "halle 2"
            pm.UpdateProperty(item)
            Assert.Equal("halle 2", Scalar(man, "SELECT Wert FROM abaEigenschaften WHERE Eigenschaft = 500 AND Bereich = 'LAGER'"))
            Assert.Equal("alle", Scalar(man, "SELECT Wert FROM abaEigenschaften WHERE Eigenschaft = 500 AND Bereich = '*'"))
        End Using
    End Sub

    ' Each company reads its own settings, also after another company used the property manager in the process.
    <Fact>
    Public Sub PropertyManager_PerCompany()
        Using man = TestDatabase.Open(), other = TestDatabase.Open()
            Scalar(other, "UPDATE abaEigenschaften SET Wert = 'zweite' WHERE Eigenschaft = 500 AND Bereich = 'LAGER'")
            Assert.Equal("lager", PropertyManager.Instance(man)(PropertyTypeEnum.Allgemein, 500, "LAGER").Wert)
            Assert.Equal("zweite", PropertyManager.Instance(other)(PropertyTypeEnum.Allgemein, 500, "LAGER").Wert)
        End Using
    End Sub

    ' VBB-10: print modes from the company properties 40039/40029; filters with their operands.
    <Fact>
    Public Sub DruckModusAndFilter()
        Using man = TestDatabase.Open()
            Assert.Equal(belnetor.OfficeLine.Integration.abaEnum.DruckModusBerichte.Excel, BasicFunctions.DruckModusBerichte(man))
            Assert.Equal(2, CInt(BasicFunctions.DruckModusBelegdruck(man)))
        End Using
        Using filters As New FilterCollection
            Dim f = filters.Add("Lager", "=", "HL", Filter.FilterTypeEnum.FilterTypeString, True)
            Assert.Same(filters, f.Parent)
            Assert.Same(f, filters(f.CollectionKey))
            Assert.Throws(Of NotSupportedException)(Sub() f.Operand = "LIKE")
            Assert.Equal("=", f.Operand)
            Assert.Throws(Of ArgumentNullException)(Function() New Filter("Lager", "", "HL", Filter.FilterTypeEnum.FilterTypeString, True))
            ' by name alone: an inactive filter without operand or expression
            Dim nurName = filters.Add("Standort")
            Assert.Same(nurName, filters(nurName.CollectionKey))
            Assert.Equal({"Standort", "", "", "False"}, {nurName.Name, nurName.Operand, nurName.Expression, nurName.Active.ToString()})
            filters.Clear()
            Assert.Null(f.Parent)
        End Using
    End Sub

End Class
