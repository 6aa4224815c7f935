' Builds batch export records and holds meat-origin attributes for a batch. ConvertImportContent
' starts from an imported lot, sets the batch number and fills the first product entry from
' ChargeXMLData lookups and GetMHD, with fallbacks when a lookup comes back blank. FleischAtr
' holds origin attributes for one batch position; its object-valued properties create themselves
' on first read, and its date setters store Date.MaxValue for any value that IsSageValidDateTime
' rejects. Merge combines two FleischAtr whose identity attributes match: it joins their address
' lists without duplicates and widens each date range. addressElementTypeRequiredCollection
' supplies the text, copy, duplicate-free merge and schema-array conversions that FleischAtr and
' its callers use.
Imports System.ComponentModel.DataAnnotations
Imports System.Text
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports belnetor.Shared


Public Class XMLContentImportExportAdapter

    ''' <summary>
    ''' Reads Verfallsdatum from ELBELORChargen for one client, article, variant and batch. The text
    ''' keys go through ToSqlString, while Mandant Id and AuspraegungId are formatted in as
    ''' integers.
    ''' </summary>
    Public Shared Function GetMHD(man As Mandant, artikel As String, auspraegungId As Integer, charge As String) As DateTime
        Dim sql As New StringBuilder
        ' The filter fixes one row per client, article, variant and batch. Placeholders 1 and 3
        ' are the two quoted text keys and 0 and 2 are the numeric ones, so the argument order
        ' must match them.
        sql.AppendFormat("Mandant = {0} AND Artikel = {1} AND AuspraegungId = {2} AND Charge = {3}", man.Id,
                         artikel.ToSqlString, auspraegungId, charge.ToSqlString)
        ' MainDevice is cast with CType, so this throws InvalidCastException when the client's
        ' device is not a GenericDevice. ConversionHelper.ToDateTime turns whatever the lookup
        ' returns into the result.
        Return ConversionHelper.ToDateTime(CType(man.MainDevice, GenericDevice).GenericConnection.Lookup.GetValue("Verfallsdatum", "ELBELORChargen",
                                                                                            sql.ToString))
    End Function

    ''' <summary>
    ''' Builds the export record for one batch from the imported lot data and the client's master
    ''' data. The customer account kto is used only by the lookups that depend on the customer.
    ''' </summary>
    Public Shared Function ConvertImportContent(man As Mandant, kto As String, supplierCode As String, artikel As String, auspraegungId As Integer, charge As String,
                                                importContent As XMLContentImport) As XMLContentExport
        ' The WE fields start empty or zero. The lot structure comes from the import, and its
        ' batch number and first product are overwritten below.
        Dim exportContent As New XMLContentExport With
           {
               .SupplierCode = supplierCode,
               .Artikel = artikel,
               .AuspraegungId = auspraegungId,
               .Charge = charge,
               .WEArtikel = "",
               .WEAuspraegungId = 0,
               .WECharge = "" ,
               .LotType  = importContent.LotType
           }
        exportContent.LotType.LotNo = charge

        ' Only the first product entry is filled, so LotType.Products must hold at least one
        ' element or this indexing throws.
        exportContent.LotType.Products(0).ProductNumber = ChargeXMLData.GetKundeReferenznummer(man, kto, artikel, auspraegungId)
        ' If the customer has no reference number for this article and variant, the plain article
        ' number is used. For example, a blank lookup with artikel "A100" gives ProductNumber
        ' "A100".
        If String.IsNullOrWhiteSpace(exportContent.LotType.Products(0).ProductNumber) Then
            exportContent.LotType.Products(0).ProductNumber = artikel
        End If


        ' The name falls back in the same way: a blank customer reference name is replaced by the
        ' article's matchcode.
        exportContent.LotType.Products(0).ProductName = ChargeXMLData.GetKundeReferenzBezeichnung(man, kto, artikel, auspraegungId)
        If String.IsNullOrWhiteSpace(exportContent.LotType.Products(0).ProductName) Then
            exportContent.LotType.Products(0).ProductName = ChargeXMLData.GetMatchcode(man, artikel)
        End If

        exportContent.LotType.Products(0).ProductSort = ChargeXMLData.GetProductSort(man, artikel)

        exportContent.LotType.Products(0).CorporateGroup = ChargeXMLData.GetCorporateGroup(man, artikel)

        exportContent.LotType.Products(0).ProductClass = ChargeXMLData.GetProductClass(man, artikel)

        ' The contract number depends on customer, article and variant. Sort, corporate group and
        ' class above depend on the article alone.
        exportContent.LotType.Products(0).ContractNumber = ChargeXMLData.GetXMLContractNumber(man, kto, artikel, auspraegungId)

        ' The best-before date is read with the same article, variant and batch keys that were
        ' written into the record.
        exportContent.LotType.Products(0).BestBeforeDate = GetMHD(man, artikel, auspraegungId , charge)

        ' The export date is left at Date.MinValue. This method never stamps a real export time.
        exportContent.ExportDate = Date.MinValue
        ' The last two segments interpolate empty strings, so the name always ends in "__.xml".
        ' For example, supplier "S1", article "A100", variant 3 and batch "C7" give
        ' "S1_A100_3_C7__.xml".
        exportContent.FileName = $"{supplierCode}_{artikel}_{auspraegungId}_{charge}_{""}_{""}.xml"

        Return exportContent
    End Function


End Class

''' <summary>
''' Items are keyed by their ToString text. KeyedCollection rejects a second item with the same key
''' by throwing ArgumentException, so two nodes that print the same cannot both be held.
''' </summary>
Public Class ChargeNodeCollection
    Inherits System.Collections.ObjectModel.KeyedCollection(Of String, ChargeNode)
    Protected Overrides Function GetKeyForItem(item As ChargeNode) As String
        Return item.ToString
    End Function
End Class

Public Class ChargenXmlKey
    Public Kto As String
    Public SupplierCode As String
    Public Artikelnummer As String
    Public AuspraegungId As Integer
    Public Charge As String

    Public ReadOnly Property CollectionKey As String
        Get
            ' The supplier code wins over the account whenever it is not blank. For example,
            ' SupplierCode "" with Kto "70001", article "A1", variant 0 and batch "L5" gives
            ' "70001::A1::0::L5".
            Return String.Format("{0}::{1}::{2}::{3}", IIf(Not String.IsNullOrWhiteSpace(SupplierCode), SupplierCode, Kto),
                                 Artikelnummer, AuspraegungId, Charge)
        End Get
    End Property
End Class

Public Class FleischAtr
    ''' <summary>
    ''' New instances start with PosType 1. Clone carries the current value across.
    ''' </summary>
    Public Property PosType As Integer = 1
    Public Property Status As String
    Public Property lot As Lot

    ''' <summary>
    ''' Each property backed by a field like this one creates an empty object on first read, so its
    ''' getter never returns Nothing. Assigning Nothing only postpones the creation to the next
    ''' read.
    ''' </summary>
    Private _teilstueckTierart As Schema_Fleisch_2017AttributesAttribut_Teilstück_2016
    Public Property TeilstueckTierart As Schema_Fleisch_2017AttributesAttribut_Teilstück_2016
        Get
            If _teilstueckTierart Is Nothing Then
                _teilstueckTierart = New Schema_Fleisch_2017AttributesAttribut_Teilstück_2016
            End If
            Return _teilstueckTierart
        End Get
        Set
            _teilstueckTierart = Value
        End Set
    End Property

    ''' <summary>
    ''' Public backing store for TierBuild. Writing it directly has the same effect as setting
    ''' TierBuild, including the lazy refill when it is Nothing.
    ''' </summary>
    Public Property _tierBild As Schema_Fleisch_2017AttributesAttribut_Tierbild_2016

    Property TierBuild As Schema_Fleisch_2017AttributesAttribut_Tierbild_2016
        Get
            If _tierBild Is Nothing Then
                _tierBild = New Schema_Fleisch_2017AttributesAttribut_Tierbild_2016
            End If

            Return _tierBild
        End Get
        Set
            _tierBild = Value
        End Set
    End Property

    Public Property TeilstueckTierartBezeichnung As String
    Private _tierArt As Schema_Fleisch_2017AttributesAttribut_Tierart
    <Required(ErrorMessage:="Tierart ist Pflichtfeld")>
    Property Tierart As Schema_Fleisch_2017AttributesAttribut_Tierart
        Get
            If _tierArt Is Nothing Then
                _tierArt = New Schema_Fleisch_2017AttributesAttribut_Tierart
            End If
            Return _tierArt
        End Get
        Set
            _tierArt = Value
        End Set
    End Property

    ''' <summary>
    ''' TeilstueckTag and TeilstueckValue carry the same required message, and both take part in the
    ''' Mergeable comparison.
    ''' </summary>
    <Required(ErrorMessage:="Teilstueck ist Pflichtfeld")>
    Property TeilstueckTag As StringTypeTag

    <Required(ErrorMessage:="Teilstueck ist Pflichtfeld")>
    Property TeilstueckValue As String

    Private _landDerAufzucht As Schema_Fleisch_2017AttributesAttribut_LandderAufzucht
    Property LandDerAufzucht As Schema_Fleisch_2017AttributesAttribut_LandderAufzucht
        Get
            If _landDerAufzucht Is Nothing Then
                _landDerAufzucht = New Schema_Fleisch_2017AttributesAttribut_LandderAufzucht
            End If
            Return _landDerAufzucht
        End Get
        Set
            _landDerAufzucht = Value
        End Set
    End Property

    ''' <summary>
    ''' The region of rearing is neither compared by Mergeable nor combined by Merge, so a merge
    ''' keeps this instance's values.
    ''' </summary>
    Property RegionDerAufzuchtTag As StringTypeTag

    Property RegionDerAufzuchtValue As String

    Private _orteDerAufzucht As addressElementTypeCollection
    Public Property OrteDerAufzucht As addressElementTypeCollection
        Get
            If _orteDerAufzucht Is Nothing Then
                _orteDerAufzucht = New addressElementTypeCollection
            End If
            Return _orteDerAufzucht
        End Get
        Set
            _orteDerAufzucht = Value
        End Set
    End Property

    Private _orteDerSchlachtung As addressElementTypeRequiredCollection
    Public Property OrteDerSchlachtung As addressElementTypeRequiredCollection
        Get
            If _orteDerSchlachtung Is Nothing Then
                _orteDerSchlachtung = New addressElementTypeRequiredCollection
            End If
            Return _orteDerSchlachtung
        End Get
        Set
            _orteDerSchlachtung = Value
        End Set
    End Property

    ''' <summary>
    ''' Lists the slaughter places one per line, using the collection's ToString.
    ''' </summary>
    Public ReadOnly Property OrteDerSchlachtungDescription As String
        Get
            Return OrteDerSchlachtung.ToString
        End Get
    End Property

    ''' <summary>
    ''' The setter below runs only on assignment. Until then the field holds the Date default
    ''' (Date.MinValue), which has not gone through the IsSageValidDateTime check.
    ''' </summary>
    Private _datumDerSchlachtungVon As Date
    Public Property DatumDerSchlachtungVon As Date
        Get
            Return _datumDerSchlachtungVon
        End Get
        Set(value As Date)
            ' Any rejected date is replaced by Date.MaxValue rather than kept, and every other
            ' date property follows the same rule.
            If value.IsSageValidDateTime Then
                _datumDerSchlachtungVon = value
            Else
                _datumDerSchlachtungVon = Date.MaxValue
            End If
        End Set
    End Property

    Private _datumDerSchlachtungBis As Date
    Public Property DatumDerSchlachtungBis As Date
        Get
            Return _datumDerSchlachtungBis
        End Get
        Set(value As Date)
            If value.IsSageValidDateTime Then
                _datumDerSchlachtungBis = value
            Else
                _datumDerSchlachtungBis = Date.MaxValue
            End If
        End Set
    End Property

    Private _orteDerZerlegung As addressElementTypeRequiredCollection
    Public Property OrteDerZerlegung As addressElementTypeRequiredCollection
        Get
            If _orteDerZerlegung Is Nothing Then
                _orteDerZerlegung = New addressElementTypeRequiredCollection
            End If
            Return _orteDerZerlegung
        End Get
        Set
            _orteDerZerlegung = Value
        End Set
    End Property

    Public ReadOnly Property OrteDerZerliegungDescription As String
        Get
            Return OrteDerZerlegung.ToString
        End Get
    End Property

    Private _datumDerZerlegungVon As Date
    Public Property DatumDerZerlegungVon As Date
        Get
            Return _datumDerZerlegungVon
        End Get
        Set(value As Date)
            If value.IsSageValidDateTime Then
                _datumDerZerlegungVon = value
            Else
                _datumDerZerlegungVon = Date.MaxValue
            End If
        End Set
    End Property

    Private _datumDerZerlegungBis As Date
    Public Property DatumDerZerlegungBis As Date
        Get
            Return _datumDerZerlegungBis
        End Get
        Set(value As Date)
            If value.IsSageValidDateTime Then
                _datumDerZerlegungBis = value
            Else
                _datumDerZerlegungBis = Date.MaxValue
            End If

        End Set
    End Property

    Private _orteDerVorverarbeitung As addressElementTypeCollection
    Public Property OrteDerVorverarbeitung As addressElementTypeCollection
        Get
            If _orteDerVorverarbeitung Is Nothing Then
                _orteDerVorverarbeitung = New addressElementTypeCollection
            End If
            Return _orteDerVorverarbeitung
        End Get
        Set
            _orteDerVorverarbeitung = Value
        End Set
    End Property

    Public ReadOnly Property OrteDerVorVerarbeitungDescription As String
        Get
            Return OrteDerVorverarbeitung.ToString
        End Get
    End Property

    Private _datumDerVorVerarbeitungVon As Date
    Public Property DatumDerVorVerarbeitungVon As Date
        Get
            Return _datumDerVorVerarbeitungVon
        End Get
        Set(value As Date)
            If value.IsSageValidDateTime Then
                _datumDerVorVerarbeitungVon = value
            Else
                _datumDerVorVerarbeitungVon = Date.MaxValue
            End If
        End Set
    End Property

    Private _datumDerVorVerarbeitungBis As Date
    Public Property DatumDerVorVerarbeitungBis As Date
        Get
            Return _datumDerVorVerarbeitungBis
        End Get
        Set(value As Date)
            If value.IsSageValidDateTime Then
                _datumDerVorVerarbeitungBis = value
            Else
                _datumDerVorVerarbeitungBis = Date.MaxValue
            End If

        End Set
    End Property

    Private _orteDerVerarbeitung As addressElementTypeRequiredCollection
    Public Property OrteDerVerarbeitung As addressElementTypeRequiredCollection
        Get
            If _orteDerVerarbeitung Is Nothing Then
                _orteDerVerarbeitung = New addressElementTypeRequiredCollection
            End If
            Return _orteDerVerarbeitung
        End Get
        Set
            _orteDerVerarbeitung = Value
        End Set
    End Property

    Public ReadOnly Property OrteDerVerarbeitungDescription As String
        Get
            Return OrteDerVerarbeitung.ToString
        End Get
    End Property

    Private _datumDerVerarbeitungVon As Date
    Public Property DatumDerVerarbeitungVon As Date
        Get
            Return _datumDerVerarbeitungVon
        End Get
        Set(value As Date)
            If value.IsSageValidDateTime Then
                _datumDerVerarbeitungVon = value
            Else
                _datumDerVerarbeitungVon = Date.MaxValue
            End If
        End Set
    End Property

    Private _datumDerVerarbeitungBis As Date
    Public Property DatumDerVerarbeitungBis As Date
        Get
            Return _datumDerVerarbeitungBis
        End Get
        Set(value As Date)
            If value.IsSageValidDateTime Then
                _datumDerVerarbeitungBis = value
            Else
                _datumDerVerarbeitungBis = Date.MaxValue
            End If

        End Set
    End Property

    ''' <summary>
    ''' The completion date is not touched by Merge, so a merged record keeps this instance's value.
    ''' </summary>
    Private _datumDerFertigstellung As Date
    Public Property DatumDerFertigstellung As Date
        Get
            Return _datumDerFertigstellung
        End Get
        Set(value As Date)
            If value.IsSageValidDateTime Then
                _datumDerFertigstellung = value
            Else
                _datumDerFertigstellung = Date.MaxValue
            End If
        End Set
    End Property

    Public ReadOnly Property OrteDerAufzuchtDescription As String
        Get
            Return OrteDerAufzucht.ToString
        End Get
    End Property

    ''' <summary>
    ''' Two records are mergeable only when animal part, animal type, animal image, cut tag, cut
    ''' value and country of rearing all match. Places, dates, region and status may differ. Because
    ''' of the lazy getters, neither side's attribute objects can be Nothing here.
    ''' </summary>
    Function Mergeable(item As FleischAtr) As Boolean
        If Not TeilstueckTierart.Value = item.TeilstueckTierart.Value Then Return False
        If Not Tierart.Value = item.Tierart.Value Then Return False
        If Not TierBuild.Value = item.TierBuild.Value Then Return False
        If Not TeilstueckTag = item.TeilstueckTag Then Return False
        ' VB string equality treats Nothing and "" as equal, so a missing cut value matches an
        ' empty one.
        If Not TeilstueckValue = item.TeilstueckValue Then Return False
        If Not LandDerAufzucht.Value = item.LandDerAufzucht.Value Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Merges item into this instance and leaves item unchanged. It throws ArgumentException unless
    ''' Mergeable holds. Address lists gain the entries they lack, each Von takes the earlier valid
    ''' date and each Bis the later. For example, slaughter days 10–12 merged with 8–11 give 8–12.
    ''' Status, PosType, region and completion date stay as they are.
    ''' </summary>
    Public Sub Merge(item As FleischAtr)
        If Not Mergeable(item) Then Throw New ArgumentException("Not Mergeable")
        OrteDerAufzucht.Merge(item.OrteDerAufzucht)
        OrteDerSchlachtung.Merge(item.OrteDerSchlachtung)
        ' The results are assigned through the property setters, so they pass the
        ' IsSageValidDateTime check again.
        DatumDerSchlachtungVon = getMinDate(DatumDerSchlachtungVon, item.DatumDerSchlachtungVon)
        DatumDerSchlachtungBis = getMaxDate(DatumDerSchlachtungBis, item.DatumDerSchlachtungBis)

        OrteDerVerarbeitung.Merge(item.OrteDerVerarbeitung)
        DatumDerVerarbeitungVon = getMinDate(DatumDerVerarbeitungVon, item.DatumDerVerarbeitungVon)
        DatumDerVerarbeitungBis = getMaxDate(DatumDerVerarbeitungBis, item.DatumDerVerarbeitungBis)

        OrteDerVorverarbeitung.Merge(item.OrteDerVorverarbeitung)
        DatumDerVorVerarbeitungVon = getMinDate(DatumDerVorVerarbeitungVon, item.DatumDerVorVerarbeitungVon)
        DatumDerVorVerarbeitungBis = getMaxDate(DatumDerVorVerarbeitungBis, item.DatumDerVorVerarbeitungBis)

        OrteDerZerlegung.Merge(item.OrteDerZerlegung)
        DatumDerZerlegungVon = getMinDate(DatumDerZerlegungVon, item.DatumDerZerlegungVon)
        DatumDerZerlegungBis = getMaxDate(DatumDerZerlegungBis, item.DatumDerZerlegungBis)

    End Sub

    ''' <summary>
    ''' Returns the earlier of two dates and skips a date that fails IsSageValidDateTime. For
    ''' example, (invalid, d2) gives d2. When both fail it returns date1 unchanged.
    ''' </summary>
    private function getMinDate(date1 As Date,date2 As Date) As Date
        If Not date1.IsSageValidDateTime And Not date2.IsSageValidDateTime Then Return date1
        If Not date1.IsSageValidDateTime Then Return date2
        If Not date2.IsSageValidDateTime Then Return date1

        ' IIf evaluates both arguments and returns Object, which is converted back to Date on
        ' return. For equal dates date1 is returned.
        Return IIf(date1 > date2, date2, date1)
    End function

    ''' <summary>
    ''' Mirror of getMinDate that picks the later of two valid dates, with the same handling of
    ''' invalid dates.
    ''' </summary>
    private function getMaxDate(date1 As Date,date2 As Date) As Date
        If Not date1.IsSageValidDateTime And Not date2.IsSageValidDateTime Then Return date1
        If Not date1.IsSageValidDateTime Then Return date2
        If Not date2.IsSageValidDateTime Then Return date1

        Return IIf(date1 > date2, date1, date2)
    End function



    ''' <summary>
    ''' The address collections are copied into new lists, so merging into the clone does not change
    ''' the original. The four attribute objects (country, part, animal type, image) are shared
    ''' instances, so changing their values shows up on both. The lot property is not copied and
    ''' stays Nothing on the clone. Dates go through the setters again.
    ''' </summary>
    Public Function Clone() As FleischAtr
        Dim ret As New FleischAtr With {
                .PosType  = PosType,
                .Status = Status, 
                .DatumDerFertigstellung = DatumDerFertigstellung, 
                .DatumDerSchlachtungBis = DatumDerSchlachtungBis, 
                .DatumDerSchlachtungVon = DatumDerSchlachtungVon, 
                .DatumDerVerarbeitungBis = DatumDerVerarbeitungBis, 
                .DatumDerVerarbeitungVon = DatumDerVerarbeitungVon, 
                .DatumDerVorVerarbeitungBis = DatumDerVorVerarbeitungBis, 
                .DatumDerVorVerarbeitungVon = DatumDerVorVerarbeitungVon, 
                .DatumDerZerlegungBis = DatumDerZerlegungBis, 
                .DatumDerZerlegungVon = DatumDerZerlegungVon, 
                .LandDerAufzucht = LandDerAufzucht, 
                .OrteDerAufzucht = OrteDerAufzucht.Clone(), 
                .OrteDerSchlachtung = OrteDerSchlachtung.Clone(), 
                .OrteDerVerarbeitung = OrteDerVerarbeitung.Clone(), 
                .OrteDerVorverarbeitung = OrteDerVorverarbeitung.Clone(), 
                .OrteDerZerlegung = OrteDerZerlegung.Clone(), 
                .RegionDerAufzuchtTag = RegionDerAufzuchtTag, 
                .RegionDerAufzuchtValue = RegionDerAufzuchtValue, 
                .TeilstueckTag = TeilstueckTag, 
                .TeilstueckTierart = TeilstueckTierart, 
                .TeilstueckTierartBezeichnung = TeilstueckTierartBezeichnung, 
                .TeilstueckValue = TeilstueckValue, 
                .Tierart = Tierart, 
                .TierBuild = TierBuild
        }
        Return ret
    End Function

    
End Class

Public Class addressElementTypeRequiredCollection
    Inherits List(Of addressElementTypeRequired)

    ''' <summary>
    ''' Writes one line per entry as "Country State Zip City". A line break is added before every
    ''' entry except the first, so there is no trailing newline, and an empty collection gives "".
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim out As New StringBuilder
        For Each entry As addressElementTypeRequired In Me
            If out.Length > 0 Then out.AppendLine
            out.AppendFormat("{0} {1} {2} {3}", entry.CountryRequired, entry.State, entry.Zip, entry.CityRequired)
        Next
        Return out.ToString
    End Function

    ''' <summary>
    ''' Copies each entry's four fields into a new element, so the copies can be changed without
    ''' affecting this list.
    ''' </summary>
    Public Function Clone() As addressElementTypeRequiredCollection
        Dim ret As New addressElementTypeRequiredCollection
        For Each item As addressElementTypeRequired In Me
            ret.Add(New addressElementTypeRequired With
                     {
                         .CityRequired = item.CityRequired,
                         .CountryRequired = item.CountryRequired,
                         .State = item.State,
                         .Zip = item.Zip
                     }
                )
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Appends a copy of each entry in list whose four fields do not all match an existing entry.
    ''' Existing entries are never removed or changed. Because added entries are searched on the
    ''' next pass, a duplicate inside list is added only once.
    ''' </summary>
    Public Sub Merge(list As addressElementTypeRequiredCollection)
        For Each item As addressElementTypeRequired In list
            Dim existing As addressElementTypeRequired = Me.FirstOrDefault(Function(x) x.CityRequired = item.CityRequired And x.CountryRequired = item.CountryRequired And x.State = item.State And x.Zip = item.Zip)
            If existing Is Nothing Then
                Me.Add(New addressElementTypeRequired With { 
                        .CityRequired =  item.CityRequired,
                        .CountryRequired = item.CountryRequired,
                        .State = item.State,
                        .Zip = item.Zip
                })
            End If
        Next
    End Sub

    ''' <summary>
    ''' Converts each schema element in order with addressElementTypeRequired.FromOrtederAufzucht.
    ''' The For Each throws if items is Nothing.
    ''' </summary>
    Public Shared Function FromOrtederAufzucht(items As addressElementTypeRequired_Schema_Fleisch_2017_OrtederSchlachtung()) As addressElementTypeRequiredCollection
        Dim ret As New addressElementTypeRequiredCollection
        For Each item As addressElementTypeRequired_Schema_Fleisch_2017_OrtederSchlachtung In items
            ret.Add(addressElementTypeRequired.FromOrtederAufzucht(item))
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Converts each entry in order with ToOrtederAufzucht, so the array keeps the list order.
    ''' </summary>
    Public Function ToOrtederAufzuchtArray() As addressElementTypeRequired_Schema_Fleisch_2017_OrtederSchlachtung()
        Dim ret As New List(Of addressElementTypeRequired_Schema_Fleisch_2017_OrtederSchlachtung)
        For Each item As addressElementTypeRequired In Me
            ret.Add(item.ToOrtederAufzucht)
        Next
        Return ret.ToArray
    End Function


    ''' <summary>
    ''' Builds a collection from a processing-place schema array, one converted entry per element in
    ''' order.
    ''' </summary>
    Public Shared Function FromOrtederVerarbeitung(items As addressElementTypeRequired_Schema_Fleisch_2017_OrtederVerarbeitung()) As addressElementTypeRequiredCollection
        Dim ret As New addressElementTypeRequiredCollection
        For Each item As addressElementTypeRequired_Schema_Fleisch_2017_OrtederVerarbeitung In items
            ret.Add(addressElementTypeRequired.FromOrtederVerarbeitung(item))
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Converts back to the processing-place schema array, keeping the list order.
    ''' </summary>
    Public Function ToOrtederVerarbeitung() As addressElementTypeRequired_Schema_Fleisch_2017_OrtederVerarbeitung()
        Dim ret As New List(Of addressElementTypeRequired_Schema_Fleisch_2017_OrtederVerarbeitung)
        For Each item As addressElementTypeRequired In Me
            ret.Add(item.ToOrtederVerarbeitung)
        Next
        Return ret.ToArray
    End Function

    ''' <summary>
    ''' Builds a collection from a cutting-place schema array, one converted entry per element in
    ''' order.
    ''' </summary>
    Public Shared Function FromOrtederZerlegung(items As addressElementTypeRequired_Schema_Fleisch_2017_OrtederZerlegung()) As addressElementTypeRequiredCollection
        Dim ret As New addressElementTypeRequiredCollection
        For Each item As addressElementTypeRequired_Schema_Fleisch_2017_OrtederZerlegung In items
            ret.Add(addressElementTypeRequired.FromOrtederZerlegung(item))
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Converts back to the cutting-place schema array, keeping the list order.
    ''' </summary>
    Public Function ToOrtederZerlegung() As addressElementTypeRequired_Schema_Fleisch_2017_OrtederZerlegung()
        Dim ret As New List(Of addressElementTypeRequired_Schema_Fleisch_2017_OrtederZerlegung)
        For Each item As addressElementTypeRequired In Me
            ret.Add(item.ToOrtederZerlegung)
        Next
        Return ret.ToArray
    End Function

    ''' <summary>
    ''' Builds a collection from a slaughter-place schema array with FromOrtederSchlachtung, keeping
    ''' the element order.
    ''' </summary>
    Public Shared Function FromOrtederSchlachtung(items As addressElementTypeRequired_Schema_Fleisch_2017_OrtederSchlachtung()) As addressElementTypeRequiredCollection
        Dim ret As New addressElementTypeRequiredCollection
        For Each item As addressElementTypeRequired_Schema_Fleisch_2017_OrtederSchlachtung In items
            ret.Add(addressElementTypeRequired.FromOrtederSchlachtung(item))
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Converts back to the slaughter-place schema array, keeping the list order.
    ''' </summary>
    Public Function ToOrtederSchlachtung() As addressElementTypeRequired_Schema_Fleisch_2017_OrtederSchlachtung()
        Dim ret As New List(Of addressElementTypeRequired_Schema_Fleisch_2017_OrtederSchlachtung)
        For Each item As addressElementTypeRequired In Me
            ret.Add(item.ToOrtederSchlachtung)
        Next
        Return ret.ToArray
    End Function
End Class
