' Holds one lot position as edited in the form, together with its product and meat-attribute data,
' and converts it to and from the schema classes lotType and Schema_Fleisch_2017. FromLotType
' builds a Lot from an incoming lotType and from article, variant and batch values passed by the
' caller. It reads the product data from the first product and creates one FleischAtr per schema
' instance. ToLotType goes the other way: it writes one product and one schema instance per
' FleischAtr and leaves out optional elements that are empty. ResetOptionalAttributes clears
' exactly such optional parts so that a later ToLotType omits them, and Clone copies a Lot
' including its attribute collection.
Imports System.ComponentModel.DataAnnotations
Imports System.Xml.Serialization
Imports belnetor.Shared
Imports System.Runtime.CompilerServices

''' <summary>
''' In dieser Klasse werden Formular-Eigenschaften und die Eigenschaften des schemaType gemappt.
''' </summary>
Public Class Lot

    ''' <summary>
    ''' Every new Lot therefore starts with one FleischAtr entry; FromLotType and Clone clear it
    ''' before adding their own entries, so only a Lot filled some other way keeps this placeholder
    ''' at index 0.
    ''' </summary>
    Public Sub New()
        ' FleischAttributes ist nicht als einzeilig zu binden: Wir benötigen irgendetwas bei Neuanlage
        FleischAttributes.Add(New FleischAtr)
    End Sub

#Region "Formularfelder"
    Public Property PosType As Integer
    Public Property LotNo As String
    Public Property Artikelnummer As String
    Public Property AuspraegungId As Integer
    Public Property ArtikelBezeichnung As Object
    Public Property Charge As String

    ''' <summary>
    ''' The WE fields are set next to their plain counterparts in FromLotType and copied in Clone,
    ''' but ToLotType writes none of them, nor Artikelnummer, AuspraegungId or Charge.
    ''' </summary>
    Public Property WEArtikelnummer As String
    Public Property WEAuspraegungId As Integer
    Public Property WEArtikelBezeichnung As String
    Public Property WECharge As String

#End Region

#Region "Properties für XML-Erzeugung"
    ''' <summary>
    ''' ProductName through ProductClass map onto the single productType of lotType, the three key
    ''' properties onto lotType itself, in both conversion directions.
    ''' </summary>
    Public Property ProductName As String

    Public Property ProductNumber As String

    Public Property ContractNumber As String


    Public Property BestBeforeDate As DateTime
    Public Property ProductSort As String


    Public Property CorporateGroup As String
    Public Property ProductClass As String


    Public Property ArticlePictureKey As String
    Public Property ArticleVideoKey As String
    ''' <summary>
    ''' The array is passed on by reference in FromLotType, ToLotType and Clone, so all of them
    ''' share one array instance rather than copies.
    ''' </summary>
    Public Property MultiPictureKeys As String()
#End Region

    ''' <summary>
    ''' Created on the first read of FleischAttributes; the constructor performs that read, so after
    ''' construction it is never Nothing.
    ''' </summary>
    Private _fleischAttr As FleischAtrCollection

    ''' <summary>
    ''' There is no setter, so the collection is changed only by clearing and refilling it, as
    ''' FromLotType and Clone do.
    ''' </summary>
    Public ReadOnly Property FleischAttributes() As FleischAtrCollection
        Get
            If _fleischAttr Is Nothing Then
                _fleischAttr = New FleischAtrCollection()
            End If

            Return _fleischAttr
        End Get
    End Property

    ''' <summary>
    ''' Dieser Key wird bei allen Sätzen einer Lot-Gruppierung gesetzt.
    ''' Er wird nur in der Formularhaltung der lot-Auflistung verwendet
    ''' </summary>
    Private _collectionKey As String

    ''' <summary>
    ''' Reading the key when none is stored (Nothing or empty) stores a new GUID string, so later
    ''' reads return the same key; assigning Nothing or an empty string makes the next read generate
    ''' a fresh one.
    ''' </summary>
    Public Property CollectionKey() As String
        Get
            If (String.IsNullOrEmpty(_collectionKey)) Then
                _collectionKey = Guid.NewGuid().ToString()
            End If

            Return _collectionKey
        End Get

        Set(ByVal value As String)
            _collectionKey = value
        End Set
    End Property

    Public Property Status As String


    ''' <summary>
    ''' Erzeugt aus der durch den Kunden gelieferten XML-Struktur Objekte des
    ''' weiterverarbeitenden RENROZO-Styles (Lots).
    ''' </summary>
    Public Shared Function FromLotType(ByVal lotType As lotType, artikel As String, auspraegungId As Integer, charge As String, weArtikel As String, weAuspraegungId As Integer, weCharge As String)
        ' The article, variant and batch values, plain and WE, come from the parameters; lotType
        ' contributes only LotNo, the product data, the meat attributes and the media keys.
        Dim lt As New Lot
        lt.Artikelnummer = artikel
        lt.AuspraegungId = auspraegungId
        lt.Charge = charge
        lt.WEArtikelnummer = weArtikel
        lt.WEAuspraegungId = weAuspraegungId
        lt.WECharge = weCharge
        lt.LotNo = lotType.LotNo
        ' Only the first product is read: an empty Products array makes this index throw
        ' IndexOutOfRangeException, and any further products are ignored.
        lt.BestBeforeDate = lotType.Products(0).BestBeforeDate
        lt.ProductSort = lotType.Products(0).ProductSort
        lt.ProductClass = lotType.Products(0).ProductClass
        lt.CorporateGroup = lotType.Products(0).CorporateGroup
        lt.ContractNumber = lotType.Products(0).ContractNumber
        lt.ProductName = lotType.Products(0).ProductName
        lt.ProductNumber = lotType.Products(0).ProductNumber

        ' Removes the constructor's placeholder, so the collection ends with exactly one
        ' FleischAtr per schema instance, in the same order; with zero instances it stays empty.
        lt.FleischAttributes.Clear()
        For i As Integer = 0 To lotType.SchemaInstances.Length - 1
            Dim attrbs As Schema_Fleisch_2017Attributes = lotType.SchemaInstances(i).Item.Attributes
            Dim fa As New FleischAtr
            lt.FleischAttributes.Add(fa)
            ' Each date is copied only when its element is present; a missing element leaves the
            ' value the new FleischAtr starts with.
            If (Not attrbs.Attribut_DatumderFertigstellung Is Nothing) Then
                fa.DatumDerFertigstellung = attrbs.Attribut_DatumderFertigstellung.Value
            End If

            If (Not attrbs.Attribut_DatumderSchlachtungBis Is Nothing) Then
                fa.DatumDerSchlachtungBis = attrbs.Attribut_DatumderSchlachtungBis.Value
            End If

            If (Not attrbs.Attribut_DatumderSchlachtungVon Is Nothing) Then
                fa.DatumDerSchlachtungVon = attrbs.Attribut_DatumderSchlachtungVon.Value
            End If


            If (Not attrbs.Attribut_DatumderVerarbeitungBis Is Nothing) Then
                fa.DatumDerVerarbeitungBis = attrbs.Attribut_DatumderVerarbeitungBis.Value
            End If

            If (Not attrbs.Attribut_DatumderVerarbeitungVon Is Nothing) Then
                fa.DatumDerVerarbeitungVon = attrbs.Attribut_DatumderVerarbeitungVon.Value
            End If

            If (Not attrbs.Attribut_DatumderVorverarbeitungBis Is Nothing) Then
                fa.DatumDerVorVerarbeitungBis = attrbs.Attribut_DatumderVorverarbeitungBis.Value
            End If

            If (Not attrbs.Attribut_DatumderVorverarbeitungVon Is Nothing) Then
                fa.DatumDerVorVerarbeitungVon = attrbs.Attribut_DatumderVorverarbeitungVon.Value
            End If

            If (Not attrbs.Attribut_DatumderZerlegungBis Is Nothing) Then
                fa.DatumDerZerlegungBis = attrbs.Attribut_DatumderZerlegungBis.Value
            End If

            If (Not attrbs.Attribut_DatumderZerlegungVon Is Nothing) Then
                fa.DatumDerZerlegungVon = attrbs.Attribut_DatumderZerlegungVon.Value
            End If


            If (Not attrbs.Attribut_LandderAufzucht Is Nothing) Then
                ' Writes into the LandDerAufzucht object held by the FleischAtr instead of
                ' replacing that object.
                fa.LandDerAufzucht.Value = attrbs.Attribut_LandderAufzucht.Value
            End If

            ' Ortsliste kopieren
            If (Not attrbs.Attribut_OrtederAufzucht Is Nothing) AndAlso (Not attrbs.Attribut_OrtederAufzucht.Value Is Nothing) Then
                ' Both the attribute and its Value array must be present; each source address is
                ' converted by the matching From method and appended, which keeps the source
                ' order.
                For j As Integer = 0 To attrbs.Attribut_OrtederAufzucht.Value.Length - 1
                    Dim oldElement As addressElementType_Schema_Fleisch_2017_OrtederAufzucht = attrbs.Attribut_OrtederAufzucht.Value(j)
                    Dim newElement As addressElementType = addressElementType.FromOrtederAufzucht(oldElement)
                    fa.OrteDerAufzucht.Add(newElement)
                Next
            End If

            ' Slaughter, processing and cutting places use the addressElementTypeRequired
            ' conversions, while rearing and pre-processing places use addressElementType.
            If (Not attrbs.Attribut_OrtederSchlachtung Is Nothing) AndAlso (Not attrbs.Attribut_OrtederSchlachtung.Value Is Nothing) Then
                For j As Integer = 0 To attrbs.Attribut_OrtederSchlachtung.Value.Length - 1
                    Dim oldElement As addressElementTypeRequired_Schema_Fleisch_2017_OrtederSchlachtung = attrbs.Attribut_OrtederSchlachtung.Value(j)
                    Dim newElement As addressElementTypeRequired = addressElementTypeRequired.FromOrtederSchlachtung(oldElement)
                    fa.OrteDerSchlachtung.Add(newElement)
                Next
            End If

            If (Not attrbs.Attribut_OrtederVerarbeitung Is Nothing) AndAlso (Not attrbs.Attribut_OrtederVerarbeitung.Value Is Nothing) Then
                For j As Integer = 0 To attrbs.Attribut_OrtederVerarbeitung.Value.Length - 1
                    Dim oldElement As addressElementTypeRequired_Schema_Fleisch_2017_OrtederVerarbeitung = attrbs.Attribut_OrtederVerarbeitung.Value(j)
                    Dim newElement As addressElementTypeRequired = addressElementTypeRequired.FromOrtederVerarbeitung(oldElement)
                    fa.OrteDerVerarbeitung.Add(newElement)
                Next
            End If

            If (Not attrbs.Attribut_OrtederVorverarbeitung Is Nothing) AndAlso (Not attrbs.Attribut_OrtederVorverarbeitung.Value Is Nothing) Then
                For j As Integer = 0 To attrbs.Attribut_OrtederVorverarbeitung.Value.Length - 1
                    Dim oldElement As addressElementType_Schema_Fleisch_2017_OrtederVorverarbeitung = attrbs.Attribut_OrtederVorverarbeitung.Value(j)
                    Dim newElement As addressElementType = addressElementType.FromOrtederVorverarbeitung(oldElement)
                    fa.OrteDerVorverarbeitung.Add(newElement)
                Next
            End If

            If (Not attrbs.Attribut_OrtederZerlegung Is Nothing) AndAlso (Not attrbs.Attribut_OrtederZerlegung.Value Is Nothing) Then
                For j As Integer = 0 To attrbs.Attribut_OrtederZerlegung.Value.Length - 1
                    Dim oldElement As addressElementTypeRequired_Schema_Fleisch_2017_OrtederZerlegung = attrbs.Attribut_OrtederZerlegung.Value(j)
                    Dim newElement As addressElementTypeRequired = addressElementTypeRequired.FromOrtederZerlegung(oldElement)
                    fa.OrteDerZerlegung.Add(newElement)
                Next
            End If


            If (Not attrbs.Attribut_RegionderAufzucht Is Nothing) Then
                If (Not attrbs.Attribut_RegionderAufzucht.Value Is Nothing) Then
                    ' Fills the tag and value properties from the string-typed region; ToLotType
                    ' recombines the same pair with stringType.FromTagValue.
                    stringType.SetTagValueProperties(attrbs.Attribut_RegionderAufzucht.Value, fa.RegionDerAufzuchtTag, fa.RegionDerAufzuchtValue)
                End If
            End If

            ' Unlike the region, only the attribute itself is checked here, not its Value.
            If (Not attrbs.Attribut_Teilstück Is Nothing) Then
                stringType.SetTagValueProperties(attrbs.Attribut_Teilstück.Value, fa.TeilstueckTag, fa.TeilstueckValue)
            End If

            If (Not attrbs.Attribut_Tierart Is Nothing) Then
                ' Tierart, Tierbild and Teilstück_2016 are assigned as they are, without
                ' conversion, and ToLotType writes them back the same way.
                fa.Tierart = attrbs.Attribut_Tierart
            End If
            If (Not attrbs.Attribut_Tierbild_2016 Is Nothing) Then
                fa.TierBuild = attrbs.Attribut_Tierbild_2016
            End If
            If (Not attrbs.Attribut_Teilstück_2016 Is Nothing) Then
                fa.TeilstueckTierart = attrbs.Attribut_Teilstück_2016
            End If

            ' These keys are set inside the loop, so they are written once per schema instance
            ' with the same values, and they remain Nothing when SchemaInstances is empty.
            lt.ArticlePictureKey = lotType.ArticlePictureKey
            lt.ArticleVideoKey = lotType.ArticleVideoKey
            lt.MultiPictureKeys = lotType.MultiPictureKeys

        Next

        Return lt
    End Function


    ''' <summary>
    ''' Mappt Objekte des weiterverarbeitenden RENROZO-Styles (Lots) auf einen lotType.
    ''' </summary>
    Public Function ToLotType() As lotType
        ' Exactly one productType is built, so a lot read from several products comes back with
        ' only the first product's data.
        Dim lt As New lotType
        lt.Products = {New productType()}
        With lt.Products(0)
            .ProductNumber = ProductNumber
            .ProductName = ProductName
            .ContractNumber = ContractNumber
            .BestBeforeDate = BestBeforeDate

            .CorporateGroup = CorporateGroup
            .ProductClass = ProductClass
            .ProductSort = ProductSort
        End With

        ' The array is sized by upper bound: three FleischAtr entries give bound 2 and three
        ' schema instances, and none gives New schemaType(-1) {}, an empty array.
        lt.SchemaInstances = New schemaType(FleischAttributes.Count - 1) {}

        For i As Integer = 0 To FleischAttributes.Count - 1
            Dim si As New schemaType
            lt.SchemaInstances(i) = si
            si.Item = New Schema_Fleisch_2017

            Dim attr As New Schema_Fleisch_2017Attributes
            si.Item.Attributes = attr

            ' Bei änderungen bitte ToLotType, ResetOptionalAttributes sowie FromLotType anpassen.
            attr.Attribut_DatumderFertigstellung = New Schema_Fleisch_2017AttributesAttribut_DatumderFertigstellung With {
                .Value = FleischAttributes(i).DatumDerFertigstellung
            }

            ' These dates, like Fertigstellung above, are always written even if they hold
            ' DateTime.MinValue; only the Vorverarbeitung dates below are conditional.
            attr.Attribut_DatumderSchlachtungBis = New Schema_Fleisch_2017AttributesAttribut_DatumderSchlachtungBis With {
                .Value = FleischAttributes(i).DatumDerSchlachtungBis
            }
            attr.Attribut_DatumderSchlachtungVon = New Schema_Fleisch_2017AttributesAttribut_DatumderSchlachtungVon With {
                .Value = FleischAttributes(i).DatumDerSchlachtungVon
            }

            attr.Attribut_DatumderVerarbeitungBis = New Schema_Fleisch_2017AttributesAttribut_DatumderVerarbeitungBis With {
                .Value = FleischAttributes(i).DatumDerVerarbeitungBis
            }

            attr.Attribut_DatumderVerarbeitungVon = New Schema_Fleisch_2017AttributesAttribut_DatumderVerarbeitungVon With {
                .Value = FleischAttributes(i).DatumDerVerarbeitungVon
            }

            ' The pre-processing dates are emitted only when IsSageValidDateTime from
            ' belnetor.Shared accepts them; ResetOptionalAttributes puts DateTime.MinValue into
            ' both.
            If (FleischAttributes(i).DatumDerVorVerarbeitungBis.IsSageValidDateTime()) Then
                attr.Attribut_DatumderVorverarbeitungBis = New Schema_Fleisch_2017AttributesAttribut_DatumderVorverarbeitungBis With {
                    .Value = FleischAttributes(i).DatumDerVorVerarbeitungBis
                }
            End If

            If (FleischAttributes(i).DatumDerVorVerarbeitungVon.IsSageValidDateTime()) Then
                attr.Attribut_DatumderVorverarbeitungVon = New Schema_Fleisch_2017AttributesAttribut_DatumderVorverarbeitungVon With {
                    .Value = FleischAttributes(i).DatumDerVorVerarbeitungVon
                }
            End If

            attr.Attribut_DatumderZerlegungBis = New Schema_Fleisch_2017AttributesAttribut_DatumderZerlegungBis With {
                .Value = FleischAttributes(i).DatumDerZerlegungBis
            }

            attr.Attribut_DatumderZerlegungVon = New Schema_Fleisch_2017AttributesAttribut_DatumderZerlegungVon With {.Value = FleischAttributes(i).DatumDerZerlegungVon}

            ' Always written, taking the Value of LandDerAufzucht, which is the same member
            ' FromLotType fills.
            attr.Attribut_LandderAufzucht = New Schema_Fleisch_2017AttributesAttribut_LandderAufzucht With {
                .Value = FleischAttributes(i).LandDerAufzucht.Value
            }

            ' Place lists are emitted only when non-empty, so once ResetOptionalAttributes has
            ' cleared the rearing and pre-processing places they are absent from the lotType.
            If (FleischAttributes(i).OrteDerAufzucht.Count > 0) Then
                attr.Attribut_OrtederAufzucht = New Schema_Fleisch_2017AttributesAttribut_OrtederAufzucht With
                    {.Value = FleischAttributes(i).OrteDerAufzucht.ToOrtederAufzucht()}
            End If

            If (FleischAttributes(i).OrteDerSchlachtung.Count > 0) Then
                attr.Attribut_OrtederSchlachtung = New Schema_Fleisch_2017AttributesAttribut_OrtederSchlachtung With
                    {.Value = FleischAttributes(i).OrteDerSchlachtung.ToOrtederSchlachtung()}
            End If

            If (FleischAttributes(i).OrteDerVerarbeitung.Count > 0) Then
                ' Only the first processing place is written, as a one-element array; further
                ' entries in OrteDerVerarbeitung are not carried into the lotType.
                attr.Attribut_OrtederVerarbeitung = New Schema_Fleisch_2017AttributesAttribut_OrtederVerarbeitung With
                    {
                        .Value = New addressElementTypeRequired_Schema_Fleisch_2017_OrtederVerarbeitung() _
                                    {FleischAttributes(i).OrteDerVerarbeitung(0).ToOrtederVerarbeitung()}
                    }
            End If

            If (FleischAttributes(i).OrteDerVorverarbeitung.Count > 0) Then
                attr.Attribut_OrtederVorverarbeitung = New Schema_Fleisch_2017AttributesAttribut_OrtederVorverarbeitung With
                    {.Value = FleischAttributes(i).OrteDerVorverarbeitung.ToOrtederVorverarbeitung()}
            End If

            If (FleischAttributes(i).OrteDerZerlegung.Count > 0) Then
                attr.Attribut_OrtederZerlegung = New Schema_Fleisch_2017AttributesAttribut_OrtederZerlegung With
                    {.Value = FleischAttributes(i).OrteDerZerlegung.ToOrtederZerlegung()}
            End If

            ' The region is written only when its value has non-whitespace text, and the tag alone
            ' is not enough. After ResetOptionalAttributes the tag is De and the value Nothing, so
            ' no region element is produced.
            If (Not String.IsNullOrWhiteSpace(FleischAttributes(i).RegionDerAufzuchtValue)) Then
                attr.Attribut_RegionderAufzucht = New Schema_Fleisch_2017AttributesAttribut_RegionderAufzucht With
                    {.Value = stringType.FromTagValue(FleischAttributes(i).RegionDerAufzuchtTag, FleischAttributes(i).RegionDerAufzuchtValue)}
            End If


            ' Teilstück is always written, even when its tag and value are empty.
            attr.Attribut_Teilstück = New Schema_Fleisch_2017AttributesAttribut_Teilstück With
                {.Value = stringType.FromTagValue(FleischAttributes(i).TeilstueckTag, FleischAttributes(i).TeilstueckValue)}

            attr.Attribut_Tierart = FleischAttributes(i).Tierart

            attr.Attribut_Tierbild_2016 = FleischAttributes(i).TierBuild

            attr.Attribut_Teilstück_2016 = FleischAttributes(i).TeilstueckTierart

        Next

        ' LotNo and the media keys are set on lotType itself, after all schema instances are
        ' built.
        lt.LotNo = LotNo
        lt.ArticlePictureKey = ArticlePictureKey
        lt.ArticleVideoKey = ArticleVideoKey
        lt.MultiPictureKeys = MultiPictureKeys
        Return lt
    End Function

    ''' <summary>
    ''' Setzt die optionalen Attribute (Region und Orte der Aufzucht, Orte und
    ''' Datum der Vorverarbeitung) aller Fleischattribute zurück.
    ''' </summary>
    Public Sub ResetOptionalAttributes()
        ' Resets the parts that ToLotType checks before emitting: a cleared list fails the Count >
        ' 0 test, and a Nothing region value fails the whitespace test.
        For Each attr In FleischAttributes
            attr.RegionDerAufzuchtTag = StringTypeTag.De
            attr.RegionDerAufzuchtValue = Nothing
            attr.OrteDerAufzucht.Clear()
            attr.OrteDerVorverarbeitung.Clear()

            attr.DatumDerVorVerarbeitungVon = DateTime.MinValue
            attr.DatumDerVorVerarbeitungBis = DateTime.MinValue

        Next
    End Sub

    Public Function Clone() As Lot
        Dim result As New Lot
        result.PosType = PosType
        result.LotNo = LotNo
        result.Status = Status
        result.ArticlePictureKey = ArticlePictureKey
        result.ArticleVideoKey = ArticleVideoKey
        result.ArtikelBezeichnung = ArtikelBezeichnung
        result.Artikelnummer = Artikelnummer
        result.AuspraegungId = AuspraegungId
        result.BestBeforeDate = BestBeforeDate
        result.ProductSort = ProductSort
        result.ProductClass = ProductClass
        result.CorporateGroup = CorporateGroup
        result.Charge = Charge
        ' Reading CollectionKey on the source creates its GUID if none exists yet, so afterwards
        ' the source and the clone always share the same key.
        result.CollectionKey = CollectionKey
        result.ContractNumber = ContractNumber
        ' New Lot added the constructor's placeholder entry, which is removed here so that the
        ' clone holds only copies of the source entries.
        result.FleischAttributes.Clear()
        ' The entry copies come from FleischAtrCollection.Clone, while the MultiPictureKeys array
        ' below is shared between source and clone.
        result.FleischAttributes.AddRange(FleischAttributes.Clone())
        result.MultiPictureKeys = MultiPictureKeys
        result.ProductName = ProductName
        result.ProductNumber = ProductNumber
        result.WEArtikelBezeichnung = WEArtikelBezeichnung
        result.WEArtikelnummer = WEArtikelnummer
        result.WEAuspraegungId = WEAuspraegungId
        result.WECharge = WECharge

        Return result
    End Function
End Class
