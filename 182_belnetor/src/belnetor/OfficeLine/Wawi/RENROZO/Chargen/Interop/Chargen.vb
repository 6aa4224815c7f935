' Wraps batch-related .NET objects from the Chargen namespace as COM-creatable classes. Each
' wrapper holds a `_realObject`, which it either creates in its parameterless constructor or is
' handed by the caller, and forwards its calls to it. `GetRealObject` returns that inner object,
' so other wrappers can unwrap arguments that COM passes in. The two collection wrappers inherit
' `VBCollectionBase` and give it the inner enumerator, keyed lookup and list through protected
' overrides; index lookup and enumeration then run through the base class. Strings that come from
' COM go through `COMInteropHelper.HandleString` before they reach the inner objects.
Imports System.Runtime.InteropServices

Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Interop90

Namespace belnetor.OfficeLine.Wawi.RENROZO.Chargen.Interop

    ''' <summary>
    ''' With `ClassInterfaceType.None`, COM clients see only the implemented interfaces, and
    ''' `_abaSollChargen` is the default one; the ProgId and Guid identify the class in COM.
    ''' </summary>
    <ProgId("obdeDor.abaSollChargen")> _
    <ComDefaultInterface(GetType(obdeDor._abaSollChargen))> _
    <Guid("9951e6f1-70ad-40b3-8a5c-3eff1ebc5138")> _
    <ClassInterface(ClassInterfaceType.None)> _
    Public Class abaSollChargen
        Inherits VBCollectionBase(Of abaSollCharge, Integration.Chargen.ISollCharge)
        Implements obdeDor.abaSollChargen

        ''' <summary>
        ''' Every member forwards to this inner collection, so its contents are the only state; the
        ''' wrapper keeps no copy of them.
        ''' </summary>
        Private _realObject As belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaSollChargen

        ''' <summary>
        ''' Used when COM creates the object, so the wrapper owns a fresh inner collection.
        ''' </summary>
        Public Sub New()
            _realObject = New belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaSollChargen
        End Sub

        ''' <summary>
        ''' Wraps an existing collection, so changes made through COM are visible to any .NET code
        ''' that holds the same object.
        ''' </summary>
        Public Sub New(ByVal realObject As belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaSollChargen)
            _realObject = realObject
        End Sub
        ''' <summary>
        ''' Both enumerator methods return the one enumerator from `VBCollectionBase`, which reads
        ''' from `GetRealEnumerator` below.
        ''' </summary>
        Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return MyBase.GetEnumerator
        End Function
        Public Function GetEnumerator() As System.Collections.IEnumerator
            Return GetEnumerator1()
        End Function

        ''' <summary>
        ''' Index lookup is resolved by `VBCollectionBase`, which reaches the data through the
        ''' overrides in this class.
        ''' </summary>
        Public Overloads ReadOnly Property Item(ByVal Index As Integer) As obdeDor.abaSollCharge Implements obdeDor.abaSollChargen.Item
            Get
                Return MyBase.Item(Index)
            End Get
        End Property

        Public Overloads Function GetRealObject() As Chargen.abaSollChargen
            Return _realObject
        End Function

        ''' <summary>
        ''' The argument must actually be an `abaSollCharge` wrapper: `CType` throws
        ''' `InvalidCastException` for any other implementation of the COM interface. The unwrapped
        ''' inner object, not the wrapper, is added.
        ''' </summary>
        Public Sub Add(ByVal oItem As obdeDor.abaSollCharge) Implements obdeDor.abaSollChargen.Add
            CType(_realObject, Integration.Chargen.ISollChargenCollectionBase).Add(CType(oItem, abaSollCharge).GetRealObject)
        End Sub

        ''' <summary>
        ''' Read from the inner collection on every call, so it reflects changes made by .NET code.
        ''' </summary>
        Public ReadOnly Property Count() As Integer Implements obdeDor.abaSollChargen.Count
            Get
                Return _realObject.Count
            End Get
        End Property

        ''' <summary>
        ''' The index is passed through unchanged to the inner collection's `RemoveAt`.
        ''' </summary>
        Public Sub Remove(ByVal index As Integer) Implements obdeDor.abaSollChargen.Remove
            CType(_realObject, Integration.Chargen.ISollChargenCollectionBase).RemoveAt(index)
        End Sub

        Public Function Exists(ByVal key As String) As Boolean Implements obdeDor.abaSollChargen.Exists
            Return CType(_realObject, Integration.Chargen.ISollChargenCollectionBase).Exists(key)
        End Function

        ''' <summary>
        ''' The same unwrap as in `Add`, so the removal matches the inner object that the wrapper
        ''' holds.
        ''' </summary>
        Public Sub RemoveByItem(ByVal oItem As obdeDor.abaSollCharge) Implements obdeDor.abaSollChargen.RemoveByItem
            CType(_realObject, Integration.Chargen.ISollChargenCollectionBase).Remove(CType(oItem, abaSollCharge).GetRealObject)
        End Sub

        Public Sub Clear() Implements obdeDor.abaSollChargen.Clear
            CType(_realObject, Integration.Chargen.ISollChargenCollectionBase).Clear()
        End Sub

        ''' <summary>
        ''' Supplies the base class with the inner enumeration.
        ''' </summary>
        Protected Overrides ReadOnly Property GetRealEnumerator() As IEnumerator
            Get
                Return _realObject.GetEnumerator
            End Get
        End Property

        ''' <summary>
        ''' Keyed lookup for the base class; the key passes through `HandleString` first, as every
        ''' COM string does here.
        ''' </summary>
        Protected Overrides ReadOnly Property GetRealItem(ByVal key As String) As Integration.Chargen.ISollCharge
            Get
                COMInteropHelper.HandleString(key)
                Return _realObject.Item(key)
            End Get
        End Property

        Protected Overrides ReadOnly Property GetRealList() As IList(Of Integration.Chargen.ISollCharge)
            Get
                If _realObject Is Nothing Then _realObject = Nothing
                ' The inner collection itself serves as the list, so the base class reads live
                ' data rather than a snapshot.
                Return _realObject
            End Get
        End Property

        ''' <summary>
        ''' Delegates the total quantity to the inner collection without computing anything itself.
        ''' </summary>
        Public ReadOnly Property Gesamtmenge() As Decimal Implements obdeDor.abaSollChargen.Gesamtmenge
            Get
                Return _realObject.Gesamtmenge
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Wraps a single object that carries a `WiederholungsTyp` string and a dirty flag.
    ''' </summary>
    <ProgId("obdeDor.abaWiederholungsTyp")> _
    <ComDefaultInterface(GetType(obdeDor._abaWiederholungsTyp))> _
    <Guid("971ed17a-d5fc-41d0-beb1-cab3e226f820")> _
    <ClassInterface(ClassInterfaceType.None)> _
    Public Class abaWiederholungsTyp
        Implements obdeDor.abaWiederholungsTyp

        Private _realObject As belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaWiederholungsTyp


        Public Sub New()
            Me._realObject = New belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaWiederholungsTyp
        End Sub

        Public Sub New(ByVal realObject As belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaWiederholungsTyp)
            Me._realObject = realObject
        End Sub

        Public Function GetRealObject() As belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaWiederholungsTyp
            Return _realObject
        End Function

        ''' <summary>
        ''' Maps the COM name `sWiederholungsTyp` to the inner `WiederholungsTyp`; only the setter
        ''' passes through `HandleString`.
        ''' </summary>
        Public Property sWiederholungsTyp() As String Implements obdeDor.abaWiederholungsTyp.sWiederholungsTyp
            Get
                Return _realObject.WiederholungsTyp
            End Get
            Set(ByVal Value As String)
                COMInteropHelper.HandleString(Value)
                _realObject.WiederholungsTyp = Value
            End Set
        End Property

        ''' <summary>
        ''' Reads and writes the inner `Dirty` flag directly.
        ''' </summary>
        Public Property bDirty() As Boolean Implements obdeDor.abaWiederholungsTyp.bDirty
            Get
                Return _realObject.Dirty
            End Get
            Set(ByVal Value As Boolean)
                _realObject.Dirty = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Collection wrapper over `Chargen.abaWiederholungsTypen`, with the same base-class wiring as
    ''' `abaSollChargen`.
    ''' </summary>
    <ProgId("obdeDor.abaWiederholungsTypen")> _
    <ComDefaultInterface(GetType(obdeDor._abaWiederholungsTypen))> _
    <Guid("29cab7ce-5861-42b0-8839-43ab47657853")> _
    <ClassInterface(ClassInterfaceType.None)> _
    Public Class abaWiederholungsTypen
        Inherits VBCollectionBase(Of abaWiederholungsTyp, Chargen.abaWiederholungsTyp)
        Implements obdeDor.abaWiederholungsTypen

        Private _realObject As Chargen.abaWiederholungsTypen

        Public Sub New()
            Me._realObject = New belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaWiederholungsTypen
        End Sub

        Public Sub New(ByVal realObject As belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaWiederholungsTypen)
            Me._realObject = realObject
        End Sub

        <ComVisible(False)> _
        Public Function GetRealObject() As Chargen.abaWiederholungsTypen
            Return _realObject
        End Function

        Public Sub Add(ByVal oWiederholungsTyp As obdeDor.abaWiederholungsTyp) Implements obdeDor.abaWiederholungsTypen.Add
            ' Only the string value of the given item is forwarded, so any COM implementation of
            ' the interface is accepted. The item's own `bDirty` is not carried over, and no link
            ' to the passed object is kept.
            _realObject.Add(oWiederholungsTyp.sWiederholungsTyp)
        End Sub

        Public Property bDirty() As Boolean Implements obdeDor.abaWiederholungsTypen.bDirty
            Get
                Return _realObject.Dirty
            End Get
            Set(ByVal Value As Boolean)
                _realObject.Dirty = Value
            End Set
        End Property

        Public Sub Clear() Implements obdeDor.abaWiederholungsTypen.Clear
            _realObject.Clear()
        End Sub

        Public Function Count() As Integer Implements obdeDor.abaWiederholungsTypen.Count
            Return _realObject.Count
        End Function

        ''' <summary>
        ''' Dispose only clears the inner collection; the wrapper and its inner object stay usable
        ''' afterwards.
        ''' </summary>
        Public Sub Dispose() Implements obdeDor.abaWiederholungsTypen.Dispose
            _realObject.Clear()
        End Sub

        ''' <summary>
        ''' The two `Item` overloads both implement the COM interface's `Item`, one taking an index
        ''' and one taking a key.
        ''' </summary>
        Public ReadOnly Property oItemByIndex(ByVal index As Integer) As obdeDor.abaWiederholungsTyp Implements obdeDor.abaWiederholungsTypen.Item
            Get
                Return MyBase.Item(index)
            End Get
        End Property

        ''' <summary>
        ''' The key goes through `HandleString` here and again in `GetRealItem` when the base class
        ''' resolves it.
        ''' </summary>
        Public ReadOnly Property oItemByKey(ByVal sKey As String) As obdeDor.abaWiederholungsTyp Implements obdeDor.abaWiederholungsTypen.Item
            Get
                COMInteropHelper.HandleString(sKey)
                Return MyBase.Item(sKey)
            End Get
        End Property

        ''' <summary>
        ''' The two `Remove` overloads take an index and a key; only the key passes through
        ''' `HandleString`.
        ''' </summary>
        Public Sub RemoveByIndex(ByVal lIndex As Integer) Implements obdeDor.abaWiederholungsTypen.Remove
            _realObject.RemoveAt(lIndex)
        End Sub

        Public Sub RemoveByKey(ByVal sKey As String) Implements obdeDor.abaWiederholungsTypen.Remove
            COMInteropHelper.HandleString(sKey)
            _realObject.Remove(sKey)
        End Sub

        ''' <summary>
        ''' The COM interface's `GetEnumerator` and `IEnumerable.GetEnumerator` return the same
        ''' base-class enumerator.
        ''' </summary>
        Public Function GetEnumerator() As System.Collections.IEnumerator Implements obdeDor.abaWiederholungsTypen.GetEnumerator
            Return GetEnumerator1()
        End Function

        Public Function GetEnumerator1() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return MyBase.GetEnumerator
        End Function

        Protected Overrides ReadOnly Property GetRealEnumerator() As IEnumerator
            Get
                Return _realObject.GetEnumerator
            End Get
        End Property

        Protected Overrides ReadOnly Property GetRealItem(ByVal key As String) As Chargen.abaWiederholungsTyp
            Get
                COMInteropHelper.HandleString(key)
                Return _realObject.Item(key)
            End Get
        End Property

        Protected Overrides ReadOnly Property GetRealList() As IList(Of Chargen.abaWiederholungsTyp)
            Get
                Return _realObject
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Wraps the analysis data provider; its one member calls a shared method on the .NET class.
    ''' </summary>
    <ProgId("obdeDor.ChargenAnalysenDataProv")> _
    <ComDefaultInterface(GetType(obdeDor._ChargenAnalysenDataProv))> _
    <Guid("913c9524-eeb8-400e-a2ff-974911d96f0e")> _
    <ClassInterface(ClassInterfaceType.None)> _
    Public Class ChargenAnalysenDataProvider
        Implements obdeDor.ChargenAnalysenDataProv

        Private _realObject As Chargen.ChargenAnalysenDataProvider

        Public Sub New()
            _realObject = New Chargen.ChargenAnalysenDataProvider
        End Sub

        Public Sub New(ByVal realObject As Chargen.ChargenAnalysenDataProvider)
            _realObject = realObject
        End Sub

        Public Function GetRealObject() As Chargen.ChargenAnalysenDataProvider
            Return _realObject
        End Function

        ''' <summary>
        ''' The `man` argument must be this library's `Mandant` wrapper, because `DirectCast` throws
        ''' for any other implementation. The wrapper is unwrapped with `GetRealObject` before the
        ''' static call, and the wrapped `_realObject` is not used.
        ''' </summary>
        Public Function AnzahlAnalysenImIntervallZeitraum(ByVal man As OLSysIInterop90.Mandant, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal merkmalId As Integer, ByVal intervallAnzahl As Integer, ByVal intervallModus As obdeDor.AnalyseIntervallModus) As Integer Implements obdeDor.ChargenAnalysenDataProv.AnzahlAnalysenImIntervallZeitraum
            COMInteropHelper.HandleString(artikelnummer)
            Return Chargen.ChargenAnalysenDataProvider.AnzahlAnalysenImIntervallZeitraum(DirectCast(man, Mandant).GetRealObject, artikelnummer, auspraegungId, merkmalId, intervallAnzahl, intervallModus)
        End Function

    End Class

End Namespace
