' Tests the batch and serial-number records of article K-100 through the two item data providers.
' Each test opens its own copy of the seeded company, reads a record by article, variant and
' number, and changes plain fields and a user field. It saves the record and reads it back, then
' inserts a second record and deletes the seeded one. The variant flag is read once from the
' company and passed to every read and every new item, so all of them use the same setting. The
' last test checks which inputs the reads refuse.
Imports belnetor.OfficeLine.Erweiterungen.Chargen
Imports belnetor.OfficeLine.Erweiterungen.Seriennummern
Imports belnetor.OfficeLine.Integration
Imports Renlarex.OfficeLine.Shared
Imports Xunit

''' <summary>Batch and serial records of 138/162 (VRNZ-16/17) on the seed vrnz-seed.sql (batch CH-1 and serial SN-1 of K-100
''' with their user fields).</summary>
Public Class ErweiterungenJobTests

    ' VRNZ-16: a batch read with its user field, changed (text, release status, user field) and saved, read back; a new
    ' batch inserted; a batch deleted.
    <Fact>
    Public Sub Charge_GetSaveInsertDelete()
        Using man = TestDatabase.Open()
            ' Reads and new items below all take this one value, so reading and inserting agree on
            ' whether batches are kept per article variant.
            Dim mitVarianten = ChargenItemDataProvider.ChargeMitArtikelVarianten(man)
            Dim item = ChargenItemDataProvider.GetItem(man, "K-100", 0, "CH-1", mitVarianten)
            Assert.Equal("Erste Charge", item.Langtext)
            Assert.Equal(New Date(2027, 6, 30), item.Verfallsdatum)
            Assert.Equal("EXT-1", item("USER_ChargeExtern"))
            ' A freshly read item starts out unchanged; only the edits below mark it changed.
            Assert.False(item.Dirty)

            item.Langtext = "geprüft"
            item("USER_ChargeExtern") = "EXT-9"
            item.FreigabeStatus = abaEnum.abaFREIGABE_STATUS.FREIGEGEBEN
            ChargenItemDataProvider.Save(man, item)
            Dim neu = ChargenItemDataProvider.GetItem(man, "K-100", 0, "CH-1", mitVarianten)
            Assert.Equal("geprüft", neu.Langtext)
            Assert.Equal("EXT-9", neu("USER_ChargeExtern"))
            Assert.Equal(abaEnum.abaFREIGABE_STATUS.FREIGEGEBEN, neu.FreigabeStatus)
            ' Switching the reread copy from FREIGEGEBEN to GESPERRT checks that a save stores a
            ' change of release status in both directions, not only the first one.
            neu.FreigabeStatus = abaEnum.abaFREIGABE_STATUS.GESPERRT
            ChargenItemDataProvider.Save(man, neu)
            Assert.Equal(abaEnum.abaFREIGABE_STATUS.GESPERRT, ChargenItemDataProvider.GetItem(man, "K-100", 0, "CH-1", mitVarianten).FreigabeStatus)

            ' The new batch gets the company's user-field definitions for "Charge" and no release
            ' status; after saving it is expected to read back as UNBEPROBT.
            Dim ch2 As New ChargenItem("K-100", 0, "CH-2", man.UserDefinedFieldManager.GetUserDefinedFields("Charge"), mitVarianten) With {.Langtext = "Zweite", .Verfallsdatum = New Date(2027, 12, 31)}
            ChargenItemDataProvider.Save(man, ch2)
            Assert.True(ChargenItemDataProvider.ItemExists(man, "K-100", 0, "CH-2"))
            Assert.Equal(abaEnum.abaFREIGABE_STATUS.UNBEPROBT, ChargenItemDataProvider.GetItem(man, "K-100", 0, "CH-2", mitVarianten).FreigabeStatus)
            ' CH-2 was inserted just before, so this delete is checked to remove only the named
            ' batch.
            ChargenItemDataProvider.Delete(man, "K-100", 0, "CH-1")
            Assert.False(ChargenItemDataProvider.ItemExists(man, "K-100", 0, "CH-1"))
            Assert.True(ChargenItemDataProvider.ItemExists(man, "K-100", 0, "CH-2"))
        End Using
    End Sub

    ' VRNZ-17: the same for a serial number with its batch and user field.
    <Fact>
    Public Sub Seriennummer_GetSaveInsertDelete()
        Using man = TestDatabase.Open()
            Dim mitVarianten = SeriennummernItemDataProvider.SeriennummerMitArtikelVarianten(man)
            Dim item = SeriennummernItemDataProvider.GetItem(man, "K-100", 0, "SN-1", mitVarianten)
            Assert.Equal("Erstes Geraet", item.Langtext)
            Assert.Equal("CH-1", item.Charge)
            Assert.Equal("neu", item("USER_Bemerkung"))

            item.Langtext = "Gerät 1"
            item("USER_Bemerkung") = "repariert"
            SeriennummernItemDataProvider.Save(man, item)
            Dim neu = SeriennummernItemDataProvider.GetItem(man, "K-100", 0, "SN-1", mitVarianten)
            Assert.Equal("Gerät 1", neu.Langtext)
            Assert.Equal("repariert", neu("USER_Bemerkung"))

            ' The new serial number points at the seeded batch CH-1 and takes the user-field
            ' definitions for "Seriennummer".
            Dim sn2 As New SeriennummernItem("K-100", 0, "SN-2", man.UserDefinedFieldManager.GetUserDefinedFields("Seriennummer"), mitVarianten) With {.Langtext = "Zweites", .Charge = "CH-1"}
            SeriennummernItemDataProvider.Save(man, sn2)
            Assert.True(SeriennummernItemDataProvider.ItemExists(man, "K-100", 0, "SN-2"))
            SeriennummernItemDataProvider.Delete(man, "K-100", 0, "SN-1")
            Assert.False(SeriennummernItemDataProvider.ItemExists(man, "K-100", 0, "SN-1"))
        End Using
    End Sub

    ' Reading needs an article and a number, and a record that exists.
    <Fact>
    Public Sub GetItem_Refuses()
        Using man = TestDatabase.Open()
            ' An empty batch number or article raises ArgumentNullException, while a complete key
            ' with no stored record raises OfficeLineException.
            Assert.Throws(Of ArgumentNullException)(Function() ChargenItemDataProvider.GetItem(man, "K-100", 0, "", True))
            Assert.Throws(Of ArgumentNullException)(Function() SeriennummernItemDataProvider.GetItem(man, "", 0, "SN-1", True))
            Assert.Throws(Of OfficeLineException)(Function() ChargenItemDataProvider.GetItem(man, "K-100", 0, "CH-X", True))
            Assert.Throws(Of OfficeLineException)(Function() SeriennummernItemDataProvider.GetItem(man, "K-100", 0, "SN-X", True))
        End Using
    End Sub

End Class
