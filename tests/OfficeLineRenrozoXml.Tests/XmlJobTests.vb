Imports System.IO
Imports belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML
Imports Xunit

''' <summary>The batch origin XML of 133 and its COM face 148, on the company of data\vrnz-xml-seed.sql: K-100/C1 was made
''' from R-200/WE-1 (supplier XML) and H-300/G-1; K-100/C2 from R-200/WE-2 (no XML).</summary>
Public Class XmlJobTests
    Implements IDisposable

    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "vrnzx-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _file As String

    Public Sub New()
        Directory.CreateDirectory(_dir)
        _file = NewFile(_dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_dir, True)
    End Sub

    Private Sub Deliver(name As String, Optional replace As String = Nothing, Optional [with] As String = Nothing)
        Dim xml = File.ReadAllText(Path.Combine(Data, "S1_lieferung_WE-1.xml"))
        If replace IsNot Nothing Then xml = xml.Replace(replace, [with])
        File.WriteAllText(Path.Combine(_dir, "import", name), xml)
    End Sub

    ' VRNZ-13, VRNZ-12: the supplier's file is imported (and archived), then the customer's export of the batch made from
    ' it carries the supplier's origin attributes under the customer's numbers.
    <Fact>
    Public Sub ImportThenExportWritesTheCustomersOriginXml()
        Deliver("S1_lieferung_WE-1.xml")
        Using man = Open(_file)
            Dim helper As New ChargeXMLHelper(man)
            helper.Export("D10000", "K-100", 0, "C1", Nothing, True)

            Assert.Equal(0, helper.Errors.Count)
            Assert.Equal("WE-1", Scalar(man, "SELECT Charge FROM abaChargeXML WHERE Artikel = 'R-200' AND ImportStatus IS NULL"))
            Assert.True(File.Exists(Path.Combine(_dir, "import", "Archiv", "S1_lieferung_WE-1_OK.xml")))
            Dim xml = File.ReadAllText(Path.Combine(_dir, "export", "C9", "C9_K-100_0_C1__.xml"))
            For Each part In {"<SupplierCode>C9</SupplierCode>", "<LotNo>C1</LotNo>", "<ProductNumber>KD-4711</ProductNumber>",
                              "<ContractNumber>V-2026-01</ContractNumber>", "<BestBeforeDate>2027-01-31</BestBeforeDate>",
                              "<CityRequired>Vechta</CityRequired>", "<Value>TA002</Value>", "<PictureKey>P2</PictureKey>"}
                Assert.Contains(part, xml)
            Next
            Assert.Equal("C9_K-100_0_C1__.xml", Scalar(man, "SELECT ExportDateiname FROM abaChargeXMLExport WHERE Artikel = 'K-100' AND Charge = 'C1'"))

            ' nothing new imported: a second export writes nothing
            helper.Export("D10000", "K-100", 0, "C1", Nothing, False)
            Assert.Equal(1L, Scalar(man, "SELECT COUNT(*) FROM abaChargeXMLExport"))
        End Using
    End Sub

    ' VRNZ-14: the exports still to upload, until an upload status is written.
    <Fact>
    Public Sub UploadBookkeepingListsAnExportUntilItHasAStatus()
        Deliver("S1_lieferung_WE-1.xml")
        Using man = Open(_file)
            Call New ChargeXMLHelper(man).Export("D10000", "K-100", 0, "C1", Nothing, True)
            Dim pending = XMLContentExportData.GetExportsToUpload(man)
            Assert.Equal("C9_K-100_0_C1__.xml", Assert.Single(pending).FileName)

            pending(0).UploadStatus = "OK"
            pending(0).UploadDate = Date.Now
            XMLContentExportData.UpdateUploadStatus(man, pending(0))

            Assert.Empty(XMLContentExportData.GetExportsToUpload(man))
            Assert.Equal("OK", Scalar(man, "SELECT UploadStatus FROM abaChargeXMLExport"))
        End Using
    End Sub

    ' VRNZ-15: the batch tree of C1 (its inputs one level down) and the supplier lot's attributes for the screen.
    <Fact>
    Public Sub BatchTreeAndLotAttributesAreSavedForTheConnection()
        Deliver("S1_lieferung_WE-1.xml")
        Using man = Open(_file)
            XMLContentImportData.Import(man, Nothing)
            Call New ChargeXMLHelper(man).PrepareNodesLotsData("K-100", 0, "C1", Nothing)

            Assert.Equal("K-100:C1:1|H-300:G-1:2|R-200:WE-1:2",
                         Scalar(man, "SELECT group_concat(Artikel || ':' || Charge || ':' || Ebene, '|') FROM (SELECT * FROM dalnoViaBaum ORDER BY Ebene, Artikel)"))
            Assert.Equal("TA002|DE|Keule", Scalar(man, "SELECT Tierart || '|' || LandDerAufzucht || '|' || TeilstueckWert FROM abaChargeXMLAttributes WHERE Charge = 'WE-1'"))
            Assert.Equal("Vechta", Scalar(man, "SELECT City FROM abaChargeXMLAttributesAdressen WHERE AddressElement = 0"))
        End Using
    End Sub

    ' COM-04: a COM client walks the batch tree and the supplier's lot through the ProgIds of 148.
    <Fact>
    Public Sub ComClientReadsTreeAndLotsByProgId()
        Deliver("S1_lieferung_WE-1.xml")
        Using man = Open(_file)
            Dim oMan As Object = New Renlarex.OfficeLine.Interop90.Mandant(man)
            Dim helper As Object = CreateObject("dalveVo.IChargenXMLHelper")
            helper.Initialize(oMan)
            helper.Import(Nothing)
            Dim node As Object = helper.GetChargeNode("K-100", 0, "C1")
            Assert.Equal("SCHINKEN", node.sMatchcode)
            Assert.Equal(2, node.oNestedChargen.Count)
            Assert.Equal("KEULE", node.oNestedChargen.ItemByKey("R-200:0:WE-1").sMatchcode)

            Dim lots As Object = helper.GetImportContentsAttributes(node, False)
            Assert.Equal(1, lots.Count)
            Dim schema As Object = lots.Item(0).SchemaInstances.Item(0)
            Assert.Equal("TA002", schema.Tierart)
            Assert.Equal("DE 49377 Vechta", schema.sOrteDerSchlachtungDescription.Replace("  ", " "))
            Dim adresse As Object = CreateObject("abaIChargenXML90.IAdresseRequired")
            adresse.CityRequired = "Cloppenburg"
            adresse.CountryRequired = "DE"
            schema.OrteDerSchlachtung.Add(adresse)
            Assert.Equal(2, schema.OrteDerSchlachtung.Count)
        End Using
    End Sub

    ' Import rules: a file whose supplier code is unknown is kept as one error row and archived as failed; a lot whose
    ' order number the supplier does not have is kept with its reason.
    <Fact>
    Public Sub ImportKeepsTheReasonOfARejectedFileOrLot()
        Deliver("unbekannt.xml", "<SupplierCode>S1</SupplierCode>", "<SupplierCode>X9</SupplierCode>")
        Deliver("falsche-nummer.xml", "<ProductNumber>SK-77</ProductNumber>", "<ProductNumber>SK-99</ProductNumber>")
        Using man = Open(_file)
            XMLContentImportData.Import(man, Nothing)

            Assert.Equal("Zum SupplierCode X9 ist kein Lieferant hinterlegt.", Scalar(man, "SELECT ImportStatus FROM abaChargeXML WHERE ImportDateiname LIKE '%unbekannt.xml'"))
            Assert.Equal("Die Bestellnummer SK-99 ist beim Lieferanten L70000 nicht bekannt.", Scalar(man, "SELECT ImportStatus FROM abaChargeXML WHERE ImportDateiname LIKE '%falsche-nummer.xml'"))
            Assert.Equal(0L, Scalar(man, "SELECT COUNT(*) FROM abaChargeXML WHERE ImportStatus IS NULL"))
            Assert.True(File.Exists(Path.Combine(_dir, "import", "Archiv", "unbekannt_OK.xml")))
        End Using
    End Sub

    ' Export rules: a batch whose XML input has no supplier lot is not exported (the reason is in Errors); a customer
    ' without supplier code stops the export.
    <Fact>
    Public Sub ExportStopsWithoutSourceLotOrSupplierCode()
        Deliver("S1_lieferung_WE-1.xml")
        Using man = Open(_file)
            Dim helper As New ChargeXMLHelper(man)
            helper.Export("D10000", "K-100", 0, "C2", Nothing, False)
            Assert.Contains("Zu Artikel R-200, Ausprägung 0, Charge WE-2 gibt es keine Herkunftsdaten (Lot).", helper.Errors.Select(Function(e) e.Description))
            Assert.Equal(0L, Scalar(man, "SELECT COUNT(*) FROM abaChargeXMLExport"))

            Execute(man, "UPDATE ELBELORKontokorrent SET USER_SupplierCode = NULL WHERE Kto = 'D10000'")
            Dim other As New ChargeXMLHelper(man)
            other.Export("D10000", "K-100", 0, "C1", Nothing, True)
            Assert.Contains("Für das Konto D10000 ist kein SupplierCode hinterlegt.", other.Errors.Select(Function(e) e.Description))
            Assert.False(Directory.Exists(Path.Combine(_dir, "export", "C9")))
        End Using
    End Sub

End Class
