' Exposes ChargeXMLHelper to COM callers by converting COM arguments into the library's own types
' and forwarding each call. A helper created with the parameterless constructor holds no
' ChargeXMLHelper until Initialize builds one from a Mandant, so Initialize must run before any
' other member. Incoming AbfMessage objects are unwrapped to the underlying Message, and charge
' nodes and lots are unwrapped with GetRealObject. Results come back as new IChargeNode,
' ILotCollection or ErrorCollection wrappers, and string arguments pass through
' COMInteropHelper.HandleString before use.
Option Strict On
Option Explicit On

Imports Renlarex.Core.Tools

''' <summary>
''' Interop Model Klasse für ChargeXMLHelper.
''' Bereitstellung als .NET- COM Objekt für den use in Unmanaged C++ oder Programmen mit COM-Schnittstelle
''' </summary>
''' <remarks> </remarks>
<System.Runtime.InteropServices.ProgId("dalveVo.IChargenXMLHelper"), _
System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), _
System.Runtime.InteropServices.ComDefaultInterface(GetType(dalveVo._IChargenXMLHelper)), _
System.Runtime.InteropServices.Guid("5bf53ded-c419-4ae4-bdec-2a51dca6d1bc")> _
Public Class IChargenXMLHelper
    Implements dalveVo.IChargenXMLHelper

#Region " Private Variables "

    ''' <summary>
    ''' Set either by the constructor that takes a ChargeXMLHelper or by Initialize; every
    ''' forwarding member below dereferences it.
    ''' </summary>
    Dim _realobject As ChargeXMLHelper

#End Region

#Region " Constructors "

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Basiskonstruktor.
    ''' </summary>
    ''' <remarks> </remarks>
    Public Sub New(ByVal realObject As ChargeXMLHelper)
        _realobject = realObject
    End Sub

#End Region

    Public Sub Initialize(ByVal oMan As OLSysIInterop90.Mandant) Implements dalveVo._IChargenXMLHelper.Initialize
        ' The COM Mandant must be the Interop90 Mandant class, otherwise CType throws
        ' InvalidCastException; each call replaces any helper held before.
        _realobject = New ChargeXMLHelper(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject())
    End Sub
#Region " Public Functions "
    Public ReadOnly Property GetRealObject() As ChargeXMLHelper
        Get
            Return _realobject
        End Get
    End Property
    Public Sub Export(ByVal kto As String,
                      ByVal artikel As String,
                      ByVal auspraegungId As Integer,
                      ByVal charge As String,
                      ByVal message As OLAbfIBasic90.AbfMessage) Implements dalveVo._IChargenXMLHelper.Export

        COMInteropHelper.HandleString(kto)
        COMInteropHelper.HandleString(artikel)
        COMInteropHelper.HandleString(charge)

        ' A missing message stays Nothing and is passed on as Nothing; a present one must be the
        ' Interop90 AbfMessage class for the cast to succeed.
        Dim friendlyMessage As Renlarex.OfficeLine.Wawi.Basic.Message = Nothing
        If message IsNot Nothing Then
            friendlyMessage = CType(message, Renlarex.OfficeLine.Wawi.Basic.Interop90.AbfMessage).GetRealObject()
        End If

        ' Bundles the four identifying values into the single key the real Export expects; for
        ' example kto "K1", artikel "A1", auspraegungId 0 and charge "C1" become one ChargenXmlKey
        ' carrying exactly those fields.
        Dim chargenXmlKey As New ChargenXmlKey With {
            .Kto = kto,
            .Artikelnummer = artikel,
            .AuspraegungId = auspraegungId,
            .Charge = charge
        }
        _realobject.Export(chargenXmlKey, friendlyMessage, True)

    End Sub
    Public ReadOnly Property oErrors() As OLSysIInterop90.ErrorCollection Implements dalveVo._IChargenXMLHelper.oErrors
        Get
            ' Builds a new ErrorCollection wrapper over the real helper's Errors on every read.
            Return New Renlarex.OfficeLine.Interop90.ErrorCollection(_realobject.Errors)
        End Get
    End Property
    Public Function GetChargeNode(ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String) As dalveVo.IChargeNode Implements dalveVo._IChargenXMLHelper.GetChargeNode
        COMInteropHelper.HandleString(artikel)
        COMInteropHelper.HandleString(charge)
        Return New IChargeNode(_realobject.GetChargeNode(artikel, auspraegungId, charge))
    End Function

    Public Function GetImportContentsAttributes(ByVal oNode As dalveVo.IChargeNode, ByVal bLoadFailedStatus As Boolean) As dalveVo.ILotCollection Implements dalveVo._IChargenXMLHelper.GetImportContentsAttributes
        ' A Nothing node returns Nothing without calling the real helper; any other node must be
        ' an IChargeNode from this library, because the cast to that concrete class fails for
        ' other implementations.
        If oNode Is Nothing Then
            Return Nothing
        Else
            Return New ILotCollection(_realobject.GetImportContentsAttributes(CType(oNode, IChargeNode).GetRealObject, bLoadFailedStatus))
        End If
    End Function

    Public Sub Import(oMessage As OLAbfIBasic90.AbfMessage) Implements dalveVo._IChargenXMLHelper.Import
        Dim friendlyMessage As Renlarex.OfficeLine.Wawi.Basic.Message = Nothing
        If oMessage IsNot Nothing Then
            friendlyMessage = CType(oMessage, Renlarex.OfficeLine.Wawi.Basic.Interop90.AbfMessage).GetRealObject()
        End If
        _realobject.Import(friendlyMessage)
    End Sub

    Public Sub ImportLot(oLot As dalveVo.ILot) Implements dalveVo._IChargenXMLHelper.ImportLot
        ' Hands the wrapped Lot to SaveLot; oLot must be an ILot instance, since it is cast to
        ' that class before GetRealObject is read.
        _realobject.SaveLot(CType(oLot, ILot).GetRealObject)
    End Sub

    Public Sub PrepareNodesLotsData(artikel As String, auspraegungId As Integer, charge As String, message As OLAbfIBasic90.AbfMessage) Implements dalveVo._IChargenXMLHelper.PrepareNodesLotsData
        COMInteropHelper.HandleString(artikel)
        COMInteropHelper.HandleString(charge)

        Dim friendlyMessage As Renlarex.OfficeLine.Wawi.Basic.Message = Nothing
        If message IsNot Nothing Then
            friendlyMessage = CType(message, Renlarex.OfficeLine.Wawi.Basic.Interop90.AbfMessage).GetRealObject()
        End If

        ' Uses the same message conversion as Export, but passes the article, auspraegungId and
        ' charge separately, without a kto and without building a ChargenXmlKey.
        _realobject.PrepareNodesLotsData(artikel, auspraegungId, charge, friendlyMessage)
    End Sub

    Function EncryptString(ByVal sPassword As String) As String Implements dalveVo._IChargenXMLHelper.EncryptString
        COMInteropHelper.HandleString(sPassword)
        ' Returns the result of the real helper's Encrypt for the string after HandleString has
        ' been applied.
        Return _realobject.Encrypt(sPassword)
    End Function

#End Region

End Class
