' Coordinates charge lot XML data for one client. It imports incoming lot files. It exports a lot
' hierarchy by reading the charge tree, loading the import content of each node into an import
' cache, deriving export content from that cache and writing the XML. Errors from imports and
' exports collect in one lazily created Errors object that lives as long as the instance. The same
' tree and import cache also fill the tree and attribute tables, and manual lot entries are saved
' back as import content.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Shared
Imports belnetor.OfficeLine.Integration

Public Class ChargeXMLHelper
    Private _man As Mandant
    Private _artikelCache As ArtikelCache

    ''' <summary>
    ''' Created on first access and never cleared here, so entries pile up over all calls made on
    ''' this instance.
    ''' </summary>
    Private _errors As ApplicationStateInfo
    Public ReadOnly Property Errors As ApplicationStateInfo
        Get
            If _errors Is Nothing Then _errors = New ApplicationStateInfo
            Return _errors
        End Get
    End Property


    Public Sub New(man As Mandant)
        _man = man
        ' The article cache is built once per helper and passed to every cache and tree lookup
        ' below.
        _artikelCache = New ArtikelCache(man)
    End Sub


    Public Sub Import(message As Message)
        Import(String.Empty, message)
    End Sub

    ''' <summary>
    ''' Import failures are recorded in Errors under code 25020 rather than thrown to the caller.
    ''' </summary>
    Public Sub Import(importPath As String, message As Message)
        Try
            XMLContentImportData.Import(_man, importPath, message)
        Catch ex As Exception
            Errors.AppendError(25020, ex.Message)
        End Try
    End Sub

    Public Sub Export(kto As String, artikelnummer As String, auspraegungId As Integer, charge As String, message As Message, startImport As Boolean)
        Dim item As New ChargenXmlKey With {.Kto = kto, .Artikelnummer = artikelnummer, .AuspraegungId = auspraegungId, .Charge = charge}
        Export(item, message, startImport)
    End Sub

    ''' <summary>
    ''' The optional import runs first so that fresh files are in the import content before the
    ''' hierarchy is read, and the export cache needs the filled import cache. The early exit counts
    ''' the whole shared Errors object, so an error left by an earlier call on this instance also
    ''' stops the export. Any exception is logged into Errors, and the status line is reset in every
    ''' case.
    ''' </summary>
    Public Sub Export(item As ChargenXmlKey, message As Message, startImport As Boolean)
        Try
            If startImport Then XMLContentImportData.Import(_man, message)

            If message IsNot Nothing Then message.DoStatusSet(My.Resources.statusInitChargeHierarchie)
            Dim node As ChargeNode = ChargeNodeData.GetChargeHierarchy(_man, item.Artikelnummer, item.AuspraegungId, item.Charge)

            Dim importCache As New XMLContentCacheImport
            importCache.InitFromNode(_man, node, _artikelCache, Errors)
            If Errors.Count > 0 Then Exit Sub

            Dim exportCache As New XMLContentCacheExport
            exportCache.InitFromNode(_man, item, node, _artikelCache, importCache)

            XMLContentExportData.ExportXml(_man, exportCache)

            If message IsNot Nothing Then message.DoStatusReset()
        Catch ex As Exception
            BasicFunctions.LogError(ex, Errors)
        Finally
            If message IsNot Nothing Then message.DoStatusReset()
        End Try
    End Sub


    ''' <summary>
    ''' Each node with import content becomes one Lot keyed "Artikel:AuspraegungId:Charge", e.g.
    ''' article 4711, variant 3, charge L07 gives "4711:3:L07". Nodes with a parsed lot get PosType
    ''' 1. Nodes without one, whose Status holds the reason, are added as PosType 2 only when
    ''' loadFailed is True.
    ''' </summary>
    Public Function GetImportContentsAttributes(node As ChargeNode, loadFailed As Boolean) As LotCollection
        Dim ret As New LotCollection

        Dim importCache As New XMLContentCacheImport()
        importCache.InitFromNodeWithStatus(_man, node, _artikelCache)
        For Each importContent As XMLContentImport In importCache.Values
            If importContent.LotType Is Nothing Then
                If loadFailed Then
                    Dim importLot As New Lot
                    importLot.Artikelnummer = importContent.Artikel
                    importLot.AuspraegungId = importContent.AuspraegungId
                    importLot.Charge = importContent.Charge
                    importLot.Status = importContent.Status
                    importLot.CollectionKey = $"{importContent.Artikel}:{importContent.AuspraegungId}:{importContent.Charge}"
                    importLot.PosType = 2
                    ret.Add(importLot)
                End If
            Else
                Dim importLot As Lot = Lot.FromLotType(importContent.LotType, importContent.Artikel, importContent.AuspraegungId, importContent.Charge, "", 0, "")
                importLot.CollectionKey = $"{importContent.Artikel}:{importContent.AuspraegungId}:{importContent.Charge}"
                importLot.PosType = 1
                importLot.Status = importContent.Status
                ret.Add(importLot)
            End If
        Next

        Return ret
    End Function

    Public Function GetChargeNode(artikel As String, auspraegungId As Integer, charge As String) As ChargeNode
        Dim node As ChargeNode = ChargeNodeData.GetChargeHierarchy(_man, artikel, auspraegungId, charge)
        ChargeNodeData.FillMatchcode(_man, node, _artikelCache)
        Return node
    End Function

    Public Sub PrepareNodesLotsData(artikel As String, auspraegungId As Integer, charge As String, message As Message)

        Dim node As ChargeNode = ChargeNodeData.GetChargeHierarchy(_man, artikel, auspraegungId, charge)

        ' Lots are computed before the tables are cleared; False keeps only nodes whose import
        ' content has a parsed lot.
        Dim lots = GetImportContentsAttributes(node, False)

        ChargeNodeData.ClearBaumTable(_man)
        LotData.ClearAttributTables(_man)
        ChargeNodeData.SaveBaum(_man, node)
        For Each lotItem In lots
            LotData.Save(_man, lotItem)
        Next

    End Sub

    ''' <summary>
    ''' Manual entries are stored as import content with fixed file name and supplier code values,
    ''' so they follow the same path as file imports.
    ''' </summary>
    Public Sub SaveLot(lot As Lot)
        Dim importContent As New XMLContentImport
        importContent.Artikel = lot.Artikelnummer
        importContent.AuspraegungId = lot.AuspraegungId
        importContent.Charge = lot.Charge
        importContent.FileName = "ManuelErfassung"
        importContent.LotType = lot.ToLotType
        importContent.SupplierCode = "XXX"
        XMLContentImportData.SaveImportContent(_man, importContent)
    End Sub

    Public Function Encrypt(pass As String) As String
        Encrypt = ""
        Encrypt = Encryptor.Encrypt(pass)
    End Function

End Class
