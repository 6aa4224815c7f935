' Builds the export side of a lot hierarchy as a dictionary from node key (node.ToString()) to the
' stored export contents of that node, for articles marked for XML export. Initialization resolves
' supplier code and account, then walks the tree bottom up. Each export node's stored content is
' loaded, and if a node beneath it has import content newer than the export, or no export exists,
' the list is cleared and rebuilt from its descendants' import contents. Rebuilding converts the
' first import content and merges the attributes of later ones. It then overwrites places and
' dates from the client's address and booking dates, depending on the behaviour configuration.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared

Public Class XMLContentCacheExport
    Inherits Dictionary(Of String, List(Of XMLContentExport))

    Private _man As Mandant
    Private _artikelCache As ArtikelCache
    Private _importCache As XMLContentCacheImport
    Private _kto As String
    Private _supplierCode As String
    Private _behConfig As BehConfig

    Sub New()
        MyBase.New
    End Sub

    ''' <summary>
    ''' The supplier code comes from the key if set, else from the account; IIf evaluates both
    ''' branches, so the account lookup runs either way. With no supplier code an exception stops
    ''' the export. If no account was given, it is looked up from the supplier code, with quotes
    ''' doubled so the code stays a valid SQL string literal.
    ''' </summary>
    Private Sub Initialize(man As Mandant, item As ChargenXmlKey, artikelCache As ArtikelCache, importCache As XMLContentCacheImport)
        _man = man
        _kto = item.Kto
        _supplierCode = IIf(Not String.IsNullOrWhiteSpace(item.SupplierCode), item.SupplierCode, XMLContentExportData.GetSupplierCodeByKontokorrent(man, item.Kto))
        If String.IsNullOrEmpty(_supplierCode) Then
            Throw New OfficeLineException(String.Format(My.Resources.errNoSupplierCodeForKonto, item.Kto))
        End If
        If String.IsNullOrWhiteSpace(_kto) And Not String.IsNullOrWhiteSpace(_supplierCode) Then
            _kto = _man.MainDevice.GenericConnection.Lookup.GetString("Kto", "ELBELORKontokorrent",
                                                                      $"Mandant = {_man.Id} AND USER_SupplierCode = '{_supplierCode.Replace("'", "''")}'")
        End If
        _artikelCache = artikelCache
        _importCache = importCache
        _behConfig = New BehConfig(_man)
    End Sub


    ''' <summary>
    ''' Walks depth first over all descendants, then the node itself. It returns True as soon as one
    ''' of them has import content and either the export list of exportNode is empty or its first
    ''' entry was exported before that import date, e.g. exported on 1 March and imported on 5 March
    ''' gives True. The indexer lookup of exportNode needs its key to exist, which
    ''' initExportContents(node) ensures by adding it before the call.
    ''' </summary>
    Private Function ExportRequired(node As ChargeNode, exportNode As ChargeNode) As Boolean

        For Each n In node.NestedChargen
            If ExportRequired(n, exportNode) Then Return True
        Next

        Dim importContent As XMLContentImport
        If Not _importCache.ContainsKey(node.ToString()) Then Return False
        importContent = _importCache(node.ToString())

        Dim exportContents As List(Of XMLContentExport)
        exportContents = Me(exportNode.ToString())

        If exportContents.Count = 0 Then
            'export contents existieren noch nicht, also export erstellen 
            Return True
        End If
        Dim exportContent As XMLContentExport = exportContents(0)

        Return exportContent.ExportDate < importContent.ImportDate
    End Function

    ''' <summary>
    ''' Descendants are handled first, so the deepest import contents reach the export list first.
    ''' The first import content found is converted into the sole export entry. Later ones update
    ''' that entry only while its export date is older than their import date: they merge or append
    ''' their attributes per configuration, then the configured places and dates are applied to all
    ''' attributes of the export lot.
    ''' </summary>
    Private Sub initExportContents(node As ChargeNode, exportNode As ChargeNode)
        For Each n In node.NestedChargen
            initExportContents(n, exportNode)
        Next

        Dim importContent As XMLContentImport
        If Not _importCache.ContainsKey(node.ToString()) Then Exit Sub
        importContent = _importCache(node.ToString())

        Dim exportContents As List(Of XMLContentExport)
        exportContents = Me(exportNode.ToString())

        If exportContents.Count = 0 Then
            exportContents.Add(XMLContentImportExportAdapter.ConvertImportContent(_man, _kto, _supplierCode, exportNode.Artikel, exportNode.AuspraegungId, exportNode.Charge, importContent))
        Else
            Dim exportContent As XMLContentExport = exportContents(0)

            If exportContent.ExportDate < importContent.ImportDate Then
                Dim lotin As Lot = Lot.FromLotType(importContent.LotType, importContent.Artikel, importContent.AuspraegungId, importContent.Charge, "", 0, "")
                prepareFleischAttributest(lotin)

                Dim exportLot As Lot = Lot.FromLotType(exportContent.LotType, exportNode.Artikel, exportNode.AuspraegungId, exportNode.Charge, "", 0, "")

                If _behConfig.mergeAttr Then
                    exportLot.FleischAttributes.Merge(lotin.FleischAttributes)
                Else
                    exportLot.FleischAttributes.AddRange(lotin.FleischAttributes)
                End If
                prepareFleischAttributest(exportNode.Artikel, exportNode.AuspraegungId, exportNode.Charge, exportLot.FleischAttributes, lotin)

                If _behConfig.ignoreOptionalAttr Then
                    exportLot.ResetOptionalAttributes()
                End If

                exportContent.LotType = exportLot.ToLotType
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets each attribute's part designation from the article's XML part designation when one
    ''' exists.
    ''' </summary>
    Private Sub prepareFleischAttributest(sourceLot As Lot)
        For Each attribut In sourceLot.FleischAttributes
            Dim s = ChargeXMLData.GetXMLTeilstueckBezeichnung(_man, sourceLot.Artikelnummer)
            If Not String.IsNullOrEmpty(s) Then
                attribut.TeilstueckValue = s
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each configured stage replaces its places with the client's delivery address, and the True
    ''' call gives its "from" date while the False call gives its "to" date. The completion date
    ''' always takes the False result. Animal species texts are parsed by enum name, so a stored
    ''' text that matches no member of the value enum throws.
    ''' </summary>
    Private Sub prepareFleischAttributest(artikel As String, auspraegungId As Integer, charge As String, list As FleischAtrCollection, lotImported As Lot)

        Dim adresse_Rd As AdressenItem = _behConfig.MandantAdresse

        For Each attribut In list
            If _behConfig.aufzucht Then
                attribut.OrteDerAufzucht.Clear()
                attribut.OrteDerAufzucht.Add(New addressElementType With {.City = adresse_Rd.LieferOrt, .Country = adresse_Rd.LieferLandValue, .Zip = adresse_Rd.LieferPLZ})
                attribut.LandDerAufzucht = New Schema_Fleisch_2017AttributesAttribut_LandderAufzucht With {.Value = adresse_Rd.LieferLand}
            End If
            If _behConfig.schlachtung Then
                attribut.OrteDerSchlachtung.Clear()
                attribut.OrteDerSchlachtung.Add(New addressElementTypeRequired With {.CityRequired = adresse_Rd.LieferOrt, .CountryRequired = adresse_Rd.LieferLandValue, .Zip = adresse_Rd.LieferPLZ})
                attribut.DatumDerSchlachtungVon = ChargeXMLData.GetMinMaxFmRmDateStartEnde(_man, artikel, auspraegungId, charge, True)
                attribut.DatumDerSchlachtungBis = ChargeXMLData.GetMinMaxFmRmDateStartEnde(_man, artikel, auspraegungId, charge, False)
            End If
            If _behConfig.zerlegung Then
                attribut.OrteDerZerlegung.Clear()
                attribut.OrteDerZerlegung.Add(New addressElementTypeRequired With {.CityRequired = adresse_Rd.LieferOrt, .CountryRequired = adresse_Rd.LieferLandValue, .Zip = adresse_Rd.LieferPLZ})
                attribut.DatumDerZerlegungVon = ChargeXMLData.GetMinMaxFmRmDateStartEnde(_man, artikel, auspraegungId, charge, True)
                attribut.DatumDerZerlegungBis = ChargeXMLData.GetMinMaxFmRmDateStartEnde(_man, artikel, auspraegungId, charge, False)
            End If
            If _behConfig.vorverarbeitung Then
                attribut.OrteDerVorverarbeitung.Clear()
                attribut.OrteDerVorverarbeitung.Add(New addressElementType With {.City = adresse_Rd.LieferOrt, .Country = adresse_Rd.LieferLandValue, .Zip = adresse_Rd.LieferPLZ})
                attribut.DatumDerVorVerarbeitungVon = ChargeXMLData.GetMinMaxFmRmDateStartEnde(_man, artikel, auspraegungId, charge, True)
                attribut.DatumDerVorVerarbeitungBis = ChargeXMLData.GetMinMaxFmRmDateStartEnde(_man, artikel, auspraegungId, charge, False)
            End If
            If _behConfig.verarbeitung Then
                attribut.OrteDerVerarbeitung.Clear()
                attribut.OrteDerVerarbeitung.Add(New addressElementTypeRequired With {.CityRequired = adresse_Rd.LieferOrt, .CountryRequired = adresse_Rd.LieferLandValue, .Zip = adresse_Rd.LieferPLZ})
                attribut.DatumDerVerarbeitungVon = ChargeXMLData.GetMinMaxFmRmDateStartEnde(_man, artikel, auspraegungId, charge, True)
                attribut.DatumDerVerarbeitungBis = ChargeXMLData.GetMinMaxFmRmDateStartEnde(_man, artikel, auspraegungId, charge, False)
            End If
            attribut.DatumDerFertigstellung = ChargeXMLData.GetMinMaxFmRmDateStartEnde(_man, artikel, auspraegungId, charge, False)
            Dim s = ChargeXMLData.GetXMLTierart(_man, artikel)
            If Not String.IsNullOrEmpty(s) Then
                attribut.Tierart = New Schema_Fleisch_2017AttributesAttribut_Tierart With {.Value = [Enum].Parse(GetType(Schema_Fleisch_2017AttributesAttribut_TierartValue), s)}
            End If
            Dim ts = ChargeXMLData.GetXMLTeilstueckTierart(_man, artikel)
            If Not String.IsNullOrEmpty(ts) Then
                attribut.TeilstueckTierart = New Schema_Fleisch_2017AttributesAttribut_Teilstück_2016 With {.Value = [Enum].Parse(GetType(Schema_Fleisch_2017AttributesAttribut_TierartValue), ts)}
            End If
            Dim ts2 = ChargeXMLData.GetXMLTeilstueck(_man, artikel)
            If Not String.IsNullOrEmpty(ts2) Then
                attribut.TeilstueckValue = ts2
            End If
        Next

    End Sub

    ''' <summary>
    ''' Runs in post order, so child export nodes are loaded before their parents. A node's stored
    ''' export list is fetched only once. If an update is required, the list is cleared and refilled
    ''' from its descendants' import contents only, not its own.
    ''' </summary>
    Private Sub initExportContents(node As ChargeNode)
        ' alle childnodes initialisieren, um die importated contents zu kontrollieren
        For Each n In node.NestedChargen
            initExportContents(n)
        Next

        If Not _artikelCache.IsXmlExport(node.Artikel) Then Exit Sub
        If Not ContainsKey(node.ToString()) Then
            Add(node.ToString(), XMLContentExportData.GetXMLContentExport(_man, _supplierCode, node.Artikel, node.AuspraegungId, node.Charge))
        End If

        If Not ExportRequired(node, node) Then Exit Sub
        Me(node.ToString()).Clear()

        For Each n In node.NestedChargen
            initExportContents(n, node)
        Next

    End Sub

    ''' <summary>
    ''' Initialize may throw when no supplier code can be found, before the tree is walked.
    ''' </summary>
    Public Sub InitFromNode(man As Mandant, item As ChargenXmlKey, node As ChargeNode, artikelCache As ArtikelCache, importCache As XMLContentCacheImport)
        Initialize(man, item, artikelCache, importCache)
        initExportContents(node)
    End Sub

End Class
