' Exposes a charge node to COM callers by holding one ChargeNode and forwarding every member to
' it. String setters pass the incoming value through COMInteropHelper.HandleString before storing
' it, while the integer setter stores its value directly. Related objects (errors, parameter bag,
' nested nodes, parent) are returned by building a fresh interop wrapper around the node's own
' object on every read. So two reads give two wrapper instances over the same underlying object.
' GetRealObject hands the wrapped node back to .NET code that needs to unwrap it.
Imports System.Runtime.InteropServices
Imports Renlarex.OfficeLine.Interop90

<ProgId("abaIChargenXML90.IChargeNode"), ComDefaultInterface(GetType(abaIChargenXML90._IChargeNode)), Guid("9cd2584d-172f-40e8-9042-c9e8b5a657f0"), ClassInterface(ClassInterfaceType.None)>
Public Class IChargeNode
    Implements abaIChargenXML90.IChargeNode


#Region "Members"

    ''' <summary>
    ''' The node every member delegates to; only the constructors assign it, so all state lives in
    ''' the ChargeNode, not in this wrapper.
    ''' </summary>
    Private _realobject As ChargeNode

#End Region

#Region "Constructor"

    Public Sub New()
        Me._realobject = New ChargeNode()
    End Sub

    ''' <summary>
    ''' Wraps an existing node without copying it; the Parent getter uses this to wrap the node's
    ''' parent.
    ''' </summary>
    Public Sub New(ByVal realObject As ChargeNode)
        Me._realobject = realObject
    End Sub

#End Region

#Region "Properties"

    Public ReadOnly Property GetRealObject() As ChargeNode
        Get
            Return Me._realobject
        End Get
    End Property

    Public ReadOnly Property Errors() As OLSysIInterop90.ErrorCollection Implements abaIChargenXML90.IChargeNode.Errors
        Get
            Return New Renlarex.OfficeLine.Interop90.ErrorCollection(Me._realobject.Errors)
        End Get
    End Property

    Public Function High() As Short Implements abaIChargenXML90.IChargeNode.High
        Return Me._realobject.High()
    End Function

    Public ReadOnly Property oBag() As OLSysIInterop90.ParameterBag Implements abaIChargenXML90.IChargeNode.oBag
        Get
            Return New Renlarex.OfficeLine.Interop90.ParameterBag(Me._realobject.Bag)
        End Get
    End Property

    Public ReadOnly Property oNestedChargen() As abaIChargenXML90.IChargeNodeCollection Implements abaIChargenXML90.IChargeNode.oNestedChargen
        Get
            ' Built anew on each read over the node's NestedChargen, so changes made through the
            ' returned collection reach this node's children.
            Return New IChargeNodeCollection(Me._realobject.NestedChargen)
        End Get
    End Property

    Public ReadOnly Property Parent() As abaIChargenXML90.IChargeNode Implements abaIChargenXML90.IChargeNode.Parent
        Get
            If Me._realobject.Parent Is Nothing Then
                ' nothing stays nothing
                Return Nothing
            Else
                ' A new wrapper per read, so comparing two Parent results by reference is false
                ' even when both wrap the same parent node.
                Return New IChargeNode(Me._realobject.Parent)
            End If
        End Get
    End Property

    Public Property sArtikel() As String Implements abaIChargenXML90.IChargeNode.sArtikel
        Get 'string
            Return Me._realobject.Artikel
        End Get
        Set(ByVal value As String) 'string
            Renlarex.Core.Tools.COMInteropHelper.HandleString(value)
            Me._realobject.Artikel = value
        End Set
    End Property

    Public Property sCharge() As String Implements abaIChargenXML90.IChargeNode.sCharge
        Get 'string
            Return Me._realobject.Charge
        End Get
        Set(ByVal value As String) 'string
            Renlarex.Core.Tools.COMInteropHelper.HandleString(value)
            Me._realobject.Charge = value
        End Set
    End Property

    ''' <summary>
    ''' Shadows rather than overrides, so a call through an Object-typed reference reaches
    ''' Object.ToString instead of this method; only calls through this class or the COM interface
    ''' forward to the node.
    ''' </summary>
    Public Shadows Function ToString() As String Implements abaIChargenXML90.IChargeNode.ToString
        Return Me._realobject.ToString()
    End Function

    Public Function TotalNodes() As Short Implements abaIChargenXML90.IChargeNode.TotalNodes
        Return Me._realobject.TotalNodes()
    End Function

    Public Property sMatchcode() As String Implements abaIChargenXML90.IChargeNode.sMatchcode
        Get 'string
            Return Me._realobject.Matchcode
        End Get
        Set(ByVal value As String) 'string
            Renlarex.Core.Tools.COMInteropHelper.HandleString(value)
            Me._realobject.Matchcode = value
        End Set
    End Property

    Public Property lAuspraegungId() As Integer Implements abaIChargenXML90.IChargeNode.lAuspraegungId
        Get 'int
            Return Me._realobject.AuspraegungId
        End Get
        Set(ByVal value As Integer) 'int
            Me._realobject.AuspraegungId = value
        End Set
    End Property

#End Region

End Class
