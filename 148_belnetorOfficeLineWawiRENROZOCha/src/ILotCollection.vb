' Exposes a LotCollection to COM clients as a collection of ILot wrappers, built on
' VBCollectionBase, which gets the real collection from the overridden GetReal members. Add
' unwraps an ILot and stores its Lot in the real collection. Access by index, removal and
' enumeration run through the base class, while ItemByKey looks up the real collection and wraps
' the result in a new ILot. Unlike the charge-node collection, keyed lookups through GetRealItem
' reach the real collection here.
Imports System.Xml
Imports Renlarex.Core.Tools

''' <summary>
''' Interop Model Klasse für die Lot-Collection
''' </summary>
''' <remarks> </remarks>
<System.Runtime.InteropServices.ProgId("dalveVo.ILotCollection"), _
System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), _
System.Runtime.InteropServices.ComDefaultInterface(GetType(dalveVo._ILotCollection)), _
System.Runtime.InteropServices.Guid("19cf796a-8fed-4aec-8b78-b2a06b15db41")> _
Public Class ILotCollection
    Inherits Renlarex.OfficeLine.Interop90.VBCollectionBase(Of ILot, Lot)
    Implements dalveVo.ILotCollection

#Region " Private Variables "
    ''' <summary>
    ''' Filled by the constructors; GetRealObject and GetRealList hand out this same instance.
    ''' </summary>
    Dim _realobject As LotCollection
#End Region

#Region " Constructor / Destructor "

    Public Sub New()
        _realobject = New LotCollection
    End Sub
    Public Sub New(ByVal realObject As LotCollection)
        _realobject = realObject
    End Sub

#End Region

#Region " Properties "

    Public ReadOnly Property GetRealObject() As LotCollection
        Get
            Return _realobject
        End Get
    End Property
    Protected Overrides ReadOnly Property GetRealEnumerator() As System.Collections.IEnumerator
        Get
            Return _realobject.GetEnumerator
        End Get
    End Property
    Protected Overloads Overrides ReadOnly Property GetRealItem(ByVal key As String) As Lot
        Get
            COMInteropHelper.HandleString(key)
            Return _realobject.Item(key)
        End Get
    End Property
    Protected Overrides ReadOnly Property GetRealList() As System.Collections.Generic.IList(Of Lot)
        Get
            ' Returns the field as it is, without the empty-collection fallback that GetEnumerator
            ' applies.
            Return _realobject
        End Get
    End Property

#End Region

#Region " Methods "

    Public Sub Add(ByVal oItem As dalveVo.ILot) Implements dalveVo._ILotCollection.Add
        ' oItem must be an ILot from this library; the cast to that concrete class fails for any
        ' other implementation of the COM interface.
        _realobject.Add(CType(oItem, ILot).GetRealObject())
    End Sub
    Public ReadOnly Property Count() As Integer Implements dalveVo._ILotCollection.Count
        Get
            Return _realobject.Count
        End Get
    End Property
    Public Shadows Function GetEnumerator1() As System.Collections.IEnumerator
        ' Calls the base enumerator directly; going through Me.GetEnumerator would loop, because
        ' that method delegates back here.
        Return MyBase.GetEnumerator()
    End Function

    Private Function _GetEnumerator() As System.Collections.IEnumerator Implements dalveVo._ILotCollection.GetEnumerator
        Return Me.GetEnumerator1()
    End Function

    Private ReadOnly Property _Item(ByVal Index As Integer) As dalveVo.ILot Implements dalveVo._ILotCollection.Item
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    Public Overloads ReadOnly Property ItemByKey(ByVal sKey As String) As dalveVo.ILot Implements dalveVo._ILotCollection.ItemByKey
        Get
            COMInteropHelper.HandleString(sKey)
            ' Each call creates a new ILot around whatever the real collection's Item returns for
            ' the handled key.
            Return New ILot(_realobject.Item(sKey))
        End Get
    End Property

    Public Sub Remove(ByVal lIndex As Integer) Implements dalveVo._ILotCollection.Remove
        MyBase.RemoveAt(lIndex)
    End Sub
    Public Shadows Function GetEnumerator() As IEnumerator
        ' A collection built with Nothing gets an empty LotCollection here, so enumeration works
        ' on an empty collection instead of Nothing.
        If _realobject Is Nothing Then
            _realobject = New LotCollection
        End If
        Return Me.GetEnumerator1
    End Function

#End Region

End Class
