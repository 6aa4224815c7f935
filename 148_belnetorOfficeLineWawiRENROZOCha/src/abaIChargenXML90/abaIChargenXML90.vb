' The interfaces of the COM type library abaIChargenXML90 (batch XML tree, lots and meat-schema attributes; the classes
' name part of it dalveVo, an import alias of this namespace in the .vbproj) that the classes of
' belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Interop implement and that no folder declares: each coclass interface
' (ISchema, ...) inherits its default interface (_ISchema, ...), members as the classes implement them.
Imports System.Collections

Namespace Global.abaIChargenXML90

    ''' <summary>
    ''' A batch node forms a tree: oNestedChargen holds the child nodes and Parent points back up.
    ''' Article, variant, batch and matchcode are settable; the error list and parameter bag are
    ''' read-only.
    ''' </summary>
    Public Interface _IChargeNode
        ReadOnly Property Errors() As OLSysIInterop90.ErrorCollection
        Function High() As Short
        ReadOnly Property oBag() As OLSysIInterop90.ParameterBag
        ReadOnly Property oNestedChargen() As IChargeNodeCollection
        ReadOnly Property Parent() As IChargeNode
        Property sArtikel() As String
        Property sCharge() As String
        ''' <summary>
        ''' Declared on the interface, so a call through an IChargeNode reference goes to the
        ''' implementer's member, not to Object.ToString.
        ''' </summary>
        Function ToString() As String
        ''' <summary>
        ''' Returns Short, so a tree count is limited to 32767 nodes.
        ''' </summary>
        Function TotalNodes() As Short
        Property sMatchcode() As String
        Property lAuspraegungId() As Integer
    End Interface
    Public Interface IChargeNode
        Inherits _IChargeNode
    End Interface

    ''' <summary>
    ''' There is no Add: nodes enter the tree only through the implementing classes, for example via
    ''' GetChargeNode. Items are read by Integer index or by String key, and GetEnumerator lets For
    ''' Each run over the collection.
    ''' </summary>
    Public Interface _IChargeNodeCollection
        ReadOnly Property Count() As Integer
        Function GetEnumerator() As IEnumerator
        ReadOnly Property Item(ByVal Index As Integer) As IChargeNode
        ReadOnly Property ItemByKey(ByVal sKey As String) As IChargeNode
        Sub Remove(ByVal lIndex As Integer)
    End Interface
    Public Interface IChargeNodeCollection
        Inherits _IChargeNodeCollection
    End Interface

    ''' <summary>
    ''' Each processing stage that has a date range has a Von and Bis pair: Schlachtung,
    ''' Verarbeitung, VorVerarbeitung and Zerlegung. Aufzucht has Land and Region fields instead of
    ''' dates. Each stage has a place collection with a read-only description string. Aufzucht and
    ''' Vorverarbeitung places use IAdressen; Schlachtung, Verarbeitung and Zerlegung use
    ''' IAdressenRequired.
    ''' </summary>
    Public Interface _ISchema
        Property PosType() As Integer
        Property DatumDerFertigstellung() As Date
        Property DatumDerSchlachtungBis() As Date
        Property DatumDerSchlachtungVon() As Date
        Property DatumDerVerarbeitungBis() As Date
        Property DatumDerVerarbeitungVon() As Date
        Property DatumDerVorVerarbeitungBis() As Date
        Property DatumDerVorVerarbeitungVon() As Date
        Property DatumDerZerlegungBis() As Date
        Property DatumDerZerlegungVon() As Date
        Property LandDerAufzucht() As String
        Property OrteDerAufzucht() As IAdressen
        Property OrteDerSchlachtung() As IAdressenRequired
        Property OrteDerVerarbeitung() As IAdressenRequired
        Property OrteDerVorverarbeitung() As IAdressen
        Property OrteDerZerlegung() As IAdressenRequired
        Property RegionDerAufzuchtTag() As String
        Property RegionDerAufzuchtValue() As String
        ReadOnly Property sOrteDerAufzuchtDescription() As String
        ReadOnly Property sOrteDerSchlachtungDescription() As String
        ReadOnly Property sOrteDerVerarbeitungDescription() As String
        ReadOnly Property sOrteDerVorverarbeitungDescription() As String
        ReadOnly Property sOrteDerZerlegungDescription() As String
        Property Status() As String
        Property TeilstueckTag() As String
        Property TeilstueckTierart() As String
        ReadOnly Property TeilstueckTierartBezeichnung() As String
        Property TeilstueckValue() As String
        Property Tierart() As String
        Property Tierbild() As String
        ''' <summary>
        ''' The member is named Cloone, unlike the Clone of ILot and the collections; implementers
        ''' and callers must use that exact name.
        ''' </summary>
        Function Cloone() As ISchema
    End Interface
    Public Interface ISchema
        Inherits _ISchema
    End Interface

    ''' <summary>
    ''' Remove takes an index, not an item, and Clone returns a collection of the same interface
    ''' type; the two address collections below follow the same pattern.
    ''' </summary>
    Public Interface _ISchemaInstances
        Sub Add(ByVal oItem As ISchema)
        ReadOnly Property Count() As Integer
        Function GetEnumerator() As IEnumerator
        ReadOnly Property Item(ByVal Index As Integer) As ISchema
        Sub Remove(ByVal lIndex As Integer)
        Function Clone() As ISchemaInstances
    End Interface
    Public Interface ISchemaInstances
        Inherits _ISchemaInstances
    End Interface

    Public Interface _IAdresse
        Property City() As String
        Property Country() As String
        Property State() As String
        Property Zip() As String
        Property PosType() As Integer
    End Interface
    Public Interface IAdresse
        Inherits _IAdresse
    End Interface

    Public Interface _IAdressen
        Sub Add(ByVal oItem As IAdresse)
        ReadOnly Property Count() As Integer
        Function GetEnumerator() As IEnumerator
        ReadOnly Property Item(ByVal Index As Integer) As IAdresse
        Sub Remove(ByVal lIndex As Integer)
        Function Clone() As IAdressen
    End Interface
    Public Interface IAdressen
        Inherits _IAdressen
    End Interface

    ''' <summary>
    ''' The required variant names its city and country CityRequired and CountryRequired, while
    ''' State, Zip and PosType keep their names. The two address types are therefore not
    ''' interchangeable, and code that reads both must switch property names.
    ''' </summary>
    Public Interface _IAdresseRequired
        Property CityRequired() As String
        Property CountryRequired() As String
        Property State() As String
        Property Zip() As String
        Property PosType() As Integer
    End Interface
    Public Interface IAdresseRequired
        Inherits _IAdresseRequired
    End Interface

    Public Interface _IAdressenRequired
        Sub Add(ByVal oItem As IAdresseRequired)
        ReadOnly Property Count() As Integer
        Function GetEnumerator() As IEnumerator
        ReadOnly Property Item(ByVal Index As Integer) As IAdresseRequired
        Sub Remove(ByVal lIndex As Integer)
        Function Clone() As IAdressenRequired
    End Interface
    Public Interface IAdressenRequired
        Inherits _IAdressenRequired
    End Interface

    ''' <summary>
    ''' A lot pairs the finished batch key (Artikelnummer, AuspraegungId, Charge) with the component
    ''' key (WEArtikelnummer, WEAuspraegungId, WECharge). SchemaInstances is read-only: its entries
    ''' change through Add and Remove, but the collection itself cannot be replaced.
    ''' </summary>
    Public Interface _ILot
        Property ArtikelBezeichnung As String
        Property Artikelnummer As String
        Property AuspraegungId As Integer
        Property BestBeforeDate As Date
        Property Charge As String
        Property ContractNumber As String
        Property LotNo As String
        Property PosType As Integer
        Property ProductName As String
        Property ProductNumber As String
        Property Status As String
        Property WEArtikelBezeichnung As String
        Property WEArtikelnummer As String
        Property WEAuspraegungId As Integer
        Property WECharge As String
        Function Clone() As ILot
        ReadOnly Property SchemaInstances As ISchemaInstances
    End Interface
    Public Interface ILot
        Inherits _ILot
    End Interface

    ''' <summary>
    ''' Same shape as the node collection, with Add but no Clone.
    ''' </summary>
    Public Interface _ILotCollection
        Sub Add(ByVal oItem As ILot)
        ReadOnly Property Count() As Integer
        Function GetEnumerator() As IEnumerator
        ReadOnly Property Item(ByVal Index As Integer) As ILot
        ReadOnly Property ItemByKey(ByVal sKey As String) As ILot
        Sub Remove(ByVal lIndex As Integer)
    End Interface
    Public Interface ILotCollection
        Inherits _ILotCollection
    End Interface

    ''' <summary>
    ''' The signatures chain the types. GetChargeNode returns a node for an article, variant and
    ''' batch. GetImportContentsAttributes turns that node into an ILotCollection. ImportLot takes
    ''' one ILot from it. Errors come from oErrors here, not from an Errors property.
    ''' </summary>
    Public Interface _IChargenXMLHelper
        Sub Initialize(ByVal oMan As OLSysIInterop90.Mandant)
        Sub Export(ByVal kto As String, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String, ByVal message As OLAbfIBasic90.AbfMessage)
        ReadOnly Property oErrors() As OLSysIInterop90.ErrorCollection
        Function GetChargeNode(ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String) As IChargeNode
        Function GetImportContentsAttributes(ByVal oNode As IChargeNode, ByVal bLoadFailedStatus As Boolean) As ILotCollection
        Sub Import(ByVal oMessage As OLAbfIBasic90.AbfMessage)
        Sub ImportLot(ByVal oLot As ILot)
        Sub PrepareNodesLotsData(ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String, ByVal message As OLAbfIBasic90.AbfMessage)
        Function EncryptString(ByVal sPassword As String) As String
    End Interface
    Public Interface IChargenXMLHelper
        Inherits _IChargenXMLHelper
    End Interface

End Namespace
