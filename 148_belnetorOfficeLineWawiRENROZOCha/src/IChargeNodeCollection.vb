' Exposes a ChargeNodeCollection to COM clients as a collection of IChargeNode wrappers, built on
' VBCollectionBase, which gets the real collection from the three overridden GetReal members.
' Access by index, RemoveAt and enumeration run through the base class, while ItemByKey reads the
' real collection directly and wraps the node it finds. The COM GetEnumerator entry point reaches
' the base enumerator through GetEnumerator1, and the public GetEnumerator first replaces a
' Nothing collection with an empty one.
Imports Renlarex.Core.Tools

''' <summary>
''' Interop Model Klasse für die ChargeNodeCollection-Collection
''' </summary>
''' <remarks> </remarks>
<System.Runtime.InteropServices.ProgId("dalveVo.IChargeNodeCollection"), _
System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), _
System.Runtime.InteropServices.ComDefaultInterface(GetType(dalveVo._IChargeNodeCollection)), _
System.Runtime.InteropServices.Guid("08e51c9e-57cf-4259-8914-fee78ef548e1")> _
Public Class IChargeNodeCollection
    Inherits Renlarex.OfficeLine.Interop90.VBCollectionBase(Of IChargeNode, ChargeNode)
    Implements dalveVo.IChargeNodeCollection

#Region " Private Variables "
    ''' <summary>
    ''' The wrapped collection; GetRealObject and GetRealList hand out this same instance, so
    ''' changes made through either are visible here.
    ''' </summary>
    Dim _realobject As ChargeNodeCollection
#End Region

#Region " Constructor / Destructor "

    Public Sub New()
        _realobject = New ChargeNodeCollection
    End Sub
    Public Sub New(ByVal realObject As ChargeNodeCollection)
        _realobject = realObject
    End Sub

#End Region

#Region " Properties "

    Public ReadOnly Property GetRealObject() As ChargeNodeCollection
        Get
            Return _realobject
        End Get
    End Property
    Protected Overrides ReadOnly Property GetRealEnumerator() As System.Collections.IEnumerator
        Get
            Return _realobject.GetEnumerator
        End Get
    End Property
    ''' <summary>
    ''' Always returns Nothing after passing the key to HandleString; keyed lookups that reach the
    ''' real collection go through ItemByKey instead.
    ''' </summary>
    Protected Overloads Overrides ReadOnly Property GetRealItem(ByVal key As String) As ChargeNode
        Get
            COMInteropHelper.HandleString(key)
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Creates an empty ChargeNodeCollection when the wrapper was built with Nothing, so the base
    ''' class always receives a list.
    ''' </summary>
    Protected Overrides ReadOnly Property GetRealList() As System.Collections.Generic.IList(Of ChargeNode)
        Get
            If _realobject Is Nothing Then
                _realobject = New ChargeNodeCollection
            End If
            Return _realobject
        End Get
    End Property
    Public ReadOnly Property Count() As Integer Implements dalveVo._IChargeNodeCollection.Count
        Get
            Return _realobject.Count
        End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Calls MyBase.GetEnumerator explicitly, which bypasses the shadowing GetEnumerator of this
    ''' class; calling Me.GetEnumerator here would loop endlessly, because that method delegates
    ''' back to this one.
    ''' </summary>
    Public Shadows Function GetEnumerator1() As System.Collections.IEnumerator
        Return MyBase.GetEnumerator()
    End Function

    Private Function _GetEnumerator() As System.Collections.IEnumerator Implements dalveVo._IChargeNodeCollection.GetEnumerator
        Return Me.GetEnumerator1()
    End Function

    Private ReadOnly Property _Item(ByVal Index As Integer) As dalveVo.IChargeNode Implements dalveVo._IChargeNodeCollection.Item
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Each call builds a new IChargeNode around whatever the real collection's Item returns for
    ''' the handled key.
    ''' </summary>
    Public Overloads ReadOnly Property ItemByKey(ByVal sKey As String) As dalveVo.IChargeNode Implements dalveVo._IChargeNodeCollection.ItemByKey
        Get
            COMInteropHelper.HandleString(sKey)
            Return New IChargeNode(_realobject.Item(sKey))
        End Get
    End Property

    Public Sub Remove(ByVal lIndex As Integer) Implements dalveVo._IChargeNodeCollection.Remove
        MyBase.RemoveAt(lIndex)
    End Sub
    Public Shadows Function GetEnumerator() As IEnumerator
        If _realobject Is Nothing Then
            _realobject = New ChargeNodeCollection
        End If
        Return Me.GetEnumerator1
    End Function
#End Region

End Class
