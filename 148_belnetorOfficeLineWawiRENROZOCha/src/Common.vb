' Exposes schema records, addresses and their lists to COM callers as thin wrappers, each holding
' one model object in _realobject and forwarding reads and writes to it. Enum-valued fields cross
' the COM boundary as member-name strings: getters call ToString and setters turn the string back
' with Enum.Parse, building a new attribute object where the model wraps the enum. List properties
' return new list wrappers that share the record's own collection, so Add and Remove through them
' change that record. Setters and Add unwrap incoming interface references by casting to the
' concrete wrapper classes here and reading GetRealObject, so only objects created by these
' classes can be passed in.
Imports System.Runtime.InteropServices
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Interop90
Imports belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML
Imports abaIChargenXML90

''' <summary>
''' ProgId and Guid form the COM registration identity of the class, so changing either breaks
''' clients that create or bind to it by them; ClassInterfaceType.None exposes only the implemented
''' interfaces, with _ISchema as the default.
''' </summary>
<ProgId("abaIChargenXML90.ISchema"), ComDefaultInterface(GetType(abaIChargenXML90._ISchema)), Guid("a3d3ae84-d92f-4a7c-ace8-12157ea63bf4"), ClassInterface(ClassInterfaceType.None)>
Public Class ISchema
    Implements abaIChargenXML90.ISchema 'root

    ''' <summary>
    ''' The record behind every member; only the constructors assign it, so wrappers built around
    ''' the same record see each other's changes.
    ''' </summary>
    Private _realobject As belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.FleischAtr

    Public Sub New()
        Me._realobject = New belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.FleischAtr()
    End Sub

    ''' <summary>
    ''' Wraps an existing record without copying it; Cloone uses this to wrap the record's clone.
    ''' </summary>
    Public Sub New(ByVal realObject As belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.FleischAtr)
        Me._realobject = realObject
    End Sub

    ''' <summary>
    ''' Used to unwrap an ISchema received over COM, as ISchemaInstances.Add does after casting the
    ''' interface back to this class.
    ''' </summary>
    Public ReadOnly Property GetRealObject() As belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.FleischAtr
        Get
            Return Me._realobject
        End Get
    End Property

    Public Property PosType() As Integer Implements abaIChargenXML90.ISchema.PosType
        Get 'int
            Return Me._realobject.PosType
        End Get
        Set(ByVal value As Integer) 'int
            Me._realobject.PosType = value
        End Set
    End Property

    ''' <summary>
    ''' Dates pass through unchanged in both directions, and each Von and Bis pair is stored as two
    ''' independent fields with no ordering check between them.
    ''' </summary>
    Public Property DatumDerFertigstellung() As System.DateTime Implements abaIChargenXML90.ISchema.DatumDerFertigstellung
        Get 'nativeType
            Return Me._realobject.DatumDerFertigstellung
        End Get
        Set(ByVal value As System.DateTime) 'nativeType
            Me._realobject.DatumDerFertigstellung = value
        End Set
    End Property

    Public Property DatumDerSchlachtungBis() As System.DateTime Implements abaIChargenXML90.ISchema.DatumDerSchlachtungBis
        Get 'nativeType
            Return Me._realobject.DatumDerSchlachtungBis
        End Get
        Set(ByVal value As System.DateTime) 'nativeType
            Me._realobject.DatumDerSchlachtungBis = value
        End Set
    End Property

    Public Property DatumDerSchlachtungVon() As System.DateTime Implements abaIChargenXML90.ISchema.DatumDerSchlachtungVon
        Get 'nativeType
            Return Me._realobject.DatumDerSchlachtungVon
        End Get
        Set(ByVal value As System.DateTime) 'nativeType
            Me._realobject.DatumDerSchlachtungVon = value
        End Set
    End Property

    Public Property DatumDerVerarbeitungBis() As System.DateTime Implements abaIChargenXML90.ISchema.DatumDerVerarbeitungBis
        Get 'nativeType
            Return Me._realobject.DatumDerVerarbeitungBis
        End Get
        Set(ByVal value As System.DateTime) 'nativeType
            Me._realobject.DatumDerVerarbeitungBis = value
        End Set
    End Property

    Public Property DatumDerVerarbeitungVon() As System.DateTime Implements abaIChargenXML90.ISchema.DatumDerVerarbeitungVon
        Get 'nativeType
            Return Me._realobject.DatumDerVerarbeitungVon
        End Get
        Set(ByVal value As System.DateTime) 'nativeType
            Me._realobject.DatumDerVerarbeitungVon = value
        End Set
    End Property

    Public Property DatumDerVorVerarbeitungBis() As System.DateTime Implements abaIChargenXML90.ISchema.DatumDerVorVerarbeitungBis
        Get 'nativeType
            Return Me._realobject.DatumDerVorVerarbeitungBis
        End Get
        Set(ByVal value As System.DateTime) 'nativeType
            Me._realobject.DatumDerVorVerarbeitungBis = value
        End Set
    End Property

    Public Property DatumDerVorVerarbeitungVon() As System.DateTime Implements abaIChargenXML90.ISchema.DatumDerVorVerarbeitungVon
        Get 'nativeType
            Return Me._realobject.DatumDerVorVerarbeitungVon
        End Get
        Set(ByVal value As System.DateTime) 'nativeType
            Me._realobject.DatumDerVorVerarbeitungVon = value
        End Set
    End Property

    Public Property DatumDerZerlegungBis() As System.DateTime Implements abaIChargenXML90.ISchema.DatumDerZerlegungBis
        Get 'nativeType
            Return Me._realobject.DatumDerZerlegungBis
        End Get
        Set(ByVal value As System.DateTime) 'nativeType
            Me._realobject.DatumDerZerlegungBis = value
        End Set
    End Property

    Public Property DatumDerZerlegungVon() As System.DateTime Implements abaIChargenXML90.ISchema.DatumDerZerlegungVon
        Get 'nativeType
            Return Me._realobject.DatumDerZerlegungVon
        End Get
        Set(ByVal value As System.DateTime) 'nativeType
            Me._realobject.DatumDerZerlegungVon = value
        End Set
    End Property

    Public Property LandDerAufzucht() As String Implements abaIChargenXML90.ISchema.LandDerAufzucht
        Get 'NativeEnum to Enum
            ' Returns the member name of the enum held inside the stored attribute object; that
            ' object must already be set, because a Nothing attribute makes the .Value read throw
            ' NullReferenceException.
            Return Me._realobject.LandDerAufzucht.Value.ToString()
        End Get
        Set(ByVal value As String) 'Enum to NativeEnum
            COMInteropHelper.HandleString(value)
            ' Each set builds a new attribute object and swaps it in rather than changing Value on
            ' the existing one, so a reference to the previous attribute held elsewhere keeps its
            ' old value.
            Dim NIATten As New belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Schema_Fleisch_2017AttributesAttribut_LandderAufzucht()
            ' Enum.Parse takes a member name, matched case-sensitively, or a numeric string; any
            ' other text throws ArgumentException before the assignment below, leaving the stored
            ' attribute unchanged. A string returned by the getter always parses back to the same
            ' value.
            NIATten.Value = CType([Enum].Parse(GetType(belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Schema_Fleisch_2017AttributesAttribut_LandderAufzuchtValue), value), belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Schema_Fleisch_2017AttributesAttribut_LandderAufzuchtValue)
            Me._realobject.LandDerAufzucht = NIATten
        End Set
    End Property

    ''' <summary>
    ''' Each read builds a new IAdressen over the record's own collection, so items added through
    ''' the returned list land in the record even though two reads give two different wrapper
    ''' objects.
    ''' </summary>
    Public Property OrteDerAufzucht() As abaIChargenXML90.IAdressen Implements abaIChargenXML90.ISchema.OrteDerAufzucht
        Get 'LoadType: collectionLoadType with violated Collectionfilling
            Return New belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Interop.IAdressen(Me._realobject.OrteDerAufzucht)
        End Get
        Set(ByVal value As abaIChargenXML90.IAdressen) 'LoadType: collectionLoadType with violated Collectionfilling
            ' The value must be an IAdressen created by this component: another implementation of
            ' the interface fails the cast with InvalidCastException, and Nothing passes the cast
            ' but throws on GetRealObject. The record then holds the same collection as the passed
            ' wrapper, not a copy.
            Me._realobject.OrteDerAufzucht = CType(value, belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Interop.IAdressen).GetRealObject
        End Set
    End Property

    ''' <summary>
    ''' OrteDerSchlachtung, OrteDerVerarbeitung and OrteDerZerlegung use IAdressenRequired lists,
    ''' while OrteDerAufzucht and OrteDerVorverarbeitung use IAdressen, so a list of one kind cannot
    ''' be assigned to a property of the other.
    ''' </summary>
    Public Property OrteDerSchlachtung() As abaIChargenXML90.IAdressenRequired Implements abaIChargenXML90.ISchema.OrteDerSchlachtung
        Get 'LoadType: collectionLoadType with violated Collectionfilling
            Return New belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Interop.IAdressenRequired(Me._realobject.OrteDerSchlachtung)
        End Get
        Set(ByVal value As abaIChargenXML90.IAdressenRequired) 'LoadType: collectionLoadType with violated Collectionfilling
            ' Same unwrapping rule as OrteDerAufzucht, but the value must be an IAdressenRequired
            ' from this component.
            Me._realobject.OrteDerSchlachtung = CType(value, belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Interop.IAdressenRequired).GetRealObject
        End Set
    End Property

    Public Property OrteDerVerarbeitung() As abaIChargenXML90.IAdressenRequired Implements abaIChargenXML90.ISchema.OrteDerVerarbeitung
        Get 'LoadType: collectionLoadType with violated Collectionfilling
            Return New belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Interop.IAdressenRequired(Me._realobject.OrteDerVerarbeitung)
        End Get
        Set(ByVal value As abaIChargenXML90.IAdressenRequired) 'LoadType: collectionLoadType with violated Collectionfilling
            ' Assigning shares the passed list's collection with the record, so later edits
            ' through that wrapper still change OrteDerVerarbeitung.
            Me._realobject.OrteDerVerarbeitung = CType(value, belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Interop.IAdressenRequired).GetRealObject
        End Set
    End Property

    Public Property OrteDerVorverarbeitung() As abaIChargenXML90.IAdressen Implements abaIChargenXML90.ISchema.OrteDerVorverarbeitung
        Get 'LoadType: collectionLoadType with violated Collectionfilling
            Return New belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Interop.IAdressen(Me._realobject.OrteDerVorverarbeitung)
        End Get
        Set(ByVal value As abaIChargenXML90.IAdressen) 'LoadType: collectionLoadType with violated Collectionfilling
            ' Follows the IAdressen cast rule; a required-address list is rejected at the cast.
            Me._realobject.OrteDerVorverarbeitung = CType(value, belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Interop.IAdressen).GetRealObject
        End Set
    End Property

    Public Property OrteDerZerlegung() As abaIChargenXML90.IAdressenRequired Implements abaIChargenXML90.ISchema.OrteDerZerlegung
        Get 'LoadType: collectionLoadType with violated Collectionfilling
            Return New belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Interop.IAdressenRequired(Me._realobject.OrteDerZerlegung)
        End Get
        Set(ByVal value As abaIChargenXML90.IAdressenRequired) 'LoadType: collectionLoadType with violated Collectionfilling
            ' Like the other location setters, the record ends up sharing the passed wrapper's
            ' collection.
            Me._realobject.OrteDerZerlegung = CType(value, belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Interop.IAdressenRequired).GetRealObject
        End Set
    End Property

    Public Property RegionDerAufzuchtTag() As String Implements abaIChargenXML90.ISchema.RegionDerAufzuchtTag
        Get 'NativeEnum to Enum
            ' The tag is stored as a bare StringTypeTag enum, so ToString is called on it directly
            ' with no .Value step; a stored number that matches no member comes back as digits,
            ' e.g. 7 gives "7", which the setter parses back to 7.
            Return Me._realobject.RegionDerAufzuchtTag.ToString()
        End Get
        Set(ByVal value As String) 'Enum to NativeEnum
            COMInteropHelper.HandleString(value)
            ' A parse failure throws before the assignment, so the previous tag stays in place.
            Me._realobject.RegionDerAufzuchtTag = CType([Enum].Parse(GetType(belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.StringTypeTag), value), belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.StringTypeTag)
        End Set
    End Property

    Public Property RegionDerAufzuchtValue() As String Implements abaIChargenXML90.ISchema.RegionDerAufzuchtValue
        Get
            ' Plain text kept as its own field beside RegionDerAufzuchtTag; this wrapper sets the
            ' two separately.
            Return Me._realobject.RegionDerAufzuchtValue
        End Get
        Set(ByVal value As String)
            COMInteropHelper.HandleString(value)
            Me._realobject.RegionDerAufzuchtValue = value
        End Set
    End Property

    ''' <summary>
    ''' The five description properties have getters only, so COM callers can read the text the
    ''' record produces for each location list but cannot set it.
    ''' </summary>
    Public ReadOnly Property sOrteDerAufzuchtDescription() As String Implements abaIChargenXML90.ISchema.sOrteDerAufzuchtDescription
        Get
            Return Me._realobject.OrteDerAufzuchtDescription
        End Get
    End Property

    Public ReadOnly Property sOrteDerSchlachtungDescription() As String Implements abaIChargenXML90.ISchema.sOrteDerSchlachtungDescription
        Get
            Return Me._realobject.OrteDerSchlachtungDescription
        End Get
    End Property

    Public ReadOnly Property sOrteDerVerarbeitungDescription() As String Implements abaIChargenXML90.ISchema.sOrteDerVerarbeitungDescription
        Get
            Return Me._realobject.OrteDerVerarbeitungDescription
        End Get
    End Property

    Public ReadOnly Property sOrteDerVorverarbeitungDescription() As String Implements abaIChargenXML90.ISchema.sOrteDerVorverarbeitungDescription
        Get
            Return Me._realobject.OrteDerVorVerarbeitungDescription
        End Get
    End Property

    Public ReadOnly Property sOrteDerZerlegungDescription() As String Implements abaIChargenXML90.ISchema.sOrteDerZerlegungDescription
        Get
            ' Backed by the record's OrteDerZerliegungDescription member.
            Return Me._realobject.OrteDerZerliegungDescription
        End Get
    End Property

    Public Property Status() As String Implements abaIChargenXML90.ISchema.Status
        Get 'string
            Return Me._realobject.Status
        End Get
        Set(ByVal value As String) 'string
            COMInteropHelper.HandleString(value)
            Me._realobject.Status = value
        End Set
    End Property

    Public Property TeilstueckTag() As String Implements abaIChargenXML90.ISchema.TeilstueckTag
        Get 'NativeEnum to Enum
            ' Same handling as RegionDerAufzuchtTag: a bare StringTypeTag read with ToString and
            ' written with Enum.Parse.
            Return Me._realobject.TeilstueckTag.ToString()
        End Get
        Set(ByVal value As String) 'Enum to NativeEnum
            COMInteropHelper.HandleString(value)
            Me._realobject.TeilstueckTag = CType([Enum].Parse(GetType(belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.StringTypeTag), value), belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.StringTypeTag)
        End Set
    End Property

    Public Property TeilstueckTierart() As String Implements abaIChargenXML90.ISchema.TeilstueckTierart
        Get 'NativeEnum to Enum
            ' Like LandDerAufzucht, this reads .Value of an attribute object and needs that object
            ' to be set.
            Return Me._realobject.TeilstueckTierart.Value.ToString()
        End Get
        Set(ByVal value As String) 'Enum to NativeEnum
            COMInteropHelper.HandleString(value)
            ' Builds a fresh Teilstück attribute object on each set instead of changing the
            ' current one; a name that is not a member throws ArgumentException before the record
            ' is touched.
            Dim NIATten As New belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Schema_Fleisch_2017AttributesAttribut_Teilstück_2016()
            NIATten.Value = CType([Enum].Parse(GetType(belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Schema_Fleisch_2017AttributesAttribut_Teilstück_2016Value), value), belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Schema_Fleisch_2017AttributesAttribut_Teilstück_2016Value)
            Me._realobject.TeilstueckTierart = NIATten
        End Set
    End Property

    Public ReadOnly Property TeilstueckTierartBezeichnung() As String Implements abaIChargenXML90.ISchema.TeilstueckTierartBezeichnung
        Get
            ' Getter only; the text comes from the record and has no setter here.
            Return Me._realobject.TeilstueckTierartBezeichnung
        End Get
    End Property

    Public Property TeilstueckValue() As String Implements abaIChargenXML90.ISchema.TeilstueckValue
        Get
            Return Me._realobject.TeilstueckValue
        End Get
        Set(ByVal value As String)
            COMInteropHelper.HandleString(value)
            Me._realobject.TeilstueckValue = value
        End Set
    End Property

    Public Property Tierart() As String Implements abaIChargenXML90.ISchema.Tierart
        Get 'NativeEnum to Enum
            Return Me._realobject.Tierart.Value.ToString()
        End Get
        Set(ByVal value As String) 'Enum to NativeEnum
            COMInteropHelper.HandleString(value)
            ' Declared and then created on the next line, the same pattern as the other enum
            ' setters: a new attribute object per assignment.
            Dim NIATten As belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Schema_Fleisch_2017AttributesAttribut_Tierart
            NIATten = New belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Schema_Fleisch_2017AttributesAttribut_Tierart()
            ' Member names are case-sensitive here; a name in the wrong case is rejected with
            ' ArgumentException.
            NIATten.Value = CType([Enum].Parse(GetType(belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Schema_Fleisch_2017AttributesAttribut_TierartValue), value), belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Schema_Fleisch_2017AttributesAttribut_TierartValue)
            Me._realobject.Tierart = NIATten
        End Set
    End Property

    Public Property Tierbild() As String Implements abaIChargenXML90.ISchema.Tierbild
        Get 'NativeEnum to Enum
            ' Exposed as Tierbild but backed by the record's TierBuild member, which both getter
            ' and setter use; the attribute object must be set before reading.
            Return Me._realobject.TierBuild.Value.ToString()
        End Get
        Set(ByVal value As String) 'Enum to NativeEnum
            COMInteropHelper.HandleString(value)
            Dim NIATten As belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Schema_Fleisch_2017AttributesAttribut_Tierbild_2016
            NIATten = New belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Schema_Fleisch_2017AttributesAttribut_Tierbild_2016()
            NIATten.Value = CType([Enum].Parse(GetType(belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Schema_Fleisch_2017AttributesAttribut_Tierbild_2016Value), value), belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Schema_Fleisch_2017AttributesAttribut_Tierbild_2016Value)
            Me._realobject.TierBuild = NIATten
        End Set
    End Property

    ''' <summary>
    ''' Returns a new ISchema over whatever FleischAtr.Clone returns; how much that copy shares with
    ''' the original is decided by Clone, not here.
    ''' </summary>
    Public Function Cloone() As abaIChargenXML90.ISchema Implements abaIChargenXML90.ISchema.Cloone
        Return New belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Interop.ISchema(Me._realobject.Clone())
    End Function

End Class

''' <summary>
''' List wrapper for schema records; the generic base class gets the model collection through the
''' GetReal overrides, while Add and Count use that collection directly.
''' </summary>
<ProgId("abaIChargenXML90.ISchemaInstances"), ComDefaultInterface(GetType(abaIChargenXML90._ISchemaInstances)), Guid("3ec74ce0-bef8-4f4d-af38-9a81d63a4f07"), ClassInterface(ClassInterfaceType.None)>
Public Class ISchemaInstances
    Inherits Renlarex.OfficeLine.Interop90.VBCollectionBase(Of ISchema, belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.FleischAtr)
    Implements abaIChargenXML90.ISchemaInstances 'rootList

    ''' <summary>
    ''' Nothing only when the second constructor receives Nothing; the public GetEnumerator replaces
    ''' it with an empty collection in that case, while Add and Count would throw
    ''' NullReferenceException first.
    ''' </summary>
    Private _realobject As belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.FleischAtrCollection

    Public Sub New()
        MyBase.New()
        Me._realobject = New belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.FleischAtrCollection()
    End Sub

    Public Sub New(ByVal realObject As belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.FleischAtrCollection)
        MyBase.New()
        Me._realobject = realObject
    End Sub

    Public ReadOnly Property GetRealObject() As belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.FleischAtrCollection
        Get
            Return Me._realobject
        End Get
    End Property

    ''' <summary>
    ''' Supplies the base class with the model collection's own enumerator.
    ''' </summary>
    Protected Overrides ReadOnly Property GetRealEnumerator() As System.Collections.IEnumerator
        Get
            Return Me._realobject.GetEnumerator()
        End Get
    End Property

    ''' <summary>
    ''' The model collection itself is handed over as the base class's list, so base operations act
    ''' on the record's data, not on a copy.
    ''' </summary>
    Protected Overrides ReadOnly Property GetRealList() As IList(Of belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.FleischAtr)
        Get
            Return Me._realobject
        End Get
    End Property


    ''' <summary>
    ''' Keyed lookup resolves to no item: the key goes through HandleString and then Nothing is
    ''' returned for every key.
    ''' </summary>
    Protected Overrides ReadOnly Property GetRealItem(ByVal key As String) As belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.FleischAtr
        Get
            COMInteropHelper.HandleString(key)
            Return Nothing
        End Get
    End Property


    Public Sub Add(ByVal oItem As abaIChargenXML90.ISchema) Implements abaIChargenXML90.ISchemaInstances.Add
        ' Stores the unwrapped FleischAtr, not the wrapper; the item must be an ISchema from this
        ' component, since another implementation throws InvalidCastException at the cast and
        ' Nothing throws at GetRealObject.
        Me._realobject.Add(CType(oItem, belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Interop.ISchema).GetRealObject)
    End Sub

    Public ReadOnly Property Count() As Integer Implements abaIChargenXML90.ISchemaInstances.Count
        Get
            ' Read straight from the model collection, so items added elsewhere to the same
            ' collection are counted too.
            Return Me._realobject.Count
        End Get
    End Property

    ''' <summary>
    ''' Bound to COM's GetEnumerator and served by the base class; unlike the public GetEnumerator
    ''' below, it does not create a missing collection first.
    ''' </summary>
    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements abaIChargenXML90._ISchemaInstances.GetEnumerator
        Return MyBase.GetEnumerator()
    End Function

    ''' <summary>
    ''' Although Private, it stays reachable by COM clients through the interface member it
    ''' implements; the index is handed to the base Item unchanged.
    ''' </summary>
    Private ReadOnly Property Item1(ByVal Index As Integer) As abaIChargenXML90.ISchema Implements abaIChargenXML90._ISchemaInstances.Item
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    Public Sub Remove(ByVal lIndex As Integer) Implements abaIChargenXML90.ISchemaInstances.Remove
        ' Passes lIndex to the base RemoveAt unchanged, whereas Add writes to the model collection
        ' directly.
        MyBase.RemoveAt(lIndex)
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator
        ' A wrapper built around Nothing gets a fresh empty collection here and so enumerates as
        ' empty; that collection belongs to this wrapper alone, so items added afterwards reach no
        ' owning record.
        If Me._realobject Is Nothing Then
            Me._realobject = New belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.FleischAtrCollection()
        End If
        Return Me.GetEnumerator1()
    End Function

    ''' <summary>
    ''' Wraps the result of FleischAtrCollection.Clone in a new list wrapper; the two wrappers do
    ''' not share a collection object unless Clone returns the same one.
    ''' </summary>
    Public Function Clone() As abaIChargenXML90.ISchemaInstances Implements abaIChargenXML90.ISchemaInstances.Clone
        Return New belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Interop.ISchemaInstances(Me._realobject.Clone())
    End Function

End Class

''' <summary>
''' Wrapper for one address in an IAdressen list: the four string setters pass their value through
''' HandleString before storing it, and PosType is passed through as is.
''' </summary>
<ProgId("abaIChargenXML90.IAdresse"), ComDefaultInterface(GetType(abaIChargenXML90._IAdresse)), Guid("705971f9-40b6-4780-a0e6-b87010fc4293"), ClassInterface(ClassInterfaceType.None)>
Public Class IAdresse
    Implements abaIChargenXML90.IAdresse

    Private _realobject As belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.addressElementType

    Public Sub New()
        Me._realobject = New belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.addressElementType()
    End Sub

    ''' <summary>
    ''' Wraps an existing address without copying, so edits through this wrapper change the address
    ''' held in its list.
    ''' </summary>
    Public Sub New(ByVal realObject As belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.addressElementType)
        Me._realobject = realObject
    End Sub

    ''' <summary>
    ''' Read by IAdressen.Add after the cast, so the list stores the address model rather than this
    ''' wrapper.
    ''' </summary>
    Public ReadOnly Property GetRealObject() As belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.addressElementType
        Get
            Return Me._realobject
        End Get
    End Property

    Public Property City() As String Implements abaIChargenXML90.IAdresse.City
        Get
            Return Me._realobject.City
        End Get
        Set(ByVal value As String)
            COMInteropHelper.HandleString(value)
            Me._realobject.City = value
        End Set
    End Property

    Public Property Country() As String Implements abaIChargenXML90.IAdresse.Country
        Get
            Return Me._realobject.Country
        End Get
        Set(ByVal value As String)
            COMInteropHelper.HandleString(value)
            Me._realobject.Country = value
        End Set
    End Property

    Public Property State() As String Implements abaIChargenXML90.IAdresse.State
        Get
            Return Me._realobject.State
        End Get
        Set(ByVal value As String)
            COMInteropHelper.HandleString(value)
            Me._realobject.State = value
        End Set
    End Property

    ''' <summary>
    ''' Zip is stored as text, so leading zeros and letters are kept as given.
    ''' </summary>
    Public Property Zip() As String Implements abaIChargenXML90.IAdresse.Zip
        Get
            Return Me._realobject.Zip
        End Get
        Set(ByVal value As String)
            COMInteropHelper.HandleString(value)
            Me._realobject.Zip = value
        End Set
    End Property

    Public Property PosType() As Integer Implements abaIChargenXML90.IAdresse.PosType
        Get 'int
            Return Me._realobject.PosType
        End Get
        Set(ByVal value As Integer) 'int
            Me._realobject.PosType = value
        End Set
    End Property

End Class

''' <summary>
''' List wrapper over addressElementType items, used by OrteDerAufzucht and OrteDerVorverarbeitung;
''' it follows the same pattern as ISchemaInstances, with the collection shared with the record that
''' owns it.
''' </summary>
<ProgId("abaIChargenXML90.IAdressen"), ComDefaultInterface(GetType(abaIChargenXML90._IAdressen)), Guid("cc75811b-8a3f-4278-a18a-6c1528f9fe50"), ClassInterface(ClassInterfaceType.None)>
Public Class IAdressen
    Inherits Renlarex.OfficeLine.Interop90.VBCollectionBase(Of IAdresse, belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.addressElementType)
    Implements abaIChargenXML90.IAdressen 'rootList

    ''' <summary>
    ''' Shared with the owning ISchema record whenever this wrapper came from one of its location
    ''' getters.
    ''' </summary>
    Private _realobject As belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.addressElementTypeCollection

    Public Sub New()
        MyBase.New()
        Me._realobject = New belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.addressElementTypeCollection()
    End Sub

    Public Sub New(ByVal realObject As belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.addressElementTypeCollection)
        MyBase.New()
        Me._realobject = realObject
    End Sub

    Public ReadOnly Property GetRealObject() As belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.addressElementTypeCollection
        Get
            Return Me._realobject
        End Get
    End Property

    Protected Overrides ReadOnly Property GetRealEnumerator() As System.Collections.IEnumerator
        Get
            Return Me._realobject.GetEnumerator()
        End Get
    End Property


    ''' <summary>
    ''' Returns Nothing for every key after passing the key through HandleString.
    ''' </summary>
    Protected Overrides ReadOnly Property GetRealItem(ByVal key As String) As belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.addressElementType
        Get
            COMInteropHelper.HandleString(key)
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' The shared collection itself serves as the base class's list, so removals through the base
    ''' edit the record's addresses.
    ''' </summary>
    Protected Overrides ReadOnly Property GetRealList() As IList(Of belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.addressElementType)
        Get
            Return Me._realobject
        End Get
    End Property

    Public Sub Add(ByVal oItem As abaIChargenXML90.IAdresse) Implements abaIChargenXML90.IAdressen.Add
        ' Accepts only an IAdresse created by this component; the underlying address model is
        ' stored, so later edits through the same IAdresse wrapper remain visible in the list.
        Me._realobject.Add(CType(oItem, belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Interop.IAdresse).GetRealObject)
    End Sub

    Public ReadOnly Property Count() As Integer Implements abaIChargenXML90.IAdressen.Count
        Get
            Return Me._realobject.Count
        End Get
    End Property

    ''' <summary>
    ''' COM enumeration path; it relies on _realobject being set and does not create it.
    ''' </summary>
    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements abaIChargenXML90._IAdressen.GetEnumerator
        Return MyBase.GetEnumerator()
    End Function

    Private ReadOnly Property Item1(ByVal Index As Integer) As abaIChargenXML90.IAdresse Implements abaIChargenXML90._IAdressen.Item
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    Public Sub Remove(ByVal lIndex As Integer) Implements abaIChargenXML90.IAdressen.Remove
        ' The index is passed to the base RemoveAt unchanged.
        MyBase.RemoveAt(lIndex)
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator
        ' Creates an empty collection when none is held, so enumeration then yields no items; that
        ' collection is not attached to any ISchema.
        If Me._realobject Is Nothing Then
            Me._realobject = New belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.addressElementTypeCollection()
        End If
        Return Me.GetEnumerator1()
    End Function

    Public Function Clone() As abaIChargenXML90.IAdressen Implements abaIChargenXML90.IAdressen.Clone
        ' The clone gets its own wrapper; assigning it to an ISchema location property makes that
        ' record share the cloned collection.
        Return New belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Interop.IAdressen(Me._realobject.Clone())
    End Function

End Class

''' <summary>
''' List wrapper over addressElementTypeRequired items, used by OrteDerSchlachtung,
''' OrteDerVerarbeitung and OrteDerZerlegung; items must be IAdresseRequired objects from this
''' component.
''' </summary>
<ProgId("abaIChargenXML90.IAdressenRequired"), ComDefaultInterface(GetType(abaIChargenXML90._IAdressenRequired)), Guid("53edcd7d-835f-4d1c-9c89-f7df42c2adea"), ClassInterface(ClassInterfaceType.None)>
Public Class IAdressenRequired
    Inherits Renlarex.OfficeLine.Interop90.VBCollectionBase(Of IAdresseRequired, belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.addressElementTypeRequired)
    Implements abaIChargenXML90.IAdressenRequired 'rootList

    ''' <summary>
    ''' Shared with the owning record when obtained through one of its location getters; Nothing
    ''' only if the second constructor received Nothing.
    ''' </summary>
    Private _realobject As belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.addressElementTypeRequiredCollection

    Public Sub New()
        MyBase.New()
        Me._realobject = New belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.addressElementTypeRequiredCollection()
    End Sub

    Public Sub New(ByVal realObject As belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.addressElementTypeRequiredCollection)
        MyBase.New()
        Me._realobject = realObject
    End Sub

    Public ReadOnly Property GetRealObject() As belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.addressElementTypeRequiredCollection
        Get
            Return Me._realobject
        End Get
    End Property

    Protected Overrides ReadOnly Property GetRealEnumerator() As System.Collections.IEnumerator
        Get
            Return Me._realobject.GetEnumerator()
        End Get
    End Property

    ''' <summary>
    ''' No item is found by key; Nothing comes back for any key.
    ''' </summary>
    Protected Overrides ReadOnly Property GetRealItem(ByVal key As String) As belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.addressElementTypeRequired
        Get
            COMInteropHelper.HandleString(key)
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Returns the model collection itself, so the base class edits it in place.
    ''' </summary>
    Protected Overrides ReadOnly Property GetRealList() As IList(Of belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.addressElementTypeRequired)
        Get
            Return Me._realobject
        End Get
    End Property

    Public Sub Add(ByVal oItem As abaIChargenXML90.IAdresseRequired) Implements abaIChargenXML90.IAdressenRequired.Add
        ' Unwraps to addressElementTypeRequired; a plain IAdresse or any other implementation
        ' fails the cast with InvalidCastException.
        Me._realobject.Add(CType(oItem, belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Interop.IAdresseRequired).GetRealObject)
    End Sub

    Public ReadOnly Property Count() As Integer Implements abaIChargenXML90.IAdressenRequired.Count
        Get
            Return Me._realobject.Count
        End Get
    End Property

    ''' <summary>
    ''' Reached by COM clients; the collection must already exist, since no empty one is created on
    ''' this path.
    ''' </summary>
    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements abaIChargenXML90._IAdressenRequired.GetEnumerator
        Return MyBase.GetEnumerator()
    End Function

    Private ReadOnly Property Item1(ByVal Index As Integer) As abaIChargenXML90.IAdresseRequired Implements abaIChargenXML90._IAdressenRequired.Item
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    Public Sub Remove(ByVal lIndex As Integer) Implements abaIChargenXML90.IAdressenRequired.Remove
        ' Removes through the base RemoveAt with the caller's index as given.
        MyBase.RemoveAt(lIndex)
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator
        ' A wrapper created around Nothing gets a private empty collection here and then
        ' enumerates nothing.
        If Me._realobject Is Nothing Then
            Me._realobject = New belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.addressElementTypeRequiredCollection()
        End If
        Return Me.GetEnumerator1()
    End Function

    Public Function Clone() As abaIChargenXML90.IAdressenRequired Implements abaIChargenXML90.IAdressenRequired.Clone
        ' Wraps whatever addressElementTypeRequiredCollection.Clone returns in a separate list
        ' wrapper.
        Return New belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.Interop.IAdressenRequired(Me._realobject.Clone())
    End Function

End Class

''' <summary>
''' Address wrapper for the required lists: city and country are read and written through
''' CityRequired and CountryRequired, while State, Zip and PosType keep the same names as in
''' IAdresse.
''' </summary>
<ProgId("abaIChargenXML90.IAdresseRequired"), ComDefaultInterface(GetType(abaIChargenXML90._IAdresseRequired)), Guid("8ad484af-42a4-4d03-9adb-78e242b13800"), ClassInterface(ClassInterfaceType.None)>
Public Class IAdresseRequired
    Implements abaIChargenXML90.IAdresseRequired

    Private _realobject As belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.addressElementTypeRequired

    Public Sub New()
        Me._realobject = New belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.addressElementTypeRequired()
    End Sub

    ''' <summary>
    ''' Wraps an existing required address without copying it, so changes go straight into the list
    ''' that holds it.
    ''' </summary>
    Public Sub New(ByVal realObject As belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.addressElementTypeRequired)
        Me._realobject = realObject
    End Sub

    ''' <summary>
    ''' Read by IAdressenRequired.Add after the cast, so the list holds the model object rather than
    ''' this wrapper.
    ''' </summary>
    Public ReadOnly Property GetRealObject() As belnetor.OfficeLine.Wawi.RENROZO.Chargen.XML.addressElementTypeRequired
        Get
            Return Me._realobject
        End Get
    End Property

    Public Property CityRequired() As String Implements abaIChargenXML90.IAdresseRequired.CityRequired
        Get 'string
            Return Me._realobject.CityRequired
        End Get
        Set(ByVal value As String) 'string
            COMInteropHelper.HandleString(value)
            Me._realobject.CityRequired = value
        End Set
    End Property

    Public Property CountryRequired() As String Implements abaIChargenXML90.IAdresseRequired.CountryRequired
        Get 'string
            Return Me._realobject.CountryRequired
        End Get
        Set(ByVal value As String) 'string
            COMInteropHelper.HandleString(value)
            Me._realobject.CountryRequired = value
        End Set
    End Property

    Public Property State() As String Implements abaIChargenXML90.IAdresseRequired.State
        Get
            Return Me._realobject.State
        End Get
        Set(ByVal value As String)
            COMInteropHelper.HandleString(value)
            Me._realobject.State = value
        End Set
    End Property

    Public Property Zip() As String Implements abaIChargenXML90.IAdresseRequired.Zip
        Get
            Return Me._realobject.Zip
        End Get
        Set(ByVal value As String)
            COMInteropHelper.HandleString(value)
            Me._realobject.Zip = value
        End Set
    End Property

    Public Property PosType() As Integer Implements abaIChargenXML90.IAdresseRequired.PosType
        Get 'int
            Return Me._realobject.PosType
        End Get
        Set(ByVal value As Integer) 'int
            Me._realobject.PosType = value
        End Set
    End Property

End Class
