' The classes of the "Fleisch 2017" origin XML schema (upload > Lot > Products / SchemaInstances > Schema_Fleisch_2017 >
' Attributes) that Lot, FleischAtr, addressElementType(Required) and XMLContentExportData/ImportData map to and from, and
' that no folder declares (only their enums are in Chargenzuordnung.XML.Types.vb): the members those callers use.
Imports System.Xml.Serialization

''' <summary>
''' Root element of the document. Lots go directly under it, and SupplierCode is written as a child
''' element.
''' </summary>
<XmlRoot("upload")>
Public Class uploadType
    Public Property SupplierCode As String
    ''' <summary>
    ''' With XmlElement on an array, each lot is written as a repeated &lt;Lot&gt; element directly
    ''' under &lt;upload&gt;, with no wrapping element. A Nothing array writes no lots.
    ''' </summary>
    <XmlElement("Lot")> Public Property Lot As lotType()
End Class

Public Class lotType
    Public Property LotNo As String
    ''' <summary>
    ''' XmlArrayItem keeps the wrapping element named after the property, so the XML is
    ''' &lt;Products&gt; holding one &lt;Product&gt; per entry. The same pattern applies to
    ''' SchemaInstances/SchemaInstance and MultiPictureKeys/PictureKey.
    ''' </summary>
    <XmlArrayItem("Product")> Public Property Products As productType()
    <XmlArrayItem("SchemaInstance")> Public Property SchemaInstances As schemaType()
    Public Property ArticlePictureKey As String
    Public Property ArticleVideoKey As String
    <XmlArrayItem("PictureKey")> Public Property MultiPictureKeys As String()
End Class

Public Class productType
    Public Property ProductNumber As String
    Public Property ProductName As String
    Public Property ContractNumber As String
    ''' <summary>
    ''' DataType "date" writes only the date part as xs:date and drops the time. Because Date is a
    ''' value type, it is always written; an unset value appears as 0001-01-01.
    ''' </summary>
    <XmlElement(DataType:="date")> Public Property BestBeforeDate As Date
    Public Property CorporateGroup As String
    Public Property ProductClass As String
    Public Property ProductSort As String
End Class

Public Class schemaType
    ''' <summary>
    ''' Each &lt;SchemaInstance&gt; holds one &lt;Schema_Fleisch_2017&gt; element, which wraps the
    ''' attribute block.
    ''' </summary>
    <XmlElement("Schema_Fleisch_2017")> Public Property Item As Schema_Fleisch_2017
End Class

Public Class Schema_Fleisch_2017
    Public Property Attributes As Schema_Fleisch_2017Attributes
End Class

''' <summary>
''' Each attribute gets its own wrapper class, so the XML nests as
''' &lt;Attribut_…&gt;&lt;Value&gt;…&lt;/Value&gt;&lt;/Attribut_…&gt;. A wrapper left Nothing is
''' left out of the output, while a wrapper that is present always writes its Value.
''' </summary>
Public Class Schema_Fleisch_2017Attributes
    Public Property Attribut_DatumderFertigstellung As Schema_Fleisch_2017AttributesAttribut_DatumderFertigstellung
    Public Property Attribut_DatumderSchlachtungVon As Schema_Fleisch_2017AttributesAttribut_DatumderSchlachtungVon
    Public Property Attribut_DatumderSchlachtungBis As Schema_Fleisch_2017AttributesAttribut_DatumderSchlachtungBis
    Public Property Attribut_DatumderVerarbeitungVon As Schema_Fleisch_2017AttributesAttribut_DatumderVerarbeitungVon
    Public Property Attribut_DatumderVerarbeitungBis As Schema_Fleisch_2017AttributesAttribut_DatumderVerarbeitungBis
    Public Property Attribut_DatumderVorverarbeitungVon As Schema_Fleisch_2017AttributesAttribut_DatumderVorverarbeitungVon
    Public Property Attribut_DatumderVorverarbeitungBis As Schema_Fleisch_2017AttributesAttribut_DatumderVorverarbeitungBis
    Public Property Attribut_DatumderZerlegungVon As Schema_Fleisch_2017AttributesAttribut_DatumderZerlegungVon
    Public Property Attribut_DatumderZerlegungBis As Schema_Fleisch_2017AttributesAttribut_DatumderZerlegungBis
    Public Property Attribut_LandderAufzucht As Schema_Fleisch_2017AttributesAttribut_LandderAufzucht
    Public Property Attribut_RegionderAufzucht As Schema_Fleisch_2017AttributesAttribut_RegionderAufzucht
    Public Property Attribut_OrtederAufzucht As Schema_Fleisch_2017AttributesAttribut_OrtederAufzucht
    Public Property Attribut_OrtederSchlachtung As Schema_Fleisch_2017AttributesAttribut_OrtederSchlachtung
    Public Property Attribut_OrtederVorverarbeitung As Schema_Fleisch_2017AttributesAttribut_OrtederVorverarbeitung
    Public Property Attribut_OrtederVerarbeitung As Schema_Fleisch_2017AttributesAttribut_OrtederVerarbeitung
    Public Property Attribut_OrtederZerlegung As Schema_Fleisch_2017AttributesAttribut_OrtederZerlegung
    Public Property Attribut_Teilstück As Schema_Fleisch_2017AttributesAttribut_Teilstück
    Public Property Attribut_Teilstück_2016 As Schema_Fleisch_2017AttributesAttribut_Teilstück_2016
    Public Property Attribut_Tierart As Schema_Fleisch_2017AttributesAttribut_Tierart
    Public Property Attribut_Tierbild_2016 As Schema_Fleisch_2017AttributesAttribut_Tierbild_2016
End Class

''' <summary>
''' Every date attribute wrapper has the same shape: one &lt;Value&gt; element holding an xs:date.
''' </summary>
Public Class Schema_Fleisch_2017AttributesAttribut_DatumderFertigstellung
    <XmlElement(DataType:="date")> Public Property Value As Date
End Class
Public Class Schema_Fleisch_2017AttributesAttribut_DatumderSchlachtungVon
    <XmlElement(DataType:="date")> Public Property Value As Date
End Class
Public Class Schema_Fleisch_2017AttributesAttribut_DatumderSchlachtungBis
    <XmlElement(DataType:="date")> Public Property Value As Date
End Class
Public Class Schema_Fleisch_2017AttributesAttribut_DatumderVerarbeitungVon
    <XmlElement(DataType:="date")> Public Property Value As Date
End Class
Public Class Schema_Fleisch_2017AttributesAttribut_DatumderVerarbeitungBis
    <XmlElement(DataType:="date")> Public Property Value As Date
End Class
Public Class Schema_Fleisch_2017AttributesAttribut_DatumderVorverarbeitungVon
    <XmlElement(DataType:="date")> Public Property Value As Date
End Class
Public Class Schema_Fleisch_2017AttributesAttribut_DatumderVorverarbeitungBis
    <XmlElement(DataType:="date")> Public Property Value As Date
End Class
Public Class Schema_Fleisch_2017AttributesAttribut_DatumderZerlegungVon
    <XmlElement(DataType:="date")> Public Property Value As Date
End Class
Public Class Schema_Fleisch_2017AttributesAttribut_DatumderZerlegungBis
    <XmlElement(DataType:="date")> Public Property Value As Date
End Class

''' <summary>
''' These four wrappers hold a single enum value, which XmlSerializer writes as the enum member's
''' name or its XmlEnum text. A text that matches no member makes deserialization fail.
''' </summary>
Public Class Schema_Fleisch_2017AttributesAttribut_LandderAufzucht
    Public Property Value As Schema_Fleisch_2017AttributesAttribut_LandderAufzuchtValue
End Class
Public Class Schema_Fleisch_2017AttributesAttribut_Teilstück_2016
    Public Property Value As Schema_Fleisch_2017AttributesAttribut_Teilstück_2016Value
End Class
Public Class Schema_Fleisch_2017AttributesAttribut_Tierart
    Public Property Value As Schema_Fleisch_2017AttributesAttribut_TierartValue
End Class
Public Class Schema_Fleisch_2017AttributesAttribut_Tierbild_2016
    Public Property Value As Schema_Fleisch_2017AttributesAttribut_Tierbild_2016Value
End Class

''' <summary>
''' XmlElement("Value") on an array gives repeated &lt;Value&gt; elements directly inside the
''' attribute element, one per language text, each with its lang attribute.
''' </summary>
Public Class Schema_Fleisch_2017AttributesAttribut_RegionderAufzucht
    <XmlElement("Value")> Public Property Value As stringType()
End Class
Public Class Schema_Fleisch_2017AttributesAttribut_Teilstück
    <XmlElement("Value")> Public Property Value As stringType()
End Class

''' <summary>
''' The places of rearing and pre-processing allow several &lt;Value&gt; address elements. Each one
''' uses Country, State, Zip and City.
''' </summary>
Public Class Schema_Fleisch_2017AttributesAttribut_OrtederAufzucht
    <XmlElement("Value")> Public Property Value As addressElementType_Schema_Fleisch_2017_OrtederAufzucht()
End Class
Public Class Schema_Fleisch_2017AttributesAttribut_OrtederVorverarbeitung
    <XmlElement("Value")> Public Property Value As addressElementType_Schema_Fleisch_2017_OrtederVorverarbeitung()
End Class
''' <summary>
''' Slaughter, processing and cutting use the Required address type, so their child elements are
''' named CountryRequired and CityRequired rather than Country and City. Code that fills them must
''' set those properties, or the elements are missing.
''' </summary>
Public Class Schema_Fleisch_2017AttributesAttribut_OrtederSchlachtung
    <XmlElement("Value")> Public Property Value As addressElementTypeRequired_Schema_Fleisch_2017_OrtederSchlachtung()
End Class
Public Class Schema_Fleisch_2017AttributesAttribut_OrtederVerarbeitung
    <XmlElement("Value")> Public Property Value As addressElementTypeRequired_Schema_Fleisch_2017_OrtederVerarbeitung()
End Class
Public Class Schema_Fleisch_2017AttributesAttribut_OrtederZerlegung
    <XmlElement("Value")> Public Property Value As addressElementTypeRequired_Schema_Fleisch_2017_OrtederZerlegung()
End Class

''' <summary>
''' Country is typed by its own enum for each place, so a value of one place's type cannot be
''' assigned to another's.
''' </summary>
Public Class addressElementType_Schema_Fleisch_2017_OrtederAufzucht
    Public Property Country As addressElementType_Schema_Fleisch_2017_OrtederAufzuchtCountry
    Public Property State As String
    Public Property Zip As String
    Public Property City As String
End Class
Public Class addressElementType_Schema_Fleisch_2017_OrtederVorverarbeitung
    Public Property Country As addressElementType_Schema_Fleisch_2017_OrtederVorverarbeitungCountry
    Public Property State As String
    Public Property Zip As String
    Public Property City As String
End Class
''' <summary>
''' Zip and State are plain strings here as well. Only the country and city elements carry the
''' Required name.
''' </summary>
Public Class addressElementTypeRequired_Schema_Fleisch_2017_OrtederSchlachtung
    Public Property CountryRequired As addressElementTypeRequired_Schema_Fleisch_2017_OrtederSchlachtungCountryRequired
    Public Property State As String
    Public Property Zip As String
    Public Property CityRequired As String
End Class
Public Class addressElementTypeRequired_Schema_Fleisch_2017_OrtederVerarbeitung
    Public Property CountryRequired As addressElementTypeRequired_Schema_Fleisch_2017_OrtederVerarbeitungCountryRequired
    Public Property State As String
    Public Property Zip As String
    Public Property CityRequired As String
End Class
Public Class addressElementTypeRequired_Schema_Fleisch_2017_OrtederZerlegung
    Public Property CountryRequired As addressElementTypeRequired_Schema_Fleisch_2017_OrtederZerlegungCountryRequired
    Public Property State As String
    Public Property Zip As String
    Public Property CityRequired As String
End Class

''' <summary>A text of the schema in one language (StringTypeTag); Lot keeps the first as tag and value.</summary>
Public Class stringType
    ''' <summary>
    ''' Written as the lang attribute of the &lt;Value&gt; element, while the text itself becomes
    ''' the element's content.
    ''' </summary>
    <XmlAttribute("lang")> Public Property Tag As StringTypeTag
    <XmlText> Public Property Value As String

    ''' <summary>
    ''' Wraps one tag and text into a one-entry array, ready for a Value property of the
    ''' stringType() wrappers.
    ''' </summary>
    Public Shared Function FromTagValue(tag As StringTypeTag, value As String) As stringType()
        Return {New stringType With {.Tag = tag, .Value = value}}
    End Function

    ''' <summary>
    ''' Reads only the first entry; any further languages are ignored. A Nothing or empty array
    ''' returns before assigning, so the caller's tag and value keep what they held before the call.
    ''' </summary>
    Public Shared Sub SetTagValueProperties(values As stringType(), ByRef tag As StringTypeTag, ByRef value As String)
        If values Is Nothing OrElse values.Length = 0 Then Return
        tag = values(0).Tag
        value = values(0).Value
    End Sub
End Class
